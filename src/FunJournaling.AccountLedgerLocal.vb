Option Strict Off
Option Explicit On
Imports System.DateTime
Imports AWSysBase
Imports AWFMSMainBase
Imports Newtonsoft.Json
Imports System.Security.Cryptography
Partial Public Class FunJournaling : Inherits SvcHBill

    '------------------------------------------------------------------------------------

    Public Function getKMYEwbz(ByVal ATTSQL As String, ByVal strattsql As String) As DataTable
        ' getKMYEwbz builds the ledger as one table of text columns. It holds a row for each
        ' voucher line with a running balance, and for each account and month an opening row, a
        ' month-total row and a cumulative row, all merged and sorted at the end. strattsql is
        ' spliced into both voucher queries after "VOverFlag=1" and ATTSQL after "1=1", so each
        ' must be empty or begin with an "and" condition.
        Dim dt As String
        Dim dt1 As String '首行
        ' dt1 groups posted voucher lines by account (a1), year (a2), month (a3) and account
        ' nature. jfybje/dfybje are original-currency debit/credit, taken from FeeAmount by
        ' CreditDebitType 0/1, and jfje/dfje are the base-currency VouDebitFee/VouCreditFee. The
        ' *= joins are outer joins, so lines with no cost center, object, department, section or
        ' employee still count. Its order by account, year and month is what the month loops below
        ' depend on.
        dt1 = "select FinItemCDType, FinFeeTypeNo a1,year(FinVoucher.VoucherDate) a2,month(FinVoucher.VoucherDate) a3,SUM((case when CreditDebitType=0 then FeeAmount else 0 end)) jfybje,"
        dt1 = dt1 & "SUM(VouDebitFee) jfje,SUM((case when CreditDebitType=1 then FeeAmount else 0 end)) dfybje,SUM(VouCreditFee) dfje from FinVoucherFee ,FinVoucher,MTFinItem,"
        dt1 = dt1 & "MTPROFITCENTER AS VOUCOSTCENTERNO,MTOBJECT AS VOUOBJECTNO,MTDEPARTMENT AS VOUDEPARTMENTNO,MTSECTION AS VOUSESSIONNO,MTEMPLOYEE AS VOUUSERNO where finvoucherfee.VoucherID =FinVoucher.VoucherID "
        dt1 = dt1 & "and MTFinItem.FinItemNo=FinVoucherFee.FinFeeTypeNo and FINVOUCHERFEE.VOUCOSTCENTERNO *= VOUCOSTCENTERNO.PROFITCENTERNO AND FINVOUCHERFEE.VOUOBJECTNO *= VOUOBJECTNO.OBJECTNO"
        dt1 = dt1 & " AND FINVOUCHERFEE.VOUDEPARTMENTNO *= VOUDEPARTMENTNO.DEPARTMENTNO AND FINVOUCHERFEE.VOUSESSIONNO *= VOUSESSIONNO.SECTIONNO AND FINVOUCHERFEE.VOUUSERNO *= VOUUSERNO.EMPLOYEENO    and finvoucher.VOverFlag=1  " & strattsql
        dt1 = dt1 & "group by year(FinVoucher.VoucherDate),FinFeeTypeNo,month(FinVoucher.VoucherDate),FinItemCDType order by FinFeeTypeNo,year(FinVoucher.VoucherDate),month(FinVoucher.VoucherDate),FinItemCDType"
        ' dt yields one row per voucher, account and dimension combination, with the dimension
        ' names from the outer-joined master tables. It is ordered by account, date and voucher
        ' code; the running balance below relies on rows of one account being adjacent.
        dt = "select finvoucherfee.FinFeeTypeNo, FinVoucher.VoucherID,FinVoucher.VoucherDate,FinVoucher.VoucherCode,FeeNote,SUM((case when CreditDebitType=0 then FeeAmount else 0 end)) jfybje,SUM(VouDebitFee) jfje,SUM((case when CreditDebitType=1 then FeeAmount else 0 end)) dfybje,SUM(VouCreditFee) dfje,"
        dt = dt & "FinItemCDType,VOUCOSTCENTERNO.PROFITCENTERNAMEC,VOUOBJECTNO.OBJECTNAMEC,VOUDEPARTMENTNO.DEPARTMENTNAMEC,VOUSESSIONNO.SECTIONNAMEC,VOUUSERNO.EMPLOYEENAMEC,VouSessionNo,VouDepartmentNo,VouObjectNo,VouCostCenterNo,VouUserNo,FinFeeTypeNo,FinItemProjectType from FinVoucherFee "
        dt = dt & ",FinVoucher,MTFinItem,MTPROFITCENTER AS VOUCOSTCENTERNO,MTOBJECT AS VOUOBJECTNO,MTDEPARTMENT AS VOUDEPARTMENTNO,MTSECTION AS VOUSESSIONNO,MTEMPLOYEE AS VOUUSERNO where finvoucherfee.VoucherID =FinVoucher.VoucherID and MTFinItem.FinItemNo=FinVoucherFee.FinFeeTypeNo "
        dt = dt & "and FINVOUCHERFEE.VOUCOSTCENTERNO *= VOUCOSTCENTERNO.PROFITCENTERNO AND FINVOUCHERFEE.VOUOBJECTNO *= VOUOBJECTNO.OBJECTNO AND FINVOUCHERFEE.VOUDEPARTMENTNO *= VOUDEPARTMENTNO.DEPARTMENTNO AND FINVOUCHERFEE.VOUSESSIONNO *= VOUSESSIONNO.SECTIONNO AND FINVOUCHERFEE.VOUUSERNO *= VOUUSERNO.EMPLOYEENO  and finvoucher.VOverFlag=1  " & strattsql
        dt = dt & " group by finVoucher.VoucherDate,FinVoucher.VoucherCode,FeeNote,FinItemCDType,VOUCOSTCENTERNO.PROFITCENTERNAMEC,VOUOBJECTNO.OBJECTNAMEC,VOUDEPARTMENTNO.DEPARTMENTNAMEC,VOUSESSIONNO.SECTIONNAMEC,VOUUSERNO.EMPLOYEENAMEC ,VouSessionNo,VouDepartmentNo,VouObjectNo,VouCostCenterNo,VouUserNo,FinFeeTypeNo,FinVoucher.VoucherID,FinItemProjectType order by finvoucherfee.FinFeeTypeNo,finVoucher.VoucherDate,Vouchercode"
        Dim strSQL As String
        Dim dtenq As DataTable
        dtenq = g_objService.DB_ExecSelectSQLTable(dt, False)

        ' The close rows selected by ATTSQL hold the opening amounts, keyed by CloseFinItem; "1=1"
        ' lets ATTSQL start with "and".
        strSQL = "select *  from FinMonthlyCloseDetail where  1=1 " & ATTSQL
        Dim tables As DataTable
        tables = g_objService.DB_ExecSelectSQLTable(strSQL, False)
        Dim dis As DataTable
        ' Columns.Add with a name only makes String columns, so every amount is stored as
        ' formatted text such as "120.00". The "< 0" tests below work through Option Strict Off
        ' converting that text back to a number.
        dis = New DataTable()
        dis.Columns.Add("VoucherDate")
        dis.Columns.Add("FinFeeTypeNo")
        dis.Columns.Add("VoucherCode")
        dis.Columns.Add("FeeNote")
        dis.Columns.Add("jfje")
        dis.Columns.Add("dfje")
        dis.Columns.Add("FinItemCDType")
        dis.Columns.Add("yeje")
        dis.Columns.Add("OtherSubjects")
        dis.Columns.Add("PROFITCENTERNAMEC")
        dis.Columns.Add("OBJECTNAMEC")
        dis.Columns.Add("DEPARTMENTNAMEC")
        dis.Columns.Add("SECTIONNAMEC")
        dis.Columns.Add("EMPLOYEENAMEC")
        dis.Columns.Add("FinItemProjectType")
        ' itotal (original currency) and VouA (base currency) carry the running balance from one
        ' detail row to the next of the same account, and start again when the account changes.
        Dim itotal As Decimal
        Dim VouA As Decimal
        itotal = 0
        VouA = 0
        For i As Integer = 0 To dtenq.Rows.Count - 1 Step 1
            ' These are the close rows for this line's account, on either side; they supply the
            ' opening added to the balance.
            Dim Queryvou1 = From x In tables.AsEnumerable Where x.Field(Of String)("CloseFinItem") = dtenq.Rows(i)("FinFeeTypeNo").ToString
            Dim strSQLvou As String
            ' This re-reads every line of the same voucher with its account name, one query per
            ' detail row. SB_MyVal turns VoucherID into a number before it is quoted into the SQL.
            strSQLvou = " select finvoucherFee.FinFeeTypeNo FinFeeTypeN,MTFinItem.FinItemNameC  FeeTypeNam from finvoucherFee,MTFinItem,FinVoucher where finvoucher.voucherid =finvoucherfee.voucherID and  MTFinItem.FinItemNo=FinVoucherFee.FinFeeTypeNo  and finvoucher.voucherID='" & g_objService.SB_MyVal(dtenq.Rows(i)("VoucherID").ToString) & "'"
            Dim tablesvou As DataTable
            tablesvou = g_objService.DB_ExecSelectSQLTable(strSQLvou, False)
            ' Only the voucher's lines on other accounts are kept; they become the counter-account
            ' text.
            Dim Queryvou = From q In tablesvou.AsEnumerable Where q.Field(Of String)("FinFeeTypeN") <> dtenq.Rows(i)("FinFeeTypeNo").ToString

            Dim tip = ""

            If Queryvou.Count > 0 Then
                ' Each such line appends its name and a comma. Lines on accounts A, B, A give
                ' "nameA,nameB,nameA,", repeats and trailing comma included; with no other lines
                ' tip stays "".
                Queryvou.ToList().ForEach(Sub(z) tip = tip + z("FeeTypeNam") & ",")
            End If

            Dim orga As Decimal = 0
            Dim chge As Decimal = 0
            If Queryvou1.Count > 0 Then


                ' orga and chge sum CloseinitOrgAmt and CloseinitAmt over every matching close
                ' row, whatever its side. They stay 0 when the account has no close row.
                orga = Queryvou1.Sum(Function(r) r.Field(Of Decimal)("CloseinitOrgAmt"))

                chge = Queryvou1.Sum(Function(r) r.Field(Of Decimal)("CloseinitAmt"))
            End If
            ' A debit-nature account (FinItemCDType 0) moves by debit minus credit, any other by
            ' credit minus debit.
            If g_objService.SB_MyVal(dtenq.Rows(i)("FinItemCDType").ToString) = 0 Then

                If i > 0 Then
                    ' Accounts are compared as numbers through Val against the previous row, so
                    ' "1001" and "01001" count as the same account.
                    If Val(dtenq.Rows(i)("FinFeeTypeNo").ToString) = Val(dtenq.Rows(i - 1)("FinFeeTypeNo").ToString) Then
                        itotal = itotal + Val(dtenq.Rows(i)("jfybje").ToString) - Val(dtenq.Rows(i)("dfybje").ToString)
                        VouA = VouA + Val(dtenq.Rows(i)("jfje").ToString) - Val(dtenq.Rows(i)("dfje").ToString)
                    Else
                        itotal = Val(dtenq.Rows(i)("jfybje").ToString) - Val(dtenq.Rows(i)("dfybje").ToString)
                        VouA = Val(dtenq.Rows(i)("jfje").ToString) - Val(dtenq.Rows(i)("dfje").ToString)
                    End If

                Else
                    ' The first row always starts a fresh balance, as a new account does.
                    itotal = Val(dtenq.Rows(i)("jfybje").ToString) - Val(dtenq.Rows(i)("dfybje").ToString)
                    VouA = Val(dtenq.Rows(i)("jfje").ToString) - Val(dtenq.Rows(i)("dfje").ToString)

                End If
            Else
                If i > 0 Then
                    If Val(dtenq.Rows(i)("FinFeeTypeNo").ToString) = Val(dtenq.Rows(i - 1)("FinFeeTypeNo").ToString) Then
                        itotal = itotal + Val(dtenq.Rows(i)("dfybje").ToString) - Val(dtenq.Rows(i)("jfybje").ToString)
                        VouA = VouA + Val(dtenq.Rows(i)("dfje").ToString) - Val(dtenq.Rows(i)("jfje").ToString)

                    Else
                        itotal = Val(dtenq.Rows(i)("dfybje").ToString) - Val(dtenq.Rows(i)("jfybje").ToString)
                        VouA = Val(dtenq.Rows(i)("dfje").ToString) - Val(dtenq.Rows(i)("jfje").ToString)

                    End If

                Else
                    itotal = Val(dtenq.Rows(i)("dfybje").ToString) - Val(dtenq.Rows(i)("jfybje").ToString)
                    VouA = Val(dtenq.Rows(i)("dfje").ToString) - Val(dtenq.Rows(i)("jfje").ToString)

                End If

            End If
            Dim nr = dis.NewRow()
            ' The date is written as yyyy-MM-dd so the final text sort orders days correctly and
            ' places the synthetic day parts "0", "32" and "33" around them.
            nr.Item("VoucherDate") = Format(CDate(dtenq.Rows(i)("VoucherDate").ToString), "yyyy-MM-dd")
            nr.Item("FinFeeTypeNo") = dtenq.Rows(i)("FinFeeTypeNo").ToString
            nr.Item("VoucherCode") = dtenq.Rows(i)("VoucherCode").ToString
            nr.Item("FeeNote") = dtenq.Rows(i)("FeeNote").ToString

            nr.Item("jfje") = Format(Val(dtenq.Rows(i)("jfje").ToString), "0.00")
            nr.Item("dfje") = Format(Val(dtenq.Rows(i)("dfje").ToString), "0.00")
            ' Getcdt turns the nature code into its side text; the flip below compares that text
            ' with "借".
            nr.Item("FinItemCDType") = Getcdt(Val(dtenq.Rows(i)("FinItemCDType").ToString))

            ' Example for a debit-nature account with chge 100. A line of debit 50 gives VouA 50
            ' and yeje "150.00" 借. A next line of credit 200 gives VouA -150, yeje -50, and it is
            ' shown as 50 on the 贷 side.
            nr.Item("yeje") = Format(VouA + chge, "0.00")
            ' A negative balance is shown as its absolute value with the side text swapped.
            If nr.Item("yeje") < 0 Then
                nr.Item("yeje") = 0 - nr.Item("yeje")

                If nr.Item("FinItemCDType") = "借" Then
                    nr.Item("FinItemCDType") = "贷"
                Else
                    nr.Item("FinItemCDType") = "借"
                End If

            End If
            nr.Item("OtherSubjects") = tip

            nr.Item("PROFITCENTERNAMEC") = dtenq.Rows(i)("PROFITCENTERNAMEC").ToString
            nr.Item("OBJECTNAMEC") = dtenq.Rows(i)("OBJECTNAMEC").ToString
            nr.Item("DEPARTMENTNAMEC") = dtenq.Rows(i)("DEPARTMENTNAMEC").ToString
            nr.Item("SECTIONNAMEC") = dtenq.Rows(i)("SECTIONNAMEC").ToString
            nr.Item("EMPLOYEENAMEC") = dtenq.Rows(i)("EMPLOYEENAMEC").ToString
            nr.Item("FinItemProjectType") = dtenq.Rows(i)("FinItemProjectType").ToString
            dis.Rows.Add(nr)

        Next i

        '年初余额
        Dim dtenn As DataTable
        ' dtenn holds the monthly sums from dt1; the two loops below walk it twice.
        dtenn = g_objService.DB_ExecSelectSQLTable(dt1, False)



        Dim strend As String = "select CloseFinItem b1,CloseFinItemDRType,sum(CloseInitOrgAmt) endOriginal,sum(CloseInitAmt) endchange  from FinMonthlyCloseDetail where  1=1 " & ATTSQL

        ' strend gives one row per account and nature from posted lines, left-joined to the close
        ' sums grouped by account and DR side. endOriginal/endchange are therefore only the
        ' opening on the account's own side, or 0 through ISNULL when there is none. The inner
        ' grouping by CurrencyType is collapsed again by the outer group by.
        strend = "select  a1 b1,finitemcdtype CloseFinItemDRType,ISNULL(endOriginal,0) endOriginal,ISNULL(endchange,0) endchange "
        strend = strend & " from (select FinItemCDType, FinFeeTypeNo a1 "
        strend = strend & "  from FinVoucherFee  inner join  FinVoucher on finvoucherfee.VoucherID =FinVoucher.VoucherID "
        strend = strend & "  inner join  MTFinItem on MTFinItem.FinItemNo=FinVoucherFee.FinFeeTypeNo "
        strend = strend & "  left join MTPROFITCENTER AS VOUCOSTCENTERNO on FINVOUCHERFEE.VOUCOSTCENTERNO = VOUCOSTCENTERNO.PROFITCENTERNO  "
        strend = strend & "  left join MTOBJECT AS VOUOBJECTNO on FINVOUCHERFEE.VOUOBJECTNO = VOUOBJECTNO.OBJECTNO  "
        strend = strend & "  left join MTDEPARTMENT AS VOUDEPARTMENTNO on FINVOUCHERFEE.VOUDEPARTMENTNO = VOUDEPARTMENTNO.DEPARTMENTNO "
        strend = strend & "  left join MTSECTION AS VOUSESSIONNO on FINVOUCHERFEE.VOUSESSIONNO = VOUSESSIONNO.SECTIONNO "
        strend = strend & "  left join MTEMPLOYEE AS VOUUSERNO on FINVOUCHERFEE.VOUUSERNO = VOUUSERNO.EMPLOYEENO  "
        strend = strend & "  where finvoucher.VOverFlag=1   and finvoucher.VOverFlag=1  " & strattsql
        strend = strend & "  group by CurrencyType,FinFeeTypeNo,FinItemCDType)a "
        strend = strend & "  left join (select CloseFinItem b1,CloseFinItemDRType,sum(CloseInitOrgAmt) endOriginal,"
        strend = strend & "  sum(CloseInitAmt) endchange  from FinMonthlyCloseDetail where  1=1 " & ATTSQL
        strend = strend & "  group by CloseFinItem,CloseFinItemDRType)b on  "
        strend = strend & "  a.a1 =b.b1 and a.FinItemCDType =b.CloseFinItemDRType group by  a1 ,finitemcdtype , endOriginal, endchange "
        Dim dtend As DataTable    '汇总
        dtend = g_objService.DB_ExecSelectSQLTable(strend, False)
        '年初余额  
        Dim ytotal As Decimal  '原币
        ' ytotal and VouB accumulate monthly movement per account. They are updated only after the
        ' month's opening row is written, so at that point VouB still holds the balance through
        ' the previous month.
        Dim VouB As Decimal
        ytotal = 0
        VouB = 0
        For i As Integer = 0 To dtenn.Rows.Count - 1 Step 1
            ' This finds the opening for this account on the side matching its nature; at most the
            ' first match is used.
            Dim Queryvou1 = From x In dtend.AsEnumerable Where x.Field(Of String)("b1") = dtenn.Rows(i)("a1").ToString And x.Field(Of Integer)("CloseFinItemDRType") = Val(dtenn.Rows(i)("FinItemCDType").ToString)

            Dim oria As Decimal = 0
            Dim chgs As Decimal = 0
            Dim strmonth As String = ""
            ' The month is zero-padded, 3 becoming "03" while 11 stays "11", so month text sorts
            ' in order.
            If Val(dtenn.Rows(i)("a3").ToString) > 9 Then
                strmonth = Val(dtenn.Rows(i)("a3").ToString)

            Else
                strmonth = "0" & Val(dtenn.Rows(i)("a3").ToString)
            End If

            ' An opening row is written only when a close row matched; otherwise the month has no
            ' opening line.
            If Queryvou1.Count > 0 Then


                oria = Queryvou1.First.Field(Of Decimal)("endOriginal")

                chgs = Queryvou1.First.Field(Of Decimal)("endchange")
                Dim qc As Decimal = chgs
                ' The opening of a later month is the close amount plus the movement of the
                ' earlier months of the same account. With endchange 100 and January movement +20,
                ' February's qc is 120; the chain does not reset on a change of year.
                If i > 0 AndAlso Val(dtenn.Rows(i)("a1").ToString) = Val(dtenn.Rows(i - 1)("a1").ToString) Then
                    qc = qc + VouB
                End If

                Dim nr As DataRow
                nr = dis.NewRow()
                ' Day part "0": "-03-0" is a prefix of "-03-01", so the opening sorts before every
                ' real day of the month.
                nr.Item("VoucherDate") = dtenn.Rows(i)("a2").ToString & "-" & strmonth & "-0"
                nr.Item("FinFeeTypeNo") = dtenn.Rows(i)("a1").ToString
                nr.Item("VoucherCode") = ""
                nr.Item("FeeNote") = "" '上季度结转

                nr.Item("FinItemCDType") = Getcdt(Val(dtenn.Rows(i)("FinItemCDType").ToString))
                ' The opening amount goes in the debit or credit column of the account's own side.
                If nr.Item("FinItemCDType") = "借" Then
                    nr.Item("jfje") = Format(qc, "0.00")
                    nr.Item("dfje") = Format(0, "0.00")

                Else
                    nr.Item("jfje") = Format(0, "0.00")
                    nr.Item("dfje") = Format(qc, "0.00")
                End If

                ' Unlike the other rows, the opening balance is not sign-flipped when negative.
                nr.Item("yeje") = Format(qc, "0.00")
                nr.Item("OtherSubjects") = ""

                nr.Item("PROFITCENTERNAMEC") = ""
                nr.Item("OBJECTNAMEC") = ""
                nr.Item("DEPARTMENTNAMEC") = ""
                nr.Item("SECTIONNAMEC") = ""
                nr.Item("EMPLOYEENAMEC") = ""
                nr.Item("FinItemProjectType") = ""
                dis.Rows.Add(nr)
            End If
            ' The same side rule and account-change reset as the detail loop, applied to monthly
            ' sums.
            If g_objService.SB_MyVal(dtenn.Rows(i)("FinItemCDType").ToString) = 0 Then

                If i > 0 Then
                    If Val(dtenn.Rows(i)("a1").ToString) = Val(dtenn.Rows(i - 1)("a1").ToString) Then
                        ytotal = ytotal + Val(dtenn.Rows(i)("jfybje").ToString) - Val(dtenn.Rows(i)("dfybje").ToString)
                        VouB = VouB + Val(dtenn.Rows(i)("jfje").ToString) - Val(dtenn.Rows(i)("dfje").ToString)
                    Else
                        ytotal = Val(dtenn.Rows(i)("jfybje").ToString) - Val(dtenn.Rows(i)("dfybje").ToString)
                        VouB = Val(dtenn.Rows(i)("jfje").ToString) - Val(dtenn.Rows(i)("dfje").ToString)

                    End If


                Else
                    ytotal = Val(dtenn.Rows(i)("jfybje").ToString) - Val(dtenn.Rows(i)("dfybje").ToString)
                    VouB = Val(dtenn.Rows(i)("jfje").ToString) - Val(dtenn.Rows(i)("dfje").ToString)

                End If

            Else
                If i > 0 Then
                    If Val(dtenn.Rows(i)("a1").ToString) = Val(dtenn.Rows(i - 1)("a1").ToString) Then
                        ytotal = ytotal + Val(dtenn.Rows(i)("dfybje").ToString) - Val(dtenn.Rows(i)("jfybje").ToString)
                        VouB = VouB + Val(dtenn.Rows(i)("dfje").ToString) - Val(dtenn.Rows(i)("jfje").ToString)
                    Else
                        ytotal = Val(dtenn.Rows(i)("dfybje").ToString) - Val(dtenn.Rows(i)("jfybje").ToString)
                        VouB = Val(dtenn.Rows(i)("dfje").ToString) - Val(dtenn.Rows(i)("jfje").ToString)
                    End If


                Else
                    ytotal = Val(dtenn.Rows(i)("dfybje").ToString) - Val(dtenn.Rows(i)("jfybje").ToString)
                    VouB = Val(dtenn.Rows(i)("dfje").ToString) - Val(dtenn.Rows(i)("jfje").ToString)

                End If

            End If
            Dim nr1 As DataRow
            nr1 = dis.NewRow()
            ' Day part "32" sorts after any real day, so the month-total row follows the month's
            ' lines.
            nr1.Item("VoucherDate") = dtenn.Rows(i)("a2").ToString & "-" & strmonth & "-32"
            nr1.Item("FinFeeTypeNo") = dtenn.Rows(i)("a1").ToString
            nr1.Item("VoucherCode") = ""
            nr1.Item("FeeNote") = ""

            ' The month-total row shows that month's own base-currency debit and credit sums.
            nr1.Item("jfje") = Format(Val(dtenn.Rows(i)("jfje").ToString), "0.00")
            nr1.Item("dfje") = Format(Val(dtenn.Rows(i)("dfje").ToString), "0.00")
            nr1.Item("FinItemCDType") = Getcdt(Val(dtenn.Rows(i)("FinItemCDType").ToString))
            ' The month-end balance is the opening plus cumulative movement. chgs is 0 when no
            ' close row matched, and a negative result is flipped as above.
            nr1.Item("yeje") = Format(VouB + chgs, "0.00")
            If nr1.Item("yeje") < 0 Then
                nr1.Item("yeje") = 0 - nr1.Item("yeje")

                If nr1.Item("FinItemCDType") = "借" Then
                    nr1.Item("FinItemCDType") = "贷"
                Else
                    nr1.Item("FinItemCDType") = "借"
                End If

            End If

            nr1.Item("OtherSubjects") = ""

            nr1.Item("PROFITCENTERNAMEC") = ""
            nr1.Item("OBJECTNAMEC") = ""
            nr1.Item("DEPARTMENTNAMEC") = ""
            nr1.Item("SECTIONNAMEC") = ""
            nr1.Item("EMPLOYEENAMEC") = ""
            nr1.Item("FinItemProjectType") = ""
            dis.Rows.Add(nr1)

        Next i
        '季合

        Dim itotal1 As Decimal
        ' This third pass recomputes the same running balance (itotal1/VouA1) and also accumulates
        ' debit (jfA1) and credit (dfA1) across the months of each account.
        Dim jfA1 As Decimal = 0
        Dim dfA1 As Decimal = 0
        Dim VouA1 As Decimal
        itotal1 = 0
        VouA1 = 0
        For i As Integer = 0 To dtenn.Rows.Count - 1 Step 1
            ' The match is the same as in the previous loop; chge1 is the opening used for the
            ' cumulative balance.
            Dim Queryvou1 = From x In dtend.AsEnumerable Where x.Field(Of String)("b1") = dtenn.Rows(i)("a1").ToString And x.Field(Of Integer)("CloseFinItemDRType") = Val(dtenn.Rows(i)("FinItemCDType").ToString)

            Dim orga1 As Decimal = 0
            Dim chge1 As Decimal = 0
            If Queryvou1.Count > 0 Then
                orga1 = Queryvou1.First.Field(Of Decimal)("endOriginal")
                chge1 = Queryvou1.First.Field(Of Decimal)("endchange")
            End If
            Dim strmonth As String = ""
            If Val(dtenn.Rows(i)("a3").ToString) > 9 Then
                strmonth = Val(dtenn.Rows(i)("a3").ToString)

            Else
                strmonth = "0" & Val(dtenn.Rows(i)("a3").ToString)
            End If
            If g_objService.SB_MyVal(dtenn.Rows(i)("FinItemCDType").ToString) = 0 Then

                If i > 0 Then
                    If Val(dtenn.Rows(i)("a1").ToString) = Val(dtenn.Rows(i - 1)("a1").ToString) Then
                        itotal1 = itotal1 + Val(dtenn.Rows(i)("jfybje").ToString) - Val(dtenn.Rows(i)("dfybje").ToString)
                        VouA1 = VouA1 + Val(dtenn.Rows(i)("jfje").ToString) - Val(dtenn.Rows(i)("dfje").ToString)
                    Else
                        itotal1 = Val(dtenn.Rows(i)("jfybje").ToString) - Val(dtenn.Rows(i)("dfybje").ToString)
                        VouA1 = Val(dtenn.Rows(i)("jfje").ToString) - Val(dtenn.Rows(i)("dfje").ToString)

                    End If


                Else
                    itotal1 = Val(dtenn.Rows(i)("jfybje").ToString) - Val(dtenn.Rows(i)("dfybje").ToString)
                    VouA1 = Val(dtenn.Rows(i)("jfje").ToString) - Val(dtenn.Rows(i)("dfje").ToString)

                End If

            Else
                If i > 0 Then
                    If Val(dtenn.Rows(i)("a1").ToString) = Val(dtenn.Rows(i - 1)("a1").ToString) Then
                        itotal1 = itotal1 + Val(dtenn.Rows(i)("dfybje").ToString) - Val(dtenn.Rows(i)("jfybje").ToString)
                        VouA1 = VouA1 + Val(dtenn.Rows(i)("dfje").ToString) - Val(dtenn.Rows(i)("jfje").ToString)
                    Else
                        itotal1 = Val(dtenn.Rows(i)("dfybje").ToString) - Val(dtenn.Rows(i)("jfybje").ToString)
                        VouA1 = Val(dtenn.Rows(i)("dfje").ToString) - Val(dtenn.Rows(i)("jfje").ToString)
                    End If


                Else
                    itotal1 = Val(dtenn.Rows(i)("dfybje").ToString) - Val(dtenn.Rows(i)("jfybje").ToString)
                    VouA1 = Val(dtenn.Rows(i)("dfje").ToString) - Val(dtenn.Rows(i)("jfje").ToString)

                End If

            End If
            ' Cumulative sums restart only when the account changes. January debit 30 and February
            ' debit 20 give a February cumulative jfje of "50.00".
            If i > 0 AndAlso Val(dtenn.Rows(i)("a1").ToString) = Val(dtenn.Rows(i - 1)("a1").ToString) Then
                jfA1 = jfA1 + Val(dtenn.Rows(i)("jfje").ToString)
                dfA1 = dfA1 + Val(dtenn.Rows(i)("dfje").ToString)
            Else
                jfA1 = Val(dtenn.Rows(i)("jfje").ToString)
                dfA1 = Val(dtenn.Rows(i)("dfje").ToString)
            End If
            Dim nr2 As DataRow
            nr2 = dis.NewRow()
            ' Day part "33" sorts after "32", so the cumulative row ends each month.
            nr2.Item("VoucherDate") = dtenn.Rows(i)("a2").ToString & "-" & strmonth & "-33"
            nr2.Item("FinFeeTypeNo") = dtenn.Rows(i)("a1").ToString
            nr2.Item("VoucherCode") = ""
            nr2.Item("FeeNote") = ""

            nr2.Item("jfje") = Format(jfA1, "0.00")
            nr2.Item("dfje") = Format(dfA1, "0.00")
            nr2.Item("FinItemCDType") = Getcdt(Val(dtenn.Rows(i)("FinItemCDType").ToString))

            ' This equals the month-total row's balance for the same month, including the sign
            ' flip.
            nr2.Item("yeje") = Format(VouA1 + chge1, "0.00")
            If nr2.Item("yeje") < 0 Then
                nr2.Item("yeje") = 0 - nr2.Item("yeje")

                If nr2.Item("FinItemCDType") = "借" Then
                    nr2.Item("FinItemCDType") = "贷"
                Else
                    nr2.Item("FinItemCDType") = "借"
                End If

            End If
            nr2.Item("OtherSubjects") = ""

            nr2.Item("PROFITCENTERNAMEC") = ""
            nr2.Item("OBJECTNAMEC") = ""
            nr2.Item("DEPARTMENTNAMEC") = ""
            nr2.Item("SECTIONNAMEC") = ""
            nr2.Item("EMPLOYEENAMEC") = ""
            nr2.Item("FinItemProjectType") = ""
            dis.Rows.Add(nr2)

        Next i

        ' The sort keys are trimmed text: account as text rather than number, then date string,
        ' then voucher code. The code breaks ties on a day, and synthetic rows carry an empty
        ' code.
        Dim Querydiss = From z1 In dis.AsEnumerable Order By g_objService.SB_MyTrim(z1.Field(Of String)("FinFeeTypeNo")), g_objService.SB_MyTrim(z1.Field(Of String)("VoucherDate")), g_objService.SB_MyTrim(z1.Field(Of String)("Vouchercode"))
        ' Clone copies only the columns. Rows are re-added from ItemArray in sorted order, since a
        ' DataRow cannot be added to a second table.
        getKMYEwbz = dis.Clone
        Querydiss.ToList().ForEach(Sub(x) getKMYEwbz.Rows.Add(x.ItemArray))

    End Function

    '------------------------------------------------------------------------------------

End Class
