Imports System.Data.SqlClient

Imports AWSysBase.BaseTools
Imports AWSysBase.BaseLogTools

Imports AWSysBase.ServiceTools
Imports AWSysBase.ServiceCache
Imports AWSysScript.AWScriptTools
Imports Newtonsoft.Json
Imports AWSysBase

Partial Public Class FunJournaling
    Inherits AWFMSMainBase.SvcHBill


    ''' <summary>
    ''' 计划报表
    ''' </summary>
    ''' <param name="ltype"></param>
    ''' <param name="Begintime"></param>
    ''' <param name="Overtime"></param>
    ''' <param name="StrAddsql"></param>
    ''' <param name="dt"></param>
    ''' <param name="Eorr"></param>
    ''' <param name="StrAddsqls"></param>
    ''' <returns></returns>
    Public Function PlanReport(ByVal ltype As Integer, ByVal Begintime As String, ByVal Overtime As String, ByVal StrAddsql As String,
                                                     ByRef dt As DataTable,
                                           Optional ByRef Eorr As String = "",
                                 Optional StrAddsqls As String = "") As Boolean
        ' Year and month are cut from fixed positions. The first four characters give the year and
        ' the last two give the month, so the inputs need a shape like "2023-03" or "202303".
        ' Example: Begintime "2023-03" and Overtime "2023-06" give currentYear "2023", Monthb "03"
        ' and Montho "06". Both ends must fall in the same calendar year, because every later date
        ' window is built from currentYear alone.
        Dim currentYear As String = Left(Begintime, 4)
        Dim Overyear As String = Left(Overtime, 4)
        If Val(currentYear) <> Val(Overyear) Then
            Eorr = "请检查检索条件，范围开始年份需要和范围结束年份相等"
            Return False
        End If
        ' Right(…, 2) keeps the text with its leading zero ("03"). The SQL date literals below
        ' rely on that, while the numeric comparisons go through Val.
        Dim Monthb As String = Right(Begintime, 2)

        Dim Montho As String = Right(Overtime, 2)
        ' This rejects a range whose start month is numerically greater than its end month.
        If Val(Monthb) > Val(Montho) Then
            Eorr = "请检查检索条件，开始月份不能小于结束月份"
            Return False
        End If
        ' This is the inclusive month count, and it is passed to getNewdt. Example: months 03 to
        ' 06 give 6 - 3 + 1 = 4.
        Dim indexs As Integer = CInt(Val(Montho) - Val(Monthb) + 1)
        Dim onmonth As String = ""
        Dim Twoyear As String = ""

        ' These branches build the exclusive upper bound of every date window, which is the first
        ' day of the month after the end month. "06" becomes "07" (zero-padded), "09" becomes
        ' "10", "11" becomes "12", and "12" becomes "01" with Twoyear moved to the next year. The
        ' result is that the query can use "voucherdate < bound" and still include the last day of
        ' the end month.
        Twoyear = Overyear

        If Val(Montho) < 9 Then
            onmonth = "0" & Val(Montho) + 1 & ""
        ElseIf Val(Montho) = 9 Then
            onmonth = "10"
        ElseIf Val(Montho) < 12 Then
            onmonth = "" & Val(Montho) + 1 & ""
        Else
            onmonth = "01"
            Twoyear = "" & Val(Overyear) + 1 & ""
        End If

        ' There are two current-year windows on voucherdate. Addsql covers the selected months,
        ' from the first day of Monthb to the bound. Addsqlyear runs from 1 January of the same
        ' year to the same bound, which makes it a year-to-date range. StrAddsql is appended
        ' verbatim to both, so the caller's extra conditions apply to each of them.
        Dim Addsql As String = " and finvoucher.voucherdate>='" & currentYear & "-" & Monthb & "-01 00:00:00.000'" & " and finvoucher.voucherdate<'" & Twoyear & "-" & onmonth & "-01 00:00:00.000'" & StrAddsql
        Dim Addsqlyear As String = " and finvoucher.voucherdate>='" & currentYear & "-01-01 00:00:00.000'" & " and finvoucher.voucherdate<'" & Twoyear & "-" & onmonth & "-01 00:00:00.000'" & StrAddsql

        ' Derived table "a" groups voucher fees per cost center, year and month inside the
        ' selected months. Derived table "b" groups the same four sums per cost center over
        ' year-to-date. Fee types containing 5101 or 5102 are summed as credit minus debit, and
        ' those containing 5401 or 5402 as debit minus credit. The RIGHT JOIN keeps every cost
        ' center that has year-to-date activity. When such a center has no row in the selected
        ' months, the "a" columns (v1, d1, d2, the "new" sums) come back NULL.
        Dim strsql As String = "select  * from (select  VouCostCenterNo v1,year(finvoucher.voucherdate) d1,month(finvoucher.voucherdate) d2,sum(case when FinFeeTypeNo like '%5101%' then VouCreditFee-VouDebitFee else 0 end) zhushounew,sum(case when FinFeeTypeNo like '%5102%' then VouCreditFee-VouDebitFee else 0 end) incomenew,"
        strsql = strsql & "  sum(case when FinFeeTypeNo like '%5401%' then VouDebitFee-VouCreditFee else 0 end) zhuninew,sum(case when FinFeeTypeNo like '%5402%' then VouDebitFee-VouCreditFee else 0 end ) costnew from FinVoucherFee ,FinVoucher,MTProfitCenter where VouCostCenterNo=MTProfitCenter.ProfitCenterNo and    FinVoucherFee.VoucherID =FinVoucher.VoucherID  "
        strsql = strsql & "  " & Addsql & "  group by VouCostCenterNo,year(finvoucher.voucherdate),month(finvoucher.voucherdate) )a right join (select  VouCostCenterNo v2,sum(case when FinFeeTypeNo like '%5101%' then VouCreditFee-VouDebitFee else 0 end) zhushou,sum(case when FinFeeTypeNo like '%5102%' then VouCreditFee-VouDebitFee else 0 end) income,"
        strsql = strsql & " sum(case when FinFeeTypeNo like '%5401%' then VouDebitFee-VouCreditFee else 0 end)zhuni,sum(case when FinFeeTypeNo like '%5402%' then VouDebitFee-VouCreditFee else 0 end ) cost from FinVoucherFee ,FinVoucher ,MTProfitCenter where VouCostCenterNo=MTProfitCenter.ProfitCenterNo and   FinVoucherFee.VoucherID =FinVoucher.VoucherID  "
        strsql = strsql & "    " & Addsqlyear & "   group by VouCostCenterNo)b on a.v1=b.v2    order by a.d1,a.d2"

        ' Without any year-to-date voucher rows there is nothing to report, so the method stops
        ' here with an error message before running the remaining queries.
        Dim dtinformation As DataTable = G_objService.DB_ExecSelectSQLTable(strsql, False)


        If dtinformation.Rows.Count = 0 Then
            Eorr = "无数据源，请重新输入数据检索条件"
            Return False
        End If


        ' These are the same two windows as above, but they filter on svcaccount.lockfeedate
        ' instead of the voucher date.
        Dim Addsqlfee As String = " and svcaccount.lockfeedate>='" & currentYear & "-" & Monthb & "-01 00:00:00.000'" & " and svcaccount.lockfeedate<'" & Twoyear & "-" & onmonth & "-01 00:00:00.000'"
        Dim Addsqlyearfee As String = " and svcaccount.lockfeedate>='" & currentYear & "-01-01 00:00:00.000'" & " and svcaccount.lockfeedate<'" & Twoyear & "-" & onmonth & "-01 00:00:00.000'"

        ' This selects account amounts with CreditDebitType = 0 and FeeObjectNo '4429'. It gives a
        ' per-cost-center monthly sum m1, left-joined to a year-to-date sum m2. The cost center is
        ' aliased VouCostCenterNo so that the lookup below can match it directly against dt1's
        ' Session. Only m1 is read later.
        Dim acc As String = "select * from (select  Costcenter VouCostCenterNo,year(svcaccount.lockfeedate) d1,month(svcaccount.lockfeedate) d2,SUM(TotalFeeAmount) m1 from SvcAccount,FinVoucher"
        acc = acc & " ,MTProfitCenter where Costcenter=MTProfitCenter.ProfitCenterNo and  SvcAccount.AccVoucherID =FinVoucher.VoucherID and  CreditDebitType=0 and FeeObjectNo='4429' " & Addsqlfee
        acc = acc & " group by Costcenter,year(svcaccount.lockfeedate),month(svcaccount.lockfeedate) )a left join (select  Costcenter Costcenter1,SUM(TotalFeeAmount) m2 from SvcAccount,FinVoucher "
        acc = acc & "  ,MTProfitCenter where Costcenter=MTProfitCenter.ProfitCenterNo and  SvcAccount.AccVoucherID =FinVoucher.VoucherID and  CreditDebitType=0 and FeeObjectNo='4429' " & Addsqlyearfee & "group by Costcenter)b on a.VouCostCenterNo=b.Costcenter1 "
        Dim dtfee As DataTable = G_objService.DB_ExecSelectSQLTable(acc, False)
        ' These are the prior-year windows. Subtracting 1 from the numeric string converts it
        ' implicitly, so "2023" - 1 gives 2022. When the end month is 12, Twoyear is already the
        ' next year, so the prior-year bound becomes 1 January of currentYear.
        Dim twoaddsql As String = " and finvoucher.voucherdate>='" & currentYear - 1 & "-" & Monthb & "-01 00:00:00.000'" & " and finvoucher.voucherdate<'" & Twoyear - 1 & "-" & onmonth & "-01 00:00:00.000'"
        Dim twoaddsqlyear As String = " and finvoucher.voucherdate>='" & currentYear - 1 & "-01-01 00:00:00.000'" & " and finvoucher.voucherdate<'" & Twoyear - 1 & "-" & onmonth & "-01 00:00:00.000'"
        ' This query has the same shape as the current-year voucher query, but over the prior-year
        ' windows. Its rows are matched later by cost center, year - 1 and the same month.
        Dim strsqls As String = "select  * from (select  VouCostCenterNo v1,year(finvoucher.voucherdate) d1,month(finvoucher.voucherdate) d2,sum(case when FinFeeTypeNo like '%5101%' then VouCreditFee-VouDebitFee else 0 end) zhushounew,sum(case when FinFeeTypeNo like '%5102%' then VouCreditFee-VouDebitFee else 0 end) incomenew,"
        strsqls = strsqls & "  sum(case when FinFeeTypeNo like '%5401%' then VouDebitFee-VouCreditFee else 0 end) zhuninew,sum(case when FinFeeTypeNo like '%5402%' then VouDebitFee-VouCreditFee else 0 end ) costnew from FinVoucherFee ,FinVoucher   ,MTProfitCenter where VouCostCenterNo=MTProfitCenter.ProfitCenterNo and    FinVoucherFee.VoucherID =FinVoucher.VoucherID  "
        strsqls = strsqls & "  " & twoaddsql & "  group by VouCostCenterNo,year(finvoucher.voucherdate) ,month(finvoucher.voucherdate) )a right join (select  VouCostCenterNo v2,sum(case when FinFeeTypeNo like '%5101%' then VouCreditFee-VouDebitFee else 0 end) zhushou,sum(case when FinFeeTypeNo like '%5102%' then VouCreditFee-VouDebitFee else 0 end) income,"
        strsqls = strsqls & " sum(case when FinFeeTypeNo like '%5401%' then VouDebitFee-VouCreditFee else 0 end)zhuni,sum(case when FinFeeTypeNo like '%5402%' then VouDebitFee-VouCreditFee else 0 end ) cost from FinVoucherFee ,FinVoucher   ,MTProfitCenter where VouCostCenterNo=MTProfitCenter.ProfitCenterNo and   FinVoucherFee.VoucherID =FinVoucher.VoucherID "
        strsqls = strsqls & "    " & twoaddsqlyear & "   group by VouCostCenterNo)b on a.v1=b.v2   order by a.d1,a.d2"
        Dim dtinformations As DataTable = G_objService.DB_ExecSelectSQLTable(strsqls, False)

        ' These are the prior-year lockfeedate windows used for the prior-year account amounts.
        Dim twoaddsqlfee As String = " and svcaccount.lockfeedate>='" & currentYear - 1 & "-" & Monthb & "-01 00:00:00.000'" & " and svcaccount.lockfeedate<'" & Twoyear - 1 & "-" & onmonth & "-01 00:00:00.000'"
        Dim twoaddsqlyearfee As String = " and svcaccount.lockfeedate>='" & currentYear - 1 & "-01-01 00:00:00.000'" & " and svcaccount.lockfeedate<'" & Twoyear - 1 & "-" & onmonth & "-01 00:00:00.000'"
        ' This is the prior-year counterpart of acc. The lookup further down matches its rows on
        ' Costcenter1, which is the cost-center column of the year-to-date side "b".
        Dim accs As String = "select * from (select  Costcenter VouCostCenterNo,year(svcaccount.lockfeedate) d1,month(svcaccount.lockfeedate) d2,SUM(TotalFeeAmount) m1 from SvcAccount,FinVoucher"
        accs = accs & "  ,MTProfitCenter where Costcenter=MTProfitCenter.ProfitCenterNo and  SvcAccount.AccVoucherID =FinVoucher.VoucherID and  CreditDebitType=0 and FeeObjectNo='4429' " & twoaddsqlfee
        accs = accs & " group by Costcenter,year(svcaccount.lockfeedate),month(svcaccount.lockfeedate))a left join (select  Costcenter Costcenter1,SUM(TotalFeeAmount) m2 from SvcAccount,FinVoucher "
        accs = accs & "  ,MTProfitCenter where Costcenter=MTProfitCenter.ProfitCenterNo and  SvcAccount.AccVoucherID =FinVoucher.VoucherID and  CreditDebitType=0 and FeeObjectNo='4429' " & twoaddsqlyearfee & "group by Costcenter)b on a.VouCostCenterNo=b.Costcenter1"
        Dim dtfees As DataTable = G_objService.DB_ExecSelectSQLTable(accs, False)

        ' This builds the monthly plan figures for the selected months of currentYear. Each
        ' session/month row is left-joined to the same session and month one year earlier, through
        ' the condition SalesPlanYear = onSalesPlanYear + 1. The months are compared against Val
        ' of the inputs, which drops the leading zero. StrAddsqls is applied to both years.
        Dim strsq As String = ""
        strsq = "select * from (select SalesPlansessionNo,sum(SalesPlanAmount)  SalesPlanAmount,sum(SalesPlanMarginAcount) SalesPlanMarginAcount,SalesPlanYear,SalesPlanMonth SalesPlanMonth from SvcSalesPlan   ,MTProfitCenter where SvcSalesPlan.SalesPlansessionNo =MTProfitCenter.ProfitCenterNo and  SalesPlanYear='" & currentYear & "' and SalesPlanMonth>='" & Val(Monthb) & "' and SalesPlanMonth<='" & Val(Montho) & "'" & StrAddsqls
        strsq = strsq & " group by SalesPlansessionNo,SalesPlanYear,SvcSalesPlan.SalesPlanMonth)SvcSalesPlan left join (select SalesPlansessionNo onSalesPlansessionNo,sum(SalesPlanAmount)  onSalesPlanAmount,sum(SalesPlanMarginAcount) onSalesPlanMarginAcount,"
        strsq = strsq & " SalesPlanYear onSalesPlanYear,SalesPlanMonth onSalesPlanMonth from SvcSalesPlan   ,MTProfitCenter where SvcSalesPlan.SalesPlansessionNo =MTProfitCenter.ProfitCenterNo and   SalesPlanYear='" & currentYear - 1 & "' and SalesPlanMonth>='" & Val(Monthb) & "' and SalesPlanMonth<='" & Val(Montho) & "'" & StrAddsqls
        strsq = strsq & " group by SalesPlansessionNo,SalesPlanYear,SvcSalesPlan.SalesPlanMonth)nexts on SvcSalesPlan. SalesPlanMonth=nexts.onSalesPlanMonth "
        strsq = strsq & " and SvcSalesPlan.SalesPlansessionNo=nexts.OnSalesPlansessionNo and SvcSalesPlan.SalesPlanYear =nexts.onSalesPlanYear+1"
        Dim dtsale As DataTable = G_objService.DB_ExecSelectSQLTable(strsq, False)


        ' This is the same plan join, but it runs from month 1 to the end month. It is still
        ' grouped by month, so a session can have one row per month. The lookup below matches only
        ' on session and year and takes the first row it finds.
        Dim stracc As String = "select * from (select SalesPlansessionNo,sum(SalesPlanAmount)  SalesPlanAmount,sum(SalesPlanMarginAcount) SalesPlanMarginAcount,SalesPlanYear,sum(SalesPlanMonth) SalesPlanMonth from SvcSalesPlan    ,MTProfitCenter where SvcSalesPlan.SalesPlansessionNo =MTProfitCenter.ProfitCenterNo and   SalesPlanYear='" & currentYear & "' and SalesPlanMonth>='1' and SalesPlanMonth<='" & Val(Montho) & "'" & StrAddsqls
        stracc = stracc & " group by SalesPlansessionNo,SalesPlanYear,SvcSalesPlan.SalesPlanMonth)SvcSalesPlan left join (select SalesPlansessionNo onSalesPlansessionNo,sum(SalesPlanAmount)  onSalesPlanAmount,sum(SalesPlanMarginAcount) onSalesPlanMarginAcount,"
        stracc = stracc & " SalesPlanYear onSalesPlanYear,sum(SalesPlanMonth) onSalesPlanMonth from SvcSalesPlan   ,MTProfitCenter where SvcSalesPlan.SalesPlansessionNo =MTProfitCenter.ProfitCenterNo and   SalesPlanYear='" & currentYear - 1 & "' and SalesPlanMonth>='1' and SalesPlanMonth<='" & Val(Montho) & "'" & StrAddsqls
        stracc = stracc & " group by SalesPlansessionNo,SalesPlanYear,SvcSalesPlan.SalesPlanMonth)nexts on SvcSalesPlan. SalesPlanMonth=nexts.onSalesPlanMonth "
        stracc = stracc & " and SvcSalesPlan.SalesPlansessionNo=nexts.OnSalesPlansessionNo and SvcSalesPlan.SalesPlanYear =nexts.onSalesPlanYear+1"
        Dim dtsaleacc As DataTable = G_objService.DB_ExecSelectSQLTable(stracc, False)

        ' This computes whole-year plan totals per session for currentYear with the StrAddsqls
        ' filter applied.
        Dim Strall As String = "select  SalesPlansessionNo,sum(SalesPlanAmount)  SalesPlanAmount,sum(SalesPlanMarginAcount) SalesPlanMarginAcount,SalesPlanYear,sum(SalesPlanMonth) SalesPlanMonth from SvcSalesPlan  ,mtprofitcenter  where MTProfitCenter.ProfitCenterNo=SalesPlansessionNo and SalesPlanYear='" & currentYear & "' " & StrAddsqls & " group by SalesPlansessionNo,SalesPlanYear"
        Dim dtsaleall As DataTable = G_objService.DB_ExecSelectSQLTable(Strall, False)
        Dim dt1 As New DataTable
        ' getNewdt receives dt, the year and the month count. The code below expects dt to have at
        ' least 19 rows, the columns amoney0, amoney1 and so on, and a totalmoney column.
        Call getNewdt(dt, currentYear, indexs)
        ' dt1 is a working table with one row per cost center and month. Its columns are added
        ' without a type, so they hold strings, and every later calculation reads them back
        ' through Val.
        dt1.Columns.Add("Session")
        dt1.Columns.Add("Year")
        dt1.Columns.Add("Month")
        dt1.Columns.Add("salesmoney")
        dt1.Columns.Add("plansalesmoney")
        dt1.Columns.Add("onsalesmoney")
        dt1.Columns.Add("marginmoney")
        dt1.Columns.Add("marginPlanmoney")
        dt1.Columns.Add("onmarginmoney")
        dt1.Columns.Add("totalSalesMoney")
        dt1.Columns.Add("totalPlanMoney")
        dt1.Columns.Add("ontotalSalesMoney")
        dt1.Columns.Add("annualsalesplan")
        dt1.Columns.Add("totalmarginmoney")
        dt1.Columns.Add("totalmarginPlanmoney")
        dt1.Columns.Add("ontotalmarginMoney")
        dt1.Columns.Add("annualMarginplan")

        ' This creates one dt1 row per voucher result row. Session comes from v2 (the year-to-date
        ' side), so it is never empty. Sales are the 5101 sum plus the 5102 sum minus the 5402
        ' sum, and margin is sales minus the 5401 sum. Session "044" leaves the 5102 amount out of
        ' its monthly figures but keeps it in its year-to-date totals. Example: zhushounew 100,
        ' incomenew 20, costnew 30 and zhuninew 40 give salesmoney 90 and marginmoney 50. For
        ' "044" the same inputs give 70 and 30.
        For i = 0 To dtinformation.Rows.Count - 1 ''数据汇总
            Dim row = dt1.NewRow
            row("Session") = Trim(dtinformation.Rows(i)("V2").ToString())
            If row("Session") = "044" Then
                row("salesmoney") = Val(dtinformation.Rows(i)("zhushounew").ToString()) - Val(dtinformation.Rows(i)("costnew").ToString())
                row("totalSalesMoney") = Val(dtinformation.Rows(i)("zhushou").ToString()) + Val(dtinformation.Rows(i)("income").ToString()) - Val(dtinformation.Rows(i)("cost").ToString())
                row("marginmoney") = Val(dtinformation.Rows(i)("zhushounew").ToString()) - Val(dtinformation.Rows(i)("costnew").ToString()) - Val(dtinformation.Rows(i)("zhuninew").ToString())
                row("totalmarginMoney") = Val(dtinformation.Rows(i)("zhushou").ToString()) + Val(dtinformation.Rows(i)("income").ToString()) - Val(dtinformation.Rows(i)("cost").ToString()) - Val(dtinformation.Rows(i)("zhuni").ToString())
            Else
                row("salesmoney") = Val(dtinformation.Rows(i)("zhushounew").ToString()) + Val(dtinformation.Rows(i)("incomenew").ToString()) - Val(dtinformation.Rows(i)("costnew").ToString())
                row("totalSalesMoney") = Val(dtinformation.Rows(i)("zhushou").ToString()) + Val(dtinformation.Rows(i)("income").ToString()) - Val(dtinformation.Rows(i)("cost").ToString())
                row("marginmoney") = Val(dtinformation.Rows(i)("zhushounew").ToString()) + Val(dtinformation.Rows(i)("incomenew").ToString()) - Val(dtinformation.Rows(i)("costnew").ToString()) - Val(dtinformation.Rows(i)("zhuninew").ToString())
                row("totalmarginMoney") = Val(dtinformation.Rows(i)("zhushou").ToString()) + Val(dtinformation.Rows(i)("income").ToString()) - Val(dtinformation.Rows(i)("cost").ToString()) - Val(dtinformation.Rows(i)("zhuni").ToString())
            End If
            ' For a cost center without activity in the selected months, d1 and d2 are NULL, and
            ' Val("") gives 0. Such a row has Year and Month 0, so it never passes the month
            ' filter used in the aggregation.
            row("Year") = Val(dtinformation.Rows(i)("d1").ToString())
            row("Month") = Val(dtinformation.Rows(i)("d2").ToString())
            ' The plan and prior-year fields start at 0, so the Val reads later still get a number
            ' when no plan or prior-year row matches.
            row("plansalesmoney") = 0
            row("onsalesmoney") = 0
            row("marginPlanmoney") = 0
            row("onmarginmoney") = 0

            row("totalPlanMoney") = 0
            row("ontotalSalesMoney") = 0
            row("annualsalesplan") = 0
            row("totalmarginPlanmoney") = 0
            row("ontotalmarginMoney") = 0
            row("annualMarginplan") = 0
            dt1.Rows.Add(row)
        Next

        ' This second pass enriches each dt1 row. A matching current-year account row adds its m1
        ' to the monthly sales and margin. All four money fields are then divided by 10000 and
        ' formatted to two decimals. Example: salesmoney 90000 plus m1 10000 gives "10.00". Both
        ' branches scale, so the units stay the same whether or not a match exists.
        For i = 0 To dt1.Rows.Count - 1 ''折旧赋值
            Dim qu = From r In dtfee Where r("VouCostCenterNo").ToString() = dt1.Rows(i)("Session").ToString() And r("d1").ToString() = dt1.Rows(i)("Year").ToString() And r("d2").ToString() = dt1.Rows(i)("Month").ToString() Select r
            If qu.ToList.Count > 0 Then
                dt1.Rows(i)("salesmoney") = Format(((Val(dt1.Rows(i)("salesmoney")) + Val(qu.First()("m1").ToString())) / 10000), "0.00")
                dt1.Rows(i)("totalSalesMoney") = Format((Val(dt1.Rows(i)("totalSalesMoney"))) / 10000, "0.00")
                dt1.Rows(i)("marginmoney") = Format(((Val(dt1.Rows(i)("marginmoney")) + Val(qu.First()("m1").ToString())) / 10000), "0.00")
                dt1.Rows(i)("totalmarginMoney") = Format((Val(dt1.Rows(i)("totalmarginMoney"))) / 10000, "0.00")
            Else
                dt1.Rows(i)("salesmoney") = Format(((Val(dt1.Rows(i)("salesmoney"))) / 10000), "0.00")
                dt1.Rows(i)("totalSalesMoney") = Format((Val(dt1.Rows(i)("totalSalesMoney"))) / 10000, "0.00")
                dt1.Rows(i)("marginmoney") = Format(((Val(dt1.Rows(i)("marginmoney"))) / 10000), "0.00")
                dt1.Rows(i)("totalmarginMoney") = Format((Val(dt1.Rows(i)("totalmarginMoney"))) / 10000, "0.00")

            End If
            ' This looks up the prior-year voucher row for the same cost center, Year - 1 and the
            ' same month. It applies the same "044" rule as the current year, so both years are
            ' built from the same fee types.
            Dim quo = From r In dtinformations Where r("v2").ToString() = dt1.Rows(i)("Session").ToString() And Val(r("d1").ToString()) = Val(dt1.Rows(i)("Year").ToString()) - 1 And r("d2").ToString() = dt1.Rows(i)("Month").ToString() Select r
            If quo.ToList.Count > 0 Then
                If dt1.Rows(i)("Session").ToString() = "044" Then
                    dt1.Rows(i)("onsalesmoney") = Val(quo.First()("zhushounew").ToString()) - Val(quo.First()("costnew").ToString())
                    dt1.Rows(i)("onmarginmoney") = Val(quo.First()("zhushounew").ToString()) - Val(quo.First()("costnew").ToString()) - Val(quo.First()("zhuninew").ToString())
                Else
                    dt1.Rows(i)("onsalesmoney") = Val(quo.First()("zhushounew").ToString()) + Val(quo.First()("incomenew").ToString()) - Val(quo.First()("costnew").ToString())
                    dt1.Rows(i)("onmarginmoney") = Val(quo.First()("zhushounew").ToString()) + Val(quo.First()("incomenew").ToString()) - Val(quo.First()("costnew").ToString()) - Val(quo.First()("zhuninew").ToString())
                End If
            End If
            ' A matching prior-year account row adds its m1 before the division by 10000. Without
            ' a match the prior values are still divided, so they share the unit of the
            ' current-year figures.
            Dim que = From r In dtfees Where r("Costcenter1").ToString() = dt1.Rows(i)("Session").ToString() And Val(r("d1").ToString()) = Val(dt1.Rows(i)("Year").ToString()) - 1 And r("d2").ToString() = dt1.Rows(i)("Month").ToString() Select r
            If que.ToList.Count > 0 Then
                dt1.Rows(i)("onsalesmoney") = Format(((Val(dt1.Rows(i)("onsalesmoney")) + Val(que.First()("m1").ToString())) / 10000), "0.00")
                dt1.Rows(i)("onmarginmoney") = Format(((Val(dt1.Rows(i)("onmarginmoney")) + Val(que.First()("m1").ToString())) / 10000), "0.00")
            Else
                dt1.Rows(i)("onsalesmoney") = Format(((Val(dt1.Rows(i)("onsalesmoney"))) / 10000), "0.00")
                dt1.Rows(i)("onmarginmoney") = Format(((Val(dt1.Rows(i)("onmarginmoney"))) / 10000), "0.00")
            End If

            ' This copies the year-to-date plan amounts. The code writes "totalplanMoney" while
            ' the column is named "totalPlanMoney", and the write still reaches that column
            ' because DataColumnCollection falls back to a case-insensitive name match. Plan
            ' amounts are formatted but not divided by 10000.
            Dim quall = From r In dtsaleacc Where r("SalesPlansessionNo").ToString() = dt1.Rows(i)("Session").ToString() And r("SalesPlanYear").ToString() = dt1.Rows(i)("Year").ToString() Select r
            If quall.ToList.Count > 0 Then
                dt1.Rows(i)("totalplanMoney") = Format((Val(quall.First()("SalesPlanAmount").ToString())), "0.00")
                dt1.Rows(i)("totalmarginPlanmoney") = Format((Val(quall.First()("SalesPlanMarginAcount").ToString())), "0.00")
            End If
            ' This takes the monthly plan for the exact session, year and month, and leaves 0 when
            ' no plan row exists.
            Dim quallyear = From r In dtsale Where r("SalesPlansessionNo").ToString() = dt1.Rows(i)("Session").ToString() And r("SalesPlanYear").ToString() = dt1.Rows(i)("Year").ToString() And r("SalesPlanMonth").ToString() = dt1.Rows(i)("Month").ToString() Select r
            If quallyear.ToList.Count > 0 Then
                dt1.Rows(i)("plansalesmoney") = Format((Val(quallyear.First()("SalesPlanAmount").ToString())), "0.00")
                dt1.Rows(i)("marginPlanmoney") = Format((Val(quallyear.First()("SalesPlanMarginAcount").ToString())), "0.00")
            End If

        Next
        ' For each month offset j, dt1 is filtered to currentYear and month Monthb + j. Adding a
        ' number to the string Monthb converts it numerically, so "03" + 1 gives 4. The summed
        ' figures go into column "amoney" & j of fixed rows of dt: 0 for sales, 1 for planned
        ' sales, 3 for prior-year sales, 7 for margin, 8 for planned margin and 10 for prior-year
        ' margin. ToTable copies the filtered rows, and the RowFilter stays set on dt1's default
        ' view.
        If dt1.Rows.Count > 0 Then
            For j = 0 To indexs
                dt1.DefaultView.RowFilter = "year ='" & currentYear & "' and Month=" & Val(Monthb + j) & " "
                Dim dtnews As DataTable = dt1.DefaultView.ToTable

                For k = 0 To dtnews.Rows.Count - 1
                    dt.Rows(0)("amoney" & j & "") = Val(dt.Rows(0)("amoney" & j & "")) + Val(dtnews.Rows(k)("salesmoney"))
                    dt.Rows(1)("amoney" & j & "") = Val(dt.Rows(1)("amoney" & j & "")) + Val(dtnews.Rows(k)("plansalesmoney"))
                    dt.Rows(3)("amoney" & j & "") = Val(dt.Rows(3)("amoney" & j & "")) + Val(dtnews.Rows(k)("onsalesmoney"))
                    dt.Rows(7)("amoney" & j & "") = Val(dt.Rows(7)("amoney" & j & "")) + Val(dtnews.Rows(k)("marginmoney"))
                    dt.Rows(8)("amoney" & j & "") = Val(dt.Rows(8)("amoney" & j & "")) + Val(dtnews.Rows(k)("marginPlanmoney"))
                    dt.Rows(10)("amoney" & j & "") = Val(dt.Rows(10)("amoney" & j & "")) + Val(dtnews.Rows(k)("onmarginmoney"))
                Next

            Next

            ' This derives the percentage rows for each month column. Row 2 is sales over plan and
            ' row 4 is sales over prior year minus 100. Rows 9 and 11 are the same two ratios for
            ' margin. Row 14 is margin over sales, row 15 is planned margin over planned sales,
            ' and row 17 is prior margin over prior sales. Row 16 is 14 - 15 and row 18 is 14 -
            ' 17. A zero divisor is replaced by 1, so the result then equals the numerator times
            ' 100. Example: sales 12.50 against plan 10.00 gives "125.00". The same sales against
            ' a prior year of 10.00 gives growth "25.00".
            For j = 0 To indexs - 1
                dt.Rows(2)("amoney" & j & "") = Format(Val(dt.Rows(0)("amoney" & j & "")) / IIf(Val(dt.Rows(1)("amoney" & j & "")) <> 0, dt.Rows(1)("amoney" & j & ""), 1) * 100, "0.00")
                dt.Rows(4)("amoney" & j & "") = Format(Val(dt.Rows(0)("amoney" & j & "")) / IIf(Val(dt.Rows(3)("amoney" & j & "")) <> 0, dt.Rows(3)("amoney" & j & ""), 1) * 100 - 100, "0.00")
                dt.Rows(9)("amoney" & j & "") = Format(Val(dt.Rows(7)("amoney" & j & "")) / IIf(Val(dt.Rows(8)("amoney" & j & "")) <> 0, dt.Rows(8)("amoney" & j & ""), 1) * 100, "0.00")
                dt.Rows(11)("amoney" & j & "") = Format(Val(dt.Rows(7)("amoney" & j & "")) / IIf(Val(dt.Rows(10)("amoney" & j & "")) <> 0, dt.Rows(10)("amoney" & j & ""), 1) * 100 - 100, "0.00")
                dt.Rows(14)("amoney" & j & "") = Format(Val(dt.Rows(7)("amoney" & j & "")) / IIf(Val(dt.Rows(0)("amoney" & j & "")) <> 0, dt.Rows(0)("amoney" & j & ""), 1) * 100, "0.00")
                dt.Rows(15)("amoney" & j & "") = Format(Val(dt.Rows(8)("amoney" & j & "")) / IIf(Val(dt.Rows(1)("amoney" & j & "")) <> 0, dt.Rows(1)("amoney" & j & ""), 1) * 100, "0.00")
                dt.Rows(16)("amoney" & j & "") = Format(Val(dt.Rows(14)("amoney" & j & "")) - Val(dt.Rows(15)("amoney" & j & "")), "0.00")
                dt.Rows(17)("amoney" & j & "") = Format(Val(dt.Rows(10)("amoney" & j & "")) / IIf(Val(dt.Rows(3)("amoney" & j & "")) <> 0, dt.Rows(3)("amoney" & j & ""), 1) * 100, "0.00")
                dt.Rows(18)("amoney" & j & "") = Format(Val(dt.Rows(14)("amoney" & j & "")) - Val(dt.Rows(17)("amoney" & j & "")), "0.00")
                ' The percent signs are appended only after every ratio for this month has been
                ' computed, so rows 16 and 18 subtract plain formatted numbers.
                dt.Rows(2)("amoney" & j & "") = "" & dt.Rows(2)("amoney" & j & "") & "%"
                dt.Rows(4)("amoney" & j & "") = "" & dt.Rows(4)("amoney" & j & "") & "%"
                dt.Rows(9)("amoney" & j & "") = "" & dt.Rows(9)("amoney" & j & "") & "%"
                dt.Rows(11)("amoney" & j & "") = "" & dt.Rows(11)("amoney" & j & "") & "%"
                dt.Rows(14)("amoney" & j & "") = "" & dt.Rows(14)("amoney" & j & "") & "%"
                dt.Rows(15)("amoney" & j & "") = "" & dt.Rows(15)("amoney" & j & "") & "%"
                dt.Rows(16)("amoney" & j & "") = "" & dt.Rows(16)("amoney" & j & "") & "%"
                dt.Rows(17)("amoney" & j & "") = "" & dt.Rows(17)("amoney" & j & "") & "%"
                dt.Rows(18)("amoney" & j & "") = "" & dt.Rows(18)("amoney" & j & "") & "%"


            Next
            ' NewPlanReport runs with the same inputs and fills dtplan. A literal "" is passed for
            ' its error text, and its Boolean result is not checked, so only the rows it produces
            ' matter here.
            Dim dtplan As DataTable = New DataTable
            Call NewPlanReport(ltype, Begintime, Overtime, StrAddsql, dtplan, "", StrAddsqls)
            If dtplan.Rows.Count > 0 Then
                ' This copies totalmoney for rows 0 to 18 from dtplan into dt, so a non-empty
                ' dtplan must hold at least 19 rows. Each pass of the loop copies the same values.
                For x = 0 To dtplan.Rows.Count - 1

                    dt.Rows(0)("totalmoney") = dtplan.Rows(0)("totalmoney")
                    dt.Rows(1)("totalmoney") = dtplan.Rows(1)("totalmoney")
                    dt.Rows(2)("totalmoney") = dtplan.Rows(2)("totalmoney")
                    dt.Rows(3)("totalmoney") = dtplan.Rows(3)("totalmoney")
                    dt.Rows(4)("totalmoney") = dtplan.Rows(4)("totalmoney")
                    dt.Rows(5)("totalmoney") = dtplan.Rows(5)("totalmoney")
                    dt.Rows(6)("totalmoney") = dtplan.Rows(6)("totalmoney")
                    dt.Rows(7)("totalmoney") = dtplan.Rows(7)("totalmoney")
                    dt.Rows(8)("totalmoney") = dtplan.Rows(8)("totalmoney")
                    dt.Rows(9)("totalmoney") = dtplan.Rows(9)("totalmoney")
                    dt.Rows(10)("totalmoney") = dtplan.Rows(10)("totalmoney")
                    dt.Rows(11)("totalmoney") = dtplan.Rows(11)("totalmoney")
                    dt.Rows(12)("totalmoney") = dtplan.Rows(12)("totalmoney")
                    dt.Rows(13)("totalmoney") = dtplan.Rows(13)("totalmoney")
                    dt.Rows(14)("totalmoney") = dtplan.Rows(14)("totalmoney")
                    dt.Rows(15)("totalmoney") = dtplan.Rows(15)("totalmoney")
                    dt.Rows(16)("totalmoney") = dtplan.Rows(16)("totalmoney")
                    dt.Rows(17)("totalmoney") = dtplan.Rows(17)("totalmoney")
                    dt.Rows(18)("totalmoney") = dtplan.Rows(18)("totalmoney")
                Next
            End If


            ' The method returns True once dt has been filled. The dt1 row count comes from
            ' dtinformation, which was already required to be non-empty.
            Return True
        Else
            Return False
        End If


    End Function

End Class
