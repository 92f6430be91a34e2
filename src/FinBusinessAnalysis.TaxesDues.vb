Imports System.Data
Imports System.Data.DataTableExtensions
Imports System.Data.SqlClient
Imports AWFMSMainBase
Imports Newtonsoft.Json
Partial Public Class FinBusinessAnalysis
    Inherits SvcHBill

    ''' <summary>
    ''' Builds a fee breakdown with one row per fee-type group, one column per month of a range in
    ''' one year, and a year-to-date total. It then appends a subtotal row, three extra category
    ''' rows and a grand total row. Validation rejects ranges that span two years or whose start
    ''' month is after the end month, returning False with a message in Eorr. Five queries run over
    ''' the same year-to-date window: two grouped by fee-type group supply the body rows, and three
    ''' single-category monthly sums supply the extra rows. The grand total starts as a copy of the
    ''' subtotal, and the extra rows' amounts are added to it.
    ''' </summary>
    Public Function GetTaxesDues(ByVal ltype As Integer, ByVal Begintime As String, ByVal overtime As String, ByVal StrAddsql As String, ByRef dt As DataTable, Optional ByRef Eorr As String = "", Optional ByVal StrAddsqls As String = "") As Boolean
        Dim strBgindate = Left(Begintime, 4)
        Dim strEnddate = Left(overtime, 4)
        If Val(strBgindate) <> Val(strEnddate) Then
            Eorr = "请检查检索条件，范围开始年份需要和范围结束年份相等"
            Return False
        End If
        ' Bgin1 and Begin are the raw last two characters and are not normalized. Bgin1 is spliced
        ' into date literals as-is, so the start month must already be two digits, such as "03".
        Dim Bgin1 = Right(Begintime, 2)
        Dim Begin = Right(overtime, 2)
        If Val(Bgin1) > Val(Begin) Then
            Eorr = "请检查检索条件，开始月份不能小于结束月份"
            Return False
        End If
        ' totac is the inclusive month count, for example 03 to 06 gives 4. It decides how many
        ' amoney columns the result has.
        Dim totac As Integer = CInt(Val(Begin) - Val(Bgin1) + 1)
        Dim Strmouth As String = ""

        Dim strEnddate1 As String = strEnddate
        ' Strmouth is the month after the end month and serves as the exclusive upper bound. 12
        ' rolls over to "01" of the next year, stored in strEnddate1.
        If Val(Begin) < 9 Then
            Strmouth = "0" & Val(Begin) + 1 & ""
        ElseIf Val(Begin) = 9 Then
            Strmouth = "10"
        ElseIf Val(Begin) < 12 Then
            Strmouth = "" & Val(Begin) + 1 & ""
        Else
            Strmouth = "01"
            strEnddate1 = "" & Val(strEnddate) + 1 & ""
        End If

        ' Doubling any single quote keeps these pieces inside the SQL string literals they are
        ' spliced into.
        strBgindate = strBgindate.Replace("'", "''")
        Bgin1 = Bgin1.Replace("'", "''")
        strEnddate1 = strEnddate1.Replace("'", "''")

        Dim vDateq As String = " and finvoucher.voucherdate>='" & strBgindate & "-" & Bgin1 & "-01 00:00:00.000' and finvoucher.voucherdate<'" & strEnddate1 & "-" & Strmouth & "-01 00:00:00.000'" & StrAddsql
        ' CDbl turns the year strings into numbers so that 1 can be subtracted, for example 2023
        ' becomes 2022.
        Dim vDateqSY As String = " and finvoucher.voucherdate>='" & CDbl(strBgindate) - 1 & "-" & Bgin1 & "-01 00:00:00.000' and finvoucher.voucherdate<'" & CDbl(strEnddate1) - 1 & "-" & Strmouth & "-01 00:00:00.000'" & StrAddsql

        ' vDate is the window the queries below actually use. It runs from 1 January to the end of
        ' the range, for example '2023-01-01' to '2023-07-01', with StrAddsql appended.
        Dim vDate As String = " and finvoucher.voucherdate>='" & strBgindate & "-01-01 00:00:00.000' and finvoucher.voucherdate<'" & strEnddate1 & "-" & Strmouth & "-01 00:00:00.000'" & StrAddsql
        Dim vDateSY As String = " and finvoucher.voucherdate>='" & CDbl(strBgindate) - 1 & "-01-01 00:00:00.000' and finvoucher.voucherdate<'" & CDbl(strEnddate1) - 1 & "-" & Strmouth & "-01 00:00:00.000'" & StrAddsql

        Dim vDateo = " and FeePlanYear='" & strBgindate & "' and FeePlanMonth>='1' and  FeePlanMonth<='" & Val(Begin) & "'" & StrAddsqls


        Dim strsql As String = ""
        ' The CASE keeps only the first four characters of 5501 codes and the first six of 5502
        ' codes. All 5501 codes therefore share one group, while 5502 codes split by their
        ' six-character prefix. The exclusions match those in PlanReportfee.
        strsql = "  select (case when left(FinFeeTypeNo,4)='5501' then left(FinFeeTypeNo,4) else left(FinFeeTypeNo,6) end) FinFeeTypeNos,year(finvoucher.voucherdate) d1,month(finvoucher.voucherdate) d2,SUM( VouDebitFee) moneys "
        strsql = strsql & vbCrLf & "   from  FinVoucherFee  inner join FinVoucher on FinVoucherFee.VoucherID=FinVoucher.VoucherID left join MTSection on FinVoucherFee.VouSessionNo=MTSection.SectionNo "
        strsql = strsql & vbCrLf & "  left join MTProfitCenter on MTSection.ProfitCenterNo=MTProfitCenter.ProfitCenterNo where   FinFeeTypeNo <>'55020102' and FinFeeTypeNo <>'550221' and FinFeeTypeNo <>'550222' and FinFeeTypeNo <>'550299'"
        strsql = strsql & vbCrLf & "  and (left(FinFeeTypeNo,4)='5501' or left(FinFeeTypeNo,4)='5502')"

        strsql = strsql & vbCrLf & vDate
        strsql = strsql & vbCrLf & "   group by (case when left(FinFeeTypeNo,4)='5501' then left(FinFeeTypeNo,4) else left(FinFeeTypeNo,6) end),year(finvoucher.voucherdate) ,month(finvoucher.voucherdate)"

        Dim dtle As DataTable = G_objService.DB_ExecSelectSQLTable(strsql, False)

        ' These are the same groups summed over the whole year-to-date window and ordered by
        ' group. The result fixes which body rows exist and in what order.
        strsql = "  select (case when left(FinFeeTypeNo,4)='5501' then left(FinFeeTypeNo,4) else left(FinFeeTypeNo,6) end) FinFeeTypeNos,SUM( VouDebitFee) moneys "
        strsql = strsql & vbCrLf & "   from  FinVoucherFee  inner join FinVoucher on FinVoucherFee.VoucherID=FinVoucher.VoucherID left join MTSection on FinVoucherFee.VouSessionNo=MTSection.SectionNo "
        strsql = strsql & vbCrLf & "  left join MTProfitCenter on MTSection.ProfitCenterNo=MTProfitCenter.ProfitCenterNo where   FinFeeTypeNo <>'55020102' and FinFeeTypeNo <>'550221' and FinFeeTypeNo <>'550222' and FinFeeTypeNo <>'550299'"
        strsql = strsql & vbCrLf & "  and (left(FinFeeTypeNo,4)='5501' or left(FinFeeTypeNo,4)='5502')"
        strsql = strsql & vbCrLf & vDate
        strsql = strsql & vbCrLf & "   group by (case when left(FinFeeTypeNo,4)='5501' then left(FinFeeTypeNo,4) else left(FinFeeTypeNo,6) end)"
        strsql = strsql & vbCrLf & "   order by (case when left(FinFeeTypeNo,4)='5501' then left(FinFeeTypeNo,4) else left(FinFeeTypeNo,6) end)"
        Dim dtleo As DataTable = G_objService.DB_ExecSelectSQLTable(strsql, False)


        ' This query sums debit minus credit per month for codes starting 5301 or 5601, giving
        ' dtadd.
        strsql = "   select  year(finvoucher.voucherdate) d1,month(finvoucher.voucherdate) d2,SUM( VouDebitFee) -sum(VouCreditFee) moneys "
        strsql = strsql & vbCrLf & "   from  FinVoucherFee  inner join FinVoucher on FinVoucherFee.VoucherID=FinVoucher.VoucherID left join MTSection on FinVoucherFee.VouSessionNo=MTSection.SectionNo "
        strsql = strsql & vbCrLf & "   left join MTProfitCenter on MTSection.ProfitCenterNo=MTProfitCenter.ProfitCenterNo where   (FinFeeTypeNo  like '5301%' or FinFeeTypeNo like '5601%')"
        strsql = strsql & vbCrLf & vDate & vbCrLf & "   group by year(finvoucher.voucherdate) ,month(finvoucher.voucherdate)"

        Dim dtadd As DataTable = G_objService.DB_ExecSelectSQLTable(strsql, False)

        ' This query sums code 550221 per month, giving dtand.
        strsql = " select year(finvoucher.voucherdate) d1,month(finvoucher.voucherdate) d2,SUM( VouDebitFee) moneys "
        strsql = strsql & vbCrLf & " from  FinVoucherFee  inner join FinVoucher on FinVoucherFee.VoucherID=FinVoucher.VoucherID left join MTSection on FinVoucherFee.VouSessionNo=MTSection.SectionNo "
        strsql = strsql & vbCrLf & " left join MTProfitCenter on MTSection.ProfitCenterNo=MTProfitCenter.ProfitCenterNo where  FinFeeTypeNo ='550221'"
        strsql = strsql & vbCrLf & vDate
        strsql = strsql & vbCrLf & " group by year(finvoucher.voucherdate) ,month(finvoucher.voucherdate)"

        Dim dtand As DataTable = G_objService.DB_ExecSelectSQLTable(strsql, False)


        ' This query sums code 550222 per month, giving dtboc.
        strsql = " select year(finvoucher.voucherdate) d1,month(finvoucher.voucherdate) d2,SUM( VouDebitFee) moneys "
        strsql = strsql & vbCrLf & " from  FinVoucherFee  inner join FinVoucher on FinVoucherFee.VoucherID=FinVoucher.VoucherID left join MTSection on FinVoucherFee.VouSessionNo=MTSection.SectionNo "
        strsql = strsql & vbCrLf & " left join MTProfitCenter on MTSection.ProfitCenterNo=MTProfitCenter.ProfitCenterNo where  FinFeeTypeNo ='550222'"
        strsql = strsql & vbCrLf & vDate
        strsql = strsql & vbCrLf & " group by year(finvoucher.voucherdate) ,month(finvoucher.voucherdate)"


        Dim dtboc As DataTable = G_objService.DB_ExecSelectSQLTable(strsql, False)


        Dim dt1 = New DataTable
        dt1.Columns.Add("FinFeeTypeName")
        Dim z As Integer
        For z = 0 To totac - 1
            ' "amoney" & Bgin1 + z adds first, because + binds tighter than &. Bgin1 "03" plus 0
            ' is 3, so the columns are amoney3 to amoney6. Every later lookup uses the same
            ' expression.
            dt1.Columns.Add("amoney" & Bgin1 + z & "")
        Next
        dt1.Columns.Add("totalamoney")

        Dim i1 As Integer
        For i1 = 0 To dtleo.Rows.Count - 1
            Dim rowl As DataRow = dt1.NewRow
            rowl("FinFeeTypeName") = Trim(dtleo.Rows(i1).Item("FinFeeTypeNos"))
            ' totalamoney is year-to-date, so with a range of 03 to 06 it also includes January
            ' and February, which have no columns.
            rowl("totalamoney") = Val(dtleo.Rows(i1).Item("moneys"))
            dt1.Rows.Add(rowl)
        Next

        For kk As Integer = 0 To totac - 1
            Dim dtppt As DataTable = New DataTable()
            ' The RowFilter keeps the dtle rows for one month, for example d2='3'.
            dtle.DefaultView.RowFilter = "  d2='" & Bgin1 + kk & "'"
            dtppt = dtle.DefaultView.ToTable()
            For h As Integer = 0 To dtppt.Rows.Count - 1
                ' The stored group code is compared with the numeric Val of the query's code. That
                ' is why this loop must run before the renaming below. Groups with no row for a
                ' month leave that cell DBNull.
                Dim nonsmany = From p In dt1 Where p("FinFeeTypeName") = Val(dtppt.Rows(h).Item("FinFeeTypeNos")) Select p
                If nonsmany.Count > 0 Then
                    nonsmany.First()("amoney" & Bgin1 + kk & "") = Val(dtppt.Rows(h).Item("moneys"))
                End If
            Next
        Next

        For nj As Integer = 0 To dt1.Rows.Count - 1


            ' Each code is replaced by FinItemNewNameC from the first row GET_MTFinItem returns
            ' for it. If that table has no rows, Rows(0) throws.
            dt1.Rows(nj)("FinFeeTypeName") = GET_MTFinItem({CStr(Val(dt1.Rows(nj).Item("FinFeeTypeName")))}).Rows(0)("FinItemNewNameC")

        Next


        Dim rowz As DataRow = dt1.NewRow
        rowz("FinFeeTypeName") = "小计"
        Dim j As Integer
        For j = 0 To totac - 1
            ' The subtotal is computed before rowz is added, so it does not count itself. Each
            ' cell passes through SB_MyVal before summing.
            rowz("amoney" & Bgin1 + j & "") = dt1.AsEnumerable().Sum(Function(r) G_objService.SB_MyVal(r("amoney" & Bgin1 + j & "")))

        Next
        rowz("totalamoney") = dt1.AsEnumerable().Sum(Function(r) G_objService.SB_MyVal(r("totalamoney")))
        dt1.Rows.Add(rowz)


        Dim rowh As DataRow = dt1.NewRow
        ' The grand total begins as a copy of the subtotal, and the three loops below add their
        ' amounts to it.
        rowh("FinFeeTypeName") = "合计"
        For j = 0 To totac - 1
            rowh("amoney" & Bgin1 + j & "") = rowz("amoney" & Bgin1 + j & "")
        Next
        rowh("totalamoney") = rowz("totalamoney")
        '管理费用分摊
        Dim rowz2 As DataRow = dt1.NewRow
        rowz2("FinFeeTypeName") = "不可分摊费用"
        rowz2("totalamoney") = 0
        ' Month cells are assigned rather than accumulated because dtadd has one row per month.
        ' rowh accumulates, and the row total also gathers months before the start.
        For j = 0 To dtadd.Rows.Count - 1
            Dim i2 As Integer
            For i2 = 0 To totac - 1
                If Bgin1 + i2 = Val(dtadd.Rows(j).Item("d2")) Then
                    rowz2("amoney" & Bgin1 + i2 & "") = Val(dtadd.Rows(j).Item("moneys"))
                    rowh("amoney" & Bgin1 + i2 & "") += Val(dtadd.Rows(j).Item("moneys"))
                End If
            Next
            rowz2("totalamoney") += Val(dtadd.Rows(j).Item("moneys"))
            rowh("totalamoney") += Val(dtadd.Rows(j).Item("moneys"))
        Next
        dt1.Rows.Add(rowz2)

        Dim rowz0 As DataRow = dt1.NewRow
        rowz0("FinFeeTypeName") = "管理费用分摊"
        rowz0("totalamoney") = 0
        ' The allocation row built here follows the same pattern, fed from dtand for code 550221.
        For j = 0 To dtand.Rows.Count - 1
            Dim i2 As Integer
            For i2 = 0 To totac - 1
                If Bgin1 + i2 = Val(dtand.Rows(j).Item("d2")) Then
                    rowz0("amoney" & Bgin1 + i2 & "") = Val(dtand.Rows(j).Item("moneys"))
                    rowh("amoney" & Bgin1 + i2 & "") += Val(dtand.Rows(j).Item("moneys"))
                End If
            Next
            rowz0("totalamoney") += Val(dtand.Rows(j).Item("moneys"))
            rowh("totalamoney") += Val(dtand.Rows(j).Item("moneys"))
        Next
        dt1.Rows.Add(rowz0)

        Dim rowz1 As DataRow = dt1.NewRow
        rowz1("FinFeeTypeName") = "操作费用分摊"
        rowz1("totalamoney") = 0
        ' The next allocation row follows the same pattern, fed from dtboc for code 550222.
        For j = 0 To dtboc.Rows.Count - 1
            Dim i2 As Integer
            For i2 = 0 To totac - 1
                If Bgin1 + i2 = Val(dtboc.Rows(j).Item("d2")) Then
                    rowz1("amoney" & Bgin1 + i2 & "") = Val(dtboc.Rows(j).Item("moneys"))
                    rowh("amoney" & Bgin1 + i2 & "") += Val(dtboc.Rows(j).Item("moneys"))
                End If
            Next
            rowz1("totalamoney") += Val(dtboc.Rows(j).Item("moneys"))
            rowh("totalamoney") += Val(dtboc.Rows(j).Item("moneys"))
        Next
        dt1.Rows.Add(rowz1)

        ' rowh is appended last, so the grand total follows the subtotal and the three extra rows.
        dt1.Rows.Add(rowh)

        ' dt is replaced only on success. After a validation failure the caller's table is
        ' unchanged.
        dt = dt1
        Return True
    End Function


End Class
