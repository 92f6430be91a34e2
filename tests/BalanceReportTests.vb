''' <summary>Balance sheets and subject reports (FinBalanceStatement, FunReport).</summary>
Public Class BalanceReportTests

    ''' <summary>
    ''' Both filters are SQL fragments that start with " and": Opening picks the November 2026
    ''' closing rows as opening balances, and Movement picks posted vouchers (VOverFlag=1) dated in
    ''' November.
    ''' </summary>
    Private Const Opening As String = " and CloseYear='2026' and CloseMonth='11'"
    Private Const Movement As String = " and FinVoucher.VOverFlag=1 and FinVoucher.VoucherDate>='2026-11-01' and FinVoucher.VoucherDate<'2026-12-01'"

    ''' <summary>
    ''' Accounts 1122/112201 (AR), 1002 (bank), 2202 (AP), 6001 (revenue) with their levels. November
    ''' opens with AR 500 and AP 80; posted: sale AR 100 / revenue 100, receipt bank USD 50 at 7 / AR 350.
    ''' </summary>
    Private Shared Function Seed() As SysServer
        Dim svc = NewService()
        Exec(svc, "insert into MTFinItem (FinItemNo, FinItemNameC, FinItemNewNameC, FinItemType, FinItemCDType, FinItemLevel) values " &
                  "('1122','AR','AR',0,0,1),('112201','AR trade','AR trade',0,0,2),('1002','Bank','Bank',0,0,1),('2202','AP','AP',1,1,1),('6001','Revenue','Revenue',4,1,1)")
        Exec(svc, "insert into SysConst (ConvertIdx, ConstValue, Language1) values (61,0,'RMB'),(61,1,'USD'),(7000211,1,'1级科目'),(7000211,2,'2级科目')")
        ' Only 112201 (debit 500) and 2202 (credit 80) have openings; the 500 on first-level 1122
        ' comes from its child.
        Exec(svc, "insert into FinMonthlyCloseDetail (CloseYear, CloseMonth, CloseFinItem, CloseFinItemDRType, CloseCurrency, CloseInitOrgAmt, CloseInitAmt) values ('2026','11','112201',0,0,500,500),('2026','11','2202',1,0,80,80)")
        Exec(svc, "insert into FinVoucher (VoucherID, VoucherCode, VoucherDate, VOverFlag) values (1,'V1','2026-11-05 00:00:00',1),(2,'V2','2026-11-20 00:00:00',1)")
        ' The receipt posts 50 USD to the bank at rate 7, which is 350 in local currency and
        ' matches the 350 credited to 112201.
        Exec(svc, "insert into FinVoucherFee (VoucherID, FinFeeTypeNo, CreditDebitType, CurrencyType, FeeAmount, VouExchRate, VouDebitFee, VouCreditFee, FeeNote) values " &
                  "(1,'112201',0,0,100,1,100,0,'sale'),(1,'6001',1,0,100,1,0,100,'sale'),(2,'1002',0,1,50,7,350,0,'receipt'),(2,'112201',1,0,350,1,0,350,'receipt')")
        Return svc
    End Function

    ''' <summary>
    ''' Balance runs the report with everything but currency mode, department, detail and level set
    ''' to zero or empty. It joins each row's fields with spaces and the rows with ";", and drops
    ''' empty fields, so subtotal rows without an account number show only their six amounts.
    ''' </summary>
    Private Shared Function Balance(svc As SysServer, lcurr As Integer, lDepartment As Integer, lDetail As Integer, lLevel As Integer) As String
        Dim tab = New FinBalanceStatement With {.G_objService = svc}._BMS_Blance_report(Opening, Movement, lcurr, lDepartment, 0, 0, 0, 0, 0, "", "", 0, lDetail, lLevel)
        Return String.Join(";", tab.Rows.Cast(Of DataRow).Select(Function(r) String.Join(" ", {r("FinItemNo"), r("Currency"), If(tab.Columns.Contains("VouDepartment"), r("VouDepartment"), ""),
                                                                                                r("Initial_Debit_BEN"), r("Initial_Credit_BEN"), r("Current_Debit_BEN"), r("Current_Credit_BEN"), r("Final_Debit_BEN"), r("Final_Credit_BEN")}.Where(Function(x) x.ToString() <> ""))))
    End Function

    <Fact>
    Public Sub _BMS_Blance_report_OpeningPlusPeriodIsClosing_ByLevelCurrencyAndDepartment()
        Dim svc = Seed()
        ' Voucher 1 goes to department D1, voucher 2 to D2, and every opening to D1.
        Exec(svc, "insert into MTDepartment (DepartmentNo, DepartmentNameC) values ('D1','Sales'),('D2','Ops')")
        Exec(svc, "update FinVoucherFee set VouDepartmentNo='D1' where VoucherID=1")
        Exec(svc, "update FinVoucherFee set VouDepartmentNo='D2' where VoucherID=2")
        Exec(svc, "update FinMonthlyCloseDetail set CloseDepartment='D1'")
        ' Local currency: the first-level 1122 over its 112201, the subtotals of assets and liabilities.
        Assert.Equal("1002 本位币 0.00 0.00 350.00 0.00 350.00 0.00;1122 本位币 500.00 0.00 100.00 350.00 250.00 0.00;112201 本位币 500.00 0.00 100.00 350.00 250.00 0.00;" &
                     "500.00 0.00 450.00 350.00 600.00 0.00;2202 本位币 0.00 80.00 0.00 0.00 0.00 80.00;0.00 80.00 0.00 0.00 0.00 80.00;6001 本位币 0.00 0.00 0.00 100.00 0.00 100.00",
                     Balance(svc, 1, 0, 0, 0))
        ' With foreign currency each account also has its rows by currency; the subtotals count the local rows once.
        Dim strForeign = Balance(svc, 0, 0, 0, 0)
        Assert.Contains("1002 USD 0.00 0.00 350.00 0.00 350.00 0.00;1002 本位币", strForeign)
        ' The asset subtotal of 600 is the 350 of 1002 plus the 250 of 1122; the 112201 row is not
        ' added a second time.
        Assert.Contains(";500.00 0.00 450.00 350.00 600.00 0.00;", strForeign)
        ' By department at level 1: each department with its own opening.
        Assert.Equal("1002 本位币 Ops 0.00 0.00 350.00 0.00 350.00 0.00;1122 本位币 Sales 500.00 0.00 100.00 0.00 600.00 0.00;1122 本位币 Ops 0.00 0.00 0.00 350.00 0.00 350.00",
                     String.Join(";", Balance(svc, 1, 1, 1, 1).Split(";"c).Take(3)))
        ' A third-level account moved in both departments: each department's level-1 row takes its own.
        Exec(svc, "insert into MTFinItem (FinItemNo, FinItemNameC, FinItemNewNameC, FinItemType, FinItemCDType, FinItemLevel) values ('11220101','AR sea','AR sea',0,0,3)")
        ' The third-level account takes a debit of 30 in D1 and a credit of 20 in D2.
        Exec(svc, "insert into FinVoucherFee (VoucherID, FinFeeTypeNo, CreditDebitType, CurrencyType, FeeAmount, VouExchRate, VouDebitFee, VouCreditFee, VouDepartmentNo) values (1,'11220101',0,0,30,1,30,0,'D1'),(2,'11220101',1,0,20,1,0,20,'D2')")
        ' Sales: 100+30=130 in the period and 500+130=630 at close. Ops: 350+20=370 on the credit
        ' side.
        Assert.Equal("1122 本位币 Sales 500.00 0.00 130.00 0.00 630.00 0.00;1122 本位币 Ops 0.00 0.00 0.00 370.00 0.00 370.00",
                     String.Join(";", Balance(svc, 1, 1, 1, 1).Split(";"c).Where(Function(x) x.StartsWith("1122 "))))
    End Sub

    <Fact>
    Public Sub GetCurrAndGetFinpro()
        ' The object has no service, so these labels come out without the database: code 1 gives
        ' USD, the unknown 99 gives the local-currency label, 3 gives the March label, and 13
        ' gives the empty string.
        Dim f As New FinBalanceStatement
        Assert.Equal({"USD", "本位币", "3月", ""}, {f.GetCurr(1), f.GetCurr(99), f.GetFinpro(3), f.GetFinpro(13)})
    End Sub

    <Fact>
    Public Sub GETReport_BMS_SubjectBalance_TreeByLevel_SubtotalsAndTotals()
        ' Here levels run from 1 to 2 with foreign currency shown, so 112201 appears under 1122,
        ' and 1002 shows its USD row.
        Dim tab = New FunReport(Seed()).GETReport_BMS_SubjectBalance(Opening, Movement, False, False, False, False, False, False, True, 1, 2, False)
        ' 1122 debit: opening 500, plus 100 in the period, minus the 350 credit, closes at 250;
        ' 1002's USD receipt shows as 350 in local currency.
        Assert.Equal("1002 USD 0.00 350.00 350.00;1122 RMB 500.00 100.00 250.00;112201 RMB 500.00 100.00 250.00;2202 RMB 0.00 0.00 0.00;6001 RMB 0.00 0.00 0.00",
                     Lines(tab, "FinItemNo", "Currency", "Local_Debit_Begin", "Local_Debit_Current", "Local_Debit_End").Split(";"c).Take(5).Aggregate(Function(a, b) a & ";" & b))
        ' The level text comes from SysConst 7000211; row 2 is the second-level 112201.
        Assert.Equal("2级科目", tab.Rows(2)("FinItemLevel"))
        ' Opening 500 - 80, period 450 / 450, closing 420.
        Assert.Equal("本位币合计 420.00 450.00 450.00 420.00", Lines(tab, "FinItemNo", "Local_Debit_Begin", "Local_Debit_Current", "Local_Credit_Current", "Local_Debit_End").Split(";"c).Last())
        ' With foreign currency shown, the subtotal labels carry the currency name RMB.
        Assert.Contains("RMB资产小计", Lines(tab, "FinItemNo"))
        ' Without foreign currency and with level 1 only, 112201 drops out, and each subtotal and
        ' the total carry the local-currency label.
        Dim local = New FunReport(Seed()).GETReport_BMS_SubjectBalance(Opening, Movement, False, False, False, False, False, False, False, 1, 1, False)
        Assert.Equal("1002;1122;2202;6001;本位币资产小计;本位币负债小计;本位币损益小计;本位币合计", Lines(local, "FinItemNo"))
        ' By department: postings on 1122 itself, beside its 112201, get their own detail row.
        Dim svc = Seed()
        Exec(svc, "insert into MTDepartment (DepartmentNo, DepartmentNameC) values ('D1','Sales')")
        Exec(svc, "insert into FinVoucherFee (VoucherID, FinFeeTypeNo, CreditDebitType, CurrencyType, FeeAmount, VouExchRate, VouDebitFee, VouCreditFee, VouDepartmentNo) values (1,'1122',0,0,40,1,40,0,'D1')")
        ' The first switch turns on the department split; the 40 posted directly on 1122 by D1
        ' gets its own detail row beside 112201.
        Dim dept = New FunReport(svc).GETReport_BMS_SubjectBalance(Opening, Movement, True, False, False, False, False, False, False, 1, 2, False)
        Assert.Contains("1122 Sales 40.00", Lines(dept, "FinItemNo", "VouDepartment", "Local_Debit_Current"))
    End Sub

    <Fact>
    Public Sub GETReport_BMS_SubjectDetail_OpeningLinesMonthAndCumulative()
        Dim svc = Seed()
        ' Opening 500, then voucher by voucher with a running debit balance (500+100=600, then
        ' 600-350=250), then the month total and the cumulative figure (opening 500 + 100 debit).
        Dim tab = New FunReport(svc).GETReport_BMS_SubjectDetail(Opening & " and CloseFinItem='112201'", Movement & " and FinVoucherFee.FinFeeTypeNo='112201'", True, False, False, False, False, False, False)
        Assert.Equal("期初统计 500.00 0.00 500.00;2026-11-05 100.00 0.00 600.00;2026-11-20 0.00 350.00 250.00;11月合计 100.00 350.00 250.00;累计 600.00 350.00 250.00",
                     Lines(tab, "VoucherDate", "Local_Debit", "Local_Credit", "Local_Debit_Balance"))
        ' Filters that match nothing give no rows at all, not an opening line of zeros.
        Assert.Equal(0, New FunReport(svc).GETReport_BMS_SubjectDetail(" and 1=0", " and 1=0", True, False, False, False, False, False, False).Rows.Count)
    End Sub

    <Fact>
    Public Sub F_objGetFeeSubjectTreeByMTVoBudget_BudgetLinesOfThePeriodWithNames()
        Dim svc = Seed()
        Exec(svc, "insert into MTDepartment (DepartmentNo, DepartmentNameC) values ('D1','Sales')")
        Exec(svc, "insert into SysConst (ConvertIdx, ConstValue, Language1) values (7100213,1,'Project A')")
        Exec(svc, "insert into MTVoBudget (CoCode, CoHold, BCoCode, BookCode, Fiscal, PrdSeq, SeqScope, FinItemNo, Currency, VouDepartment, VouProject, VouFeeCDType, VoucherCode) values " &
                  "('C','H','B','K','2026','11','M','6001',0,'D1',1,1,'BV1'),('C','H','B','K','2026','12','M','6001',0,'D1',1,1,'BV2')")
        ' Only the period-11 budget line BV1 comes back; the period-12 line BV2 is left out.
        Dim tree = New FunReport(svc).F_objGetFeeSubjectTreeByMTVoBudget("C", "H", "B", "K", "2026", "11", "M")
        ' Names are filled in from other tables: 6001 from MTFinItem, currency 0 from SysConst 61,
        ' D1 from MTDepartment, and project 1 from SysConst 7100213.
        Assert.Equal("6001 Revenue RMB Sales Project A BV1", String.Join(";", tree.Select(Function(x) String.Join(" ", x.FinItemNo, x.FinItemName, x.Currency, x.VouDepartment, x.VouProject, x.VouCherCode))))
    End Sub

End Class
