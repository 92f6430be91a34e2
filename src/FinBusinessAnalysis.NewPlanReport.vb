Imports Newtonsoft.Json
Partial Public Class FinBusinessAnalysis
    Inherits AWFMSMainBase.SvcHBill

    '新增预测跟踪报告
    Function NewPlanReport(ByVal ltype As Integer, ByVal Begintime As String, ByVal Overtime As String, ByVal StrAddsql As String, ByRef dt As DataTable, Optional ByRef Eorr As String = "", Optional ByVal StrAddsqls As String = "") As Boolean
        ' The period arrives as text: the first four characters are the year and the last two the
        ' month. Val turns a non-numeric part into 0, so malformed input reaches the checks below
        ' as year 0000 or month 00 instead of raising. The padded year text is spliced into every
        ' date literal and plan-year filter that follows.
        Dim Begintimes As String = Format(Val(Left(Begintime, 4)), "0000")
        Dim Overtimes As String = Format(Val(Left(Overtime, 4)), "0000")
        ' Only one calendar year is supported. Every date bound below is built from Begintimes and
        ' strAddsql1, and the prior-year comparison shifts both by one. A range that crosses a
        ' year boundary is therefore refused here: Eorr is set and False returned before dt is
        ' touched.
        If Val(Begintimes) <> Val(Overtimes) Then
            Eorr = "请检查检索条件，范围开始年份需要和范围结束年份相等"
            Return False
        End If
        ' Test and Test1 hold the start and end months as two-digit text. A start month later than
        ' the end month is rejected here, and dt is again left unchanged.
        Dim Test As String = Format(Val(Right(Begintime, 2)), "00")
        Dim Test1 As String = Format(Val(Right(Overtime, 2)), "00")
        If Val(Test) > Val(Test1) Then
            Eorr = "请检查检索条件，开始月份不能小于结束月份"
            Return False
        End If
        ' Memo1 and strAddsql1 together form the exclusive upper bound, the first day of the month
        ' after the end month. End month 05 gives Memo1 "06" in the same year, and end month 09
        ' gives "10". End month 12 rolls over to Memo1 "01" with strAddsql1 = year + 1, so months
        ' 10 to 12 of year Y end before Y+1-01-01.
        Dim Memo1 As String = ""
        Dim strAddsql1 As String = ""
        strAddsql1 = Overtimes
        ' Addition binds tighter than &, so for months 1 to 8 this yields "0" followed by Test1 +
        ' 1, giving "02" to "09". Months 10 and 11 need no padding.
        If Val(Test1) < 9 Then
            Memo1 = "0" & Val(Test1) + 1 & ""
        ElseIf Val(Test1) = 9 Then
            Memo1 = "10"
        ElseIf Val(Test1) < 12 Then
            Memo1 = Val(Test1) + 1 & ""
        Else
            Memo1 = "01"
            strAddsql1 = Val(Overtimes) + 1 & ""
        End If
        ' Strsql bounds the selected months. Strsqls runs from 1 January of the start year to the
        ' same exclusive end, which is the year-to-date window. Both carry the caller's StrAddsql,
        ' so that text must be a valid SQL fragment that starts with its own "and".
        Dim Strsql As String = " and finvoucher.voucherdate>='" & Begintimes & "-" & Test & "-01 00:00:00.000' and finvoucher.voucherdate<'" & strAddsql1 & "-" & Memo1 & "-01 00:00:00.000'" & StrAddsql
        Dim Strsqls As String = " and finvoucher.voucherdate>='" & Begintimes & "-01-01 00:00:00.000' and finvoucher.voucherdate<'" & strAddsql1 & "-" & Memo1 & "-01 00:00:00.000'" & StrAddsql
        ' Subquery a sums each cost centre's voucher fees over the selected months, and subquery b
        ' sums them over the year to date. Fee types matching 5101 or 5102 are taken as credit
        ' minus debit, and those matching 5401 or 5402 as debit minus credit. LIKE with % on both
        ' sides matches the code anywhere in FinFeeTypeNo. The right join keeps every centre that
        ' has year-to-date vouchers; a centre with nothing in the period gets NULL a columns.
        Dim sqlstr As String = "select  * from (select  VouCostCenterNo v1,sum(case when FinFeeTypeNo like '%5101%' then VouCreditFee-VouDebitFee else 0 end) zhushounew,sum(case when FinFeeTypeNo like '%5102%' then VouCreditFee-VouDebitFee else 0 end) incomenew,"
        sqlstr = sqlstr & "  sum(case when FinFeeTypeNo like '%5401%' then VouDebitFee-VouCreditFee else 0 end) zhuninew,sum(case when FinFeeTypeNo like '%5402%' then VouDebitFee-VouCreditFee else 0 end ) costnew from FinVoucherFee ,FinVoucher,MTProfitCenter where VouCostCenterNo=MTProfitCenter.ProfitCenterNo and    FinVoucherFee.VoucherID =FinVoucher.VoucherID  "
        sqlstr = sqlstr & "  " & Strsql & "  group by VouCostCenterNo)a right join (select  VouCostCenterNo v2,sum(case when FinFeeTypeNo like '%5101%' then VouCreditFee-VouDebitFee else 0 end) zhushou,sum(case when FinFeeTypeNo like '%5102%' then VouCreditFee-VouDebitFee else 0 end) income,"
        sqlstr = sqlstr & " sum(case when FinFeeTypeNo like '%5401%' then VouDebitFee-VouCreditFee else 0 end)zhuni,sum(case when FinFeeTypeNo like '%5402%' then VouDebitFee-VouCreditFee else 0 end ) cost from FinVoucherFee ,FinVoucher ,MTProfitCenter where VouCostCenterNo=MTProfitCenter.ProfitCenterNo and   FinVoucherFee.VoucherID =FinVoucher.VoucherID  "
        sqlstr &= "    " & Strsqls & "   group by VouCostCenterNo)b on a.v1=b.v2   order by a.v1"
        ' An empty result ends the report early with Eorr set. Because of the right join, a centre
        ' with period activity always has a year-to-date row as well, so this one check covers
        ' both windows.
        Dim temp As DataTable = G_objService.DB_ExecSelectSQLTable(sqlstr, False)
        If temp.Rows.Count = 0 Then
            Eorr = "无数据源，请重新输入数据检索条件"
            Return False
        End If

        ' The same two windows are applied to SvcAccount.lockfeedate for temp1. Only rows with
        ' CreditDebitType 0 and FeeObjectNo '4429' are summed per cost centre: m1 for the period
        ' and m2 for the year to date. StrAddsql is not appended to these windows. The left join
        ' means a centre appears only if it has SvcAccount activity in the period.
        Dim Strsql1 As String = " and svcaccount.lockfeedate>='" & Begintimes & "-" & Test & "-01 00:00:00.000' and svcaccount.lockfeedate<'" & strAddsql1 & "-" & Memo1 & "-01 00:00:00.000'"
        Dim Strsqls1 As String = " and svcaccount.lockfeedate>='" & Begintimes & "-01-01 00:00:00.000' and svcaccount.lockfeedate<'" & strAddsql1 & "-" & Memo1 & "-01 00:00:00.000'"
        Dim sqlstr1 As String = "select * from (select  Costcenter VouCostCenterNo,SUM(TotalFeeAmount) m1 from SvcAccount,FinVoucher"
        sqlstr1 &= " ,MTProfitCenter where Costcenter=MTProfitCenter.ProfitCenterNo and  SvcAccount.AccVoucherID =FinVoucher.VoucherID and  CreditDebitType=0 and FeeObjectNo='4429' " & Strsql1
        sqlstr1 &= " group by Costcenter)a left join (select  Costcenter Costcenter1,SUM(TotalFeeAmount) m2 from SvcAccount,FinVoucher "
        sqlstr1 &= "  ,MTProfitCenter where Costcenter=MTProfitCenter.ProfitCenterNo and  SvcAccount.AccVoucherID =FinVoucher.VoucherID and  CreditDebitType=0 and FeeObjectNo='4429' " & Strsqls1
        sqlstr1 &= "group by Costcenter)b on a.VouCostCenterNo=b.Costcenter1"
        Dim temp1 As DataTable = G_objService.DB_ExecSelectSQLTable(sqlstr1, False)
        ' In the prior-year windows both bounds move back one year while the months stay the same.
        ' The subtraction turns the year text into a number, so Y becomes Y-1, and after a
        ' December roll-over Y+1 comes back to Y. StrAddsql is not appended to these windows.
        Dim Strsql3 As String = " and finvoucher.voucherdate>='" & CStr(Begintimes - 1) & "-" & Test & "-01 00:00:00.000' and finvoucher.voucherdate<'" & CStr(strAddsql1 - 1) & "-" & Memo1 & "-01 00:00:00.000'"
        Dim Strsqls3 As String = " and finvoucher.voucherdate>='" & CStr(Begintimes - 1) & "-01-01 00:00:00.000' and finvoucher.voucherdate<'" & CStr(strAddsql1 - 1) & "-" & Memo1 & "-01 00:00:00.000'"
        ' temp3 repeats the voucher query of temp over the prior-year windows. It keeps the same
        ' column names, so the lookups below read both tables alike.
        Dim sqlstr3 As String = "select  * from (select  VouCostCenterNo v1,sum(case when FinFeeTypeNo like '%5101%' then VouCreditFee-VouDebitFee else 0 end) zhushounew,sum(case when FinFeeTypeNo like '%5102%' then VouCreditFee-VouDebitFee else 0 end) incomenew,"
        sqlstr3 &= "  sum(case when FinFeeTypeNo like '%5401%' then VouDebitFee-VouCreditFee else 0 end) zhuninew,sum(case when FinFeeTypeNo like '%5402%' then VouDebitFee-VouCreditFee else 0 end ) costnew from FinVoucherFee ,FinVoucher   ,MTProfitCenter where VouCostCenterNo=MTProfitCenter.ProfitCenterNo and    FinVoucherFee.VoucherID =FinVoucher.VoucherID  "
        sqlstr3 &= "  " & Strsql3 & "  group by VouCostCenterNo)a right join (select  VouCostCenterNo v2,sum(case when FinFeeTypeNo like '%5101%' then VouCreditFee-VouDebitFee else 0 end) zhushou,sum(case when FinFeeTypeNo like '%5102%' then VouCreditFee-VouDebitFee else 0 end) income,"
        sqlstr3 &= " sum(case when FinFeeTypeNo like '%5401%' then VouDebitFee-VouCreditFee else 0 end)zhuni,sum(case when FinFeeTypeNo like '%5402%' then VouDebitFee-VouCreditFee else 0 end ) cost from FinVoucherFee ,FinVoucher   ,MTProfitCenter where VouCostCenterNo=MTProfitCenter.ProfitCenterNo and   FinVoucherFee.VoucherID =FinVoucher.VoucherID "
        sqlstr3 &= "    " & Strsqls3 & "   group by VouCostCenterNo)b on a.v1=b.v2   order by a.v1"
        Dim temp3 As DataTable = G_objService.DB_ExecSelectSQLTable(sqlstr3, False)
        ' temp2 repeats the SvcAccount query of temp1 over the prior-year windows, again with m1
        ' for the period and m2 for the year to date.
        Dim Strsql2 As String = " and svcaccount.lockfeedate>='" & CStr(Begintimes - 1) & "-" & Test & "-01 00:00:00.000' and svcaccount.lockfeedate<'" & CStr(strAddsql1 - 1) & "-" & Memo1 & "-01 00:00:00.000'"
        Dim Strsqls2 As String = " and svcaccount.lockfeedate>='" & CStr(Begintimes - 1) & "-01-01 00:00:00.000' and svcaccount.lockfeedate<'" & CStr(strAddsql1 - 1) & "-" & Memo1 & "-01 00:00:00.000'"
        Dim sqlstr2 As String = "select * from (select  Costcenter VouCostCenterNo,SUM(TotalFeeAmount) m1 from SvcAccount,FinVoucher"
        sqlstr2 &= "  ,MTProfitCenter where Costcenter=MTProfitCenter.ProfitCenterNo and  SvcAccount.AccVoucherID =FinVoucher.VoucherID and  CreditDebitType=0 and FeeObjectNo='4429' " & Strsql2
        sqlstr2 &= " group by Costcenter)a left join (select  Costcenter Costcenter1,SUM(TotalFeeAmount) m2 from SvcAccount,FinVoucher "
        sqlstr2 &= "  ,MTProfitCenter where Costcenter=MTProfitCenter.ProfitCenterNo and  SvcAccount.AccVoucherID =FinVoucher.VoucherID and  CreditDebitType=0 and FeeObjectNo='4429' " & Strsqls2
        sqlstr2 &= "group by Costcenter)b on a.VouCostCenterNo=b.Costcenter1"
        Dim temp2 As DataTable = G_objService.DB_ExecSelectSQLTable(sqlstr2, False)
        ' temp4 holds each centre's plan amount and margin plan for the selected months of the
        ' start year, summed per centre. It is left-joined to the prior year's plan over the same
        ' months. Every plan query uses StrAddsqls, not StrAddsql, as the caller's extra filter.
        Dim sqlstr4 As String = "select * from ("
        sqlstr4 &= "select SalesPlansessionNo,sum(SalesPlanAmount)  SalesPlanAmount,sum(SalesPlanMarginAcount) SalesPlanMarginAcount,SalesPlanYear,sum(SalesPlanMonth) SalesPlanMonth from SvcSalesPlan "
        sqlstr4 &= "  ,MTProfitCenter where SvcSalesPlan.SalesPlansessionNo =MTProfitCenter.ProfitCenterNo and  SalesPlanYear='" & Begintimes & "' and SalesPlanMonth>='" & Val(Test) & "' and SalesPlanMonth<='" & Val(Test1) & "'" & StrAddsqls
        sqlstr4 &= " group by SalesPlansessionNo,SalesPlanYear)SvcSalesPlan left join "
        sqlstr4 &= "(select SalesPlansessionNo onSalesPlansessionNo,sum(SalesPlanAmount)  onSalesPlanAmount,sum(SalesPlanMarginAcount) onSalesPlanMarginAcount,"
        sqlstr4 &= " SalesPlanYear onSalesPlanYear,sum(SalesPlanMonth) onSalesPlanMonth from SvcSalesPlan "
        sqlstr4 &= "  ,MTProfitCenter where SvcSalesPlan.SalesPlansessionNo =MTProfitCenter.ProfitCenterNo and   SalesPlanYear='" & Begintimes - 1 & "' and SalesPlanMonth>='" & Val(Test) & "' and SalesPlanMonth<='" & Val(Test1) & "'" & StrAddsqls
        sqlstr4 &= " group by SalesPlansessionNo,SalesPlanYear)nexts on SvcSalesPlan. SalesPlanMonth=nexts.onSalesPlanMonth "
        sqlstr4 &= " and SvcSalesPlan.SalesPlansessionNo=nexts.OnSalesPlansessionNo and SvcSalesPlan.SalesPlanYear =nexts.onSalesPlanYear+1"
        Dim temp4 As DataTable = G_objService.DB_ExecSelectSQLTable(sqlstr4, False)

        ' temps is the same plan query running from month 1 to the end month, which is the
        ' year-to-date plan used for the totalPlanMoney columns.
        Dim sqlstrs As String = "select * from ("
        sqlstrs &= "select SalesPlansessionNo,sum(SalesPlanAmount)  SalesPlanAmount,sum(SalesPlanMarginAcount) SalesPlanMarginAcount,SalesPlanYear,sum(SalesPlanMonth) SalesPlanMonth from SvcSalesPlan  "
        sqlstrs &= "  ,MTProfitCenter where SvcSalesPlan.SalesPlansessionNo =MTProfitCenter.ProfitCenterNo and   SalesPlanYear='" & Begintimes & "' and SalesPlanMonth>='1' and SalesPlanMonth<='" & Val(Test1) & "'" & StrAddsqls
        sqlstrs &= " group by SalesPlansessionNo,SalesPlanYear)SvcSalesPlan left join "
        sqlstrs &= "(select SalesPlansessionNo onSalesPlansessionNo,sum(SalesPlanAmount)  onSalesPlanAmount,sum(SalesPlanMarginAcount) onSalesPlanMarginAcount,"
        sqlstrs &= " SalesPlanYear onSalesPlanYear,sum(SalesPlanMonth) onSalesPlanMonth from SvcSalesPlan "
        sqlstrs &= "  ,MTProfitCenter where SvcSalesPlan.SalesPlansessionNo =MTProfitCenter.ProfitCenterNo and   SalesPlanYear='" & Begintimes - 1 & "' and SalesPlanMonth>='1' and SalesPlanMonth<='" & Val(Test1) & "'" & StrAddsqls
        sqlstrs &= " group by SalesPlansessionNo,SalesPlanYear)nexts on SvcSalesPlan. SalesPlanMonth=nexts.onSalesPlanMonth "
        sqlstrs &= " and SvcSalesPlan.SalesPlansessionNo=nexts.OnSalesPlansessionNo and SvcSalesPlan.SalesPlanYear =nexts.onSalesPlanYear+1"
        Dim temps As DataTable = G_objService.DB_ExecSelectSQLTable(sqlstrs, False)

        ' temp5 totals each centre's plan for the whole start year with no month filter. It feeds
        ' the annual-plan columns and dt rows 5 and 12.
        Dim sqlstr5 As String = "select  SalesPlansessionNo,sum(SalesPlanAmount)  SalesPlanAmount,sum(SalesPlanMarginAcount) SalesPlanMarginAcount,SalesPlanYear,sum(SalesPlanMonth) SalesPlanMonth from SvcSalesPlan  ,mtprofitcenter  where MTProfitCenter.ProfitCenterNo=SalesPlansessionNo and SalesPlanYear='" & Begintimes & "' " & StrAddsqls & " group by SalesPlansessionNo,SalesPlanYear"
        Dim temp5 As DataTable = G_objService.DB_ExecSelectSQLTable(sqlstr5, False)

        ' DtBusinessReport is a working table with one row per cost centre. Its columns are
        ' untyped, so each number assigned is stored as text and read back through Val. Names
        ' without a prefix are the selected months, "total" is the year to date, "on" is the prior
        ' year and "annual" is the whole-year plan.
        Dim DtBusinessReport As DataTable = New DataTable
        ' getNewdt builds the output layout in dt for the start year. The totals step indexes dt
        ' rows 0 to 18 and reads and writes their amoney and totalmoney columns, so that layout
        ' must exist before anything is summed into it.
        getNewdt(dt, Begintimes)
        DtBusinessReport.Columns.Add("Session")
        DtBusinessReport.Columns.Add("salesmoney")
        DtBusinessReport.Columns.Add("plansalesmoney")
        DtBusinessReport.Columns.Add("onsalesmoney")
        DtBusinessReport.Columns.Add("marginmoney")
        DtBusinessReport.Columns.Add("marginPlanmoney")
        DtBusinessReport.Columns.Add("onmarginmoney")
        DtBusinessReport.Columns.Add("totalSalesMoney")
        DtBusinessReport.Columns.Add("totalPlanMoney")
        DtBusinessReport.Columns.Add("ontotalSalesMoney")
        DtBusinessReport.Columns.Add("annualsalesplan")
        DtBusinessReport.Columns.Add("totalmarginmoney")
        DtBusinessReport.Columns.Add("totalmarginPlanmoney")
        DtBusinessReport.Columns.Add("ontotalmarginMoney")
        DtBusinessReport.Columns.Add("annualMarginplan")
        '既然是年度累计，当月数是0
        For i As Integer = 0 To temp.Rows.Count - 1
            Dim row As DataRow = DtBusinessReport.NewRow
            row("Session") = temp.Rows(i)("V2").ToString
            If row("Session") = "044" Then
                '自营不要返佣
                row("salesmoney") = Val(temp.Rows(i)("zhushounew").ToString) - Val(temp.Rows(i)("costnew").ToString)
                row("totalSalesMoney") = Val(temp.Rows(i)("zhushou").ToString) - Val(temp.Rows(i)("cost").ToString)
                row("marginmoney") = Val(temp.Rows(i)("zhushounew").ToString) - Val(temp.Rows(i)("costnew").ToString) - Val(temp.Rows(i)("zhuninew").ToString)
                row("totalmarginMoney") = Val(temp.Rows(i)("zhushou").ToString) - Val(temp.Rows(i)("cost").ToString) - Val(temp.Rows(i)("zhuni").ToString)
            Else
                row("salesmoney") = Val(temp.Rows(i)("zhushounew").ToString) + Val(temp.Rows(i)("incomenew").ToString) - Val(temp.Rows(i)("costnew").ToString)
                row("totalSalesMoney") = Val(temp.Rows(i)("zhushou").ToString) + Val(temp.Rows(i)("income").ToString) - Val(temp.Rows(i)("cost").ToString)
                row("marginmoney") = Val(temp.Rows(i)("zhushounew").ToString) + Val(temp.Rows(i)("incomenew").ToString) - Val(temp.Rows(i)("costnew").ToString) - Val(temp.Rows(i)("zhuninew").ToString)
                row("totalmarginMoney") = Val(temp.Rows(i)("zhushou").ToString) + Val(temp.Rows(i)("income").ToString) - Val(temp.Rows(i)("cost").ToString) - Val(temp.Rows(i)("zhuni").ToString)
            End If
            ' The plan and prior-year columns start at 0, so every row holds a numeric value even
            ' when the lookups in the next loop find no match.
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
            DtBusinessReport.Rows.Add(row)

        Next
        '请对DtBusinessReport 进行循环，每次循环用where中的条件去查询看看temp1，temp2，temp3，temp4，temp5，的数值
        For i = 0 To DtBusinessReport.Rows.Count - 1
            ' The SvcAccount sums are added to the voucher figures: m1 to the period columns and
            ' m2 to the year-to-date columns. The result is divided by 10000 and formatted with
            ' two decimals. For example, salesmoney 1234500 plus m1 65500 gives 1300000, stored as
            ' "130.00".
            Dim result = From r In temp1 Where r.Item("VouCostCenterNo").ToString = DtBusinessReport.Rows(i)("Session").ToString
                         Select r
            If result.ToList.Count > 0 Then
                DtBusinessReport.Rows(i)("salesmoney") = Format(((Val(DtBusinessReport.Rows(i)("salesmoney")) + Val(result.First.Item("m1").ToString)) / 10000), "0.00")
                DtBusinessReport.Rows(i)("totalSalesMoney") = Format(((Val(DtBusinessReport.Rows(i)("totalSalesMoney")) + Val(result.First.Item("m2").ToString)) / 10000), "0.00")
                DtBusinessReport.Rows(i)("marginmoney") = Format(((Val(DtBusinessReport.Rows(i)("marginmoney")) + Val(result.First.Item("m1").ToString)) / 10000), "0.00")
                DtBusinessReport.Rows(i)("totalmarginMoney") = Format((Val(DtBusinessReport.Rows(i)("totalmarginMoney")) + Val(result.First.Item("m2").ToString)) / 10000, "0.00")
            Else
                DtBusinessReport.Rows(i)("salesmoney") = Format(Val(DtBusinessReport.Rows(i)("salesmoney")) / 10000, "0.00")
                DtBusinessReport.Rows(i)("totalSalesMoney") = Format((Val(DtBusinessReport.Rows(i)("totalSalesMoney"))) / 10000, "0.00")
                DtBusinessReport.Rows(i)("marginmoney") = Format(((Val(DtBusinessReport.Rows(i)("marginmoney"))) / 10000), "0.00")
                DtBusinessReport.Rows(i)("totalmarginMoney") = Format((Val(DtBusinessReport.Rows(i)("totalmarginMoney"))) / 10000, "0.00")
            End If

            ' Prior-year voucher figures are written raw, with the same "044" rule as the current
            ' year. The temp2 block below adds the prior-year SvcAccount sums and does the
            ' scaling, so it must run after this block. A centre missing from temp3 keeps the
            ' zeros set above, which are then scaled to "0.00".
            Dim resultss = From r In temp3 Where r.Item("v2").ToString = DtBusinessReport.Rows(i)("Session").ToString
                           Select r
            If resultss.ToList.Count > 0 Then
                If DtBusinessReport.Rows(i)("Session").ToString = "044" Then
                    DtBusinessReport.Rows(i)("onsalesmoney") = Val(resultss.First.Item("zhushounew").ToString) - Val(resultss.First.Item("costnew").ToString)
                    DtBusinessReport.Rows(i)("ontotalSalesMoney") = Val(resultss.First.Item("zhushou").ToString) - Val(resultss.First.Item("cost").ToString)
                    DtBusinessReport.Rows(i)("onmarginmoney") = Val(resultss.First.Item("zhushounew").ToString) - Val(resultss.First.Item("costnew").ToString) - Val(resultss.First.Item("zhuninew").ToString)
                    DtBusinessReport.Rows(i)("ontotalmarginMoney") = Val(resultss.First.Item("zhushou").ToString) - Val(resultss.First.Item("cost").ToString) - Val(resultss.First.Item("zhuni").ToString)
                Else

                    DtBusinessReport.Rows(i)("onsalesmoney") = Val(resultss.First.Item("zhushounew").ToString) + Val(resultss.First.Item("incomenew").ToString) - Val(resultss.First.Item("costnew").ToString)
                    DtBusinessReport.Rows(i)("ontotalSalesMoney") = Val(resultss.First.Item("zhushou").ToString) + Val(resultss.First.Item("income").ToString) - Val(resultss.First.Item("cost").ToString)
                    DtBusinessReport.Rows(i)("onmarginmoney") = Val(resultss.First.Item("zhushounew").ToString) + Val(resultss.First.Item("incomenew").ToString) - Val(resultss.First.Item("costnew").ToString) - Val(resultss.First.Item("zhuninew").ToString)
                    DtBusinessReport.Rows(i)("ontotalmarginMoney") = Val(resultss.First.Item("zhushou").ToString) + Val(resultss.First.Item("income").ToString) - Val(resultss.First.Item("cost").ToString) - Val(resultss.First.Item("zhuni").ToString)
                End If
            End If
            Dim resultsss = From r In temp2 Where r.Item("VouCostCenterNo").ToString = DtBusinessReport.Rows(i)("Session").ToString
                            Select r
            ' This mirrors the current-year step: m1 and m2 are added when found, and all four
            ' prior-year columns are divided by 10000 with two decimals in both branches.
            If resultsss.ToList.Count > 0 Then
                DtBusinessReport.Rows(i)("onsalesmoney") = Format(((Val(DtBusinessReport.Rows(i)("onsalesmoney")) + Val(resultsss.First.Item("m1").ToString)) / 10000), "0.00")
                DtBusinessReport.Rows(i)("ontotalSalesMoney") = Format((DtBusinessReport.Rows(i)("ontotalSalesMoney") + Val(resultsss.First.Item("m2").ToString)) / 10000, "0.00")
                DtBusinessReport.Rows(i)("onmarginmoney") = Format(((Val(DtBusinessReport.Rows(i)("onmarginmoney")) + Val(resultsss.First.Item("m1").ToString)) / 10000), "0.00")
                DtBusinessReport.Rows(i)("ontotalmarginMoney") = Format((DtBusinessReport.Rows(i)("ontotalmarginMoney") + Val(resultsss.First.Item("m2").ToString)) / 10000, "0.00")
            Else
                DtBusinessReport.Rows(i)("onsalesmoney") = Format(Val(DtBusinessReport.Rows(i)("onsalesmoney")) / 10000, "0.00")
                DtBusinessReport.Rows(i)("ontotalSalesMoney") = Format((DtBusinessReport.Rows(i)("ontotalSalesMoney")) / 10000, "0.00")
                DtBusinessReport.Rows(i)("onmarginmoney") = Format(((Val(DtBusinessReport.Rows(i)("onmarginmoney"))) / 10000), "0.00")
                DtBusinessReport.Rows(i)("ontotalmarginMoney") = Format((Val(DtBusinessReport.Rows(i)("ontotalmarginMoney"))) / 10000, "0.00")
            End If

            ' The annual plan comes from temp5 and is stored as held in the plan table, with two
            ' decimals and no scaling.
            Dim resultsa = From r In temp5 Where r.Item("SalesPlansessionNo").ToString = DtBusinessReport.Rows(i)("Session").ToString
                           Select r
            If resultsa.ToList.Count > 0 Then
                DtBusinessReport.Rows(i)("annualsalesplan") = Format(Val(resultsa.First.Item("SalesPlanAmount").ToString), "0.00")
                DtBusinessReport.Rows(i)("annualMarginplan") = Format(Val(resultsa.First.Item("SalesPlanMarginAcount").ToString), "0.00")
            End If

            ' The year-to-date plan comes from temps. The name "totalplanMoney" reaches the
            ' totalPlanMoney column because DataTable column lookup ignores case when no
            ' exact-case column exists.
            Dim resultsaa = From r In temps Where r.Item("SalesPlansessionNo").ToString = DtBusinessReport.Rows(i)("Session").ToString
                            Select r
            If resultsaa.ToList.Count > 0 Then
                DtBusinessReport.Rows(i)("totalplanMoney") = Format(Val(resultsaa.First.Item("SalesPlanAmount").ToString), "0.00")
                DtBusinessReport.Rows(i)("totalmarginPlanmoney") = Format(Val(resultsaa.First.Item("SalesPlanMarginAcount").ToString), "0.00")
            End If

            ' The selected-month plan comes from temp4. A centre with no plan row keeps 0.
            Dim results = From r In temp4 Where r.Item("SalesPlansessionNo").ToString = DtBusinessReport.Rows(i)("Session").ToString
                          Select r
            If results.ToList.Count > 0 Then
                DtBusinessReport.Rows(i)("plansalesmoney") = Format(Val(results.First.Item("SalesPlanAmount").ToString), "0.00")
                DtBusinessReport.Rows(i)("marginPlanmoney") = Format(Val(results.First.Item("SalesPlanMarginAcount").ToString), "0.00")
            End If
        Next
        ' The per-centre figures are summed into dt. Rows 0, 1 and 3 take actual, plan and
        ' prior-year sales, and rows 7, 8 and 10 take the same for margin. amoney holds the
        ' selected months and totalmoney the year to date. dt cells are read through Val, so their
        ' starting contents must be numeric text or empty.
        If DtBusinessReport.Rows.Count > 0 Then
            For i = 0 To DtBusinessReport.Rows.Count - 1
                dt.Rows(0).Item("amoney") = Val(dt.Rows(0).Item("amoney")) + Val(DtBusinessReport.Rows(i).Item("salesmoney"))
                dt.Rows(1).Item("amoney") = Val(dt.Rows(1).Item("amoney")) + Val(DtBusinessReport.Rows(i).Item("plansalesmoney"))
                dt.Rows(3).Item("amoney") = Val(dt.Rows(3).Item("amoney")) + Val(DtBusinessReport.Rows(i).Item("onsalesmoney"))
                dt.Rows(7).Item("amoney") = Val(dt.Rows(7).Item("amoney")) + Val(DtBusinessReport.Rows(i).Item("marginmoney"))
                dt.Rows(8).Item("amoney") = Val(dt.Rows(8).Item("amoney")) + Val(DtBusinessReport.Rows(i).Item("marginPlanmoney"))
                dt.Rows(10).Item("amoney") = Val(dt.Rows(10).Item("amoney")) + Val(DtBusinessReport.Rows(i).Item("onmarginmoney"))
                dt.Rows(0).Item("totalmoney") = Val(dt.Rows(0).Item("totalmoney")) + Val(DtBusinessReport.Rows(i).Item("totalsalesmoney"))
                dt.Rows(1).Item("totalmoney") = Val(dt.Rows(1).Item("totalmoney")) + Val(DtBusinessReport.Rows(i).Item("totalPlanMoney"))
                dt.Rows(3).Item("totalmoney") = Val(dt.Rows(3).Item("totalmoney")) + Val(DtBusinessReport.Rows(i).Item("ontotalSalesMoney"))
                dt.Rows(7).Item("totalmoney") = Val(dt.Rows(7).Item("totalmoney")) + Val(DtBusinessReport.Rows(i).Item("totalmarginmoney"))
                dt.Rows(8).Item("totalmoney") = Val(dt.Rows(8).Item("totalmoney")) + Val(DtBusinessReport.Rows(i).Item("totalmarginPlanmoney"))
                dt.Rows(10).Item("totalmoney") = Val(dt.Rows(10).Item("totalmoney")) + Val(DtBusinessReport.Rows(i).Item("ontotalmarginMoney"))
            Next
            ' Rows 5 and 12 take the whole-year plan in totalmoney only. They sum every row of
            ' temp5, including centres that have no row in DtBusinessReport.
            For j = 0 To temp5.Rows.Count - 1
                dt.Rows(5).Item("totalmoney") = Val(dt.Rows(5).Item("totalmoney")) + Val(temp5.Rows(j).Item("SalesPlanAmount"))
                dt.Rows(12).Item("totalmoney") = Val(dt.Rows(12).Item("totalmoney")) + Val(temp5.Rows(j).Item("SalesPlanMarginAcount"))
            Next
            ' Each ratio is one dt row as a percentage of another, and a zero divisor is replaced
            ' by 1, making the result the numerator times 100. Row 2 is row 0 over row 1, and row
            ' 4 is row 0 over row 3 minus 100. Row 6 is row 0 over row 5, row 9 is row 7 over row
            ' 8, row 11 is row 7 over row 10 minus 100, and row 13 is row 7 over row 12. With
            ' actual 120, plan 100 and prior 80, row 2 is "120.00" and row 4 is "50.00".
            dt.Rows(2).Item("amoney") = Format((Val(dt.Rows(0).Item("amoney")) / IIf(Val(dt.Rows(1).Item("amoney")) <> 0, dt.Rows(1).Item("amoney"), 1)) * 100, "0.00")
            dt.Rows(2).Item("totalmoney") = Format((Val(dt.Rows(0).Item("totalmoney")) / IIf(Val(dt.Rows(1).Item("totalmoney")) <> 0, dt.Rows(1).Item("totalmoney"), 1)) * 100, "0.00")
            dt.Rows(4).Item("amoney") = Format((Val(dt.Rows(0).Item("amoney")) / IIf(Val(dt.Rows(3).Item("amoney")) <> 0, dt.Rows(3).Item("amoney"), 1)) * 100 - 100, "0.00")
            dt.Rows(4).Item("totalmoney") = Format((Val(dt.Rows(0).Item("totalmoney")) / IIf(Val(dt.Rows(3).Item("totalmoney")) <> 0, dt.Rows(3).Item("totalmoney"), 1)) * 100 - 100, "0.00")
            dt.Rows(6).Item("totalmoney") = Format((Val(dt.Rows(0).Item("totalmoney")) / IIf(Val(dt.Rows(5).Item("totalmoney")) <> 0, dt.Rows(5).Item("totalmoney"), 1)) * 100, "0.00")
            dt.Rows(9).Item("amoney") = Format((Val(dt.Rows(7).Item("amoney")) / IIf(Val(dt.Rows(8).Item("amoney")) <> 0, dt.Rows(8).Item("amoney"), 1)) * 100, "0.00")
            dt.Rows(9).Item("totalmoney") = Format((Val(dt.Rows(7).Item("totalmoney")) / IIf(Val(dt.Rows(8).Item("totalmoney")) <> 0, dt.Rows(8).Item("totalmoney"), 1)) * 100, "0.00")
            dt.Rows(11).Item("amoney") = Format((Val(dt.Rows(7).Item("amoney")) / IIf(Val(dt.Rows(10).Item("amoney")) <> 0, dt.Rows(10).Item("amoney"), 1)) * 100 - 100, "0.00")
            dt.Rows(11).Item("totalmoney") = Format((Val(dt.Rows(7).Item("totalmoney")) / IIf(Val(dt.Rows(10).Item("totalmoney")) <> 0, dt.Rows(10).Item("totalmoney"), 1)) * 100 - 100, "0.00")
            dt.Rows(13).Item("totalmoney") = Format((Val(dt.Rows(7).Item("totalmoney")) / IIf(Val(dt.Rows(12).Item("totalmoney")) <> 0, dt.Rows(12).Item("totalmoney"), 1)) * 100, "0.00")
            ' Rows 14 and 15 give margin over sales, actual and plan respectively, and row 16 is
            ' their difference. Row 17 is prior-year margin over prior-year sales, and row 18 is
            ' row 14 minus row 17.
            dt.Rows(14).Item("amoney") = Format((Val(dt.Rows(7).Item("amoney")) / IIf(Val(dt.Rows(0).Item("amoney")) <> 0, dt.Rows(0).Item("amoney"), 1)) * 100, "0.00")
            dt.Rows(14).Item("totalmoney") = Format((Val(dt.Rows(7).Item("totalmoney")) / IIf(Val(dt.Rows(0).Item("totalmoney")) <> 0, dt.Rows(0).Item("totalmoney"), 1)) * 100, "0.00")
            dt.Rows(15).Item("amoney") = Format((Val(dt.Rows(8).Item("amoney")) / IIf(Val(dt.Rows(1).Item("amoney")) <> 0, dt.Rows(1).Item("amoney"), 1)) * 100, "0.00")
            dt.Rows(15).Item("totalmoney") = Format((Val(dt.Rows(8).Item("totalmoney")) / IIf(Val(dt.Rows(1).Item("totalmoney")) <> 0, dt.Rows(1).Item("totalmoney"), 1)) * 100, "0.00")
            dt.Rows(16).Item("amoney") = Format((Val(dt.Rows(14).Item("amoney")) - Val(dt.Rows(15).Item("amoney"))), "0.00")
            dt.Rows(16).Item("totalmoney") = Format((Val(dt.Rows(14).Item("totalmoney")) - Val(dt.Rows(15).Item("totalmoney"))), "0.00")
            dt.Rows(17).Item("amoney") = Format((Val(dt.Rows(10).Item("amoney")) / IIf(Val(dt.Rows(3).Item("amoney")) <> 0, dt.Rows(3).Item("amoney"), 1)) * 100, "0.00")
            dt.Rows(17).Item("totalmoney") = Format((Val(dt.Rows(10).Item("totalmoney")) / IIf(Val(dt.Rows(3).Item("totalmoney")) <> 0, dt.Rows(3).Item("totalmoney"), 1)) * 100, "0.00")
            dt.Rows(18).Item("amoney") = Format((Val(dt.Rows(14).Item("amoney")) - Val(dt.Rows(17).Item("amoney"))), "0.00")
            dt.Rows(18).Item("totalmoney") = Format((Val(dt.Rows(14).Item("totalmoney")) - Val(dt.Rows(17).Item("totalmoney"))), "0.00")
            ' The ratio cells become display text with a trailing "%" only after all arithmetic
            ' that reads them is done. Rows 6 and 13 are filled only in totalmoney, so only that
            ' column gets the suffix.
            dt.Rows(2).Item("amoney") = "" & dt.Rows(2).Item("amoney") & "%"
            dt.Rows(2).Item("totalmoney") = "" & dt.Rows(2).Item("totalmoney") & "%"
            dt.Rows(4).Item("amoney") = "" & dt.Rows(4).Item("amoney") & "%"
            dt.Rows(4).Item("totalmoney") = "" & dt.Rows(4).Item("totalmoney") & "%"
            dt.Rows(6).Item("totalmoney") = "" & dt.Rows(6).Item("totalmoney") & "%"
            dt.Rows(9).Item("amoney") = "" & dt.Rows(9).Item("amoney") & "%"
            dt.Rows(9).Item("totalmoney") = "" & dt.Rows(9).Item("totalmoney") & "%"
            dt.Rows(11).Item("amoney") = "" & dt.Rows(11).Item("amoney") & "%"
            dt.Rows(11).Item("totalmoney") = "" & dt.Rows(11).Item("totalmoney") & "%"
            dt.Rows(13).Item("totalmoney") = "" & dt.Rows(13).Item("totalmoney") & "%"
            dt.Rows(14).Item("amoney") = "" & dt.Rows(14).Item("amoney") & "%"
            dt.Rows(14).Item("totalmoney") = "" & dt.Rows(14).Item("totalmoney") & "%"
            dt.Rows(15).Item("amoney") = "" & dt.Rows(15).Item("amoney") & "%"
            dt.Rows(15).Item("totalmoney") = "" & dt.Rows(15).Item("totalmoney") & "%"
            dt.Rows(16).Item("amoney") = "" & dt.Rows(16).Item("amoney") & "%"
            dt.Rows(16).Item("totalmoney") = "" & dt.Rows(16).Item("totalmoney") & "%"
            dt.Rows(17).Item("amoney") = "" & dt.Rows(17).Item("amoney") & "%"
            dt.Rows(17).Item("totalmoney") = "" & dt.Rows(17).Item("totalmoney") & "%"
            dt.Rows(18).Item("amoney") = "" & dt.Rows(18).Item("amoney") & "%"
            dt.Rows(18).Item("totalmoney") = "" & dt.Rows(18).Item("totalmoney") & "%"
            Return True
        Else
            Return False
        End If
    End Function
End Class
