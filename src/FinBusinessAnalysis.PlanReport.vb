Imports AWSysBase
Imports Newtonsoft.Json
Imports System.Data.SqlClient


Partial Public Class FinBusinessAnalysis
    Inherits AWFMSMainBase.SvcHBill

    ''' <summary>
    ''' Builds a monthly breakdown in dt with one column per selected month (amoney0, amoney1, ...),
    ''' filled from per-month queries. The totalmoney column is copied from NewPlanReport over the
    ''' same range, and fee rows 19 to 42 come from PlanReportfee. The period checks repeat those of
    ''' NewPlanReport. Returns False with Eorr set on a bad range or when there is no voucher data.
    ''' strsql1 is passed only to PlanReportfee.
    ''' </summary>
    Public Function PlanReport(ltype As Integer, Begintime As String, Overtime As String, StrAddsql As String, ByRef dt As DataTable, Optional ByRef Eorr As String = "", Optional StrAddsqls As String = "", Optional strsql1 As String = "") As Boolean
        Dim bshort As String '开始月
        Dim [cshort] As String '结束月
        Dim lshort As Integer
        Dim nnshort As Integer
        Dim year1 As String
        Dim year2 As String
        ' year1 and year2 are the leading four characters as unpadded numbers. Begintime and
        ' Overtime must start with the year and end with the two-digit month.
        year1 = Format(Val(Left(Begintime, 4)), "0")
        year2 = Format(Val(Left(Overtime, 4)), "0")
        If Val(year1) <> Val(year2) Then
            Eorr = "请检查检索条件，范围开始年份需要和范围结束年份相等"
            Return False
        End If

        ' bshort and cshort are the start and end months as two-digit text, used both in the date
        ' literals and, through Val, in the plan month filters.
        bshort = Format(Val(Right(Begintime, 2)), "00")
        [cshort] = Format(Val(Right(Overtime, 2)), "00")
        If Val(bshort) > Val([cshort]) Then
            Eorr = "请检查检索条件，开始月份不能小于结束月份"
            Return False
        End If
        ' lshort is the inclusive number of months in the range; months 3 to 5 give 3. It is
        ' passed to getNewdt and bounds the month loops below.
        lshort = Val([cshort]) - Val(bshort) + 1
        Dim ss As String = "" '当期第二个月
        Dim sy As String = ""
        sy = year2
        ' ss and sy form the exclusive upper bound, the first day of the month after the end
        ' month. End month 05 gives ss "06" with sy unchanged, while end month 12 gives ss "01"
        ' with sy one year later.
        If Val([cshort]) < 9 Then
            ss = "0" & Val([cshort]) + 1 & ""
        ElseIf Val([cshort]) = 9 Then
            ss = "10"
        ElseIf Val([cshort]) < 12 Then
            ss = Val([cshort]) + 1 & ""
        Else
            ss = "01"
            sy = Val(year2) + 1 & ""
        End If

        ' sstrsql covers the selected months, and sstastrsql runs from 1 January to the same end.
        ' Both carry StrAddsql.
        Dim sstrsql = " and finvoucher.voucherdate>='" & year1 & "-" & bshort & "-01 00:00:00.000' and finvoucher.voucherdate<'" & sy & "-" & ss & "-01 00:00:00.000'" & StrAddsql '主营利润当前月
        Dim sstastrsql = " and finvoucher.voucherdate>='" & year1 & "-01-01 00:00:00.000' and finvoucher.voucherdate<'" & sy & "-" & ss & "-01 00:00:00.000'" & StrAddsql '主营利润

        Dim strsqls As String
        ' Unlike NewPlanReport, subquery a is also grouped by year and month. dttemp therefore has
        ' one row per cost centre per month, with d1 and d2, and the year-to-date columns from b
        ' repeat on each of that centre's month rows. The right join keeps a centre with no period
        ' activity as a single row with NULL d1 and d2, which Val reads as year 0 and month 0.
        strsqls = "select  * from (select  VouCostCenterNo v1,year(finvoucher.voucherdate) d1,month(finvoucher.voucherdate) d2,sum(case when FinFeeTypeNo like '%5101%' then VouCreditFee-VouDebitFee else 0 end) zhushounew,sum(case when FinFeeTypeNo like '%5102%' then VouCreditFee-VouDebitFee else 0 end) incomenew,"
        strsqls = strsqls & "  sum(case when FinFeeTypeNo like '%5401%' then VouDebitFee-VouCreditFee else 0 end) zhuninew,sum(case when FinFeeTypeNo like '%5402%' then VouDebitFee-VouCreditFee else 0 end ) costnew from FinVoucherFee ,FinVoucher,MTProfitCenter where VouCostCenterNo=MTProfitCenter.ProfitCenterNo and    FinVoucherFee.VoucherID =FinVoucher.VoucherID  "
        strsqls = strsqls & "  " & sstrsql & "  group by VouCostCenterNo,year(finvoucher.voucherdate),month(finvoucher.voucherdate) )a right join (select  VouCostCenterNo v2,sum(case when FinFeeTypeNo like '%5101%' then VouCreditFee-VouDebitFee else 0 end) zhushou,sum(case when FinFeeTypeNo like '%5102%' then VouCreditFee-VouDebitFee else 0 end) income,"
        strsqls = strsqls & " sum(case when FinFeeTypeNo like '%5401%' then VouDebitFee-VouCreditFee else 0 end)zhuni,sum(case when FinFeeTypeNo like '%5402%' then VouDebitFee-VouCreditFee else 0 end ) cost from FinVoucherFee ,FinVoucher ,MTProfitCenter where VouCostCenterNo=MTProfitCenter.ProfitCenterNo and   FinVoucherFee.VoucherID =FinVoucher.VoucherID  "
        strsqls = strsqls & "    " & sstastrsql & "   group by VouCostCenterNo)b on a.v1=b.v2    order by a.d1,a.d2" '当期主营利润
        Dim dttemp As DataTable = G_objService.DB_ExecSelectSQLTable(strsqls, False)
        ' The early exit on no data happens before getNewdt, so dt is left as the caller passed
        ' it.
        If dttemp.Rows.Count = 0 Then
            Eorr = "无数据源，请重新输入数据检索条件"
            Return False
        Else
            Dim hsstrsql As String
            Dim hsstastrsql As String
            ' These SvcAccount rows use the same CreditDebitType 0 and FeeObjectNo '4429' filter
            ' as NewPlanReport. They are also split by year and month, so each m1 can be matched
            ' to one month row, while m2 is the year-to-date sum per centre.
            hsstrsql = " and svcaccount.lockfeedate>='" & year1 & "-" & bshort & "-01 00:00:00.000' and svcaccount.lockfeedate<'" & sy & "-" & ss & "-01 00:00:00.000'" '收入 
            hsstastrsql = " and svcaccount.lockfeedate>='" & year1 & "-01-01 00:00:00.000' and svcaccount.lockfeedate<'" & sy & "-" & ss & "-01 00:00:00.000'"   '收入
            Dim hstrsql As String
            hstrsql = "select * from (select  Costcenter VouCostCenterNo,year(svcaccount.lockfeedate) d1,month(svcaccount.lockfeedate) d2,SUM(TotalFeeAmount) m1 from SvcAccount,FinVoucher" '收入
            hstrsql = hstrsql & " ,MTProfitCenter where Costcenter=MTProfitCenter.ProfitCenterNo and  SvcAccount.AccVoucherID =FinVoucher.VoucherID and  CreditDebitType=0 and FeeObjectNo='4429' " & hsstrsql '收入
            hstrsql = hstrsql & " group by Costcenter,year(svcaccount.lockfeedate),month(svcaccount.lockfeedate) )a left join (select  Costcenter Costcenter1,SUM(TotalFeeAmount) m2 from SvcAccount,FinVoucher " '收入 
            hstrsql = hstrsql & "  ,MTProfitCenter where Costcenter=MTProfitCenter.ProfitCenterNo and  SvcAccount.AccVoucherID =FinVoucher.VoucherID and  CreditDebitType=0 and FeeObjectNo='4429' " & hsstastrsql '收入
            hstrsql = hstrsql & "group by Costcenter)b on a.VouCostCenterNo=b.Costcenter1 "
            Dim dthstrsql As DataTable = G_objService.DB_ExecSelectSQLTable(hstrsql, False)

            ' The prior-year windows keep the same months and take one from both years. Val
            ' converts the year text before the subtraction.
            Dim strstr As String
            strstr = " and finvoucher.voucherdate>='" & Val(year1) - 1 & "-" & bshort & "-01 00:00:00.000' and finvoucher.voucherdate<'" & Val(sy) - 1 & "-" & ss & "-01 00:00:00.000'"
            Dim statstr As String
            statstr = " and finvoucher.voucherdate>='" & Val(year1) - 1 & "-01-01 00:00:00.000' and finvoucher.voucherdate<'" & Val(sy) - 1 & "-" & ss & "-01 00:00:00.000'"
            '上一年同期主营收入
            Dim strsqlss As String
            ' dtold is the prior-year voucher query, with the same shape and column names as
            ' dttemp.
            strsqlss = "select  * from (select  VouCostCenterNo v1,year(finvoucher.voucherdate) d1,month(finvoucher.voucherdate) d2,sum(case when FinFeeTypeNo like '%5101%' then VouCreditFee-VouDebitFee else 0 end) zhushounew,sum(case when FinFeeTypeNo like '%5102%' then VouCreditFee-VouDebitFee else 0 end) incomenew,"
            strsqlss = strsqlss & "  sum(case when FinFeeTypeNo like '%5401%' then VouDebitFee-VouCreditFee else 0 end) zhuninew,sum(case when FinFeeTypeNo like '%5402%' then VouDebitFee-VouCreditFee else 0 end ) costnew from FinVoucherFee ,FinVoucher   ,MTProfitCenter where VouCostCenterNo=MTProfitCenter.ProfitCenterNo and    FinVoucherFee.VoucherID =FinVoucher.VoucherID  "
            strsqlss = strsqlss & "  " & strstr & "  group by VouCostCenterNo,year(finvoucher.voucherdate) ,month(finvoucher.voucherdate) )a right join (select  VouCostCenterNo v2,sum(case when FinFeeTypeNo like '%5101%' then VouCreditFee-VouDebitFee else 0 end) zhushou,sum(case when FinFeeTypeNo like '%5102%' then VouCreditFee-VouDebitFee else 0 end) income,"
            strsqlss = strsqlss & " sum(case when FinFeeTypeNo like '%5401%' then VouDebitFee-VouCreditFee else 0 end)zhuni,sum(case when FinFeeTypeNo like '%5402%' then VouDebitFee-VouCreditFee else 0 end ) cost from FinVoucherFee ,FinVoucher   ,MTProfitCenter where VouCostCenterNo=MTProfitCenter.ProfitCenterNo and   FinVoucherFee.VoucherID =FinVoucher.VoucherID "
            strsqlss = strsqlss & "    " & statstr & "   group by VouCostCenterNo)b on a.v1=b.v2   order by a.d1,a.d2"
            Dim dtold As DataTable = G_objService.DB_ExecSelectSQLTable(strsqlss, False)
            Dim hsstrsqls As String
            Dim hsstastrsqls As String
            ' dthstrsqls is the prior-year SvcAccount query, split by month in the same way as
            ' dthstrsql.
            hsstrsqls = " and svcaccount.lockfeedate>='" & Val(year1) - 1 & "-" & bshort & "-01 00:00:00.000' and svcaccount.lockfeedate<'" & Val(sy) - 1 & "-" & ss & "-01 00:00:00.000'" '收入 
            hsstastrsqls = " and svcaccount.lockfeedate>='" & Val(year1) - 1 & "-01-01 00:00:00.000' and svcaccount.lockfeedate<'" & Val(sy) - 1 & "-" & ss & "-01 00:00:00.000'"   '收入
            Dim hstrsqls As String
            hstrsqls = "select * from (select  Costcenter VouCostCenterNo,year(svcaccount.lockfeedate) d1,month(svcaccount.lockfeedate) d2,SUM(TotalFeeAmount) m1 from SvcAccount,FinVoucher" '收入
            hstrsqls = hstrsqls & "  ,MTProfitCenter where Costcenter=MTProfitCenter.ProfitCenterNo and  SvcAccount.AccVoucherID =FinVoucher.VoucherID and  CreditDebitType=0 and FeeObjectNo='4429' " & hsstrsqls '收入
            hstrsqls = hstrsqls & " group by Costcenter,year(svcaccount.lockfeedate),month(svcaccount.lockfeedate))a left join (select  Costcenter Costcenter1,SUM(TotalFeeAmount) m2 from SvcAccount,FinVoucher " '收入 
            hstrsqls = hstrsqls & "  ,MTProfitCenter where Costcenter=MTProfitCenter.ProfitCenterNo and  SvcAccount.AccVoucherID =FinVoucher.VoucherID and  CreditDebitType=0 and FeeObjectNo='4429' " & hsstastrsqls '收入
            hstrsqls = hstrsqls & "group by Costcenter)b on a.VouCostCenterNo=b.Costcenter1"
            Dim dthstrsqls As DataTable = G_objService.DB_ExecSelectSQLTable(hstrsqls, False)
            Dim strsqlsPlan As String
            '当年计划数
            strsqlsPlan = ""
            ' dtstrsqlsPlan holds the plan per centre per month of the selected range for year1.
            ' It is left-joined to the prior year's plan for the same centre and month, and
            ' filtered by StrAddsqls.
            strsqlsPlan = "select * from (select SalesPlansessionNo,sum(SalesPlanAmount)  SalesPlanAmount,sum(SalesPlanMarginAcount) SalesPlanMarginAcount,SalesPlanYear,SalesPlanMonth SalesPlanMonth from SvcSalesPlan   ,MTProfitCenter where SvcSalesPlan.SalesPlansessionNo =MTProfitCenter.ProfitCenterNo and  SalesPlanYear='" & year1 & "' and SalesPlanMonth>='" & Val(bshort) & "' and SalesPlanMonth<='" & Val([cshort]) & "'" & StrAddsqls
            strsqlsPlan = strsqlsPlan & " group by SalesPlansessionNo,SalesPlanYear,SvcSalesPlan.SalesPlanMonth)SvcSalesPlan left join (select SalesPlansessionNo onSalesPlansessionNo,sum(SalesPlanAmount)  onSalesPlanAmount,sum(SalesPlanMarginAcount) onSalesPlanMarginAcount,"
            strsqlsPlan = strsqlsPlan & " SalesPlanYear onSalesPlanYear,SalesPlanMonth onSalesPlanMonth from SvcSalesPlan   ,MTProfitCenter where SvcSalesPlan.SalesPlansessionNo =MTProfitCenter.ProfitCenterNo and   SalesPlanYear='" & Val(year1) - 1 & "' and SalesPlanMonth>='" & Val(bshort) & "' and SalesPlanMonth<='" & Val([cshort]) & "'" & StrAddsqls
            strsqlsPlan = strsqlsPlan & " group by SalesPlansessionNo,SalesPlanYear,SvcSalesPlan.SalesPlanMonth)nexts on SvcSalesPlan. SalesPlanMonth=nexts.onSalesPlanMonth "
            strsqlsPlan = strsqlsPlan & " and SvcSalesPlan.SalesPlansessionNo=nexts.OnSalesPlansessionNo and SvcSalesPlan.SalesPlanYear =nexts.onSalesPlanYear+1"
            Dim dtstrsqlsPlan As DataTable = G_objService.DB_ExecSelectSQLTable(strsqlsPlan, False)
            Dim strsqlstotalPlan As String
            '当年累计计划数
            strsqlstotalPlan = ""
            ' dtstrsqlstotalPlan holds the plan per centre per month from month 1 up to the end
            ' month of year1.
            strsqlstotalPlan = "select * from (select SalesPlansessionNo,sum(SalesPlanAmount)  SalesPlanAmount,sum(SalesPlanMarginAcount) SalesPlanMarginAcount,SalesPlanYear,sum(SalesPlanMonth) SalesPlanMonth from SvcSalesPlan    ,MTProfitCenter where SvcSalesPlan.SalesPlansessionNo =MTProfitCenter.ProfitCenterNo and   SalesPlanYear='" & year1 & "' and SalesPlanMonth>='1' and SalesPlanMonth<='" & Val([cshort]) & "'" & StrAddsqls
            strsqlstotalPlan = strsqlstotalPlan & " group by SalesPlansessionNo,SalesPlanYear,SvcSalesPlan.SalesPlanMonth)SvcSalesPlan left join (select SalesPlansessionNo onSalesPlansessionNo,sum(SalesPlanAmount)  onSalesPlanAmount,sum(SalesPlanMarginAcount) onSalesPlanMarginAcount,"
            strsqlstotalPlan = strsqlstotalPlan & " SalesPlanYear onSalesPlanYear,sum(SalesPlanMonth) onSalesPlanMonth from SvcSalesPlan   ,MTProfitCenter where SvcSalesPlan.SalesPlansessionNo =MTProfitCenter.ProfitCenterNo and   SalesPlanYear='" & Val(year1) - 1 & "' and SalesPlanMonth>='1' and SalesPlanMonth<='" & Val([cshort]) & "'" & StrAddsqls
            strsqlstotalPlan = strsqlstotalPlan & " group by SalesPlansessionNo,SalesPlanYear,SvcSalesPlan.SalesPlanMonth)nexts on SvcSalesPlan. SalesPlanMonth=nexts.onSalesPlanMonth "
            strsqlstotalPlan = strsqlstotalPlan & " and SvcSalesPlan.SalesPlansessionNo=nexts.OnSalesPlansessionNo and SvcSalesPlan.SalesPlanYear =nexts.onSalesPlanYear+1"
            Dim dtstrsqlstotalPlan As DataTable = G_objService.DB_ExecSelectSQLTable(strsqlstotalPlan, False)
            Dim STRSPLAN As String
            '全年计划数
            STRSPLAN = "select  SalesPlansessionNo,sum(SalesPlanAmount)  SalesPlanAmount,sum(SalesPlanMarginAcount) SalesPlanMarginAcount,SalesPlanYear,sum(SalesPlanMonth) SalesPlanMonth from SvcSalesPlan  ,mtprofitcenter  where MTProfitCenter.ProfitCenterNo=SalesPlansessionNo and SalesPlanYear='" & year1 & "' " & StrAddsqls
            STRSPLAN = STRSPLAN & " group by SalesPlansessionNo,SalesPlanYear"
            Dim dtPLAN As DataTable = G_objService.DB_ExecSelectSQLTable(STRSPLAN, False)

            ' dtnew holds one row per cost centre and month. It has the same amount columns as
            ' NewPlanReport's working table plus Year and Month. Its columns are untyped, so
            ' numbers are stored as text and read back through Val.
            Dim dtnew As New DataTable
            ' getNewdt is given the month count here. The code below writes amoney0 onward and
            ' rows up to 42 of dt, so the layout it builds must provide those columns and rows.
            Call getNewdt(dt, year1, lshort)

            dtnew.Columns.Add("Session")
            dtnew.Columns.Add("Year")
            dtnew.Columns.Add("Month")
            dtnew.Columns.Add("salesmoney")
            dtnew.Columns.Add("plansalesmoney")
            dtnew.Columns.Add("onsalesmoney")
            dtnew.Columns.Add("marginmoney")
            dtnew.Columns.Add("marginPlanmoney")
            dtnew.Columns.Add("onmarginmoney")

            dtnew.Columns.Add("totalSalesMoney")
            dtnew.Columns.Add("totalPlanMoney")
            dtnew.Columns.Add("ontotalSalesMoney")
            dtnew.Columns.Add("annualsalesplan")

            dtnew.Columns.Add("totalmarginmoney")
            dtnew.Columns.Add("totalmarginPlanmoney")
            dtnew.Columns.Add("ontotalmarginMoney")
            dtnew.Columns.Add("annualMarginplan")
            ' Each dttemp row becomes one dtnew row. V2 is trimmed so it compares equal to the
            ' trimmed centre codes of the lookups below. Centre "044" leaves incomenew out of the
            ' month figures. Plan and prior-year columns start at 0.
            For nnshort = 0 To dttemp.Rows.Count - 1
                Dim dr As DataRow
                dr = dtnew.NewRow
                dr("Session") = Trim(dttemp.Rows(nnshort)("V2").ToString)
                If dr("Session") = "044" Then
                    dr("salesmoney") = Val(dttemp.Rows(nnshort)("zhushounew").ToString) - Val(dttemp.Rows(nnshort)("costnew").ToString) '主营收入
                    dr("totalSalesMoney") = Val(dttemp.Rows(nnshort)("zhushou").ToString) + Val(dttemp.Rows(nnshort)("income").ToString) - Val(dttemp.Rows(nnshort)("cost").ToString) '累积
                    dr("marginmoney") = Val(dttemp.Rows(nnshort)("zhushounew").ToString) - Val(dttemp.Rows(nnshort)("costnew").ToString) - Val(dttemp.Rows(nnshort)("zhuninew").ToString) '主营利润
                    dr("totalmarginMoney") = Val(dttemp.Rows(nnshort)("zhushou").ToString) + Val(dttemp.Rows(nnshort)("income").ToString) - Val(dttemp.Rows(nnshort)("cost").ToString) - Val(dttemp.Rows(nnshort)("zhuni").ToString) '累积
                Else
                    dr("salesmoney") = Val(dttemp.Rows(nnshort)("zhushounew").ToString) + Val(dttemp.Rows(nnshort)("incomenew").ToString) - Val(dttemp.Rows(nnshort)("costnew").ToString) '主营收入
                    dr("totalSalesMoney") = Val(dttemp.Rows(nnshort)("zhushou").ToString) + Val(dttemp.Rows(nnshort)("income").ToString) - Val(dttemp.Rows(nnshort)("cost").ToString) '累积
                    dr("marginmoney") = Val(dttemp.Rows(nnshort)("zhushounew").ToString) + Val(dttemp.Rows(nnshort)("incomenew").ToString) - Val(dttemp.Rows(nnshort)("costnew").ToString) - Val(dttemp.Rows(nnshort)("zhuninew").ToString) '主营利润
                    dr("totalmarginMoney") = Val(dttemp.Rows(nnshort)("zhushou").ToString) + Val(dttemp.Rows(nnshort)("income").ToString) - Val(dttemp.Rows(nnshort)("cost").ToString) - Val(dttemp.Rows(nnshort)("zhuni").ToString) '累积
                End If
                ' Year and Month come from d1 and d2. They are the keys for the lookups below and
                ' for the month filter that fills dt.
                dr("Year") = Val(dttemp.Rows(nnshort)("d1").ToString) '年

                dr("Month") = Val(dttemp.Rows(nnshort)("d2").ToString) '月
                dr("plansalesmoney") = 0 '主营收入-本月计划数
                dr("onsalesmoney") = 0 '主营收入-本月上年同期数
                dr("marginPlanmoney") = 0 '主营利润-本月计划数
                dr("onmarginmoney") = 0 '主营利润-本月上年同期数

                dr("totalPlanMoney") = 0 '主营收入-累积计划
                dr("ontotalSalesMoney") = 0 '主营收入-去年累积
                dr("annualsalesplan") = 0 '全年计划数', 主营收入
                dr("totalmarginPlanmoney") = 0 '主营利润-累积计划
                dr("ontotalmarginMoney") = 0 '主营利润-去年累积
                dr("annualMarginplan") = 0 '全年计划数', 主营利润
                dtnew.Rows.Add(dr)
            Next
            '实际金额
            For n = 0 To dtnew.Rows.Count - 1
                '收入
                Dim aryDr1 = From r In dthstrsql.AsEnumerable Where Trim(r("VouCostCenterNo").ToString) = dtnew.Rows(n)("Session").ToString And Val(r("d1").ToString) = Val(dtnew.Rows(n)("Year").ToString) And Val(r("d2").ToString) = Val(dtnew.Rows(n)("Month").ToString) Select r
                If aryDr1.ToList.Count > 0 Then
                    '主营收入-本月实际数

                    dtnew.Rows(n)("salesmoney") = Format((Val(dtnew.Rows(n)("salesmoney")) + Val(aryDr1.First.Item("m1").ToString)) / 10000, "0.00")
                    dtnew.Rows(n)("totalSalesMoney") = Format(Val(dtnew.Rows(n)("totalSalesMoney")) / 10000, "0.00")
                    dtnew.Rows(n)("marginmoney") = Format((Val(dtnew.Rows(n)("marginmoney")) + Val(aryDr1.First.Item("m1").ToString)) / 10000, "0.00")
                    dtnew.Rows(n)("totalmarginMoney") = Format(Val(dtnew.Rows(n)("totalmarginMoney")) / 10000, "0.00")

                Else
                    dtnew.Rows(n)("salesmoney") = Format(Val(dtnew.Rows(n)("salesmoney")) / 10000, "0.00") '主营收入-本月实际数
                    dtnew.Rows(n)("totalSalesMoney") = Format(Val(dtnew.Rows(n)("totalSalesMoney")) / 10000, "0.00")
                    dtnew.Rows(n)("marginmoney") = Format(Val(dtnew.Rows(n)("marginmoney")) / 10000, "0.00") '主营利润-本月实际数
                    dtnew.Rows(n)("totalmarginMoney") = Format(Val(dtnew.Rows(n)("totalmarginMoney")) / 10000, "0.00")

                End If

                '上一年
                Dim aryDr = From r In dtold.AsEnumerable Where Trim(r("v2").ToString) = dtnew.Rows(n)("Session").ToString And Val(r("d2").ToString) = Val(dtnew.Rows(n)("Month").ToString) Select r
                If aryDr.ToList.Count > 0 Then
                    If dtnew.Rows(n)("Session").ToString = "044" Then
                        dtnew.Rows(n)("onsalesmoney") = Val(aryDr.First.Item("zhushounew").ToString) - Val(aryDr.First.Item("costnew").ToString) '主营收入-上年金额
                        dtnew.Rows(n)("onmarginmoney") = Val(aryDr.First.Item("zhushounew").ToString) - Val(aryDr.First.Item("costnew").ToString) - Val(aryDr.First.Item("zhuninew").ToString) '主营利润-上年金额
                    Else
                        dtnew.Rows(n)("onsalesmoney") = Val(aryDr.First.Item("zhushounew").ToString) + Val(aryDr.First.Item("incomenew").ToString) - Val(aryDr.First.Item("costnew").ToString) '主营收入-上年金额
                        dtnew.Rows(n)("onmarginmoney") = Val(aryDr.First.Item("zhushounew").ToString) + Val(aryDr.First.Item("incomenew").ToString) - Val(aryDr.First.Item("costnew").ToString) - Val(aryDr.First.Item("zhuninew").ToString) '主营利润-上年金额
                    End If


                End If
                '上一年收入
                Dim aryDrOld1 = From r In dthstrsqls.AsEnumerable Where Trim(r("VouCostCenterNo").ToString) = dtnew.Rows(n)("Session").ToString And Val(r("d2").ToString) = Val(dtnew.Rows(n)("Month").ToString) Select r
                If aryDrOld1.ToList.Count > 0 Then
                    dtnew.Rows(n)("onsalesmoney") = Format((Val(dtnew.Rows(n)("onsalesmoney")) + Val(aryDrOld1.First.Item("m1").ToString)) / 10000, "0.00") '主营收入-上年金额
                    dtnew.Rows(n)("onmarginmoney") = Format((Val(dtnew.Rows(n)("onmarginmoney")) + Val(aryDrOld1.First.Item("m1").ToString)) / 10000, "0.00") '主营利润-上年金额
                Else
                    dtnew.Rows(n)("onsalesmoney") = Format(Val(dtnew.Rows(n)("onsalesmoney")) / 10000, "0.00") '主营收入-上年金额
                    dtnew.Rows(n)("onmarginmoney") = Format(Val(dtnew.Rows(n)("onmarginmoney")) / 10000, "0.00") '主营利润-上年金额
                End If

                '累计计划数
                Dim aryDr3 = From r In dtstrsqlstotalPlan.AsEnumerable Where r("SalesPlansessionNo").ToString = dtnew.Rows(n)("Session").ToString And Val(r("SalesPlanYear").ToString) = Val(dtnew.Rows(n)("Year").ToString) And Val(r("SalesPlanMonth").ToString) = Val(dtnew.Rows(n)("Month").ToString) Select r
                If aryDr3.ToList.Count > 0 Then
                    '累积计划数
                    dtnew.Rows(n)("totalplanMoney") = Format(Val(aryDr3.First.Item("SalesPlanAmount").ToString), "0.00")
                    dtnew.Rows(n)("totalmarginPlanmoney") = Format(Val(aryDr3.First.Item("SalesPlanMarginAcount").ToString), "0.00")

                End If
                '计划数
                Dim aryDr2 = From r In dtstrsqlsPlan.AsEnumerable Where r("SalesPlansessionNo").ToString = dtnew.Rows(n)("Session").ToString And Val(r("SalesPlanYear").ToString) = Val(dtnew.Rows(n)("Year").ToString) And Val(r("SalesPlanMonth").ToString) = Val(dtnew.Rows(n)("Month").ToString) Select r
                If aryDr2.ToList.Count > 0 Then
                    dtnew.Rows(n)("plansalesmoney") = Format(Val(aryDr2.First.Item("SalesPlanAmount").ToString), "0.00") '主营收入-本月计划数
                    dtnew.Rows(n)("marginPlanmoney") = Format(Val(aryDr2.First.Item("SalesPlanMarginAcount").ToString), "0.00") '主营利润-本月计划数
                    '本月计划数

                End If

            Next
            '名细数据


            If dtnew.Rows.Count > 0 Then
                Dim i As Integer
                ' Offset m selects month bshort + m from dtnew through RowFilter; the string month
                ' plus a number yields a number. Each centre in that month is summed into column
                ' amoney m of dt rows 0, 1, 3, 7, 8 and 10. For months 3 to 5, month 3 goes to
                ' amoney0, month 4 to amoney1 and month 5 to amoney2.
                For m = 0 To lshort
                    Dim dtMonth As DataTable
                    dtnew.DefaultView.RowFilter = "year ='" & year1 & "' and Month=" & Val(bshort + m) & " "
                    dtMonth = dtnew.DefaultView.ToTable
                    For i = 0 To dtMonth.Rows.Count - 1
                        dt.Rows(0)("amoney" & m & "") = Val(dt.Rows(0)("amoney" & m & "")) + Val(dtMonth.Rows(i)("salesmoney")) ' '主营收入-本月实际数
                        dt.Rows(1)("amoney" & m & "") = Val(dt.Rows(1)("amoney" & m & "")) + Val(dtMonth.Rows(i)("plansalesmoney")) '主营收入-本月计划数
                        dt.Rows(3)("amoney" & m & "") = Val(dt.Rows(3)("amoney" & m & "")) + Val(dtMonth.Rows(i)("onsalesmoney")) ' 主营收入-上年金额
                        dt.Rows(7)("amoney" & m & "") = Val(dt.Rows(7)("amoney" & m & "")) + Val(dtMonth.Rows(i)("marginmoney")) '主营利润-本月实际数
                        dt.Rows(8)("amoney" & m & "") = Val(dt.Rows(8)("amoney" & m & "")) + Val(dtMonth.Rows(i)("marginPlanmoney")) '主营利润-本月计划数
                        dt.Rows(10)("amoney" & m & "") = Val(dt.Rows(10)("amoney" & m & "")) + Val(dtMonth.Rows(i)("onmarginmoney")) '主营利润-上年金额
                    Next
                Next
                ' Each month column gets the same derived rows as NewPlanReport's totals. A zero
                ' divisor is replaced by 1, and growth rows subtract 100. Rows 16 and 18 are
                ' differences of ratios, computed before the "%" suffix is appended at the end of
                ' the pass.
                For n = 0 To lshort - 1
                    dt.Rows(2)("amoney" & n & "") = Format(Val(dt.Rows(0)("amoney" & n & "")) / IIf(Val(dt.Rows(1)("amoney" & n & "")) = 0, 1, dt.Rows(1)("amoney" & n & "")) * 100, "0.00") '主营收入计划百分比
                    dt.Rows(4)("amoney" & n & "") = Format(Val(dt.Rows(0)("amoney" & n & "")) / IIf(Val(dt.Rows(3)("amoney" & n & "")) = 0, 1, dt.Rows(3)("amoney" & n & "")) * 100 - 100, "0.00") '主营收入同期百分比
                    dt.Rows(9)("amoney" & n & "") = Format(Val(dt.Rows(7)("amoney" & n & "")) / IIf(Val(dt.Rows(8)("amoney" & n & "")) = 0, 1, dt.Rows(8)("amoney" & n & "")) * 100, "0.00") '主营利润计划百分比
                    dt.Rows(11)("amoney" & n & "") = Format(Val(dt.Rows(7)("amoney" & n & "")) / IIf(Val(dt.Rows(10)("amoney" & n & "")) = 0, 1, dt.Rows(10)("amoney" & n & "")) * 100 - 100, "0.00") '主营利润同期百分比
                    '累积
                    dt.Rows(14)("amoney" & n & "") = Format(Val(dt.Rows(7)("amoney" & n & "")) / IIf(Val(dt.Rows(0)("amoney" & n & "")) = 0, 1, dt.Rows(0)("amoney" & n & "")) * 100, "0.00") '主营利润占收入比
                    dt.Rows(15)("amoney" & n & "") = Format(Val(dt.Rows(8)("amoney" & n & "")) / IIf(Val(dt.Rows(1)("amoney" & n & "")) = 0, 1, dt.Rows(1)("amoney" & n & "")) * 100, "0.00") '计划
                    '全年收入 主营收入,主营利润

                    dt.Rows(16)("amoney" & n & "") = Format(Val(dt.Rows(14)("amoney" & n & "")) - Val(dt.Rows(15)("amoney" & n & "")), "0.00")

                    dt.Rows(17)("amoney" & n & "") = Format(Val(dt.Rows(10)("amoney" & n & "")) / IIf(Val(dt.Rows(3)("amoney" & n & "")) = 0, 1, dt.Rows(3)("amoney" & n & "")) * 100, "0.00")
                    dt.Rows(18)("amoney" & n & "") = Format(Val(dt.Rows(14)("amoney" & n & "")) - Val(dt.Rows(17)("amoney" & n & "")), "0.00")

                    dt.Rows(2)("amoney" & n & "") = "" & dt.Rows(2)("amoney" & n & "") & "%"
                    dt.Rows(4)("amoney" & n & "") = "" & dt.Rows(4)("amoney" & n & "") & "%"
                    dt.Rows(9)("amoney" & n & "") = "" & dt.Rows(9)("amoney" & n & "") & "%"
                    dt.Rows(11)("amoney" & n & "") = "" & dt.Rows(11)("amoney" & n & "") & "%"
                    dt.Rows(14)("amoney" & n & "") = "" & dt.Rows(14)("amoney" & n & "") & "%"
                    dt.Rows(15)("amoney" & n & "") = "" & dt.Rows(15)("amoney" & n & "") & "%"
                    dt.Rows(16)("amoney" & n & "") = "" & dt.Rows(16)("amoney" & n & "") & "%"
                    dt.Rows(17)("amoney" & n & "") = "" & dt.Rows(17)("amoney" & n & "") & "%"
                    dt.Rows(18)("amoney" & n & "") = "" & dt.Rows(18)("amoney" & n & "") & "%"

                Next

                Dim dtTotal As New DataTable '总预算计划数
                ' NewPlanReport runs over the same range into a fresh table. If it rejects the
                ' range or finds no data, it returns before building its layout, dtTotal stays
                ' empty and nothing is copied. It receives an empty StrAddsqls, so its plan
                ' figures are not narrowed by the caller's plan filter. Its return value and error
                ' text are not used.
                Call NewPlanReport(ltype, Begintime, Overtime, StrAddsql, dtTotal, "", "")
                '总计划数
                If dtTotal.Rows.Count > 0 Then
                    ' Copies totalmoney for rows 0 to 18, already scaled and given "%" where
                    ' NewPlanReport applies it.
                    For i = 0 To dtTotal.Rows.Count - 1
                        dt.Rows(0)("totalmoney") = dtTotal.Rows(0)("totalmoney")
                        dt.Rows(1)("totalmoney") = dtTotal.Rows(1)("totalmoney")
                        dt.Rows(2)("totalmoney") = dtTotal.Rows(2)("totalmoney")
                        dt.Rows(3)("totalmoney") = dtTotal.Rows(3)("totalmoney")
                        dt.Rows(4)("totalmoney") = dtTotal.Rows(4)("totalmoney")
                        dt.Rows(5)("totalmoney") = dtTotal.Rows(5)("totalmoney")
                        dt.Rows(6)("totalmoney") = dtTotal.Rows(6)("totalmoney")
                        dt.Rows(7)("totalmoney") = dtTotal.Rows(7)("totalmoney")
                        dt.Rows(8)("totalmoney") = dtTotal.Rows(8)("totalmoney")
                        dt.Rows(9)("totalmoney") = dtTotal.Rows(9)("totalmoney")
                        dt.Rows(10)("totalmoney") = dtTotal.Rows(10)("totalmoney")
                        dt.Rows(11)("totalmoney") = dtTotal.Rows(11)("totalmoney")
                        dt.Rows(12)("totalmoney") = dtTotal.Rows(12)("totalmoney")
                        dt.Rows(13)("totalmoney") = dtTotal.Rows(13)("totalmoney")
                        dt.Rows(14)("totalmoney") = dtTotal.Rows(14)("totalmoney")
                        dt.Rows(15)("totalmoney") = dtTotal.Rows(15)("totalmoney")
                        dt.Rows(16)("totalmoney") = dtTotal.Rows(16)("totalmoney")
                        dt.Rows(17)("totalmoney") = dtTotal.Rows(17)("totalmoney")
                        dt.Rows(18)("totalmoney") = dtTotal.Rows(18)("totalmoney")
                    Next
                End If
                '费用分摊
                Dim dtfee As DataTable
                dtfee = New DataTable
                ' PlanReportfee fills dtfee with fee figures. The loop below expects its rows to
                ' carry year, Month and every fee column read there. It is called with 0 as the
                ' first argument and strsql1 as the last.
                Call PlanReportfee(0, Begintime, Overtime, StrAddsql, dtfee, "", strsql1)
                If dtfee IsNot Nothing Then
                    If dtfee.Rows.Count > 0 Then
                        ' Fees use the same month bucketing as the actuals. Division binds tighter
                        ' than +, so only the new amount is divided by 10000; a cell holding
                        ' "1.50" plus 25000 becomes "4.00". Rows 19, 24 and 29 are actual, rows
                        ' 20, 25 and 30 plan, and rows 22, 27 and 32 prior year. Rows 39 and 40
                        ' are the current and prior bonus.
                        For m = 0 To lshort
                            dtfee.DefaultView.RowFilter = "year ='" & year1 & "' and Month=" & Val(bshort + m) & " "
                            Dim dtMonth As DataTable
                            dtMonth = dtfee.DefaultView.ToTable
                            For i = 0 To dtMonth.Rows.Count - 1
                                dt.Rows(19)("amoney" & m & "") = Format(Val(dt.Rows(19)("amoney" & m & "")) + Val(dtMonth.Rows(i)("FeeTaxMoney")) / 10000, "0.00") '总附加税金额
                                dt.Rows(20)("amoney" & m & "") = Format(Val(dt.Rows(20)("amoney" & m & "")) + Val(dtMonth.Rows(i)("PlanFeeTaxMoney")) / 10000, "0.00") ''总附加税金额-计划数
                                dt.Rows(22)("amoney" & m & "") = Format(Val(dt.Rows(22)("amoney" & m & "")) + Val(dtMonth.Rows(i)("onFeeTaxMoney")) / 10000, "0.00") ''总附加税金额-上年同期

                                dt.Rows(24)("amoney" & m & "") = Format(Val(dt.Rows(24)("amoney" & m & "")) + Val(dtMonth.Rows(i)("ManagementMoney")) / 10000, "0.00") '管理费金额
                                dt.Rows(25)("amoney" & m & "") = Format(Val(dt.Rows(25)("amoney" & m & "")) + Val(dtMonth.Rows(i)("PlanManagementMoney")) / 10000, "0.00") '管理费金额-计划
                                dt.Rows(27)("amoney" & m & "") = Format(Val(dt.Rows(27)("amoney" & m & "")) + Val(dtMonth.Rows(i)("onManagementMoney")) / 10000, "0.00") '管理费金额-上年同期

                                dt.Rows(29)("amoney" & m & "") = Format(Val(dt.Rows(29)("amoney" & m & "")) + Val(dtMonth.Rows(i)("OperationMoney")) / 10000, "0.00") '营业部管理费金额
                                dt.Rows(30)("amoney" & m & "") = Format(Val(dt.Rows(30)("amoney" & m & "")) + Val(dtMonth.Rows(i)("PlanOperationMoney")) / 10000, "0.00") '营业部管理费金额-计划数
                                dt.Rows(32)("amoney" & m & "") = Format(Val(dt.Rows(32)("amoney" & m & "")) + Val(dtMonth.Rows(i)("onOperationMoney")) / 10000, "0.00") '营业部管理费金额-上年同期

                                dt.Rows(39)("amoney" & m & "") = Format(Val(dt.Rows(39)("amoney" & m & "")) + Val(dtMonth.Rows(i)("BonusMoney")) / 10000, "0.00") '奖金计提
                                dt.Rows(40)("amoney" & m & "") = Format(Val(dt.Rows(40)("amoney" & m & "")) + Val(dtMonth.Rows(i)("onBonusMoney")) / 10000, "0.00") '奖金计提-上年同期
                                ' On the last row of the end month, the year-to-date fee totals
                                ' are read from dtfee's Total columns at the same index i and
                                ' divided by 10000.
                                If Val(bshort) + m = Val([cshort]) And i = dtMonth.Rows.Count - 1 Then
                                    '增加总数
                                    dt.Rows(19)("totalmoney") = Format(Val(dtfee.Rows(i)("TotalFeeTaxMoney")) / 10000, "0.00") '总附加税金额
                                    dt.Rows(20)("totalmoney") = Format(Val(dtfee.Rows(i)("TotalPlanFeeTaxMoney")) / 10000, "0.00") ''总附加税金额-计划数
                                    dt.Rows(22)("totalmoney") = Format(Val(dtfee.Rows(i)("onTotalFeeTaxMoney")) / 10000, "0.00") ''总附加税金额-上年同期

                                    dt.Rows(24)("totalmoney") = Format(Val(dtfee.Rows(i)("TotalManagementMoney")) / 10000, "0.00") '管理费金额
                                    dt.Rows(25)("totalmoney") = Format(Val(dtfee.Rows(i)("TotalPlanManagementMoney")) / 10000, "0.00") '管理费金额-计划
                                    dt.Rows(27)("totalmoney") = Format(Val(dtfee.Rows(i)("onTotalManagementMoney")) / 10000, "0.00") '管理费金额-上年同期

                                    dt.Rows(29)("totalmoney") = Format(Val(dtfee.Rows(i)("TotalOperationMoney")) / 10000, "0.00") '营业部管理费金额
                                    dt.Rows(30)("totalmoney") = Format(Val(dtfee.Rows(i)("TotalPlanOperationMoney")) / 10000, "0.00") '营业部管理费金额-计划数
                                    dt.Rows(32)("totalmoney") = Format(Val(dtfee.Rows(i)("onTotalOperationMoney")) / 10000, "0.00") '营业部管理费金额-上年同期

                                    dt.Rows(39)("totalmoney") = Format(Val(dtfee.Rows(i)("TotalBonusMoney")) / 10000, "0.00") '奖金计提
                                    dt.Rows(40)("totalmoney") = Format(Val(dtfee.Rows(i)("onTotalBonusMoney")) / 10000, "0.00") '奖金计提-上年同期
                                End If

                            Next
                        Next
                        ' Per month column, rows 21, 26 and 31 are actual over plan, and rows 23,
                        ' 28 and 33 are growth over the prior year. A zero divisor is replaced by
                        ' 1.
                        For j = 0 To lshort - 1
                            dt.Rows(21)("amoney" & j & "") = Format(Val(dt.Rows(19)("amoney" & j & "")) / IIf(Val(dt.Rows(20)("amoney" & j & "")) <> 0, Val(dt.Rows(20)("amoney" & j & "")), 1) * 100, "0.00") '计划执行率
                            dt.Rows(23)("amoney" & j & "") = Format(Val(dt.Rows(19)("amoney" & j & "")) / IIf(Val(dt.Rows(22)("amoney" & j & "")) <> 0, Val(dt.Rows(22)("amoney" & j & "")), 1) * 100 - 100, "0.00") '比上同期增长
                            '管理费明细
                            dt.Rows(26)("amoney" & j & "") = Format(Val(dt.Rows(24)("amoney" & j & "")) / IIf(Val(dt.Rows(25)("amoney" & j & "")) <> 0, Val(dt.Rows(25)("amoney" & j & "")), 1) * 100, "0.00") '执行率
                            dt.Rows(28)("amoney" & j & "") = Format(Val(dt.Rows(24)("amoney" & j & "")) / IIf(Val(dt.Rows(27)("amoney" & j & "")) <> 0, Val(dt.Rows(27)("amoney" & j & "")), 1) * 100 - 100, "0.00") '比上同期增长
                            '营业部管理费明细
                            dt.Rows(31)("amoney" & j & "") = Format(Val(dt.Rows(29)("amoney" & j & "")) / IIf(Val(dt.Rows(30)("amoney" & j & "")) <> 0, Val(dt.Rows(30)("amoney" & j & "")), 1) * 100, "0.00") '执行率
                            dt.Rows(33)("amoney" & j & "") = Format(Val(dt.Rows(29)("amoney" & j & "")) / IIf(Val(dt.Rows(32)("amoney" & j & "")) <> 0, Val(dt.Rows(32)("amoney" & j & "")), 1) * 100 - 100, "0.00") '比上同期增长

                            ' Row 34 is margin (row 7) less the three fee rows, row 35 the same
                            ' from the plan rows, and row 37 the same from the prior-year rows.
                            ' Row 36 is row 34 over row 35, and row 38 is the growth of row 34
                            ' over row 37. Row 41 is bonus growth, and row 42 is row 34 less
                            ' bonus. Margin 50 with fees 5, 10 and 5 and bonus 8 gives row 34
                            ' "30.00" and row 42 "22.00".
                            dt.Rows(34)("amoney" & j & "") = Format(Val(dt.Rows(7)("amoney" & j & "")) - Val(dt.Rows(19)("amoney" & j & "")) - Val(dt.Rows(24)("amoney" & j & "")) - Val(dt.Rows(29)("amoney" & j & "")), "0.00") '经营性利润
                            dt.Rows(35)("amoney" & j & "") = Format(Val(dt.Rows(8)("amoney" & j & "")) - Val(dt.Rows(20)("amoney" & j & "")) - Val(dt.Rows(25)("amoney" & j & "")) - Val(dt.Rows(30)("amoney" & j & "")), "0.00") '经营性利润(计划)
                            dt.Rows(36)("amoney" & j & "") = Format(Val(dt.Rows(34)("amoney" & j & "")) / IIf(Val(dt.Rows(35)("amoney" & j & "")) <> 0, Val(dt.Rows(35)("amoney" & j & "")), 1) * 100, "0.00") '经营性利润占收入比

                            dt.Rows(37)("amoney" & j & "") = Format(Val(dt.Rows(10)("amoney" & j & "")) - Val(dt.Rows(22)("amoney" & j & "")) - Val(dt.Rows(27)("amoney" & j & "")) - Val(dt.Rows(32)("amoney" & j & "")), "0.00") '经营性利润-上年金额
                            dt.Rows(38)("amoney" & j & "") = Format(Val(dt.Rows(34)("amoney" & j & "")) / IIf(Val(dt.Rows(37)("amoney" & j & "")) <> 0, Val(dt.Rows(37)("amoney" & j & "")), 1) * 100 - 100, "0.00") '增长率
                            '去税后利润
                            dt.Rows(41)("amoney" & j & "") = Format(Val(dt.Rows(39)("amoney" & j & "")) / IIf(Val(dt.Rows(40)("amoney" & j & "")) <> 0, Val(dt.Rows(40)("amoney" & j & "")), 1) * 100 - 100, "0.00")
                            dt.Rows(42)("amoney" & j & "") = Format(Val(dt.Rows(7)("amoney" & j & "")) - Val(dt.Rows(19)("amoney" & j & "")) - Val(dt.Rows(24)("amoney" & j & "")) - Val(dt.Rows(29)("amoney" & j & "")) - Val(dt.Rows(39)("amoney" & j & "")), "0.00") ''去奖金利润

                            ' The "%" suffix is added last, so rows 36 and 38 read plain numbers
                            ' from rows 34, 35 and 37. Row 42 stays a plain amount.
                            dt.Rows(21)("amoney" & j & "") = "" & dt.Rows(21)("amoney" & j & "") & "%"
                            dt.Rows(23)("amoney" & j & "") = "" & dt.Rows(23)("amoney" & j & "") & "%"
                            '管理费
                            dt.Rows(26)("amoney" & j & "") = "" & dt.Rows(26)("amoney" & j & "") & "%"
                            dt.Rows(28)("amoney" & j & "") = "" & dt.Rows(28)("amoney" & j & "") & "%"
                            '营业部管理费
                            dt.Rows(31)("amoney" & j & "") = "" & dt.Rows(31)("amoney" & j & "") & "%"
                            dt.Rows(33)("amoney" & j & "") = "" & dt.Rows(33)("amoney" & j & "") & "%"

                            '经营性利润
                            dt.Rows(36)("amoney" & j & "") = "" & dt.Rows(36)("amoney" & j & "") & "%"
                            dt.Rows(38)("amoney" & j & "") = "" & dt.Rows(38)("amoney" & j & "") & "%"
                            dt.Rows(41)("amoney" & j & "") = "" & dt.Rows(41)("amoney" & j & "") & "%"
                            '去奖金利润
                            dt.Rows(42)("amoney" & j & "") = "" & dt.Rows(42)("amoney" & j & "") & ""
                        Next
                        '22行：合计-计算
                        dt.Rows(21)("totalmoney") = Format(Val(dt.Rows(19)("totalmoney")) / IIf(Val(dt.Rows(20)("totalmoney")) <> 0, Val(dt.Rows(20)("totalmoney")), 1) * 100, "0.00") '计划执行率
                        dt.Rows(23)("totalmoney") = Format(Val(dt.Rows(19)("totalmoney")) / IIf(Val(dt.Rows(22)("totalmoney")) <> 0, Val(dt.Rows(22)("totalmoney")), 1) * 100 - 100, "0.00") '比上同期增长
                        '27行
                        dt.Rows(26)("totalmoney") = Format(Val(dt.Rows(24)("totalmoney")) / IIf(Val(dt.Rows(25)("totalmoney")) <> 0, Val(dt.Rows(25)("totalmoney")), 1) * 100, "0.00") '执行率
                        dt.Rows(28)("totalmoney") = Format(Val(dt.Rows(24)("totalmoney")) / IIf(Val(dt.Rows(27)("totalmoney")) <> 0, Val(dt.Rows(27)("totalmoney")), 1) * 100 - 100, "0.00") '比上同期增长
                        '32汗
                        dt.Rows(31)("totalmoney") = Format(Val(dt.Rows(29)("totalmoney")) / IIf(Val(dt.Rows(30)("totalmoney")) <> 0, Val(dt.Rows(30)("totalmoney")), 1) * 100, "0.00") '执行率
                        dt.Rows(33)("totalmoney") = Format(Val(dt.Rows(29)("totalmoney")) / IIf(Val(dt.Rows(32)("totalmoney")) <> 0, Val(dt.Rows(32)("totalmoney")), 1) * 100 - 100, "0.00") '比上同期增长
                        '37
                        dt.Rows(34)("totalmoney") = Format(Val(dt.Rows(7)("totalmoney")) - Val(dt.Rows(19)("totalmoney")) - Val(dt.Rows(24)("totalmoney")) - Val(dt.Rows(29)("totalmoney")), "0.00") '经营性利润
                        dt.Rows(35)("totalmoney") = Format(Val(dt.Rows(8)("totalmoney")) - Val(dt.Rows(20)("totalmoney")) - Val(dt.Rows(25)("totalmoney")) - Val(dt.Rows(30)("totalmoney")), "0.00") '经营性利润(计划)
                        dt.Rows(36)("totalmoney") = Format(Val(dt.Rows(34)("totalmoney")) / IIf(Val(dt.Rows(35)("totalmoney")) <> 0, dt.Rows(35)("totalmoney"), 1) * 100, "0.00") '经营性利润占收入比

                        dt.Rows(37)("totalmoney") = Format(Val(dt.Rows(10)("totalmoney")) - Val(dt.Rows(22)("totalmoney")) - Val(dt.Rows(27)("totalmoney")) - Val(dt.Rows(32)("totalmoney")), "0.00") '经营性利润-上年金额
                        dt.Rows(38)("totalmoney") = Format(Val(dt.Rows(34)("totalmoney")) / IIf(Val(dt.Rows(37)("totalmoney")) <> 0, Val(dt.Rows(37)("totalmoney")), 1) * 100 - 100, "0.00") '增长率
                        '去税后利润
                        dt.Rows(41)("totalmoney") = Format(Val(dt.Rows(39)("totalmoney")) / IIf(Val(dt.Rows(40)("totalmoney")) <> 0, Val(dt.Rows(40)("totalmoney")), 1) * 100 - 100, "0.00")
                        dt.Rows(42)("totalmoney") = Format(Val(dt.Rows(7)("totalmoney")) - Val(dt.Rows(19)("totalmoney")) - Val(dt.Rows(24)("totalmoney")) - Val(dt.Rows(29)("totalmoney")) - Val(dt.Rows(39)("totalmoney")), "0.00") ''去奖金利润

                        dt.Rows(21)("totalmoney") = "" & dt.Rows(21)("totalmoney") & "%"
                        dt.Rows(23)("totalmoney") = "" & dt.Rows(23)("totalmoney") & "%"
                        '管理费
                        dt.Rows(26)("totalmoney") = "" & dt.Rows(26)("totalmoney") & "%"
                        dt.Rows(28)("totalmoney") = "" & dt.Rows(28)("totalmoney") & "%"
                        '营业部管理费
                        dt.Rows(31)("totalmoney") = "" & dt.Rows(31)("totalmoney") & "%"
                        dt.Rows(33)("totalmoney") = "" & dt.Rows(33)("totalmoney") & "%"

                        '经营性利润
                        dt.Rows(36)("totalmoney") = "" & dt.Rows(36)("totalmoney") & "%"
                        dt.Rows(38)("totalmoney") = "" & dt.Rows(38)("totalmoney") & "%"
                        dt.Rows(41)("totalmoney") = "" & dt.Rows(41)("totalmoney") & "%"
                        '去奖金利润
                        dt.Rows(42)("totalmoney") = "" & dt.Rows(42)("totalmoney") & ""
                    End If
                End If

                ' Returns True whenever dtnew had rows, whether or not the totals and fee steps
                ' found data.
                Return True
            Else
                Return False
            End If
        End If


    End Function


End Class
