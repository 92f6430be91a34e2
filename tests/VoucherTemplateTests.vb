''' <summary>Voucher templates and the vouchers made from them (FinTsVoucherMain, FinTsVoucherItem).</summary>
Public Class VoucherTemplateTests

    ''' <summary>
    ''' House bill 3 closed on its MBL with accounts 1 (receivable 1000 RMB), 2 (payable 600 RMB),
    ''' 3 (receivable USD 100 at 7) of partner C1; templates: income (AR 1122 debit per partner,
    ''' revenue 6001 credit) and cost (cost 6401 debit, AP 2202 credit per partner).
    ''' </summary>
    Private Shared Function Seed() As SysServer
        Dim svc = NewService()
        ' Only 1002 has the exchange flag set. Getexchange below revalues it and books the
        ' difference to 550302.
        Exec(svc, "insert into MTFinItem (FinItemNo, FinItemNameC, FinItemType, FinItemCDType, Finitemexchangeflag) values ('1122','AR',0,0,0),('2202','AP',1,1,0),('6001','Revenue',4,1,0),('6401','Cost',4,0,0),('1002','Bank',0,0,1),('550302','FX',4,0,0)")
        Exec(svc, "insert into MTObject (ObjectNo, ObjectNameC) values ('C1','Cust One')")
        Exec(svc, "insert into SvcHBill (HBillID, OrderBillID, MasterCode, MBLCloseFlag) values (3,8,'M3',1)")
        ' Account 3 is USD 100 at rate 7, so it counts as 700. That gives the second 1122/6001
        ' pair in the income voucher.
        Exec(svc, "insert into SvcAccount (AccountID, HBillID, OrderBillID, CreditDebitType, CurrencyType, TotalFeeAmount, ExchangeRate, FeeObjectNo, LockFeeDate) values " &
                  "(1,3,8,1,0,1000,1,'C1','2026-11-20 00:00:00'),(2,3,8,0,0,600,1,'C1','2026-11-20 00:00:00'),(3,3,8,1,1,100,7,'C1','2026-11-20 00:00:00')")
        Exec(svc, "insert into FinTsVoucherMain (VoucherMainID, VoucherMainName, VoucherFinType, VCdtDbtType) values (1,'Income',0,1),(2,'Cost',0,0)")
        ' SumByBillTo is 1 only on the 1122 and 2202 items, so only those lines carry partner C1.
        ' The 6001 and 6401 lines have no partner.
        Exec(svc, "insert into FinTsVoucherItem (VoucherMainID, ItemOrderIdx, ItemCdtDbtType, ItemCacuType, ItemFeeTypeNo, SumByBillTo) values (1,1,0,0,'1122',1),(1,2,1,0,'6001',0),(2,1,0,0,'6401',0),(2,2,1,0,'2202',1)")
        Return svc
    End Function

    Private Shared Function Template(svc As SysServer) As FinTsVoucherMain
        Dim o As New FinTsVoucherMain
        o.SetService(svc)
        Return o
    End Function

    ''' <summary>
    ''' Each fee line becomes "item debit credit partner". CInt drops any fraction, and Trim removes
    ''' the trailing space when the partner is empty. Lines keep their insert order through
    ''' VoucherFeeID.
    ''' </summary>
    Private Shared Function Lines(svc As SysServer, lVoucherID As Integer) As String
        Return String.Join(";", svc.DB_ExecSelectSQLTable("select FinFeeTypeNo, VouDebitFee, VouCreditFee, VouObjectNo from FinVoucherFee where VoucherID=" & lVoucherID & " order by VoucherFeeID").Rows.Cast(Of DataRow).
                           Select(Function(r) String.Join(" ", r(0), CInt(r(1)), CInt(r(2)), r(3)).Trim()))
    End Function

    <Fact>
    Public Sub TemplateRows_LoadSaveChangeDelete_DoCopy()
        Dim svc = Seed()
        Dim t = Template(svc)
        Assert.True(t.LoadFromDB(1))
        t.VoucherMainName = "Income 2"
        Assert.True(t.SaveToDB())
        Dim item As New FinTsVoucherItem
        item.SetService(svc)
        Assert.True(item.LoadFromDB(1))
        item.ItemFeeNote = "@VNOTE"
        Assert.True(item.SaveToDB())
        ' DoCopy copies template 1 and its items into a new template. Templates 1 and 2 exist, so
        ' the copy gets ID 3, with the renamed name and both item rows.
        Assert.True(t.DoCopy(1))
        Assert.Equal(3, t.VoucherMainID)
        Assert.Equal({CObj("Income 2"), 2L}, {Scalar(svc, "select VoucherMainName from FinTsVoucherMain where VoucherMainID=3"), CLng(Scalar(svc, "select count(*) from FinTsVoucherItem where VoucherMainID=3"))})
        ' No template has ID 0, so the copy fails.
        Assert.False(t.DoCopy(0))
        ' The item was loaded before, and Delete with no argument succeeds on it.
        Assert.True(item.Delete())
        Assert.True(t.Delete(3))
        Assert.Equal(0, Scalar(svc, "select count(*) from FinTsVoucherMain where VoucherMainID=3"))
    End Sub

    <Fact>
    Public Sub MakeACCToVoucherNew_IncomeAndCostVouchersFromClosedBills_ThenDeleteFinAndMakeVoucher()
        Dim svc = Seed()
        Dim t = Template(svc)
        ' Payable account 2 gives cost voucher 1: 6401 debit 600 and 2202 credit 600. Receivable
        ' accounts 1 and 3 give income voucher 2: 1000 and 100 at 7, so 700.
        Assert.True(t.MakeACCToVoucherNew(#11/30/2026#, ""))
        Assert.Equal("6401 600 0;2202 0 600 C1", Lines(svc, 1))
        Assert.Equal("1122 1000 0 C1;6001 0 1000;1122 700 0 C1;6001 0 700", Lines(svc, 2))
        ' Both totals are 1000 + 700 = 1700, so the income voucher balances.
        Assert.Equal({CObj(1700D), 1700D}, Row(svc, "select VPayMakeAmount, VPayMakeCreditAmount from FinVoucher where VoucherID=2").ItemArray)
        ' No account is left with AccVoucherID -1, so every seeded account was linked to a
        ' voucher.
        Assert.Equal(0, Scalar(svc, "select count(*) from SvcAccount where AccVoucherID=-1"))
        ' A second run finds no account left.
        Assert.True(t.MakeACCToVoucherNew(#11/30/2026#, ""))
        Assert.Equal(2, Scalar(svc, "select count(*) from FinVoucher"))

        Exec(svc, "insert into FinVoucherFee (VoucherFeeID, VoucherID, FinFeeTypeNo, VouDebitFee, VouFromType) values (50,1,'1002',5,0)")
        Assert.True(t.DeleteFin(50))
        Assert.False(t.DeleteFin(1))
        Assert.Equal("系统生成无法删除", t.ErrorMessage)
        Exec(svc, "delete from FinVoucherFee where VoucherID=1")
        ' With voucher 1's lines removed, MakeVoucher rebuilds the same two lines from the cost
        ' template.
        Assert.True(t.MakeVoucher(1))
        Assert.Equal("6401 600 0;2202 0 600 C1", Lines(svc, 1))
        ' A settlement voucher: its AR line takes the partner of the bill's collect account whose total is the settled account's.
        Exec(svc, "insert into FinVoucher (VoucherID, VoucherType, VCdtDbtType) values (9,1,0)")
        Exec(svc, "insert into FinTsVoucherMain (VoucherMainID, VoucherFinType, VCdtDbtType) values (9,1,0)")
        Exec(svc, "insert into FinTsVoucherItem (VoucherMainID, ItemOrderIdx, ItemCdtDbtType, ItemFeeTypeNo) values (9,1,0,'1122'),(9,2,1,'6001')")
        Exec(svc, "insert into MTEmployee (EmployeeNo) values ('0001')")
        ' Accounts 7 and 8 are both on bill 3, with partners H1 and H2. The settlement log below
        ' ties voucher 9 to account 8 for 300.
        Exec(svc, "insert into SvcAccount (AccountID, HBillID, CreditDebitType, AccountType, TotalFeeAmount, ExchangeRate, FeeObjectNo, MakingPersonNo) values (7,3,1,4,500,1,'H1','0001'),(8,3,1,4,300,1,'H2','0001')")
        Exec(svc, "insert into SysAccOverLog (VoucherID, AccountID, OverFee) values (9,8,300)")
        Assert.True(t.MakeVoucher(9), t.ErrorMessage)
        ' The AR line takes H2, the partner of account 8, whose total of 300 matches the settled
        ' amount.
        Assert.Equal("1122 300 0 H2;6001 0 300", Lines(svc, 9))
    End Sub

    <Fact>
    Public Sub MakeAccToVoucher_TheOlderEntry()
        Dim svc = Seed()
        Assert.True(Template(svc).MakeAccToVoucher(#11/30/2026#, ""))
        Assert.Equal("6401 600 0;2202 0 600 C1", Lines(svc, 1))
        ' The older entry builds the same cost voucher and four income lines, like the newer
        ' entry.
        Assert.Equal(4, Scalar(svc, "select count(*) from FinVoucherFee where VoucherID=2"))
    End Sub

    <Fact>
    Public Sub MakeACCToVoucherOVer_InternalClearingVoucherOfThePeriod()
        Dim svc = Seed()
        Exec(svc, "insert into FinVoucher (VoucherID) values (2)")
        ' Account 4 already points to voucher 2 and has cost center 001. It is the only row with
        ' InnerFeeType 2.
        Exec(svc, "insert into SvcAccount (AccountID, HBillID, CreditDebitType, TotalFeeAmount, ExchangeRate, InnerFeeType, AccVoucherID, Costcenter) values (4,3,1,200,1,2,2,'001')")
        Exec(svc, "insert into FinTsVoucherMain (VoucherMainID, VoucherMainName, VoucherFinType, VCdtDbtType) values (5,'拟内部平账',1,0)")
        Exec(svc, "insert into FinTsVoucherItem (VoucherMainID, ItemOrderIdx, ItemCdtDbtType, ItemCacuType, ItemFeeTypeNo, SumByCostcenter) values (5,1,0,0,'6001',1),(5,2,1,0,'6401',1)")
        Dim t = Template(svc)
        ' The voucher built here gets type 3 and VOverFlag 1, and its date is the last second of
        ' the given day. Its note is the period followed by fixed text.
        Assert.True(t.MakeACCToVoucherOVer("202611", #11/30/2026#, ""))
        Dim lID As Integer = Scalar(svc, "select VoucherID from FinVoucher where VoucherNote='202611拟内部平帐凭证'")
        Assert.Equal({CObj(3), 1, "2026-11-30 23:59:59"}, {Scalar(svc, "select VoucherType from FinVoucher where VoucherID=" & lID), Scalar(svc, "select VOverFlag from FinVoucher where VoucherID=" & lID), CDate(Scalar(svc, "select VoucherDate from FinVoucher where VoucherID=" & lID)).ToString("yyyy-MM-dd HH:mm:ss")})
        ' The 200 of account 4 becomes a 6001 debit and a 6401 credit, following template 5's
        ' debit and credit items.
        Assert.Equal("6001 200 0;6401 0 200", Lines(svc, lID))
        ' Run again: the earlier clearing voucher is replaced.
        Assert.True(t.MakeACCToVoucherOVer("202611", #11/30/2026#, ""))
        Assert.Equal(1, Scalar(svc, "select count(*) from FinVoucher where VoucherNote like '%平帐凭证%'"))
        ' The extra condition matches no row, so MakeVouchers returns False.
        Assert.False(t.MakeVouchers(lID, " and 1=0"))
    End Sub

    <Fact>
    Public Sub RatesAndCurrencyCodes()
        Dim svc = Seed()
        ' The rate 7.2 is stored for month '11' and currency 1.
        Exec(svc, "insert into MTAccountingRate (exchDate, month, CurrTo, ExchRate) values ('2026-11-01 00:00:00','11',1,7.2)")
        Dim t = Template(svc)
        ' A period with no rate row gives rate 1.
        Assert.Equal({7.2D, 1D}, {t.GetAccountingRate("202611", 1), t.GetAccountingRate("202612", 1)})
        ' USD maps to 1. RMB and an unknown code both map to 0.
        Assert.Equal({1, 0, 0}, {t.GetCurrID("USD"), t.GetCurrID("RMB"), t.GetCurrID("XXX")})
    End Sub

    <Fact>
    Public Sub Getexchange_RevaluesForeignBalances_GetUP_CarriesProfitAndLoss()
        Dim svc = Seed()
        ' The opening bank balance is USD 100 booked at 700.
        Exec(svc, "insert into FinMonthlyCloseDetail (CloseYear, CloseMonth, CloseFinItem, CloseFinItemDRType, CloseCurrency, CloseInitOrgAmt, CloseInitAmt) values ('2026','10','1002',0,1,100,700)")
        Exec(svc, "insert into FinVoucher (VoucherID, VoucherCode, VoucherDate, VOverFlag) values (1,'V1','2026-11-20 00:00:00',1)")
        ' This month adds USD 50 booked at 350 to the bank, with revenue 350, and a cost of 120
        ' against AR.
        Exec(svc, "insert into FinVoucherFee (VoucherID, FinFeeTypeNo, FeeTypeName, CreditDebitType, CurrencyType, FeeAmount, VouDebitFee, VouCreditFee) values " &
                  "(1,'1002','Bank',0,1,50,350,0),(1,'6001','Revenue',1,0,350,0,350),(1,'6401','Cost',0,0,120,120,0),(1,'1122','AR',1,0,120,0,120)")
        Exec(svc, "insert into MTAccountingRate (exchDate, month, CurrTo, ExchRate) values ('2026-11-01 00:00:00','11',1,7.2)")
        Dim t = Template(svc)
        ' USD 150 at 7.2 is 1080 against 1050 booked: a gain of 30 on the bank, against FX 550302.
        Assert.True(t.Getexchange("202611"), t.ErrorMessage)
        Dim lFx As Integer = Scalar(svc, "select VoucherID from FinVoucher where VoucherNote='202611汇兑损益凭证'")
        Assert.Equal("1002 30 0;550302 0 30", Lines(svc, lFx))
        ' Revenue 350 and the FX gain 30 debited, cost 120 credited, the profit 260 credited to 3131.
        Assert.True(t.GetUP("202611"), t.ErrorMessage)
        Dim lUp As Integer = Scalar(svc, "select VoucherID from FinVoucher where VoucherNote='202611损益结转凭证'")
        Assert.Equal("550302 30 0;6001 350 0;6401 0 120;3131 0 260", Lines(svc, lUp))
        ' A period with no profit-and-loss lines is refused with a message.
        Assert.False(t.GetUP("202501"))
        Assert.Equal("无损益类费用！", t.ErrorMessage)
    End Sub

End Class
