''' <summary>Business analysis reports (FinBusinessAnalysis): plan tracking, expenses against plan, taxes and dues.</summary>
Public Class BusinessAnalysisTests

    ''' <summary>
    ''' Profit centre 001 (section S1): sales 20000/50000 and costs 10000/30000 in February/March
    ''' 2026, 40000/25000 in March 2025; plans; expenses of March 2026 (selling 2000, office 300,
    ''' management 400, operation 500, bonus 600, non-allocable 70), February 1000, March 2025 1500.
    ''' </summary>
    Private Shared Function Seed() As SysServer
        Dim svc = NewService()
        ' The insert has no column list, so it relies on the table's column order: number, then
        ' name.
        Exec(svc, "insert into MTProfitCenter values ('001','Ocean')")
        Exec(svc, "insert into MTSection (SectionNo, SectionNameC, ProfitCenterNo) values ('S1','Ops','001')")
        Exec(svc, "insert into MTFinItem (FinItemNo, FinItemNameC, FinItemNewNameC) values ('5501','Selling','销售费用'),('550201','Office','办公费')")
        Exec(svc, "insert into FinVoucher (VoucherID, VoucherDate, VOverFlag) values (11,'2026-03-10 00:00:00',1),(12,'2025-03-10 00:00:00',1),(13,'2026-02-10 00:00:00',1),(21,'2026-02-15 00:00:00',1),(22,'2026-03-15 00:00:00',1),(23,'2025-03-15 00:00:00',1)")
        ' Revenue (5101...) and cost (5401...) postings carry profit centre 001; expense postings
        ' carry section S1 instead. By the seed summary, 550221 is management, 550222 operation,
        ' 55020102 bonus and 530101 non-allocable.
        Exec(svc, "insert into FinVoucherFee (VoucherID, FinFeeTypeNo, VouDebitFee, VouCreditFee, VouCostCenterNo, VouSessionNo) values " &
                  "(11,'510101',0,50000,'001',''),(11,'540101',30000,0,'001',''),(12,'510101',0,40000,'001',''),(12,'540101',25000,0,'001',''),(13,'510101',0,20000,'001',''),(13,'540101',10000,0,'001','')," &
                  "(21,'550101',1000,0,'','S1'),(22,'550101',2000,0,'','S1'),(22,'550201',300,0,'','S1'),(22,'550221',400,0,'','S1'),(22,'550222',500,0,'','S1'),(22,'55020102',600,0,'','S1'),(22,'530101',70,0,'','S1'),(23,'550101',1500,0,'','S1')")
        Exec(svc, "insert into SvcSalesPlan (SalesPlansessionNo, SalesPlanYear, SalesPlanMonth, SalesPlanAmount, SalesPlanMarginAcount) values ('001',2026,3,4,1.5),('001',2026,2,2,1),('001',2026,1,2,1)")
        Exec(svc, "insert into FinFeePlan (FeePlanYear, FeePlanMonth, FeeFinItemNo, FeePlanAmount, SessionNo) values (2026,2,'5501',1200,'S1'),(2026,3,'5501',2500,'S1')")
        Return svc
    End Function

    Private Shared Function Analysis(svc As SysServer) As FinBusinessAnalysis
        Dim o As New FinBusinessAnalysis
        o.SetService(svc)
        Return o
    End Function

    <Fact>
    Public Sub NewPlanReport_PeriodAndYearToDate_NoDataMessage()
        Dim f = Analysis(Seed())
        Dim dt As New DataTable
        Dim strErr As String = ""
        ' Figures are in ten-thousands. Row 0 has March sales of 50000 = 5, and the year to date
        ' 20000+50000 = 7. Row 1 has the March plan 4, and the yearly plan to date 2+2+4 = 8.
        Assert.True(f.NewPlanReport(1, "2026-03", "2026-03", "", dt, strErr))
        Assert.Equal({"5", "7", "4", "8", "4"}, {dt.Rows(0)("amoney"), dt.Rows(0)("totalmoney"), dt.Rows(1)("amoney"), dt.Rows(1)("totalmoney"), dt.Rows(3)("amoney")})
        dt = New DataTable
        ' A range with no postings returns False and fills strErr.
        Assert.False(f.NewPlanReport(1, "2024-03", "2024-03", "", dt, strErr))
        Assert.Equal("无数据源，请重新输入数据检索条件", strErr)
    End Sub

    <Fact>
    Public Sub PlanReport_PerMonthWithFeeAndProfitRows()
        Dim f = Analysis(Seed())
        Dim dt As New DataTable
        Dim strErr As String = ""
        ' A range of two months fills the 43-row template that getNewdt builds with mode 2;
        ' amoney0 and amoney1 are the two months.
        Assert.True(f.PlanReport(1, "2026-02", "2026-03", "", dt, strErr))
        Assert.Equal(43, dt.Rows.Count)
        ' Sales in ten-thousands: 20000 in February = 2, 50000 in March = 5, together 7.
        Assert.Equal({"2", "5", "7"}, {dt.Rows(0)("amoney0"), dt.Rows(0)("amoney1"), dt.Rows(0)("totalmoney")})
        ' Row 19 holds expenses in ten-thousands: 1000 in February = 0.10, and 2000+300 in March =
        ' 0.23.
        Assert.Equal({"0.10", "0.23", "0.15"}, {dt.Rows(19)("amoney0"), dt.Rows(19)("amoney1"), dt.Rows(22)("amoney1")})
        ' The year-on-year change of the operation allocation, as of the other growth rows: x / prior * 100 - 100.
        Assert.Equal("-100.00%", dt.Rows(33)("amoney0"))
        dt = New DataTable
        Assert.False(f.PlanReport(1, "2024-02", "2024-03", "", dt, strErr))
        Assert.Equal("无数据源，请重新输入数据检索条件", strErr)
    End Sub

    <Fact>
    Public Sub PlanReportfee_MonthlyExpensesAgainstPlanAndPriorYear()
        Dim svc = Seed()
        ' March has plans on two accounts: one plan of 2800 for the month.
        Exec(svc, "insert into FinFeePlan (FeePlanYear, FeePlanMonth, FeeFinItemNo, FeePlanAmount, SessionNo) values (2026,3,'550201',300,'S1')")
        Dim f = Analysis(svc)
        Dim dt As DataTable = Nothing
        Dim strErr As String = ""
        ' One row per month with actual expenses, plan, the same month a year earlier, and the
        ' management, operation and bonus totals.
        Assert.True(f.PlanReportfee(1, "2026-02", "2026-03", "", dt, strErr))
        ' March: actual 2000+300=2300, plan 2500+300=2800, March 2025 1500. The last three columns
        ' are 400, 500 and 600 on both rows, including February, which had no such postings.
        Assert.Equal("2 1000 1200 0 400 500 600;3 2300 2800 1500 400 500 600",
                     String.Join(";", dt.Rows.Cast(Of DataRow).Select(Function(r) String.Join(" ", r("Month"), r("FeeTaxMoney"), r("PlanFeeTaxMoney"), r("onFeeTaxMoney"), r("TotalManagementMoney"), r("TotalOperationMoney"), r("TotalBonusMoney")))))
        ' A range whose start and end years differ is refused.
        Assert.False(f.PlanReportfee(1, "2026-02", "2025-03", "", dt, strErr))
        Assert.Equal("请检查检索条件，范围开始年份需要和范围结束年份相等", strErr)
    End Sub

    <Fact>
    Public Sub GetTaxesDues_ExpensesByFeeTypePerMonth_HandedBack()
        Dim f = Analysis(Seed())
        Dim dt As DataTable = Nothing
        Dim strErr As String = ""
        ' One row per expense name from MTFinItem, with amoney2 for February, amoney3 for March
        ' and totalamoney.
        Assert.True(f.GetTaxesDues(1, "2026-02", "2026-03", "", dt, strErr))
        ' The subtotal 2300 covers selling and office; the March total 3270 = 2300+70+400+500
        ' leaves out the bonus of 600, and 4270 = 1000+3270. Months without postings show as
        ' empty, not 0.
        Assert.Equal("销售费用 1000 2000 3000;办公费  300 300;小计 1000 2300 3300;不可分摊费用  70 70;管理费用分摊  400 400;操作费用分摊  500 500;合计 1000 3270 4270",
                     String.Join(";", dt.Rows.Cast(Of DataRow).Select(Function(r) String.Join(" ", r("FinFeeTypeName"), r("amoney2"), r("amoney3"), r("totalamoney")))))
        ' A start month after the end month is refused.
        Assert.False(f.GetTaxesDues(1, "2026-03", "2026-02", "", dt, strErr))
        Assert.Equal("请检查检索条件，开始月份不能小于结束月份", strErr)
    End Sub

    <Fact>
    Public Sub getNewdt_TemplateOf19Or43Rows()
        Dim f = Analysis(NewService())
        Dim dt As New DataTable
        ' Without a mode, the template has 19 rows; with mode 2 it has 43 rows and 4 columns, and
        ' the year argument goes into labels such as the bonus row.
        Assert.True(f.getNewdt(dt, "2026"))
        Assert.Equal(19, dt.Rows.Count)
        dt = New DataTable
        Assert.True(f.getNewdt(dt, "2026", 2))
        Assert.Equal({43, 4}, {dt.Rows.Count, dt.Columns.Count})
        Assert.Equal("2026年奖金", dt.Rows(39)("session"))
    End Sub

End Class
