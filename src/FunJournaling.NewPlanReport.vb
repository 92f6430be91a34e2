Imports AWFMSMainBase

Partial Public Class FunJournaling
    Inherits SvcHBill

    ''' <summary>
    ''' Builds a plan-versus-actual summary for one year's month range. It runs eight queries
    ''' (actuals by cost center, adjustments, prior-year versions of both, and three plan tables)
    ''' and gathers them per cost center into a working table. It then adds that table's columns
    ''' into fixed rows of dt and derives ratios from them. Begintime and Overtime must start with a
    ''' four-digit year and end with a two-digit month, as in "2023-03". Returns False with Eorr set
    ''' when the years differ, the months are reversed or no voucher data is found.
    ''' </summary>
    Public Function NewPlanReport(ltype As Integer, Begintime As String, Overtime As String, StrAddsql As String, ByRef dt As DataTable, Optional ByRef Eorr As String = "", Optional ByVal StrAddsqls As String = "") As Boolean
        Dim Tmpdt As DataRow
        ' bag is the working table: one row per cost center returned by the first query. Its
        ' columns are added without a type, so they are String columns, and every later read goes
        ' back through Val.
        Dim bag As DataTable

        ' The year comes from the first four characters through Val, CInt and Format "0000", so
        ' "2023-03" gives "2023" and an empty string gives "0000".
        Dim year1 As String = Format(CInt(Val(Microsoft.VisualBasic.Left(Begintime, 4))), "0000")
        Dim year2 As String = Format(CInt(Val(Microsoft.VisualBasic.Left(Overtime, 4))), "0000")

        ' Both years must match because every window below runs from January of year1 or from
        ' month1 of year1. A range that crosses a year boundary is rejected before any query runs.
        If Val(year1) <> Val(year2) Then
            Eorr = "请检查检索条件，范围开始年份需要和范围结束年份相等"
            Return False
        End If
        ' The month comes from the last two characters only, so "2023-03" gives "03". Equal start
        ' and end months are allowed by the check that follows; only a start month after the end
        ' month is rejected.
        Dim month1 As String = Format(CInt(Val(Microsoft.VisualBasic.Right(Begintime, 2))), "00")
        Dim month2 As String = Format(CInt(Val(Microsoft.VisualBasic.Right(Overtime, 2))), "00")

        If Val(month1) > Val(month2) Then
            Eorr = "请检查检索条件，开始月份不能小于结束月份"
            Return False
        End If

        ' Tempyear and Tempmonth together give the first day of the month after month2, which
        ' serves as an exclusive upper bound. Month 03 gives "04", 09 gives "10" and 11 gives
        ' "12". Month 12 wraps to "01" and raises the year by one, so "2023-12" ends before
        ' "2024-01-01".
        Dim Tempmonth As String = ""
        Dim Tempyear As String = ""
        Tempyear = year2
        If Val(month2) < 9 Then
            Tempmonth = "0" & (Val(month2) + 1) & ""
        ElseIf Val(month2) = 9 Then
            Tempmonth = "10"
        ElseIf Val(month2) < 12 Then
            Tempmonth = "" & (Val(month2) + 1) & ""
        Else
            Tempmonth = "01"
            Tempyear = "" & (Val(year2) + 1) & ""
        End If
        ' addsql covers month1 through month2 and addsqlQ covers January 1 through the same bound.
        ' For 2023-03 to 2023-05, addsql spans '2023-03-01' to before '2023-06-01' and addsqlQ
        ' starts at '2023-01-01'. StrAddsql is appended verbatim after a complete condition, so it
        ' must be empty or begin with a connector such as " and ".
        Dim addsql As String = " and finvoucher.voucherdate>='" & year1 & "-" & month1 & "-01 00:00:00.000' and finvoucher.voucherdate<'" & Tempyear & "-" & Tempmonth & "-01 00:00:00.000'" & StrAddsql & ""
        Dim addsqlQ As String = " and finvoucher.voucherdate>='" & year1 & "-01-01 00:00:00.000' and finvoucher.voucherdate<'" & Tempyear & "-" & Tempmonth & "-01 00:00:00.000'" & StrAddsql & ""


        ' For each cost center, subquery a sums the period and subquery b sums the year to date.
        ' Fee types containing 5101 or 5102 are taken as credit minus debit, and those containing
        ' 5401 or 5402 as debit minus credit. The right join keeps every center that has
        ' year-to-date activity even with nothing in the period; a's columns are then NULL.
        ' Joining MTProfitCenter limits the result to centers listed there.
        Dim SelectSql As String = "select  * from (select  VouCostCenterNo v1,sum(case when FinFeeTypeNo like '%5101%' then VouCreditFee-VouDebitFee else 0 end) zhushounew,sum(case when FinFeeTypeNo like '%5102%' then VouCreditFee-VouDebitFee else 0 end) incomenew,"
        SelectSql = SelectSql & "  sum(case when FinFeeTypeNo like '%5401%' then VouDebitFee-VouCreditFee else 0 end) zhuninew,sum(case when FinFeeTypeNo like '%5402%' then VouDebitFee-VouCreditFee else 0 end ) costnew from FinVoucherFee ,FinVoucher,MTProfitCenter where VouCostCenterNo=MTProfitCenter.ProfitCenterNo and    FinVoucherFee.VoucherID =FinVoucher.VoucherID  "
        SelectSql = SelectSql & "  " & addsql & "  group by VouCostCenterNo)a right join (select  VouCostCenterNo v2,sum(case when FinFeeTypeNo like '%5101%' then VouCreditFee-VouDebitFee else 0 end) zhushou,sum(case when FinFeeTypeNo like '%5102%' then VouCreditFee-VouDebitFee else 0 end) income,"
        SelectSql = SelectSql & " sum(case when FinFeeTypeNo like '%5401%' then VouDebitFee-VouCreditFee else 0 end)zhuni,sum(case when FinFeeTypeNo like '%5402%' then VouDebitFee-VouCreditFee else 0 end ) cost from FinVoucherFee ,FinVoucher ,MTProfitCenter where VouCostCenterNo=MTProfitCenter.ProfitCenterNo and   FinVoucherFee.VoucherID =FinVoucher.VoucherID  "
        SelectSql = SelectSql & "    " & addsqlQ & "   group by VouCostCenterNo)b on a.v1=b.v2   order by a.v1"


        ' Only this result is checked for emptiness, because its rows become the rows of bag. The
        ' tables from later queries may be empty; matching lookups then simply find nothing.
        Dim resultdtone As DataTable = G_objService.DB_ExecSelectSQLTable(SelectSql, False)
        If resultdtone.Rows.Count = 0 Then
            Eorr = "无数据源，请重新输入数据检索条件"
            Return False
        End If

        ' Gives the same period and year-to-date windows, but measured on svcaccount.lockfeedate
        ' instead of the voucher date. StrAddsql is not appended here.
        Dim addsql2 As String = " and svcaccount.lockfeedate>='" & year1 & "-" & month1 & "-01 00:00:00.000' and svcaccount.lockfeedate<'" & Tempyear & "-" & Tempmonth & "-01 00:00:00.000'"
        Dim addsqlQ2 As String = " and svcaccount.lockfeedate>='" & year1 & "-01-01 00:00:00.000' and svcaccount.lockfeedate<'" & Tempyear & "-" & Tempmonth & "-01 00:00:00.000'"
        ' Sums TotalFeeAmount per Costcenter for CreditDebitType 0 and FeeObjectNo '4429'. m1 is
        ' the period sum and m2 the year-to-date sum. The right join names b's key Costcenter1,
        ' and the lookup below matches on that column.
        Dim selecttwos As String = "select * from (select  Costcenter VouCostCenterNo,SUM(TotalFeeAmount) m1 from SvcAccount,FinVoucher"
        selecttwos = selecttwos & " ,MTProfitCenter where Costcenter=MTProfitCenter.ProfitCenterNo and  SvcAccount.AccVoucherID =FinVoucher.VoucherID and  CreditDebitType=0 and FeeObjectNo='4429' " & addsql2 & ""
        selecttwos = selecttwos & " group by Costcenter)a right join (select  Costcenter Costcenter1,SUM(TotalFeeAmount) m2 from SvcAccount,FinVoucher "
        selecttwos = selecttwos & "  ,MTProfitCenter where Costcenter=MTProfitCenter.ProfitCenterNo and  SvcAccount.AccVoucherID =FinVoucher.VoucherID and  CreditDebitType=0 and FeeObjectNo='4429' " & addsqlQ2 & ""
        selecttwos = selecttwos & "group by Costcenter)b on a.VouCostCenterNo=b.Costcenter1"
        Dim dtnewone As DataTable = G_objService.DB_ExecSelectSQLTable(selecttwos, False)

        ' year1 and Tempyear are strings, so "- 1" converts them to numbers before concatenation.
        ' "2023" becomes 2022, which shifts both windows back one year with the same months. For
        ' an end month of 12, Tempyear is already the next year, so the prior-year bound lands on
        ' January 1 of year1. StrAddsql is not appended to the prior-year voucher filters.
        Dim addsql3 As String = " and finvoucher.voucherdate>='" & year1 - 1 & "-" & month1 & "-01 00:00:00.000' and finvoucher.voucherdate<'" & Tempyear - 1 & "-" & Tempmonth & "-01 00:00:00.000'"
        Dim addsqlQ3 As String = " and finvoucher.voucherdate>='" & year1 - 1 & "-01-01 00:00:00.000' and finvoucher.voucherdate<'" & Tempyear - 1 & "-" & Tempmonth & "-01 00:00:00.000'"
        ' Has the same shape and column names as the current-year voucher query, so the prior-year
        ' lookup can reuse the field names zhushounew, zhushou and so on.
        Dim SelectSql3 As String = "select  * from (select  VouCostCenterNo v1,sum(case when FinFeeTypeNo like '%5101%' then VouCreditFee-VouDebitFee else 0 end) zhushounew,sum(case when FinFeeTypeNo like '%5102%' then VouCreditFee-VouDebitFee else 0 end) incomenew,"
        SelectSql3 = SelectSql3 & "  sum(case when FinFeeTypeNo like '%5401%' then VouDebitFee-VouCreditFee else 0 end) zhuninew,sum(case when FinFeeTypeNo like '%5402%' then VouDebitFee-VouCreditFee else 0 end ) costnew from FinVoucherFee ,FinVoucher   ,MTProfitCenter where VouCostCenterNo=MTProfitCenter.ProfitCenterNo and    FinVoucherFee.VoucherID =FinVoucher.VoucherID  "
        SelectSql3 = SelectSql3 & "  " & addsql3 & "  group by VouCostCenterNo)a right join (select  VouCostCenterNo v2,sum(case when FinFeeTypeNo like '%5101%' then VouCreditFee-VouDebitFee else 0 end) zhushou,sum(case when FinFeeTypeNo like '%5102%' then VouCreditFee-VouDebitFee else 0 end) income,"
        SelectSql3 = SelectSql3 & " sum(case when FinFeeTypeNo like '%5401%' then VouDebitFee-VouCreditFee else 0 end)zhuni,sum(case when FinFeeTypeNo like '%5402%' then VouDebitFee-VouCreditFee else 0 end ) cost from FinVoucherFee ,FinVoucher   ,MTProfitCenter where VouCostCenterNo=MTProfitCenter.ProfitCenterNo and   FinVoucherFee.VoucherID =FinVoucher.VoucherID "
        SelectSql3 = SelectSql3 & "    " & addsqlQ3 & "   group by VouCostCenterNo)b on a.v1=b.v2   order by a.v1"


        Dim resultdtthree As DataTable = G_objService.DB_ExecSelectSQLTable(SelectSql3, False)


        ' Gives the prior-year windows for the lockfeedate adjustment query, built the same way as
        ' the voucher windows above.
        Dim Strtimes As String = " and svcaccount.lockfeedate>='" & year1 - 1 & "-" & month1 & "-01 00:00:00.000' and svcaccount.lockfeedate<'" & Tempyear - 1 & "-" & Tempmonth & "-01 00:00:00.000'"
        Dim Strtimes2 As String = " and svcaccount.lockfeedate>='" & year1 - 1 & "-01-01 00:00:00.000' and svcaccount.lockfeedate<'" & Tempyear - 1 & "-" & Tempmonth & "-01 00:00:00.000'"

        Dim selecttwothree As String = "select * from (select  Costcenter VouCostCenterNo,SUM(TotalFeeAmount) m1 from SvcAccount,FinVoucher"
        selecttwothree = selecttwothree & "  ,MTProfitCenter where Costcenter=MTProfitCenter.ProfitCenterNo and  SvcAccount.AccVoucherID =FinVoucher.VoucherID and  CreditDebitType=0 and FeeObjectNo='4429' " & Strtimes & ""
        selecttwothree = selecttwothree & " group by Costcenter)a right join (select  Costcenter Costcenter1,SUM(TotalFeeAmount) m2 from SvcAccount,FinVoucher "
        selecttwothree = selecttwothree & "  ,MTProfitCenter where Costcenter=MTProfitCenter.ProfitCenterNo and  SvcAccount.AccVoucherID =FinVoucher.VoucherID and  CreditDebitType=0 and FeeObjectNo='4429' " & Strtimes2 & ""
        selecttwothree = selecttwothree & "group by Costcenter)b on a.VouCostCenterNo=b.Costcenter1"
        Dim dtnewthr As DataTable = G_objService.DB_ExecSelectSQLTable(selecttwothree, False)

        Dim Settings As String = ""
        ' Sums the plan for each session over months month1 through month2 of year1, then left
        ' joins the same sums for the previous year. The join requires an equal session, a year
        ' one lower and an equal sum of SalesPlanMonth values. Val strips the leading zero, so
        ' month "03" is compared as '3'. StrAddsqls is appended to both subqueries.
        Settings = "select * from (select SalesPlansessionNo,sum(SalesPlanAmount)  SalesPlanAmount,sum(SalesPlanMarginAcount) SalesPlanMarginAcount,SalesPlanYear,sum(SalesPlanMonth) SalesPlanMonth from SvcSalesPlan   ,MTProfitCenter where SvcSalesPlan.SalesPlansessionNo =MTProfitCenter.ProfitCenterNo and  SalesPlanYear='" & year1 & "' and SalesPlanMonth>='" & (Val(month1)) & "' and SalesPlanMonth<='" & (Val(month2)) & "'" & StrAddsqls & ""
        Settings = Settings & " group by SalesPlansessionNo,SalesPlanYear)SvcSalesPlan left join (select SalesPlansessionNo onSalesPlansessionNo,sum(SalesPlanAmount)  onSalesPlanAmount,sum(SalesPlanMarginAcount) onSalesPlanMarginAcount,"
        Settings = Settings & " SalesPlanYear onSalesPlanYear,sum(SalesPlanMonth) onSalesPlanMonth from SvcSalesPlan   ,MTProfitCenter where SvcSalesPlan.SalesPlansessionNo =MTProfitCenter.ProfitCenterNo and   SalesPlanYear='" & year1 - 1 & "' and SalesPlanMonth>='" & (Val(month1)) & "' and SalesPlanMonth<='" & (Val(month2)) & "'" & StrAddsqls & ""
        Settings = Settings & " group by SalesPlansessionNo,SalesPlanYear)nexts on SvcSalesPlan. SalesPlanMonth=nexts.onSalesPlanMonth "
        Settings = Settings & " and SvcSalesPlan.SalesPlansessionNo=nexts.OnSalesPlansessionNo and SvcSalesPlan.SalesPlanYear =nexts.onSalesPlanYear+1"
        Dim dtnewtwo As DataTable = G_objService.DB_ExecSelectSQLTable(Settings, False)
        '本年累计计划
        Dim Settings2 As String = ""
        ' Has the same shape as the period plan query but starts at month '1', which gives the
        ' planned year-to-date figures up to month2.
        Settings2 = "select * from (select SalesPlansessionNo,sum(SalesPlanAmount)  SalesPlanAmount,sum(SalesPlanMarginAcount) SalesPlanMarginAcount,SalesPlanYear,sum(SalesPlanMonth) SalesPlanMonth from SvcSalesPlan    ,MTProfitCenter where SvcSalesPlan.SalesPlansessionNo =MTProfitCenter.ProfitCenterNo and   SalesPlanYear='" & year1 & "' and SalesPlanMonth>='1' and SalesPlanMonth<='" & (Val(month2)) & "'" & StrAddsqls & ""
        Settings2 = Settings2 & " group by SalesPlansessionNo,SalesPlanYear)SvcSalesPlan left join (select SalesPlansessionNo onSalesPlansessionNo,sum(SalesPlanAmount)  onSalesPlanAmount,sum(SalesPlanMarginAcount) onSalesPlanMarginAcount,"
        Settings2 = Settings2 & " SalesPlanYear onSalesPlanYear,sum(SalesPlanMonth) onSalesPlanMonth from SvcSalesPlan   ,MTProfitCenter where SvcSalesPlan.SalesPlansessionNo =MTProfitCenter.ProfitCenterNo and   SalesPlanYear='" & year1 - 1 & "' and SalesPlanMonth>='1' and SalesPlanMonth<='" & (Val(month2)) & "'" & StrAddsqls & ""
        Settings2 = Settings2 & " group by SalesPlansessionNo,SalesPlanYear)nexts on SvcSalesPlan. SalesPlanMonth=nexts.onSalesPlanMonth "
        Settings2 = Settings2 & " and SvcSalesPlan.SalesPlansessionNo=nexts.OnSalesPlansessionNo and SvcSalesPlan.SalesPlanYear =nexts.onSalesPlanYear+1"
        Dim dtnewthree As DataTable = G_objService.DB_ExecSelectSQLTable(Settings2, False)
        '全年计划
        Dim SetQSql3 As String = ""
        ' Takes the full-year plan per session for year1 with no month filter. Its rows feed both
        ' each session's annual figures and the grand totals added into dt later.
        SetQSql3 = "select  SalesPlansessionNo,sum(SalesPlanAmount)  SalesPlanAmount,sum(SalesPlanMarginAcount) SalesPlanMarginAcount,SalesPlanYear,sum(SalesPlanMonth) SalesPlanMonth from SvcSalesPlan  ,mtprofitcenter  where MTProfitCenter.ProfitCenterNo=SalesPlansessionNo and SalesPlanYear='" & year1 & "' " & StrAddsqls & " group by SalesPlansessionNo,SalesPlanYear"
        Dim dtnewfour As DataTable = G_objService.DB_ExecSelectSQLTable(SetQSql3, False)

        bag = New DataTable

        ' getNewdt receives dt and year1 before anything is written to dt. From here on, the code
        ' reads and writes dt rows 0 through 18 in the amoney and totalmoney columns, so those
        ' rows must exist after this call.
        getNewdt(dt, year1)

        bag.Columns.Add("Session") ' 部门/事业部
        bag.Columns.Add("salesmoney") ' 销售收入
        bag.Columns.Add("plansalesmoney")  ' 本月计划销售收入
        bag.Columns.Add("onsalesmoney")     ' 上年本月销售收入 
        bag.Columns.Add("marginmoney")   '销售毛利           
        bag.Columns.Add("marginPlanmoney")  '本月计划销售毛利
        bag.Columns.Add("onmarginmoney")    '上年同期销售毛利
        bag.Columns.Add("totalSalesMoney")  ' 累计销售收入               
        bag.Columns.Add("totalPlanMoney")     ' 本年累计计划销售收入
        bag.Columns.Add("ontotalSalesMoney")   ' 上年累计销实际收入               
        bag.Columns.Add("annualsalesplan")     ' 全年计划销售收入
        bag.Columns.Add("totalmarginmoney")  '本年累计销售毛利               
        bag.Columns.Add("totalmarginPlanmoney")   '本年累计计划销售毛利
        bag.Columns.Add("ontotalmarginMoney")     ' 上年累计实际销售毛利               
        bag.Columns.Add("annualMarginplan")  ' 全年计划毛利

        ' First pass: creates one bag row per cost center with raw actual amounts and sets every
        ' other figure to 0. The second pass adds adjustments, scales and plan values in place.
        For num As Integer = 0 To resultdtone.Rows.Count - 1

            Tmpdt = bag.NewRow()
            ' Session comes from V2, the year-to-date key, because the right join guarantees it
            ' even when the period side (v1) is NULL. A NULL amount reads as an empty string,
            ' which Val turns into 0.
            Tmpdt("Session") = resultdtone.Rows(num)("V2").ToString ' 部门/事业部

            '本月累计
            If Tmpdt("Session") = "044" Then
                Tmpdt("salesmoney") = Val(resultdtone.Rows(num)("zhushounew").ToString) - Val(resultdtone.Rows(num)("costnew").ToString) '销售收入
                Tmpdt("totalSalesMoney") = Val(resultdtone.Rows(num)("zhushou").ToString) - Val(resultdtone.Rows(num)("cost").ToString) ' 累计销售收入

                Tmpdt("marginmoney") = Val(resultdtone.Rows(num)("zhushounew").ToString) - Val(resultdtone.Rows(num)("costnew").ToString) - Val(resultdtone.Rows(num)("zhuninew").ToString) '销售毛利
                Tmpdt("totalmarginMoney") = Val(resultdtone.Rows(num)("zhushou").ToString) - Val(resultdtone.Rows(num)("cost").ToString) - Val(resultdtone.Rows(num)("zhuni").ToString)    ' 累计销售毛利

            Else
                Tmpdt("salesmoney") = Val(resultdtone.Rows(num)("zhushounew").ToString) + Val(resultdtone.Rows(num)("incomenew").ToString) - Val(resultdtone.Rows(num)("costnew").ToString) '销售收入
                Tmpdt("totalSalesMoney") = Val(resultdtone.Rows(num)("zhushou").ToString) + Val(resultdtone.Rows(num)("income").ToString) - Val(resultdtone.Rows(num)("cost").ToString) ' 累计销售收入

                Tmpdt("marginmoney") = Val(resultdtone.Rows(num)("zhushounew").ToString) + Val(resultdtone.Rows(num)("incomenew").ToString) - Val(resultdtone.Rows(num)("costnew").ToString) - Val(resultdtone.Rows(num)("zhuninew").ToString) '销售毛利
                Tmpdt("totalmarginMoney") = Val(resultdtone.Rows(num)("zhushou").ToString) + Val(resultdtone.Rows(num)("income").ToString) - Val(resultdtone.Rows(num)("cost").ToString) - Val(resultdtone.Rows(num)("zhuni").ToString)    ' 累计销售毛利
            End If


            ' The plan and prior-year columns start at 0 so that sessions with no match in those
            ' tables still hold a number for the summing below.
            Tmpdt("plansalesmoney") = 0 '计划值
            Tmpdt("onsalesmoney") = 0       ' 上年本月销售收入 
            Tmpdt("marginPlanmoney") = 0            '计划值
            Tmpdt("onmarginmoney") = 0        '上年同期销售毛利               

            Tmpdt("totalPlanMoney") = 0       ' 本年累计计划销售收入
            Tmpdt("ontotalSalesMoney") = 0      ' 上年累计实际销售收入                           
            Tmpdt("annualsalesplan") = 0    ' 全年计划销售收入

            Tmpdt("totalmarginPlanmoney") = 0 '计划值
            Tmpdt("ontotalmarginMoney") = 0        ' 上年累计实际销售毛利               
            Tmpdt("annualMarginplan") = 0      ' 全年计划毛利

            bag.Rows.Add(Tmpdt)
        Next

        ' Second pass: each lookup matches bag's Session against a key column and uses only the
        ' first matching row. This works because each query groups by that key.
        For i As Integer = 0 To bag.Rows.Count - 1

            ' Adds the period (m1) and year-to-date (m2) adjustments to the four actual columns
            ' and divides by 10000. For example, 1,234,500 plus 65,500 gives "130.00". The else
            ' branch divides without adding, so each actual column is scaled exactly once
            ' whichever branch runs.
            Dim rows2 As EnumerableRowCollection(Of DataRow) = From r In dtnewone.AsEnumerable() Where r("Costcenter1").ToString = bag.Rows(i)("Session").ToString Select r
            If rows2.ToList.Count > 0 Then
                '对费用取费用
                bag.Rows(i)("salesmoney") = Format((Val(bag.Rows(i)("salesmoney")) + Val(rows2.First()("m1").ToString)) / 10000, "0.00")
                bag.Rows(i)("totalSalesMoney") = Format((Val(bag.Rows(i)("totalSalesMoney")) + Val(rows2.First()("m2").ToString)) / 10000, "0.00")
                bag.Rows(i)("marginmoney") = Format((Val(bag.Rows(i)("marginmoney")) + Val(rows2.First()("m1").ToString)) / 10000, "0.00")
                bag.Rows(i)("totalmarginMoney") = Format((Val(bag.Rows(i)("totalmarginMoney")) + Val(rows2.First()("m2").ToString)) / 10000, "0.00")
            Else
                bag.Rows(i)("salesmoney") = Format(Val(bag.Rows(i)("salesmoney")) / 10000, "0.00")
                bag.Rows(i)("totalSalesMoney") = Format(Val(bag.Rows(i)("totalSalesMoney")) / 10000, "0.00")
                bag.Rows(i)("marginmoney") = Format(Val(bag.Rows(i)("marginmoney")) / 10000, "0.00")
                bag.Rows(i)("totalmarginMoney") = Format(Val(bag.Rows(i)("totalmarginMoney")) / 10000, "0.00")
            End If

            ' Prior-year actuals follow the same "044" rule as the current year. These values are
            ' still unscaled here, because the prior-year adjustment block that follows does the
            ' division by 10000. That block must therefore stay after this one.
            Dim rows1 As EnumerableRowCollection(Of DataRow) = From r In resultdtthree.AsEnumerable() Where r("v2").ToString = bag.Rows(i)("Session").ToString Select r
            If rows1.ToList.Count > 0 Then
                If bag.Rows(i)("Session").ToString = "044" Then
                    bag.Rows(i)("onsalesmoney") = Val(rows1.First()("zhushounew").ToString) - Val(rows1.First()("costnew").ToString) '上年同期销实际收入
                    bag.Rows(i)("ontotalSalesMoney") = Val(rows1.First()("zhushou").ToString) - Val(rows1.First()("cost").ToString)
                    bag.Rows(i)("onmarginmoney") = Val(rows1.First()("zhushounew").ToString) - Val(rows1.First()("costnew").ToString) - Val(rows1.First()("zhuninew").ToString) '上年同期销售毛利
                    bag.Rows(i)("ontotalmarginMoney") = Val(rows1.First()("zhushou").ToString) - Val(rows1.First()("cost").ToString) - Val(rows1.First()("zhuni").ToString)
                Else
                    bag.Rows(i)("onsalesmoney") = Val(rows1.First()("zhushounew").ToString) + Val(rows1.First()("incomenew").ToString) - Val(rows1.First()("costnew").ToString) '上年同期销实际收入
                    bag.Rows(i)("ontotalSalesMoney") = Val(rows1.First()("zhushou").ToString) + Val(rows1.First()("income").ToString) - Val(rows1.First()("cost").ToString)
                    bag.Rows(i)("onmarginmoney") = Val(rows1.First()("zhushounew").ToString) + Val(rows1.First()("incomenew").ToString) - Val(rows1.First()("costnew").ToString) - Val(rows1.First()("zhuninew").ToString) '上年同期销售毛利
                    bag.Rows(i)("ontotalmarginMoney") = Val(rows1.First()("zhushou").ToString) + Val(rows1.First()("income").ToString) - Val(rows1.First()("cost").ToString) - Val(rows1.First()("zhuni").ToString)
                End If
            End If


            ' Scales the four prior-year columns by 10000 in both branches, adding m1 or m2 first
            ' when a prior-year adjustment row exists. Sessions with no prior-year data stay at
            ' "0.00".
            Dim rows3 As EnumerableRowCollection(Of DataRow) = From r In dtnewthr.AsEnumerable() Where r("Costcenter1").ToString = bag.Rows(i)("Session").ToString Select r
            If rows3.ToList.Count > 0 Then
                '对费用取费用
                bag.Rows(i)("onsalesmoney") = Format((Val(bag.Rows(i)("onsalesmoney")) + Val(rows3.First()("m1").ToString)) / 10000, "0.00")
                bag.Rows(i)("ontotalSalesMoney") = Format((bag.Rows(i)("ontotalSalesMoney") + Val(rows3.First()("m2").ToString)) / 10000, "0.00")
                bag.Rows(i)("onmarginmoney") = Format((Val(bag.Rows(i)("onmarginmoney")) + Val(rows3.First()("m1").ToString)) / 10000, "0.00")
                bag.Rows(i)("ontotalmarginMoney") = Format((bag.Rows(i)("ontotalmarginMoney") + Val(rows3.First()("m2").ToString)) / 10000, "0.00")
            Else
                bag.Rows(i)("onsalesmoney") = Format(Val(bag.Rows(i)("onsalesmoney")) / 10000, "0.00")
                bag.Rows(i)("ontotalSalesMoney") = Format(bag.Rows(i)("ontotalSalesMoney") / 10000, "0.00")
                bag.Rows(i)("onmarginmoney") = Format(Val(bag.Rows(i)("onmarginmoney")) / 10000, "0.00")
                bag.Rows(i)("ontotalmarginMoney") = Format(Val(bag.Rows(i)("ontotalmarginMoney")) / 10000, "0.00")
            End If


            ' Annual plan figures are copied as stored and formatted to two decimals, with no
            ' division by 10000. A session with no plan row keeps 0.
            Dim rows4 As EnumerableRowCollection(Of DataRow) = From r In dtnewfour.AsEnumerable() Where r("SalesPlansessionNo").ToString = bag.Rows(i)("Session").ToString Select r
            If rows4.ToList.Count > 0 Then
                bag.Rows(i)("annualsalesplan") = Format(Val(rows4.First()("SalesPlanAmount").ToString), "0.00")
                bag.Rows(i)("annualMarginplan") = Format(Val(rows4.First()("SalesPlanMarginAcount").ToString), "0.00")
            End If


            ' The column name is matched without regard to case, so "totalplanMoney" writes to the
            ' totalPlanMoney column. This block fills the planned year-to-date sales and margin.
            Dim frows2 As EnumerableRowCollection(Of DataRow) = From r In dtnewthree.AsEnumerable() Where r("SalesPlansessionNo").ToString = bag.Rows(i)("Session").ToString Select r
            If frows2.ToList.Count > 0 Then
                bag.Rows(i)("totalplanMoney") = Format(Val(frows2.First()("SalesPlanAmount").ToString), "0.00")
                bag.Rows(i)("totalmarginPlanmoney") = Format(Val(frows2.First()("SalesPlanMarginAcount").ToString), "0.00")
            End If


            '----本月计划
            Dim frows As EnumerableRowCollection(Of DataRow) = From r In dtnewtwo.AsEnumerable() Where r("SalesPlansessionNo").ToString = bag.Rows(i)("Session").ToString Select r
            ' Fills the period plan from the month-range plan query. Only the current-year columns
            ' are read; the joined prior-year plan columns are not used here.
            If frows.ToList.Count > 0 Then
                bag.Rows(i)("plansalesmoney") = Format(Val(frows.First()("SalesPlanAmount").ToString), "0.00")
                bag.Rows(i)("marginPlanmoney") = Format(Val(frows.First()("SalesPlanMarginAcount").ToString), "0.00")
            End If
        Next

        ' bag has one row for each row of the first query, which was already checked to be
        ' non-empty. So this branch runs whenever execution gets this far.
        If bag.Rows.Count > 0 Then

            ' Adds bag into dt: amoney gets the period figures and totalmoney the year-to-date
            ' figures. Row 0 takes actual sales, 1 planned sales, 3 prior-year sales, 7 actual
            ' margin, 8 planned margin and 10 prior-year margin.
            For num1 As Integer = 0 To bag.Rows.Count - 1
                dt.Rows(0)("amoney") = Val(dt.Rows(0)("amoney")) + Val(bag.Rows(num1)("salesmoney"))
                dt.Rows(1)("amoney") = Val(dt.Rows(1)("amoney")) + Val(bag.Rows(num1)("plansalesmoney"))
                dt.Rows(3)("amoney") = Val(dt.Rows(3)("amoney")) + Val(bag.Rows(num1)("onsalesmoney"))

                dt.Rows(7)("amoney") = Val(dt.Rows(7)("amoney")) + Val(bag.Rows(num1)("marginmoney"))
                dt.Rows(8)("amoney") = Val(dt.Rows(8)("amoney")) + Val(bag.Rows(num1)("marginPlanmoney"))
                dt.Rows(10)("amoney") = Val(dt.Rows(10)("amoney")) + Val(bag.Rows(num1)("onmarginmoney"))

                dt.Rows(0)("totalmoney") = Val(dt.Rows(0)("totalmoney")) + Val(bag.Rows(num1)("totalsalesmoney"))
                dt.Rows(1)("totalmoney") = Val(dt.Rows(1)("totalmoney")) + Val(bag.Rows(num1)("totalPlanMoney"))
                dt.Rows(3)("totalmoney") = Val(dt.Rows(3)("totalmoney")) + Val(bag.Rows(num1)("ontotalSalesMoney"))

                dt.Rows(7)("totalmoney") = Val(dt.Rows(7)("totalmoney")) + Val(bag.Rows(num1)("totalmarginmoney"))
                dt.Rows(8)("totalmoney") = Val(dt.Rows(8)("totalmoney")) + Val(bag.Rows(num1)("totalmarginPlanmoney"))
                dt.Rows(10)("totalmoney") = Val(dt.Rows(10)("totalmoney")) + Val(bag.Rows(num1)("ontotalmarginMoney"))

            Next

            ' Rows 5 and 12 get only totalmoney, summed over every annual plan row returned by the
            ' query, not just sessions present in bag. Their amoney cells are left untouched.
            For num2 As Integer = 0 To dtnewfour.Rows.Count - 1
                dt.Rows(5)("totalmoney") = Val(dt.Rows(5)("totalmoney")) + Val(dtnewfour.Rows(num2)("SalesPlanAmount"))
                dt.Rows(12)("totalmoney") = Val(dt.Rows(12)("totalmoney")) + Val(dtnewfour.Rows(num2)("SalesPlanMarginAcount"))
            Next
            ' Row 2 is actual sales as a percentage of plan. IIf swaps a zero divisor for 1, so
            ' plan 0 with sales 130 gives "13000.00" instead of an error. Sales 130 against plan
            ' 100 gives "130.00".
            dt.Rows(2)("amoney") = Format((Val(dt.Rows(0)("amoney")) / IIf(Val(dt.Rows(1)("amoney")) <> 0, dt.Rows(1)("amoney"), 1)) * 100, "0.00")
            dt.Rows(2)("totalmoney") = Format((Val(dt.Rows(0)("totalmoney")) / IIf(Val(dt.Rows(1)("totalmoney")) <> 0, dt.Rows(1)("totalmoney"), 1)) * 100, "0.00")

            ' Row 4 is growth over the prior year, computed as the ratio minus 100. Sales 130
            ' against 104 gives "25.00", and a drop to 78 gives "-25.00".
            dt.Rows(4)("amoney") = Format(((Val(dt.Rows(0)("amoney")) / IIf(Val(dt.Rows(3)("amoney")) <> 0, dt.Rows(3)("amoney"), 1)) * 100) - 100, "0.00")
            dt.Rows(4)("totalmoney") = Format(((Val(dt.Rows(0)("totalmoney")) / IIf(Val(dt.Rows(3)("totalmoney")) <> 0, dt.Rows(3)("totalmoney"), 1)) * 100) - 100, "0.00")

            ' Row 6 compares year-to-date sales with the full-year plan in row 5. Only totalmoney
            ' is set, because a full-year plan has no period counterpart.
            dt.Rows(6)("totalmoney") = Format((Val(dt.Rows(0)("totalmoney")) / IIf(Val(dt.Rows(5)("totalmoney")) <> 0, dt.Rows(5)("totalmoney"), 1)) * 100, "0.00")

            ' Row 9 applies the same plan-achievement ratio to margin (row 7 over row 8). Row 11
            ' below applies the same growth formula to margin against row 10.
            dt.Rows(9)("amoney") = Format((Val(dt.Rows(7)("amoney")) / IIf(Val(dt.Rows(8)("amoney")) <> 0, dt.Rows(8)("amoney"), 1)) * 100, "0.00")
            dt.Rows(9)("totalmoney") = Format((Val(dt.Rows(7)("totalmoney")) / IIf(Val(dt.Rows(8)("totalmoney")) <> 0, dt.Rows(8)("totalmoney"), 1)) * 100, "0.00")

            dt.Rows(11)("amoney") = Format(((Val(dt.Rows(7)("amoney")) / IIf(Val(dt.Rows(10)("amoney")) <> 0, dt.Rows(10)("amoney"), 1)) * 100) - 100, "0.00")
            dt.Rows(11)("totalmoney") = Format(((Val(dt.Rows(7)("totalmoney")) / IIf(Val(dt.Rows(10)("totalmoney")) <> 0, dt.Rows(10)("totalmoney"), 1)) * 100) - 100, "0.00")

            ' Row 13 is year-to-date margin against the full-year margin plan in row 12, and like
            ' row 6 it has only totalmoney.
            dt.Rows(13)("totalmoney") = Format((Val(dt.Rows(7)("totalmoney")) / IIf(Val(dt.Rows(12)("totalmoney")) <> 0, dt.Rows(12)("totalmoney"), 1)) * 100, "0.00")

            ' Row 14 is the actual margin rate, margin over sales. Margin 26 on sales 130 gives
            ' "20.00".
            dt.Rows(14)("amoney") = Format((Val(dt.Rows(7)("amoney")) / IIf(Val(dt.Rows(0)("amoney")) <> 0, dt.Rows(0)("amoney"), 1)) * 100, "0.00")
            dt.Rows(14)("totalmoney") = Format((Val(dt.Rows(7)("totalmoney")) / IIf(Val(dt.Rows(0)("totalmoney")) <> 0, dt.Rows(0)("totalmoney"), 1)) * 100, "0.00")
            '计划值
            dt.Rows(15)("amoney") = Format((Val(dt.Rows(8)("amoney")) / IIf(Val(dt.Rows(1)("amoney")) <> 0, dt.Rows(1)("amoney"), 1)) * 100, "0.00")
            dt.Rows(15)("totalmoney") = Format((Val(dt.Rows(8)("totalmoney")) / IIf(Val(dt.Rows(1)("totalmoney")) <> 0, dt.Rows(1)("totalmoney"), 1)) * 100, "0.00")

            ' Row 16 is the gap in percentage points between the actual and planned margin rates.
            ' For example, 20.00 minus 18.00 gives "2.00".
            dt.Rows(16)("amoney") = Format(Val(dt.Rows(14)("amoney")) - Val(dt.Rows(15)("amoney")), "0.00")
            dt.Rows(16)("totalmoney") = Format(Val(dt.Rows(14)("totalmoney")) - Val(dt.Rows(15)("totalmoney")), "0.00")


            ' Row 17 is the prior-year margin rate, prior-year margin (row 10) over prior-year
            ' sales (row 3). Row 18 then gives the actual rate minus the prior-year rate.
            dt.Rows(17)("amoney") = Format((Val(dt.Rows(10)("amoney")) / IIf(Val(dt.Rows(3)("amoney")) <> 0, dt.Rows(3)("amoney"), 1)) * 100, "0.00")
            dt.Rows(17)("totalmoney") = Format((Val(dt.Rows(10)("totalmoney")) / IIf(Val(dt.Rows(3)("totalmoney")) <> 0, dt.Rows(3)("totalmoney"), 1)) * 100, "0.00")

            dt.Rows(18)("amoney") = Format(Val(dt.Rows(14)("amoney")) - Val(dt.Rows(17)("amoney")), "0.00")
            dt.Rows(18)("totalmoney") = Format(Val(dt.Rows(14)("totalmoney")) - Val(dt.Rows(17)("totalmoney")), "0.00")

            '数据字典处理百分号
            dt.Rows(2)("amoney") = "" & dt.Rows(2)("amoney") & "%"
            dt.Rows(2)("totalmoney") = "" & dt.Rows(2)("totalmoney") & "%"
            dt.Rows(4)("amoney") = "" & dt.Rows(4)("amoney") & "%"
            dt.Rows(4)("totalmoney") = "" & dt.Rows(4)("totalmoney") & "%"
            dt.Rows(6)("totalmoney") = "" & dt.Rows(6)("totalmoney") & "%"
            dt.Rows(9)("amoney") = "" & dt.Rows(9)("amoney") & "%"
            dt.Rows(9)("totalmoney") = "" & dt.Rows(9)("totalmoney") & "%"


            dt.Rows(11)("amoney") = "" & dt.Rows(11)("amoney") & "%"
            dt.Rows(11)("totalmoney") = "" & dt.Rows(11)("totalmoney") & "%"
            dt.Rows(13)("totalmoney") = "" & dt.Rows(13)("totalmoney") & "%"
            dt.Rows(14)("amoney") = "" & dt.Rows(14)("amoney") & "%"
            dt.Rows(14)("totalmoney") = "" & dt.Rows(14)("totalmoney") & "%"
            dt.Rows(15)("amoney") = "" & dt.Rows(15)("amoney") & "%"
            dt.Rows(15)("totalmoney") = "" & dt.Rows(15)("totalmoney") & "%"
            dt.Rows(16)("amoney") = "" & dt.Rows(16)("amoney") & "%"
            dt.Rows(16)("totalmoney") = "" & dt.Rows(16)("totalmoney") & "%"
            dt.Rows(17)("amoney") = "" & dt.Rows(17)("amoney") & "%"
            dt.Rows(17)("totalmoney") = "" & dt.Rows(17)("totalmoney") & "%"
            dt.Rows(18)("amoney") = "" & dt.Rows(18)("amoney") & "%"
            dt.Rows(18)("totalmoney") = "" & dt.Rows(18)("totalmoney") & "%"


            ' Returns True once dt holds all the totals, ratios and percent labels; the
            ' per-session detail in bag is discarded.
            Return True
        Else
            Return False
        End If


    End Function

End Class
