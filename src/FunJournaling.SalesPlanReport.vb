Imports System.Data.SqlClient
Imports AWSysBase
Imports AWFMSMain
Imports Fennoza.AWVBLANG
Imports Newtonsoft.Json

Partial Public Class FunJournaling
    Inherits AWFMSMainBase.SvcHBill

    ''' <summary>
    ''' Builds one of three per-cost-centre report tables for a month range inside one year, chosen
    ''' by ltype. Type 1 compares actual sales with the same months of the previous year, type 2
    ''' compares sales plans with actual sales and with the previous year's plans, and type 3
    ''' compares gross margin with the previous year. Voucher fee sums, SvcAccount fee sums and
    ''' SvcSalesPlan rows are each queried for the chosen months and for January through the end
    ''' month, for both the start year and the year before. Each branch builds rows keyed by
    ''' cost-centre code, matches them against the other result tables by that code, scales money to
    ''' units of ten thousand and derives percentages. Only then does it replace the code with a
    ''' display name from GetSessionName and sort by that name. On success dt receives the sorted
    ''' copy and True is returned; validation failures set Eorr and return False without touching
    ''' dt.
    ''' </summary>
    Public Function salesPlanReport(ltype As Integer, Begintime As String, Overtime As String, StrAddsql As String, ByRef dt As DataTable, Optional ByRef Eorr As String = "", Optional StrAddsqls As String = "") As Boolean
        ' The year is the first four characters and the month the last two, so both bounds are
        ' expected in a shape such as "2023-03" or "202303".
        Dim startyear As String = Left(Begintime, 4)
        Dim endyear As String = Left(Overtime, 4)
        ' Only ranges inside one calendar year are accepted, because every year-to-date window
        ' below starts on 1 January of startyear.
        If Val(startyear) <> Val(endyear) Then
            Eorr = "请检查检索条件，范围开始年份需要和范围结束年份相等"
            Return False
        End If
        Dim BeginMonth As String = Right(Begintime, 2)
        Dim OverMonth As String = Right(Overtime, 2)
        ' A reversed range is rejected. Equal months, meaning a single-month report, pass.
        If Val(BeginMonth) > Val(OverMonth) Then
            Eorr = "请检查检索条件，开始月份不能小于结束月份"
            Return False
        End If
        ' OvernextM and Nextyear form the first day after the range, which is used as an exclusive
        ' upper bound so the last month is covered in full whatever its length.
        Dim OvernextM As String = ""
        Dim Nextyear As String = ""
        Nextyear = endyear
        ' Because + binds tighter than &, "0" & Val(OverMonth) + 1 joins "0" to the incremented
        ' number. For example "08" gives "09", "09" gives "10" and "11" gives "12". "12" rolls to
        ' "01" and Nextyear becomes endyear + 1, so a December range ends at the next 1 January.
        If Val(OverMonth) < 9 Then
            OvernextM = "0" & Val(OverMonth) + 1 & ""
        ElseIf Val(OverMonth) = 9 Then
            OvernextM = "10"
        ElseIf Val(OverMonth) < 12 Then
            OvernextM = "" & Val(OverMonth) + 1 & ""
        Else
            OvernextM = "01"
            Nextyear = "" & Val(endyear) + 1 & ""
        End If
        ' Two voucher-date windows are built. Nextmonth covers only the chosen months; nextyear1
        ' runs from 1 January to the same end. For "2023-03" to "2023-05" they are [2023-03-01,
        ' 2023-06-01) and [2023-01-01, 2023-06-01). StrAddsql is appended verbatim to both, so it
        ' must be empty or begin with " and ".
        Dim Nextmonth As String = " and finvoucher.voucherdate>='" & startyear & "-" & BeginMonth & "-01 00:00:00.000' and finvoucher.voucherdate<'" & Nextyear & "-" & OvernextM & "-01 00:00:00.000'" & StrAddsql
        Dim nextyear1 As String = " and finvoucher.voucherdate>='" & startyear & "-01-01 00:00:00.000' and finvoucher.voucherdate<'" & Nextyear & "-" & OvernextM & "-01 00:00:00.000'" & StrAddsql
        ' Per cost centre, derived table a sums the chosen months and b sums the year to date,
        ' joined by a left join on the code. Fee types matching 5101 and 5102 are summed as credit
        ' minus debit, and 5401 and 5402 as debit minus credit. The columns ending in "new" come
        ' from a. Only centres found in MTProfitCenter with a non-blank code appear.
        Dim strsqls As String = "select  * from (select  VouCostCenterNo v1,sum(case when FinFeeTypeNo like '%5101%' then VouCreditFee-VouDebitFee else 0 end) zhushounew,sum(case when FinFeeTypeNo like '%5102%' then VouCreditFee-VouDebitFee else 0 end) incomenew,"
        strsqls = strsqls & "  sum(case when FinFeeTypeNo like '%5401%' then VouDebitFee-VouCreditFee else 0 end) zhuninew,sum(case when FinFeeTypeNo like '%5402%' then VouDebitFee-VouCreditFee else 0 end ) costnew from FinVoucherFee ,FinVoucher,MTProfitCenter where VouCostCenterNo=MTProfitCenter.ProfitCenterNo and    FinVoucherFee.VoucherID =FinVoucher.VoucherID  "
        strsqls = strsqls & " and VouCostCenterNo <> '' " & Nextmonth & "  group by VouCostCenterNo)a left join (select  VouCostCenterNo v2,sum(case when FinFeeTypeNo like '%5101%' then VouCreditFee-VouDebitFee else 0 end) zhushou,sum(case when FinFeeTypeNo like '%5102%' then VouCreditFee-VouDebitFee else 0 end) income,"
        strsqls = strsqls & " sum(case when FinFeeTypeNo like '%5401%' then VouDebitFee-VouCreditFee else 0 end)zhuni,sum(case when FinFeeTypeNo like '%5402%' then VouDebitFee-VouCreditFee else 0 end ) cost from FinVoucherFee ,FinVoucher ,MTProfitCenter where VouCostCenterNo=MTProfitCenter.ProfitCenterNo and   FinVoucherFee.VoucherID =FinVoucher.VoucherID  "
        strsqls = strsqls & "   and VouCostCenterNo <> '' " & nextyear1 & "   group by VouCostCenterNo)b on a.v1=b.v2  where v1<>'' order by a.v1"
        ' An empty current-period result stops every report type here, including type 2, whose
        ' rows come from plans. None of the remaining queries run in that case.
        Dim dtin As DataTable = G_objService.DB_ExecSelectSQLTable(strsqls, False)
        If dtin.Rows.Count = 0 Then
            Eorr = "无数据源，请重新输入数据检索条件"
            Return False
        End If


        ' These are the same two windows applied to SvcAccount.lockfeedate instead of the voucher
        ' date. StrAddsql is not appended to them.
        Dim Nextmonth1 As String = " and svcaccount.lockfeedate>='" & startyear & "-" & BeginMonth & "-01 00:00:00.000' and svcaccount.lockfeedate<'" & Nextyear & "-" & OvernextM & "-01 00:00:00.000'"
        Dim nextyear2 As String = " and svcaccount.lockfeedate>='" & startyear & "-01-01 00:00:00.000' and svcaccount.lockfeedate<'" & Nextyear & "-" & OvernextM & "-01 00:00:00.000'"
        ' Sums TotalFeeAmount per cost centre for account rows with CreditDebitType 0 and
        ' FeeObjectNo '4429' that link to a voucher. m1 covers the chosen months and m2 the year
        ' to date. The code column is aliased VouCostCenterNo so the loops can match it against
        ' report rows.
        Dim acc As String = "select * from (select  Costcenter VouCostCenterNo,SUM(TotalFeeAmount) m1 from SvcAccount,FinVoucher"
        acc = acc & " ,MTProfitCenter where Costcenter=MTProfitCenter.ProfitCenterNo and  SvcAccount.AccVoucherID =FinVoucher.VoucherID and  CreditDebitType=0 and FeeObjectNo='4429' " & Nextmonth1 & ""
        acc = acc & " group by Costcenter)a left join (select  Costcenter Costcenter1,SUM(TotalFeeAmount) m2 from SvcAccount,FinVoucher "
        acc = acc & "  ,MTProfitCenter where Costcenter=MTProfitCenter.ProfitCenterNo and  SvcAccount.AccVoucherID =FinVoucher.VoucherID and  CreditDebitType=0 and FeeObjectNo='4429' " & nextyear2 & ""
        acc = acc & "group by Costcenter)b on a.VouCostCenterNo=b.Costcenter1"
        Dim accdt As DataTable = G_objService.DB_ExecSelectSQLTable(acc, False)


        ' startyear - 1 and Nextyear - 1 rely on VB's implicit string-to-number conversion, so
        ' "2023" - 1 gives 2022. For a December end, Nextyear is already endyear + 1, so the
        ' prior-year bound becomes 1 January of endyear.
        Dim Nextmonth2 As String = " and finvoucher.voucherdate>='" & (startyear - 1) & "-" & BeginMonth & "-01 00:00:00.000' and finvoucher.voucherdate<'" & (Nextyear - 1) & "-" & OvernextM & "-01 00:00:00.000'"
        Dim nextyear3 As String = " and finvoucher.voucherdate>='" & (startyear - 1) & "-01-01 00:00:00.000' and finvoucher.voucherdate<'" & (Nextyear - 1) & "-" & OvernextM & "-01 00:00:00.000'"
        ' This query has the same shape as strsqls but uses the prior-year windows and no
        ' StrAddsql. Its result is not checked for emptiness; report rows without a match simply
        ' keep their zero.
        Dim strsqlsn As String = "select  * from (select  VouCostCenterNo v1,sum(case when FinFeeTypeNo like '%5101%' then VouCreditFee-VouDebitFee else 0 end) zhushounew,sum(case when FinFeeTypeNo like '%5102%' then VouCreditFee-VouDebitFee else 0 end) incomenew,"
        strsqlsn = strsqlsn & "  sum(case when FinFeeTypeNo like '%5401%' then VouDebitFee-VouCreditFee else 0 end) zhuninew,sum(case when FinFeeTypeNo like '%5402%' then VouDebitFee-VouCreditFee else 0 end ) costnew from FinVoucherFee ,FinVoucher   ,MTProfitCenter where VouCostCenterNo=MTProfitCenter.ProfitCenterNo and    FinVoucherFee.VoucherID =FinVoucher.VoucherID  "
        strsqlsn = strsqlsn & " and VouCostCenterNo <> '' " & Nextmonth2 & "  group by VouCostCenterNo)a left join (select  VouCostCenterNo v2,sum(case when FinFeeTypeNo like '%5101%' then VouCreditFee-VouDebitFee else 0 end) zhushou,sum(case when FinFeeTypeNo like '%5102%' then VouCreditFee-VouDebitFee else 0 end) income,"
        strsqlsn = strsqlsn & " sum(case when FinFeeTypeNo like '%5401%' then VouDebitFee-VouCreditFee else 0 end)zhuni,sum(case when FinFeeTypeNo like '%5402%' then VouDebitFee-VouCreditFee else 0 end ) cost from FinVoucherFee ,FinVoucher   ,MTProfitCenter where VouCostCenterNo=MTProfitCenter.ProfitCenterNo and   FinVoucherFee.VoucherID =FinVoucher.VoucherID "
        strsqlsn = strsqlsn & "   and VouCostCenterNo <> '' " & nextyear3 & "   group by VouCostCenterNo)b on a.v1=b.v2  where v1<>''  order by a.v1"
        Dim dtinn As DataTable = G_objService.DB_ExecSelectSQLTable(strsqlsn, False)
        ' This is the prior-year counterpart of accdt, with the same meaning for m1 and m2.
        Dim Nextmonth3 As String = " and svcaccount.lockfeedate>='" & (startyear - 1) & "-" & BeginMonth & "-01 00:00:00.000' and svcaccount.lockfeedate<'" & (Nextyear - 1) & "-" & OvernextM & "-01 00:00:00.000'"
        Dim nextyear4 As String = " and svcaccount.lockfeedate>='" & (startyear - 1) & "-01-01 00:00:00.000' and svcaccount.lockfeedate<'" & (Nextyear - 1) & "-" & OvernextM & "-01 00:00:00.000'"
        Dim accn As String = "select * from (select  Costcenter VouCostCenterNo,SUM(TotalFeeAmount) m1 from SvcAccount,FinVoucher"
        accn = accn & "  ,MTProfitCenter where Costcenter=MTProfitCenter.ProfitCenterNo and  SvcAccount.AccVoucherID =FinVoucher.VoucherID and  CreditDebitType=0 and FeeObjectNo='4429' " & Nextmonth3 & ""
        accn = accn & " group by Costcenter)a left join (select  Costcenter Costcenter1,SUM(TotalFeeAmount) m2 from SvcAccount,FinVoucher "
        accn = accn & "  ,MTProfitCenter where Costcenter=MTProfitCenter.ProfitCenterNo and  SvcAccount.AccVoucherID =FinVoucher.VoucherID and  CreditDebitType=0 and FeeObjectNo='4429' " & nextyear4 & ""
        accn = accn & "group by Costcenter)b on a.VouCostCenterNo=b.Costcenter1"
        Dim accndt As DataTable = G_objService.DB_ExecSelectSQLTable(accn, False)

        Dim strsqlss As String = ""
        ' Gets the start year's plans for the chosen months, summed per session and year, joined
        ' by a left join to the previous year's plans for the same months. Month bounds pass
        ' through Val, so "03" becomes '3'. StrAddsqls is appended to both halves.
        strsqlss = "select * from (select SalesPlansessionNo,sum(SalesPlanAmount)  SalesPlanAmount,sum(SalesPlanMarginAcount) SalesPlanMarginAcount,SalesPlanYear,sum(SalesPlanMonth) SalesPlanMonth from SvcSalesPlan   ,MTProfitCenter where SvcSalesPlan.SalesPlansessionNo =MTProfitCenter.ProfitCenterNo and  SalesPlanYear='" & startyear & "' and SalesPlanMonth>='" & Val(BeginMonth) & "' and SalesPlanMonth<='" & Val(OverMonth) & "'" & StrAddsqls & ""
        strsqlss = strsqlss & " group by SalesPlansessionNo,SalesPlanYear)SvcSalesPlan left join (select SalesPlansessionNo onSalesPlansessionNo,sum(SalesPlanAmount)  onSalesPlanAmount,sum(SalesPlanMarginAcount) onSalesPlanMarginAcount,"
        strsqlss = strsqlss & " SalesPlanYear onSalesPlanYear,sum(SalesPlanMonth) onSalesPlanMonth from SvcSalesPlan   ,MTProfitCenter where SvcSalesPlan.SalesPlansessionNo =MTProfitCenter.ProfitCenterNo and   SalesPlanYear='" & (startyear - 1) & "' and SalesPlanMonth>='" & Val(BeginMonth) & "' and SalesPlanMonth<='" & Val(OverMonth) & "'" & StrAddsqls & ""
        ' A prior-year row matches only when its SalesPlanMonth values add up to the same total,
        ' the session code is equal and its year is one less. For example, one row each for months
        ' 3, 4 and 5 gives 12 in both years; an extra or missing month row changes the sum and
        ' leaves the "on" columns empty.
        strsqlss = strsqlss & " group by SalesPlansessionNo,SalesPlanYear)nexts on SvcSalesPlan. SalesPlanMonth=nexts.onSalesPlanMonth "
        strsqlss = strsqlss & " and SvcSalesPlan.SalesPlansessionNo=nexts.OnSalesPlansessionNo and SvcSalesPlan.SalesPlanYear =nexts.onSalesPlanYear+1"
        Dim steplstdt As DataTable = G_objService.DB_ExecSelectSQLTable(strsqlss, False)

        '获取全年的计划
        Dim strsqlsss As String = "select * from (select SalesPlansessionNo,sum(SalesPlanAmount)  SalesPlanAmount,sum(SalesPlanMarginAcount) SalesPlanMarginAcount,SalesPlanYear,sum(SalesPlanMonth) SalesPlanMonth from SvcSalesPlan    ,MTProfitCenter where SvcSalesPlan.SalesPlansessionNo =MTProfitCenter.ProfitCenterNo and   SalesPlanYear='" & startyear & "' and SalesPlanMonth>='1' and SalesPlanMonth<='" & Val(OverMonth) & "'" & StrAddsqls & ""
        ' This is the same plan join as strsqlss but always from month 1 to OverMonth, giving
        ' year-to-date plans for this year and the previous year.
        strsqlsss = strsqlsss & " group by SalesPlansessionNo,SalesPlanYear)SvcSalesPlan left join (select SalesPlansessionNo onSalesPlansessionNo,sum(SalesPlanAmount)  onSalesPlanAmount,sum(SalesPlanMarginAcount) onSalesPlanMarginAcount,"
        strsqlsss = strsqlsss & " SalesPlanYear onSalesPlanYear,sum(SalesPlanMonth) onSalesPlanMonth from SvcSalesPlan   ,MTProfitCenter where SvcSalesPlan.SalesPlansessionNo =MTProfitCenter.ProfitCenterNo and   SalesPlanYear='" & (startyear - 1) & "' and SalesPlanMonth>='1' and SalesPlanMonth<='" & Val(OverMonth) & "'" & StrAddsqls & ""
        strsqlsss = strsqlsss & " group by SalesPlansessionNo,SalesPlanYear)nexts on SvcSalesPlan. SalesPlanMonth=nexts.onSalesPlanMonth "
        strsqlsss = strsqlsss & " and SvcSalesPlan.SalesPlansessionNo=nexts.OnSalesPlansessionNo and SvcSalesPlan.SalesPlanYear =nexts.onSalesPlanYear+1"
        Dim steplstalldt As DataTable = G_objService.DB_ExecSelectSQLTable(strsqlsss, False)

        ' Gets the full-year plan per session for startyear across all months, without the
        ' MTProfitCenter join or StrAddsqls. Types 1 and 2 use it as annualplan.
        Dim stepl As String = "select  SalesPlansessionNo,sum(SalesPlanAmount)  SalesPlanAmount,sum(SalesPlanMarginAcount) SalesPlanMarginAcount,SalesPlanYear,sum(SalesPlanMonth) SalesPlanMonth from SvcSalesPlan  where SalesPlanYear='" & startyear & "'  group by SalesPlansessionNo,SalesPlanYear"
        Dim stepldt As DataTable = G_objService.DB_ExecSelectSQLTable(stepl, False)
        ' Columns added without a type are String columns. Values written through Format are
        ' stored as text such as "123.46", and later arithmetic reads them back through Val or
        ' implicit conversion.
        Dim dtReport As New DataTable

        If ltype = 1 Then
            dtReport.Columns.Add("Session")
            dtReport.Columns.Add("salesmoney")
            dtReport.Columns.Add("onsalesmoney")
            dtReport.Columns.Add("regulation")
            dtReport.Columns.Add("totalSalesMoney")
            dtReport.Columns.Add("ontotalSalesMoney")
            dtReport.Columns.Add("totalregulation")
            '年度计划
            dtReport.Columns.Add("annualplan")
            dtReport.Columns.Add("percentage")
            ' The first pass creates one candidate row per cost centre in dtin. For session "044"
            ' the 5102 sum is left out; other centres use 5101 + 5102 - 5402. The chosen-month
            ' figure goes to salesmoney and the year-to-date figure to totalSalesMoney, and the
            ' prior-year and plan columns start at zero for the second pass.
            For i As Integer = 0 To dtin.Rows.Count - 1
                '判断是循环行 
                Dim dr As DataRow = dtReport.NewRow
                dr("Session") = dtin.Rows(i)("v1").ToString
                '取各个SESSION下的金额
                If dr("Session") = "044" Then
                    dr("salesmoney") = Val(dtin.Rows(i)("zhushounew").ToString) - Val(dtin.Rows(i)("costnew").ToString)

                    dr("totalSalesMoney") = Val(dtin.Rows(i)("zhushou").ToString) - Val(dtin.Rows(i)("cost").ToString)

                Else
                    dr("salesmoney") = Val(dtin.Rows(i)("zhushounew").ToString) + Val(dtin.Rows(i)("incomenew").ToString) - Val(dtin.Rows(i)("costnew").ToString)
                    dr("totalSalesMoney") = Val(dtin.Rows(i)("zhushou").ToString) + Val(dtin.Rows(i)("income").ToString) - Val(dtin.Rows(i)("cost").ToString)

                End If
                dr("onsalesmoney") = 0
                dr("regulation") = 0

                '累计

                dr("ontotalSalesMoney") = 0
                dr("totalregulation") = 0

                '年度计划
                dr("annualplan") = 0
                '完成占年度计划%
                dr("percentage") = 0
                ' A row is kept only when its chosen-month voucher amount is positive, and this
                ' test runs before SvcAccount amounts are added. Centres with a net loss or no
                ' voucher sales are therefore left out.
                If Val(dr("salesmoney")) > 0 Then
                    dtReport.Rows.Add(dr)
                End If
            Next
            ' The second pass fills each kept row by matching its session code against the other
            ' result tables. Only the first match is used.
            For i = 0 To dtReport.Rows.Count - 1
                '加上金额筛选条件 
                Dim salesMoney = From r1 In accdt Where r1("VouCostCenterNo").ToString = dtReport.Rows(i)("Session").ToString Select r1
                ' m1 and m2 are added before scaling to ten thousands. For example 1,234,567 +
                ' 15,433 = 1,250,000 gives "125.00". The else branch scales too, so every row ends
                ' in the same unit.
                If salesMoney.ToList.Count > 0 Then
                    '开票金额
                    dtReport.Rows(i)("salesmoney") = Format((Val(dtReport.Rows(i)("salesmoney")) + Val(salesMoney.First()("m1").ToString)) / 10000, "0.00")
                    dtReport.Rows(i)("totalSalesMoney") = Format((Val(dtReport.Rows(i)("totalSalesMoney")) + Val(salesMoney.First()("m2").ToString)) / 10000, "0.00")
                Else
                    dtReport.Rows(i)("salesmoney") = Format(Val(dtReport.Rows(i)("salesmoney")) / 10000, "0.00")
                    dtReport.Rows(i)("totalSalesMoney") = Format(Val(dtReport.Rows(i)("totalSalesMoney")) / 10000, "0.00")

                End If
                ' Prior-year voucher amounts use the same "044" rule. Rows without a prior-year
                ' match keep 0.
                Dim salesMoney2 = From r1 In dtinn Where r1("v1").ToString = dtReport.Rows(i)("Session").ToString Select r1
                '去年同期开票金额
                If salesMoney2.ToList.Count > 0 Then
                    If dtReport.Rows(i)("Session").ToString = "044" Then
                        dtReport.Rows(i)("onsalesmoney") = Val(salesMoney2.First()("zhushounew").ToString) - Val(salesMoney2.First()("costnew").ToString)
                        dtReport.Rows(i)("ontotalSalesMoney") = Val(salesMoney2.First()("zhushou").ToString) - Val(salesMoney2.First()("cost").ToString)
                    Else
                        dtReport.Rows(i)("onsalesmoney") = Val(salesMoney2.First()("zhushounew").ToString) + Val(salesMoney2.First()("incomenew").ToString) - Val(salesMoney2.First()("costnew").ToString)
                        dtReport.Rows(i)("ontotalSalesMoney") = Val(salesMoney2.First()("zhushou").ToString) + Val(salesMoney2.First()("income").ToString) - Val(salesMoney2.First()("cost").ToString)
                    End If
                End If
                ' Adds the prior-year SvcAccount m1 and m2 and scales by 10000. Both branches
                ' scale so these columns are comparable with the current-year ones.
                Dim salesMoney3 = From r1 In accndt Where r1("VouCostCenterNo").ToString = dtReport.Rows(i)("Session").ToString Select r1
                '上年同期
                If salesMoney3.ToList.Count > 0 Then
                    '开票金额
                    dtReport.Rows(i)("onsalesmoney") = Format((Val(dtReport.Rows(i)("onsalesmoney")) + Val(salesMoney3.First()("m1").ToString)) / 10000, "0.00")
                    '累计的
                    dtReport.Rows(i)("ontotalSalesMoney") = Format((dtReport.Rows(i)("ontotalSalesMoney") + Val(salesMoney3.First()("m2").ToString)) / 10000, "0.00")
                Else
                    dtReport.Rows(i)("onsalesmoney") = Format(Val(dtReport.Rows(i)("onsalesmoney")) / 10000, "0.00")
                    dtReport.Rows(i)("ontotalSalesMoney") = Format((dtReport.Rows(i)("ontotalSalesMoney")) / 10000, "0.00")
                End If

                ' annualplan is the full-year plan amount, and percentage is year-to-date sales
                ' divided by it times 100, with a divisor of 1 when the plan is not positive. For
                ' example 50.00 against 200.00 gives 25.00. Without a plan row both stay 0.
                Dim salesMoney4 = From r1 In stepldt Where r1("SalesPlansessionNo").ToString = dtReport.Rows(i)("Session").ToString Select r1
                '年度计划
                If salesMoney4.ToList.Count > 0 Then
                    dtReport.Rows(i)("annualplan") = Format(Val(salesMoney4.First()("SalesPlanAmount").ToString), "0.00")

                    '完成占年度计划%
                    dtReport.Rows(i)("percentage") = Format((dtReport.Rows(i)("totalSalesMoney") / IIf(dtReport.Rows(i)("annualplan") > 0, dtReport.Rows(i)("annualplan"), 1)) * 100, "0.00")


                End If
                ' The code is swapped for its display name only after every lookup by code for
                ' this row is done, because those lookups match on the raw code.
                dtReport.Rows(i)("Session") = GetSessionName(dtReport.Rows(i)("Session").ToString)
                ' The change percentages are (current - prior) / prior * 100, with a divisor of 1
                ' when prior is not positive. For example 150.00 against 120.00 gives 25.00. With
                ' no prior-year data the result is the current figure times 100.
                dtReport.Rows(i)("totalregulation") = Format(((Val(dtReport.Rows(i)("totalSalesMoney")) - Val(dtReport.Rows(i)("ontotalSalesMoney"))) / IIf(dtReport.Rows(i)("ontotalSalesMoney") > 0, dtReport.Rows(i)("ontotalSalesMoney"), 1)) * 100, "0.00")
                dtReport.Rows(i)("regulation") = Format(((Val(dtReport.Rows(i)("salesmoney")) - Val(dtReport.Rows(i)("onsalesmoney"))) / IIf(dtReport.Rows(i)("onsalesmoney") > 0, dtReport.Rows(i)("onsalesmoney"), 1)) * 100, "0.00")

            Next
            ' The LINQ query orders rows by display name, and AsDataView followed by ToTable
            ' materialises a new table in that order for the ByRef dt.
            Dim sortedView As DataView
            sortedView = dtReport.DefaultView
            Dim salestype = From r1 In dtReport Order By r1.Field(Of String)("Session") Select r1
            sortedView = salestype.AsDataView()
            dt = sortedView.ToTable
            Return True
        ElseIf ltype = 2 Then

            ' The type 2 columns compare plans: the chosen-month plan against the previous year,
            ' the year-to-date plan, actual sales against plan, and the annual plan.
            dtReport.Columns.Add("Session")
            dtReport.Columns.Add("salesmoney")
            dtReport.Columns.Add("plansalesmoney")
            dtReport.Columns.Add("salesachieve")
            dtReport.Columns.Add("onsalesmoney")
            dtReport.Columns.Add("regulation")
            dtReport.Columns.Add("totalplanMoney")
            dtReport.Columns.Add("ontotalplanMoney")
            dtReport.Columns.Add("totalregulation")
            '年度计划
            dtReport.Columns.Add("annualplan")
            dtReport.Columns.Add("percentage")


            ' Rows come from plan data rather than dtin. plansalesmoney is this year's plan for
            ' the chosen months and onsalesmoney is last year's plan for the same months. Plan
            ' amounts are formatted as stored, without the 10000 scaling.
            For j As Integer = 0 To steplstdt.Rows.Count - 1
                Dim dr As DataRow = dtReport.NewRow
                dr("Session") = steplstdt.Rows(j)("SalesPlansessionNo").ToString
                dr("salesmoney") = 0
                dr("plansalesmoney") = Format(Val(steplstdt.Rows(j)("SalesPlanAmount").ToString), "0.00")
                dr("salesachieve") = 0
                dr("onsalesmoney") = Format(Val(steplstdt.Rows(j)("onSalesPlanAmount").ToString), "0.00")
                ' Here regulation is a ratio rather than a change. A plan of 120 against a prior
                ' plan of 100 gives 120.00, and a missing prior plan gives the plan times 100.
                dr("regulation") = Format((Val(dr("plansalesmoney")) / IIf(Val(dr("onsalesmoney")) > 0, Val(dr("onsalesmoney")), 1)) * 100, "0.00")
                dr("totalplanMoney") = 0
                dr("ontotalplanMoney") = 0
                dr("totalregulation") = 0

                '年度计划
                dr("annualplan") = 0
                '完成占年度计划%
                dr("percentage") = 0
                ' Only sessions with a positive plan for the chosen months become report rows.
                If dr("plansalesmoney") > 0 Then
                    dtReport.Rows.Add(dr)
                End If
            Next

            For i = 0 To dtReport.Rows.Count - 1
                '年度计划
                Dim steplstalldts = From r1 In steplstalldt Where r1("SalesPlansessionNo").ToString = dtReport.Rows(i)("Session").ToString Select r1

                ' Year-to-date plans for this year and the previous year come from steplstalldt,
                ' and totalregulation uses the same ratio form as regulation.
                If steplstalldts.ToList.Count > 0 Then
                    dtReport.Rows(i)("totalplanMoney") = Format(Val(steplstalldts.First()("SalesPlanAmount").ToString), "0.00")
                    '累计
                    dtReport.Rows(i)("ontotalplanMoney") = Format(Val(steplstalldts.First()("onSalesPlanAmount").ToString), "0.00")
                    dtReport.Rows(i)("totalregulation") = Format((dtReport.Rows(i)("totalplanMoney") / IIf(dtReport.Rows(i)("ontotalplanMoney") > 0, dtReport.Rows(i)("ontotalplanMoney"), 1)) * 100, "0.00")

                End If

                ' The actual chosen-month sales come from dtin, using the same "044" rule as type
                ' 1, and are scaled to ten thousands. Sessions without voucher rows keep 0.
                Dim salesMoneys = From r1 In dtin Where r1("v1").ToString = dtReport.Rows(i)("Session").ToString Select r1

                If salesMoneys.ToList.Count > 0 Then
                    If dtReport.Rows(i)("Session").ToString = "044" Then
                        dtReport.Rows(i)("salesmoney") = Format(((Val(salesMoneys.First()("zhushounew").ToString) - Val(salesMoneys.First()("costnew").ToString)) / 10000), "0.00")
                    Else
                        dtReport.Rows(i)("salesmoney") = Format((Val(salesMoneys.First()("zhushounew").ToString) + Val(salesMoneys.First()("incomenew").ToString) - Val(salesMoneys.First()("costnew").ToString)) / 10000, "0.00")
                    End If
                End If

                ' Only the chosen-month SvcAccount amount m1 is added here, since type 2 has no
                ' year-to-date actual column.
                Dim basys = From r1 In accdt Where r1("VouCostCenterNo").ToString = dtReport.Rows(i)("Session").ToString Select r1
                If basys.ToList.Count > 0 Then
                    dtReport.Rows(i)("salesmoney") = Format((Val(dtReport.Rows(i)("salesmoney")) + (Val(basys.First()("m1").ToString())) / 10000), "0.00")

                End If
                ' salesachieve is (actual - plan) / plan * 100. For example actual 110 against a
                ' plan of 100 gives 10.00, so 0 means the plan was met exactly and a negative
                ' value means a shortfall.
                dtReport.Rows(i)("salesachieve") = Format(((Val(dtReport.Rows(i)("salesmoney")) - Val(dtReport.Rows(i)("plansalesmoney"))) / IIf(dtReport.Rows(i)("plansalesmoney") > 0, dtReport.Rows(i)("plansalesmoney"), 1)) * 100, "0.00")


                ' annualplan again comes from stepldt. percentage is (totalplanMoney - annualplan)
                ' / annualplan * 100; for example 50.00 against 200.00 gives -75.00.
                Dim salesMoney4 = From r1 In stepldt Where r1("SalesPlansessionNo").ToString = dtReport.Rows(i)("Session").ToString Select r1
                '年度计划
                If salesMoney4.ToList.Count > 0 Then
                    dtReport.Rows(i)("annualplan") = Format(Val(salesMoney4.First()("SalesPlanAmount").ToString), "0.00")

                    '完成占年度计划%
                    dtReport.Rows(i)("percentage") = Format(((Val(dtReport.Rows(i)("totalplanMoney")) - Val(dtReport.Rows(i)("annualplan"))) / IIf(dtReport.Rows(i)("annualplan") > 0, dtReport.Rows(i)("annualplan"), 1)) * 100, "0.00")


                End If

                ' The display name replaces the code only after all lookups for this row.
                dtReport.Rows(i)("Session") = GetSessionName(dtReport.Rows(i)("Session").ToString)
            Next
            ' This sort is the same as in type 1: rows are ordered by display name and copied into
            ' dt.
            Dim sortedView As DataView
            sortedView = dtReport.DefaultView
            Dim salestype = From r1 In dtReport Order By r1.Field(Of String)("Session") Select r1
            sortedView = salestype.AsDataView()
            dt = sortedView.ToTable
            Return True
        ElseIf ltype = 3 Then
            ' The type 3 columns hold margin for the chosen months and the year to date, each with
            ' its prior-year value and percentage change.
            dtReport.Columns.Add("Session")
            dtReport.Columns.Add("marginmoney")
            dtReport.Columns.Add("onmarginmoney")
            dtReport.Columns.Add("regulation")
            dtReport.Columns.Add("totalmarginMoney")
            dtReport.Columns.Add("ontotalmarginMoney")
            dtReport.Columns.Add("totalregulation")

            '毛利计算：收入-成本-自费-折扣优惠
            '获取可以循环的行数
            For i As Integer = 0 To dtin.Rows.Count - 1
                '判断是循环行 
                Dim dr As DataRow = dtReport.NewRow
                ' Margin is 5101 + 5102 - 5402 - 5401, and session "044" again omits 5102.
                dr("Session") = dtin.Rows(i)("v1").ToString
                '取各个SESSION下的金额
                If dr("Session") = "044" Then
                    dr("marginmoney") = Val(dtin.Rows(i)("zhushounew").ToString) - Val(dtin.Rows(i)("costnew").ToString) - Val(dtin.Rows(i)("zhuninew").ToString)

                    dr("totalmarginMoney") = Val(dtin.Rows(i)("zhushou").ToString) - Val(dtin.Rows(i)("cost").ToString) - Val(dtin.Rows(i)("zhuni").ToString)

                Else
                    dr("marginmoney") = Val(dtin.Rows(i)("zhushounew").ToString) + Val(dtin.Rows(i)("incomenew").ToString) - Val(dtin.Rows(i)("costnew").ToString) - Val(dtin.Rows(i)("zhuninew").ToString)
                    dr("totalmarginMoney") = Val(dtin.Rows(i)("zhushou").ToString) + Val(dtin.Rows(i)("income").ToString) - Val(dtin.Rows(i)("cost").ToString) - Val(dtin.Rows(i)("zhuni").ToString)

                End If
                dr("onmarginmoney") = 0
                dr("regulation") = 0

                '累计
                dr("ontotalmarginMoney") = 0
                dr("totalregulation") = 0


                ' Unlike type 1, every dtin row is added whatever its sign, so negative margins
                ' appear in the report.
                dtReport.Rows.Add(dr)

            Next

            ' Adds the SvcAccount m1 and m2 and scales to ten thousands in both branches, as in
            ' type 1.
            For i = 0 To dtReport.Rows.Count - 1
                '加上金额筛选条件 
                Dim salesMoney = From r1 In accdt Where r1("VouCostCenterNo").ToString = dtReport.Rows(i)("Session").ToString Select r1
                If salesMoney.ToList.Count > 0 Then
                    dtReport.Rows(i)("marginmoney") = Format((Val(dtReport.Rows(i)("marginmoney")) + Val(salesMoney.First()("m1").ToString)) / 10000, "0.00")
                    dtReport.Rows(i)("totalmarginMoney") = Format((Val(dtReport.Rows(i)("totalmarginMoney")) + Val(salesMoney.First()("m2").ToString)) / 10000, "0.00")
                Else
                    dtReport.Rows(i)("marginmoney") = Format((Val(dtReport.Rows(i)("marginmoney"))) / 10000, "0.00")
                    dtReport.Rows(i)("totalmarginMoney") = Format((Val(dtReport.Rows(i)("totalmarginMoney"))) / 10000, "0.00")
                End If


                ' The prior-year margin uses the same formula and "044" rule as the current year.
                ' Rows without a match keep 0.
                Dim salesMoney2 = From r1 In dtinn Where r1("v1").ToString = dtReport.Rows(i)("Session").ToString Select r1
                '去年同期开票金额
                If salesMoney2.ToList.Count > 0 Then
                    '计算毛利金额
                    If dtReport.Rows(i)("Session").ToString <> "044" Then
                        dtReport.Rows(i)("onmarginmoney") = Val(salesMoney2.First()("zhushounew").ToString) + Val(salesMoney2.First()("incomenew").ToString) - Val(salesMoney2.First()("costnew").ToString) - Val(salesMoney2.First()("zhuninew").ToString)
                        '  累计 
                        dtReport.Rows(i)("ontotalmarginMoney") = Val(salesMoney2.First()("zhushou").ToString) + Val(salesMoney2.First()("income").ToString) - Val(salesMoney2.First()("cost").ToString) - Val(salesMoney2.First()("zhuni").ToString)


                    Else
                        dtReport.Rows(i)("onmarginmoney") = Val(salesMoney2.First()("zhushounew").ToString) - Val(salesMoney2.First()("costnew").ToString) - Val(salesMoney2.First()("zhuninew").ToString)
                        '  累计 
                        dtReport.Rows(i)("ontotalmarginMoney") = Val(salesMoney2.First()("zhushou").ToString) - Val(salesMoney2.First()("cost").ToString) - Val(salesMoney2.First()("zhuni").ToString)
                    End If

                End If

                ' Adds the prior-year SvcAccount amounts and scales them by 10000.
                Dim salesMoney3 = From r1 In accndt Where r1("VouCostCenterNo").ToString = dtReport.Rows(i)("Session").ToString Select r1
                '上年同期
                If salesMoney3.ToList.Count > 0 Then
                    '开票金额
                    dtReport.Rows(i)("onmarginmoney") = Format((Val(dtReport.Rows(i)("onmarginmoney")) + Val(salesMoney3.First()("m1").ToString)) / 10000, "0.00")
                    '累计的 
                    dtReport.Rows(i)("ontotalmarginMoney") = Format((dtReport.Rows(i)("ontotalmarginMoney") + Val(salesMoney3.First()("m2").ToString)) / 10000, "0.00")
                Else
                    dtReport.Rows(i)("onmarginmoney") = Format((Val(dtReport.Rows(i)("onmarginmoney"))) / 10000, "0.00")
                    dtReport.Rows(i)("ontotalmarginMoney") = Format((dtReport.Rows(i)("ontotalmarginMoney")) / 10000, "0.00")
                End If


                ' The change percentage uses a divisor of 1 whenever the prior value is not
                ' positive. For example -5.00 against -10.00 gives 500.00, because the divisor
                ' becomes 1.
                dtReport.Rows(i)("regulation") = Format(((Val(dtReport.Rows(i)("marginmoney")) - Val(dtReport.Rows(i)("onmarginmoney"))) / IIf(dtReport.Rows(i)("onmarginmoney") > 0, dtReport.Rows(i)("onmarginmoney"), 1)) * 100, "0.00")
                dtReport.Rows(i)("totalregulation") = Format(((Val(dtReport.Rows(i)("totalmarginMoney")) - Val(dtReport.Rows(i)("ontotalmarginMoney"))) / IIf(dtReport.Rows(i)("ontotalmarginMoney") > 0, dtReport.Rows(i)("ontotalmarginMoney"), 1)) * 100, "0.00")

                ' The code is replaced with its display name last, after all code-based matching
                ' for this row.
                dtReport.Rows(i)("Session") = GetSessionName(dtReport.Rows(i)("Session").ToString)
            Next


            ' Rows are sorted by display name and copied into dt.
            Dim sortedView As DataView
            sortedView = dtReport.DefaultView
            Dim salestype = From r1 In dtReport Order By r1.Field(Of String)("Session") Select r1
            sortedView = salestype.AsDataView()
            dt = sortedView.ToTable
            Return True
        Else
            ' An unknown ltype returns False only after every query has run. It leaves Eorr and dt
            ' unchanged.
            Return False
        End If

    End Function

End Class
