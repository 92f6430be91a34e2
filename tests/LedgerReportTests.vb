''' <summary>Ledger reports (FunJournaling): trial balances, account ledgers, profit by centre, plan tracking, the BMS balance.</summary>
Public Class LedgerReportTests

    ''' <summary>
    ''' Filter fragment appended to the opening-balance query; it picks the month-close rows of
    ''' November 2026, which Seed fills with the opening balances.
    ''' </summary>
    Private Const Opening As String = " and CloseYear='2026' and CloseMonth='11'"
    ''' <summary>
    ''' Half-open date range: from 1 November up to but not including 1 December. Vouchers at
    ''' midnight on the last day still fall inside it.
    ''' </summary>
    Private Const Movement As String = " and FinVoucher.VoucherDate>='2026-11-01' and FinVoucher.VoucherDate<'2026-12-01'"

    ''' <summary>
    ''' Accounts 1122/112201 (AR), 1002 (bank), 2202 (AP), 6001 (revenue). November opens with AR 500
    ''' and AP 80; posted vouchers: sale AR 100 / revenue 100, receipt bank USD 50 at 7 / AR 350; an
    ''' unposted voucher of 999 that no report takes.
    ''' </summary>
    Private Shared Function Seed() As SysServer
        Dim svc = NewService()
        ' The trial balance groups accounts by FinItemType. The expected rows put type 0 under the
        ' class code 1999999, type 1 under 2999999 and type 4 under 5999999. The credit-side flag
        ' (FinItemCDType 1) on 2202 and 6001 makes their balances count against the debit-side
        ' accounts in the currency totals.
        Exec(svc, "insert into MTFinItem (FinItemNo, FinItemNameC, FinItemType, FinItemCDType) values ('1122','AR',0,0),('112201','AR trade',0,0),('1002','Bank',0,0),('2202','AP',1,1),('6001','Revenue',4,1)")
        ' ConvertIdx 61 maps the currency codes 0 and 1 to the names RMB and USD that appear in
        ' the CurrencyType column of the reports.
        Exec(svc, "insert into SysConst (ConvertIdx, ConstValue, Language0, Language1) values (61,0,'RMB','RMB'),(61,1,'USD','USD')")
        ' Opening balances sit on the full code 112201, not on 1122; the first-level report must
        ' roll them up to reach its 1122 row.
        Exec(svc, "insert into FinMonthlyCloseDetail (CloseYear, CloseMonth, CloseFinItem, CloseFinItemDRType, CloseCurrency, CloseInitOrgAmt, CloseInitAmt) values ('2026','11','112201',0,0,500,500),('2026','11','2202',1,0,80,80)")
        ' VOverFlag 1 marks vouchers 1 and 2 as posted. Voucher 3 has 0, and none of the expected
        ' figures below contain its 999.
        Exec(svc, "insert into FinVoucher (VoucherID, VoucherCode, VoucherDate, VOverFlag) values (1,'V1','2026-11-05 00:00:00',1),(2,'V2','2026-11-20 00:00:00',1),(3,'V3','2026-11-25 00:00:00',0)")
        ' Voucher 2 books 50 USD at rate 7. FeeAmount keeps the foreign 50, while VouDebitFee
        ' holds the local 350, so reports show 50 or 350 depending on which amount they read.
        Exec(svc, "insert into FinVoucherFee (VoucherID, FinFeeTypeNo, FeeTypeName, CreditDebitType, CurrencyType, FeeAmount, VouExchRate, VouDebitFee, VouCreditFee) values " &
                  "(1,'112201','AR trade',0,0,100,1,100,0),(1,'6001','Revenue',1,0,100,1,0,100),(2,'1002','Bank',0,1,50,7,350,0),(2,'112201','AR trade',1,0,350,1,0,350),(3,'112201','AR trade',0,0,999,1,999,0)")
        Return svc
    End Function

    ''' <summary>
    ''' Gives each report call a fresh FunJournaling bound to the same service, so no instance state
    ''' carries from one assertion to the next.
    ''' </summary>
    Private Shared Function Report(svc As SysServer) As FunJournaling
        Dim o As New FunJournaling
        o.SetService(svc)
        Return o
    End Function

    <Fact>
    Public Sub getYE_TrialBalanceOfFirstLevelAccounts_ClassAndCurrencyTotals()
        Dim tab = Report(Seed()).getYE(Opening, Movement)
        ' Worked figures: 1122 opens at 500, takes 100 debit and 350 credit, and closes at
        ' 500+100−350=250. The RMB total nets credit-side accounts: opening 500−80=420, credit
        ' 350+100=450, closing 420+100−450=70. Bank shows only its USD 50.
        Assert.Equal("1002 USD 0 50 0 50;1122 RMB 500 100 350 250;1999999 RMB 500 100 350 250;1999999 USD 0 50 0 50;2202 RMB 80 0 0 80;2999999 RMB 80 0 0 80;5999999 RMB 0 0 100 100;6001 RMB 0 0 100 100;RMB合计 RMB 420.00 100.00 450.00 70.00;USD合计 USD 0.00 50.00 0.00 50.00",
                     Lines(tab, "FinFeeTypeNo", "CurrencyType", "kmqqyb", "bqjfyb", "bqdfyb", "kmqmyb"))
        ' With no data the report returns no rows at all, not even currency total rows.
        Assert.Equal(0, Report(NewService()).getYE(Opening, Movement).Rows.Count)
    End Sub

    <Fact>
    Public Sub getYEdetailAndFZ_FullAccountsAndDimensions()
        Dim svc = Seed()
        ' getYEdetail keeps full account codes. It reports closing balances in local currency, so
        ' bank shows 350 (50×7) rather than 50. Take(8) drops the trailing total rows.
        Assert.Equal("1002 350;112201 250;1999999 250;1999999 350;2202 80;2999999 80;5999999 100;6001 100", Lines(Report(svc).getYEdetail(Opening, Movement), "FinFeeTypeNo", "kmqmbwb").Split(";"c).Take(8).Aggregate(Function(a, b) a & ";" & b))
        Exec(svc, "insert into MTProfitCenter values ('01','Ocean')")
        ' Only voucher 1's lines get centre 01, so both of 6001's lines, and 112201's 100 debit,
        ' carry the Ocean dimension.
        Exec(svc, "update FinVoucherFee set VouCostCenterNo='01' where VoucherID=1")
        Exec(svc, "update MTFinItem set FinItemProjectFlag=1 where FinItemNo='6001'")
        Dim fz = Report(svc).getYEFZ(Opening, Movement)
        ' 6001 has only vouchers: its project flag comes from them.
        Assert.Contains("6001 Ocean 100 1", Lines(fz, "FinFeeTypeNo", "PROFITCENTERNAMEC", "kmqmyb", "FinItemProjectType"))
        Assert.Contains("6001 Ocean 100 1", Lines(Report(svc).getYEdetailFZ(Opening, Movement), "FinFeeTypeNo", "PROFITCENTERNAMEC", "kmqmyb", "FinItemProjectType"))
    End Sub

    <Fact>
    Public Sub getKMYE_LedgerWithRunningBalanceAndCounterAccounts()
        Dim svc = Seed()
        ' 112201 opens with 500 plus 20 on centre 01: the lines run from 520.
        Exec(svc, "insert into FinMonthlyCloseDetail (CloseYear, CloseMonth, CloseFinItem, CloseFinItemDRType, CloseCurrency, CloseCostCenter, CloseInitOrgAmt, CloseInitAmt) values ('2026','11','112201',0,0,'01',20,20)")
        ' The extra filter limits the ledger to one account, so the running balance below belongs
        ' to 112201 alone.
        Dim tab = Report(svc).getKMYE(Opening, Movement & " and FinVoucherFee.FinFeeTypeNo='112201'")
        ' The day-0 row is the month opening (500+20=520). V1 adds 100 (620) and V2 takes 350
        ' (270). Day 32 holds the month total and day 33 the cumulative total, which match because
        ' the range starts in November. The blank VoucherCode leaves a double space.
        Assert.Equal("2026-11-0  520.00 0.00 520.00 ;2026-11-05 V1 100.00 0.00 620.00 6001(Revenue);2026-11-20 V2 0.00 350.00 270.00 1002(Bank);2026-11-32  100.00 350.00 270.00 ;2026-11-33  100.00 350.00 270.00 ",
                     Lines(tab, "VoucherDate", "VoucherCode", "jfje", "dfje", "yeje", "OtherSubjects"))
        ' getKMYEwbz gives the same running balances, but OtherSubjects holds only the
        ' counter-account names, each followed by a comma.
        Dim wbz = Report(svc).getKMYEwbz(Opening, Movement & " and FinVoucherFee.FinFeeTypeNo='112201'")
        ' The counter-accounts of each line, not the line's own account.
        Assert.Equal("2026-11-05 620.00 Revenue,;2026-11-20 270.00 Bank,", Lines(wbz, "VoucherDate", "yeje", "OtherSubjects").Split(";"c).Where(Function(x) x.Contains("Revenue") OrElse x.Contains("Bank")).Aggregate(Function(a, b) a & ";" & b))
        ' A second month opens at November's closing, and its cumulative row adds both months.
        Exec(svc, "insert into FinVoucher (VoucherID, VoucherCode, VoucherDate, VOverFlag) values (4,'V4','2026-12-10 00:00:00',1)")
        Exec(svc, "insert into FinVoucherFee (VoucherID, FinFeeTypeNo, FeeTypeName, CreditDebitType, CurrencyType, FeeAmount, VouExchRate, VouDebitFee, VouCreditFee) values (4,'112201','AR trade',1,0,70,1,0,70)")
        Dim strTwoMonths = " and FinVoucher.VoucherDate>='2026-11-01' and FinVoucher.VoucherDate<'2027-01-01' and FinVoucherFee.FinFeeTypeNo='112201'"
        ' December opens at November's closing of 270, and V4's 70 credit leaves 200. The
        ' cumulative row adds both months: debit 100+0=100 and credit 350+70=420.
        Dim strDecember = "2026-12-0 270.00 0.00 270.00;2026-12-10 0.00 70.00 200.00;2026-12-32 0.00 70.00 200.00;2026-12-33 100.00 420.00 200.00"
        Assert.EndsWith(strDecember, Lines(Report(svc).getKMYE(Opening, strTwoMonths), "VoucherDate", "jfje", "dfje", "yeje"))
        Assert.EndsWith(strDecember, Lines(Report(svc).getKMYEwbz(Opening, strTwoMonths), "VoucherDate", "jfje", "dfje", "yeje"))
        ' Over a year end, each account's months stay together and its balance runs on.
        Exec(svc, "insert into FinVoucher (VoucherID, VoucherCode, VoucherDate, VOverFlag) values (5,'V5','2027-01-08 00:00:00',1)")
        ' V5 moves 30 from 112201 to bank in January 2027, so the ledger spans two calendar years.
        Exec(svc, "insert into FinVoucherFee (VoucherID, FinFeeTypeNo, FeeTypeName, CreditDebitType, CurrencyType, FeeAmount, VouExchRate, VouDebitFee, VouCreditFee) values (5,'1002','Bank',0,0,30,1,30,0),(5,'112201','AR trade',1,0,30,1,0,30)")
        Dim strOverYearEnd = " and FinVoucher.VoucherDate>='2026-11-01' and FinVoucher.VoucherDate<'2027-02-01' and FinVoucherFee.FinFeeTypeNo in ('1002','112201')"
        ' 200 at December's close less January's 30 credit gives 170. The balance is carried over
        ' the year end instead of restarting from an opening row.
        Assert.Contains("112201 2027-01-32 0.00 30.00 170.00", Lines(Report(svc).getKMYE(Opening, strOverYearEnd), "FinFeeTypeNo", "VoucherDate", "jfje", "dfje", "yeje"))
        Assert.Contains("112201 2027-01-32 0.00 30.00 170.00", Lines(Report(svc).getKMYEwbz(Opening, strOverYearEnd), "FinFeeTypeNo", "VoucherDate", "jfje", "dfje", "yeje"))
    End Sub

    <Fact>
    Public Sub CloseRowsIncomeCostAndCentreName()
        Dim svc = Seed()
        Exec(svc, "insert into MTProfitCenter values ('01','Ocean')")
        ' Lines on 510101 (credit 1000) and 540101 (debit 600) under session 01. getpercenter
        ' returns them as income and cost through its two ByRef arguments.
        Exec(svc, "insert into FinVoucherFee (VoucherID, FinFeeTypeNo, VouDebitFee, VouCreditFee, VouSessionNo) values (1,'510101',0,1000,'01'),(1,'540101',600,0,'01')")
        Dim f = Report(svc)
        Assert.Equal(1, f.GetDatatable("2026-11", "1122").Rows.Count)
        Dim income, cost As Decimal
        f.getpercenter(" and VouSessionNo='01'", "01", income, cost)
        Assert.Equal({1000D, 600D}, {income, cost})
        ' A filter that takes two sessions adds up both.
        Exec(svc, "insert into FinVoucherFee (VoucherID, FinFeeTypeNo, VouDebitFee, VouCreditFee, VouSessionNo) values (1,'510101',0,200,'02')")
        ' An empty filter takes every session: income 1000+200=1200, while cost stays 600 because
        ' session 02 has no 540101 line.
        f.getpercenter("", "", income, cost)
        Assert.Equal({1200D, 600D}, {income, cost})
        Assert.Equal("Ocean", f.GetSessionName("01"))
        ' An empty centre code yields an empty name rather than an error.
        Assert.Equal("", f.GetSessionName(""))
    End Sub

    <Fact>
    Public Sub GetprofitCenter_JobsByCentre_InternalFeesMovedAndImportETA()
        Dim svc = NewService()
        Exec(svc, "insert into MTProfitCenter values ('001','Ocean'),('002','Air')")
        ' C1's own profit centre is 002 (Air). That centre labels the internal-fee row below,
        ' while the account lines carry Costcenter 001.
        Exec(svc, "insert into MTObject (ObjectNo, ObjectNameC, ProfitCenterNo) values ('C1','Cust One','002')")
        Exec(svc, "insert into SvcOrderCustomer (OrderCustomerID, CustomerNo) values (1,'C1')")
        ' One 20GP and one 40GP give the 3 TEU on job M10, so a 40GP counts twice.
        Exec(svc, "insert into SvcSea (HBillID, Con20GPCount, Con40GPCount) values (10,1,1)")
        ' Bills 10 and 12 share master M10 and are exports dated by ETD. Bill 11 is an import
        ' (ImExType 1), so only its ETA 2026-11-20 gives the job date.
        Exec(svc, "insert into SvcHBill (HBillID, MasterCode, ImExType, OrderCustomerID, ETDDate, ETADate) values (10,'M10',0,1,'2026-11-05 00:00:00','1900-01-01 00:00:00'),(11,'M11',1,1,'1900-01-01 00:00:00','2026-11-20 00:00:00'),(12,'M10',0,1,'2026-11-05 00:00:00','1900-01-01 00:00:00')")
        ' InnerFeeType 2 marks the 200 on bill 10 as internal. Bill 11's 100 is at rate 7, which
        ' yields the 700 on job M11.
        Exec(svc, "insert into SvcAccount (HBillID, CreditDebitType, TotalFeeAmount, ExchangeRate, Costcenter, FeeObjectNo, InnerFeeType) values (10,1,1000,1,'001','C1',0),(10,0,600,1,'001','C1',0),(10,1,200,1,'001','C1',2),(11,1,100,7,'001','C1',0),(12,1,500,1,'001','C1',0)")
        ' All three profit-centre reports must give identical rows for the same data.
        For Each tabProfit As DataTable In {Report(svc).GetprofitCenter(""), Report(svc).GetprofitCenterNew(""), Report(svc).GetGroupprofitCenterNew("", "")}
            ' Job M10: receivable 1000 less the internal 200, payable 600; the internal 200 on its own row; 3 TEU.
            ' Its second house bill (500) is not charged the internal 200 again.
            Assert.Equal("M10 Cust One 800 600 200 3 2026-11-05 00:00:00;M10 Cust One 500 0 500 0 2026-11-05 00:00:00;M10 Air 200 0 200 3 2026-11-05 00:00:00;M11 Cust One 700 0 700 0 2026-11-20 00:00:00",
                         Lines(tabProfit, "MAs", "a3", "a12", "a13", "a14", "a19", "a212"))
        Next
    End Sub

    <Fact>
    Public Sub PlanReports_SalesMarginAndPlanByCentre_NoDataMessage()
        Dim svc = NewService()
        Exec(svc, "insert into MTProfitCenter values ('001','Ocean')")
        Exec(svc, "insert into FinVoucher (VoucherID, VoucherDate, VOverFlag) values (11,'2026-03-10 00:00:00',1),(12,'2025-03-10 00:00:00',1),(13,'2026-02-10 00:00:00',1)")
        ' Amounts are chosen so that dividing by 10000 gives the figures asserted below: 50000
        ' income in March 2026, 40000 in March 2025 and 20000 in February 2026.
        Exec(svc, "insert into FinVoucherFee (VoucherID, FinFeeTypeNo, VouDebitFee, VouCreditFee, VouCostCenterNo) values (11,'510101',0,50000,'001'),(11,'540101',30000,0,'001'),(12,'510101',0,40000,'001'),(12,'540101',25000,0,'001'),(13,'510101',0,20000,'001'),(13,'540101',10000,0,'001')")
        ' Plans for 2026 months 1–3 total 4+2+2=8 in sales, and March's margin plan is 1.5.
        Exec(svc, "insert into SvcSalesPlan (SalesPlansessionNo, SalesPlanYear, SalesPlanMonth, SalesPlanAmount, SalesPlanMarginAcount) values ('001',2026,3,4,1.5),('001',2026,2,2,1),('001',2026,1,2,1)")
        Dim f = Report(svc)
        Dim dt As DataTable = Nothing
        Dim strErr As String = ""
        Assert.True(f.salesPlanReport(1, "2026-03", "2026-03", "", dt, strErr))
        ' March sales are 50000/10000=5.00, and 2026 to date is 5+2=7.00. The annual plan sums all
        ' three plan months to 8.00, and regulation is (5−4)/4×100=25.00.
        Assert.Equal("Ocean 5.00 4.00 25.00 7.00 8.00", Lines(dt, "Session", "salesmoney", "onsalesmoney", "regulation", "totalSalesMoney", "annualplan"))
        Assert.True(f.salesPlanReport(3, "2026-03", "2026-03", "", dt, strErr))
        ' Report type 3 gives the March margin (50000−30000)/10000=2.00.
        Assert.Equal("Ocean 2.00 1.50", Lines(dt, "Session", "marginmoney", "onmarginmoney"))
        ' No vouchers in 2024: the method returns False and sets the message below.
        Assert.False(f.salesPlanReport(1, "2024-03", "2024-03", "", dt, strErr))
        Assert.Equal("无数据源，请重新输入数据检索条件", strErr)

        dt = New DataTable
        Assert.True(f.NewPlanReport(1, "2026-03", "2026-03", "", dt, strErr))
        ' The first row holds actual sales (5, year total 7). The second holds the plan: March 4,
        ' with the plan total of 8.
        Assert.Equal("5 7;4 8", Lines(dt, "amoney", "totalmoney").Split(";"c).Take(2).Aggregate(Function(a, b) a & ";" & b))
        dt = New DataTable
        Assert.False(f.NewPlanReport(1, "2024-03", "2024-03", "", dt, strErr))
        Assert.Equal("无数据源，请重新输入数据检索条件", strErr)
        dt = New DataTable
        Assert.True(f.PlanReport(1, "2026-02", "2026-03", "", dt, strErr))
        ' Row 3 is the prior year's sales of each month.
        Assert.Equal({"2", "5", "7"}, {dt.Rows(0)("amoney0"), dt.Rows(0)("amoney1"), dt.Rows(0)("totalmoney")})
        Assert.Equal({"0", "4"}, {dt.Rows(3)("amoney0"), dt.Rows(3)("amoney1")})
        dt = New DataTable
        ' A range whose start and end years differ is refused before any data is read.
        Assert.False(f.salesPlanReport(1, "2026-03", "2025-03", "", dt, strErr))
        Assert.Equal("请检查检索条件，范围开始年份需要和范围结束年份相等", strErr)
    End Sub

    <Fact>
    Public Sub getNewdt_ReportTemplate()
        Dim f = Report(NewService())
        Dim dt As New DataTable
        Assert.True(f.getNewdt(dt, "2026"))
        ' Without a month count the template has 19 rows and three columns, and its first row's
        ' label begins with the year passed in.
        Assert.Equal({19, 3}, {dt.Rows.Count, dt.Columns.Count})
        Assert.Equal("2026年销售金额", dt.Rows(0)("session"))
        dt = New DataTable
        Assert.True(f.getNewdt(dt, "2026", 3))
        ' A month count of 3 adds amoney0 to amoney2 between session and totalmoney.
        Assert.Equal("session amoney0 amoney1 amoney2 totalmoney", String.Join(" ", dt.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName)))
    End Sub

    <Fact>
    Public Sub GETReport_BMS_BalanceByLevel_SubtotalsAndTotal()
        Dim svc = Seed()
        Dim tab = Report(svc).GETReport_BMS(Opening, Movement, True, False, False, False, False, False, False, True, True, 1)
        Dim strRows = Lines(tab, "FinItemNo", "CurrencyType_C", "VouDebitFee_Before", "VouCreditFee_Before", "VouDebitFee_Current", "VouCreditFee_Current", "VouDebitFee_Last", "VouCreditFee_Last")
        ' Level 1 sums 112201 under 1122, then the full code; opening + period = closing.
        Assert.StartsWith("1122 RMB 500 0 100 350 250 0;112201 RMB 500 0 100 350 250 0;1002 USD 0 0 350 0 350 0;RMB资产小计", strRows)
        ' Opening nets to 500−80=420 debit, and the period moves 450 on each side (100+350).
        ' Closing is 420+450−450=420, both for the local-currency total and the final Total.
        Assert.EndsWith("本位币合计  420 0 450 450 420 0;Total:  420 0 450 450 420 0", strRows)
        Dim noFc = Report(svc).GETReport_BMS(Opening, Movement, False, False, False, False, False, False, False, True, True, 1)
        ' With the foreign-currency flag off, the currency column is not checked, but the final
        ' Total keeps the same figures.
        Assert.Equal("Total: 420 450 450 420", Lines(noFc, "FinItemNo", "VouDebitFee_Before", "VouDebitFee_Current", "VouCreditFee_Current", "VouDebitFee_Last").Split(";"c).Last())
        ' With the two flags before the level turned off and level 2, no subtotal rows appear.
        Assert.DoesNotContain("小计", Lines(Report(svc).GETReport_BMS(Opening, Movement, False, False, False, False, False, False, False, False, False, 2), "FinItemNo"))
    End Sub

End Class
