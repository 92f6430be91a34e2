''' <summary>Real invoices (SvcInvoice, SvcInvoiceFee, SvcInvoiceDtl, SvcAccInvReal).</summary>
Public Class InvoiceTests

    ''' <summary>
    ''' Confirmed receivable accounts 1 (100, freight), 2 (200, freight), 3 (300, agency) of partner
    ''' C1 and 4 (50) of C2, tax rate 1060, on house bill 3, each with its order fee 1-4; open
    ''' receivable invoice 1 of C1.
    ''' </summary>
    Private Shared Function Seed() As SysServer
        ' Every test calls Seed first, so each one starts from these rows and adds only what it
        ' needs.
        Dim svc = NewService()
        Exec(svc, "insert into MTObject (ObjectNo, ObjectNameC, customcode, TaxCode) values ('C1','Cust One','','T1'),('C2','Cust Two','CT2','T2')")
        Exec(svc, "insert into SvcOrderPort (OrderPortID, LoadingPortName, DeliveryPortName) values (1,'SHA','LAX')")
        Exec(svc, "insert into SvcOrderBill (OrderBillID, VessleName, Voyage, DRCode) values (8,'EVER','V1','DR8')")
        Exec(svc, "insert into SvcHBill (HBillID, OrderBillID, OrderPortID, MasterCode, BLCode, MakingDate) values (3,8,1,'M3','BL3','2026-11-01 00:00:00')")
        Exec(svc, "insert into MTFeeType (FeeTypeNo, OPSubjectCode) values ('002','Freight'),('003','Agency')")
        ' Each account's tax is 6 % of its amount (6, 12, 18, 3), so tax totals can be traced by
        ' hand. Fee type 002 maps accounts 1 and 2 to Freight, and 003 maps 3 and 4 to Agency,
        ' which gives the print-line names used below.
        Exec(svc, "insert into SvcAccount (AccountID, ConfirmFlag, CreditDebitType, TotalFeeAmount, TaxAmount, ExchangeRate, FeeObjectNo, AccountObjectNo, TaxRateType, HBillID, OrderBillID, UnitPrice, Unit, FeeTypeNo) values " &
                  "(1,1,1,100,6,1,'C1','C1',1060,3,8,100,1,'002'),(2,1,1,200,12,1,'C1','C1',1060,3,8,200,1,'002'),(3,1,1,300,18,1,'C1','C1',1060,3,8,300,1,'003'),(4,1,1,50,3,1,'C2','C2',1060,3,8,50,1,'003')")
        Exec(svc, "insert into SvcOrderFee (OrderFeeID, AccountID, HBillID, OrderBillID, CreditDebitType) values (1,1,3,8,1),(2,2,3,8,1),(3,3,3,8,1),(4,4,3,8,1)")
        ' Invoice 1 starts with no house bill and no totals; the tests read HBillID 3 and the
        ' totals back after accounts are added.
        Exec(svc, "insert into SvcInvoice (InvoiceID, InvoiceCode, CreditDebitType, CurrencyType, TaxRate, AccountObjectNo, DepartmentNo) values (1,'INV-1',1,0,1060,'C1','01')")
        Return svc
    End Function

    ''' <summary>
    ''' Each call returns a new SvcInvoice bound to the service, so nothing loaded on one helper
    ''' result is seen through another.
    ''' </summary>
    Private Shared Function Invoice(svc As SysServer) As SvcInvoice
        Dim o As New SvcInvoice
        o.SetService(svc)
        Return o
    End Function

    <Fact>
    Public Sub InvoiceRows_LoadSaveChangeDelete()
        Dim svc = Seed()
        Dim inv = Invoice(svc)
        Assert.True(inv.LoadFromDB(1))
        inv.InvoiceNote = "memo"
        Assert.True(inv.SaveToDB())
        Assert.Equal("memo", Scalar(svc, "select InvoiceNote from SvcInvoice where InvoiceID=1"))
        Dim fee As New SvcInvoiceFee
        fee.SetService(svc)
        fee.InvoiceID = 1
        fee.PrintFeeName = "Freight"
        Assert.True(fee.SaveToDB())
        Assert.True(fee.Delete())
        Dim dtl As New SvcInvoiceDtl
        dtl.SetService(svc)
        dtl.InvoiceID = 1
        Assert.True(dtl.SaveToDB())
        Assert.True(dtl.LoadFromDB(dtl.InvoiceDtlID))
        Dim link As New SvcAccInvReal
        link.SetService(svc)
        link.AccountId = 1
        link.InvoiceId = 1
        ' Passing ErrorMessage as the assertion message shows the refusal reason if the save
        ' fails.
        Assert.True(link.SaveToDB(), link.ErrorMessage)
        Assert.True(link.LoadFromDB(1))
        ' Saving after changing InvoiceId updates the loaded row; the zero count after the single
        ' Delete shows that no second row was inserted.
        link.InvoiceId = 2
        Assert.True(link.SaveToDB())
        Assert.Equal(2, Scalar(svc, "select InvoiceId from SvcAccInvReal"))
        Assert.True(link.Delete())
        ' The fee line was deleted earlier and the link just now, so the two counts add up to
        ' zero.
        Assert.Equal(0, Scalar(svc, "select count(*) from SvcInvoiceFee") + Scalar(svc, "select count(*) from SvcAccInvReal"))
        ' A save the base refuses reaches the caller.
        inv.ObjStatus = AWSysBase.SysConst.SysObjStatusConstants.EnmNormalEdited
        ' The status is forced to EnmNormalEdited straight after a good save, which the base
        ' rejects, and its message is passed through unchanged.
        Assert.False(inv.SaveToDB())
        Assert.Equal("当前对象状态错误!", inv.ErrorMessage)
    End Sub

    <Fact>
    Public Sub MakeAddAccAndMakeAddFee_LinkFreeAccounts()
        ' Fee 5 has no AccountID, unlike fees 1-4, which is the case MakeAddFee has to handle by
        ' creating an account.
        Dim svc = Seed()
        ' Fee 5 has no account yet; MakeAddFee makes one for it.
        Exec(svc, "insert into SvcOrderFee (OrderFeeID, FeeAmount, ExchangeRate, FeeObjectNo, CreditDebitType, HBillID, OrderBillID) values (5,70,1,'C1',1,3,8)")
        Dim inv = Invoice(svc)
#Disable Warning BC40000
        ' Accounts 1 and 2 come from MakeAddAcc; account 3 (through fee 3) and a new account for
        ' fee 5 come from MakeAddFee.
        Assert.True(inv.MakeAddAcc(1, "1,2"))
        Assert.True(inv.MakeAddFee(1, "3,5"))
        ' Accounts already invoiced are skipped.
        Assert.True(inv.MakeAddAcc(1, "1"))
        ' "x" is not an account ID, so the call fails with the message checked below.
        Assert.False(inv.MakeAddAcc(1, "x"))
#Enable Warning BC40000
        Assert.Equal("不可没有AccountID值!", inv.ErrorMessage)
        ' Trace: 2 accounts from MakeAddAcc plus 2 from MakeAddFee give 4 links and 4 stamped
        ' accounts; re-adding account 1 did not add a fifth.
        Assert.Equal(4, Scalar(svc, "select count(*) from SvcInvoAcc where InvoiceID=1"))
        Assert.Equal(4, Scalar(svc, "select count(*) from SvcAccount where InvoID=1"))
    End Sub

    <Fact>
    Public Sub AddAndDeleteAccItem_RecalculateTotalsAndPrintLines()
        Dim svc = Seed()
        Dim inv = Invoice(svc)
        Assert.True(inv.AddAccItemToInvoice(1, 1), inv.ErrorMessage)
        Assert.True(inv.AddAccItemToInvoice(1, 2))
        ' Account 4 belongs to partner C2 while invoice 1 is for C1, so it is refused.
        Assert.False(inv.AddAccItemToInvoice(1, 4))
        Assert.Equal("同一张发票只能添加相同客户的费用！", inv.ErrorMessage)
        ' The tax total is the sum of the accounts' tax; the house bill is kept.
        Assert.Equal({CObj(300D), 18D, 300D, 3}, Row(svc, "select TotalFeeAmount, TotalTaxAmount, OverFeeAmount, HBillID from SvcInvoice where InvoiceID=1").ItemArray)
        ' Both accounts are Freight, so their print lines share that name and sum to 300.
        Assert.Equal({CObj(2), 300D}, Row(svc, "select count(*), sum(FeeAmount) from SvcInvoiceFee where InvoiceID=1 and PrintFeeName='Freight'").ItemArray)
        Assert.True(inv.DeleteAccItemFromInvoice(1, 1))
        ' The two delete methods are used on one account each, and together they leave no account
        ' on the invoice and a zero total.
        Assert.True(inv.DeleteAccItemFromInvoiceNew(1, 2))
        Assert.Equal(0, Scalar(svc, "select count(*) from SvcAccount where InvoID=1"))
        Assert.Equal(0D, Scalar(svc, "select TotalFeeAmount from SvcInvoice where InvoiceID=1"))
        ' Once PrintFlag is set, removing an account is refused.
        Exec(svc, "update SvcInvoice set PrintFlag=1 where InvoiceID=1")
        Assert.False(inv.DeleteAccItemFromInvoice(1, 1))
        Assert.Equal("发票已打印,当前阶段不能添加明细！", inv.ErrorMessage)
    End Sub

    <Fact>
    Public Sub ManyAccountInInvoice_MakesOneSubmittedInvoiceFromFees()
        Dim svc = Seed()
        Dim inv = Invoice(svc)
        ' The new invoice takes ID 2 because the seed has only invoice 1.
        Dim lID As Integer = inv.ManyAccountInInvoice("1,3", "C1", "C1", 1, 1060)
        Assert.Equal(2, lID)
        ' Trace: accounts 1 and 3 give 100 + 300 = 400 and tax 6 + 18 = 24; the name comes from
        ' ObjectNameC of C1, and today's code sequence starts at 001.
        Assert.Equal({CObj("INV" & Format(Now, "yyMMdd") & "001"), 1, 1, "Cust One", 400D, 24D, 1}, Row(svc, "select InvoiceCode, CreditDebitType, ApplyFlag, ObjectName, TotalFeeAmount, TotalTaxAmount, InvoModeFlag from SvcInvoice where InvoiceID=2").ItemArray)
        Assert.Equal(2, Scalar(svc, "select count(*) from SvcAccount where InvoID=2"))
        Assert.Equal(2, Scalar(svc, "select count(*) from SvcInvoiceFee where InvoiceID=2"))
        ' Account 3 is now on invoice 2 and account 4's partner has tax code T2, not T1, so both
        ' reasons are joined into one message and 0 is returned.
        Assert.Equal(0, inv.ManyAccountInInvoice("3,4", "C1", "C1", 1, 1060))
        Assert.Equal("请检查所选费用！<BR>纳税人识别号未统一<BR>费用已开票<BR>", inv.ErrorMessage)
        ' An empty ID list also returns 0, with its own message.
        Assert.Equal(0, inv.ManyAccountInInvoice("", "C1", "C1", 1, 1060))
        Assert.Equal("无有效费用，不能开票", inv.ErrorMessage)
    End Sub

    <Fact>
    Public Sub KPByJob_OneReceivableHeaderPerShipment()
        Dim svc = Seed()
        Dim strMsg As String = ""
        ' "3" selects house bill 3; strMsg receives each new invoice code followed by a semicolon.
        Invoice(svc).KPByJob("3", "C1", 0, 1, 0, 1, 1060, strMsg)
        Assert.Equal("INV" & Format(Now, "yyMMdd") & "001;", strMsg)
        ' The header copies shipment data: InvoiceNote from the master code, vessel and DR code
        ' from order bill 8, ports from order port 1, and the BL code.
        Assert.Equal({CObj(1), 3, "M3", "EVER", "DR8", "SHA", "LAX", "BL3"}, Row(svc, "select CreditDebitType, HBillID, InvoiceNote, VessleName, DRCode, LoadingPortName, DeliveryPortName, InvoHBLCode from SvcInvoice where InvoiceID=2").ItemArray)
        ' The header takes the receivable fees it was made for.
        Assert.True(Invoice(svc).AddAccItemToInvoice(2, 1))
    End Sub

    <Fact>
    Public Sub RecalculateInvoice_SignedTotalsFromLinkedAccounts()
        Dim svc = Seed()
        ' Accounts 1-3 are put on invoice 1 directly, so only RecalculateInvoice sets its totals.
        Exec(svc, "update SvcAccount set InvoID=1 where AccountID in (1,2,3)")
        ' Account 3 is moved to the other side and given a zero rate; with it, all three
        ' recalculated totals come out at 0.
        Exec(svc, "update SvcAccount set CreditDebitType=0, ExchangeRate=0 where AccountID=3")
        Dim inv = Invoice(svc)
        Assert.True(inv.RecalculateInvoice(1))
        Assert.Equal({CObj(0D), 0D, 0D}, Row(svc, "select TotalFeeAmount, TotalTaxAmount, OverFeeAmount from SvcInvoice where InvoiceID=1").ItemArray)
        ' Invoice 9 does not exist, so loading fails and the method returns False.
        Assert.False(inv.RecalculateInvoice(9))
        Assert.Equal("发票数据加载失败！", inv.ErrorMessage)
    End Sub

    <Fact>
    Public Sub PrintLines_RebuiltMergedAndEdited()
        Dim svc = Seed()
        Exec(svc, "update SvcAccount set InvoID=1 where AccountID in (1,2,3)")
        Dim inv = Invoice(svc)
        ' With one print line per linked account, accounts 1-3 give 3 lines.
        Assert.True(inv.InvoiceAccToInvoiceFee(1))
        Assert.Equal(3, Scalar(svc, "select count(*) from SvcInvoiceFee"))
        Assert.True(inv.InvoiceAccToInvoiceFeeNewByBusiness(1, "Service"))
        ' Counts are widened to Long so the comparison holds whether the provider returns Int32 or
        ' Int64.
        Assert.Equal({CObj(3L), 600D}, Row(svc, "select count(*), sum(FeeAmount) from SvcInvoiceFee where PrintFeeName='Service'").ItemArray.Select(Function(v) If(TypeOf v Is Integer, CObj(CLng(v)), v)).ToArray())
        ' With Cumulativesum set, the rebuild merges lines of the same name and adds up their
        ' units.
        inv.Cumulativesum = 1
        Assert.True(inv.InvoiceAccToInvoiceFeeNew(1))
        ' Trace: Freight accounts 1 and 2 merge to 100 + 200 = 300 with Unit 1 + 1 = 2, so
        ' UnitPrice is 300 / 2 = 150.
        Assert.Equal({CObj(300D), 150D, 2D}, Row(svc, "select FeeAmount, UnitPrice, Unit from SvcInvoiceFee where PrintFeeName='Freight'").ItemArray)

        Assert.True(inv.InvoiceAccToInvoiceFee(1))
        Dim strIDs = String.Join(",", svc.DB_ExecSelectSQLTable("select InvoiceFeeID from SvcInvoiceFee where PrintFeeName='Freight'").Rows.Cast(Of DataRow).Select(Function(r) r(0)))
        Assert.True(inv.MergeInvoiceFeeBySameName(strIDs))
        ' Merging the Freight lines by ID also gives 300, but with Unit 1 and UnitPrice 300,
        ' unlike the rebuild above.
        Assert.Equal({CObj(300D), 300D, 1D}, Row(svc, "select FeeAmount, UnitPrice, Unit from SvcInvoiceFee where PrintFeeName='Freight'").ItemArray)
        Assert.True(inv.InvoiceAccToInvoiceFee(1))
        strIDs = String.Join(",", svc.DB_ExecSelectSQLTable("select InvoiceFeeID from SvcInvoiceFee").Rows.Cast(Of DataRow).Select(Function(r) r(0)))
        Assert.True(inv.MergeInvoiceFeeBySameNameNew(strIDs))
        ' Merging every line by name leaves one Freight line and one Agency line.
        Assert.Equal(2, Scalar(svc, "select count(*) from SvcInvoiceFee"))
        ' An empty ID list is refused before anything is read.
        Assert.False(inv.MergeInvoiceFeeBySameName(""))
        Assert.Equal("无有效参数,无法完成相关操作！", inv.ErrorMessage)

        Dim lLine As Integer = Scalar(svc, "select min(InvoiceFeeID) from SvcInvoiceFee")
        Assert.True(inv.ChangeInvoiceFeeName(lLine, "Ocean freight"))
        Assert.True(inv.ChangeInvoiceTax(lLine, 6))
        Assert.Equal({CObj("Ocean freight"), 6}, Row(svc, "select PrintFeeName, TaxName from SvcInvoiceFee where InvoiceFeeID=" & lLine).ItemArray)
        Assert.False(inv.ChangeInvoiceFeeName(99, "x"))
        Assert.Equal("发票打印费用加载失败！", inv.ErrorMessage)
        ' All lines become one; the same list again names lines that are gone and is refused.
        strIDs = String.Join(",", svc.DB_ExecSelectSQLTable("select InvoiceFeeID from SvcInvoiceFee").Rows.Cast(Of DataRow).Select(Function(r) r(0)))
        Assert.True(inv.MergeInviceFeeAllAsOne(strIDs))
        ' The merged line gets a fixed name and the full 100 + 200 + 300 = 600.
        Assert.Equal({CObj("服务费"), 600D}, Row(svc, "select PrintFeeName, FeeAmount from SvcInvoiceFee").ItemArray)
        ' The second call finds none of the listed lines, because the first call replaced them
        ' with one new line.
        Assert.False(inv.MergeInviceFeeAllAsOne(strIDs))
        Assert.Equal("未找到相关数据,无法完成相关操作！", inv.ErrorMessage)
    End Sub

    <Fact>
    Public Sub FlowNumbers_NextCodeOfTheDay()
        Dim svc = Seed()
        ' Every invoice code is set to today's number 007, so FlowNo continues at 008.
        Exec(svc, "update SvcInvoice set InvoiceCode='INV" & Format(Now, "yyMMdd") & "007'")
        Dim inv = Invoice(svc)
        Assert.Equal("INV" & Format(Now, "yyMMdd") & "008", inv.FlowNo())
        ' The Y and G prefixes keep their own sequences, each still at 001.
        Assert.Equal("YINV" & Format(Now, "yyMMdd") & "001", inv.YFlowNo())
        Assert.Equal("GINV" & Format(Now, "yyMMdd") & "001", inv.GFlowNo())
        Dim dtl As New SvcInvoiceDtl
        dtl.SetService(svc)
        ' Detail numbers use a four-digit year and a four-digit sequence.
        Assert.Equal("111MFWIK" & Format(Now, "yyyyMMdd") & "ZSFMS0001", dtl.GetDtlFlowNo())
    End Sub

    <Fact>
    Public Sub StateFlags_SetWithDateAndPerson_LockedAndReadOnlyRefused()
        Dim svc = Seed()
        Dim inv = Invoice(svc)
        Assert.True(inv.ChangeAppFlag(1, 1))
        ' Submitting an invoice that is already submitted is refused.
        Assert.False(inv.ChangeAppFlag(1, 1))
        Assert.Equal("发票已提交，不可重复操作！", inv.ErrorMessage)
        Assert.True(inv.ChangePrintFlag(1, 1))
        Assert.True(inv.ChangeReceiveFlag(1, 1))
        Assert.True(inv.ChangeTransFlag(1, 1))
        ' Every person field holds 0001, the user number kept under parameter 101 in these tests.
        Assert.Equal({CObj(1), "0001", 1, "0001", 1, "0001", 1, "0001"}, Row(svc, "select ApplyFlag, ApplyPersonNo, PrintFlag, PrintPersonNo, ReceiveFlag, ReceivePersonNo, TransFlag, TransPersonNo from SvcInvoice").ItemArray)
        Assert.Equal(Now.Date, CDate(Scalar(svc, "select InvoiceDate from SvcInvoice")).Date)
        ' After the receive and transfer flags are set, turning receive back off is refused as
        ' locked.
        Assert.False(inv.ChangeReceiveFlag(1, 0))
        Assert.Equal("发票已锁定不可操作！", inv.ErrorMessage)
        ' Putting user 0001 in group 038 makes it read-only, so the next change is refused.
        Exec(svc, "insert into SysSetUserGroup values ('0001','038')")
        Assert.False(inv.ChangeTransFlag(1, 0))
        Assert.Equal("对不起，你的权限只读无法操作哦，喵~", inv.ErrorMessage)
        ' Only the four successful flag changes are logged; the three refused calls add no rows.
        Assert.Equal(4, Scalar(svc, "select count(*) from SysAccLog where InvoiceID=1"))
    End Sub

    <Fact>
    Public Sub ChangeDeleteFlag_VoidsAndReleasesAccounts_MakeBeforehandMarksPreInvoice()
        Dim svc = Seed()
        ' Pre-invoice 5 is printed and linked to accounts 1 and 2, which are then put on invoice
        ' 1.
        Exec(svc, "insert into SvcInvoice (InvoiceID, CreditDebitType, PrintFlag) values (5,1,1)")
        Exec(svc, "insert into SvcAccInvReal (AccountId, InvoiceId) values (1,5),(2,5)")
        Dim inv = Invoice(svc)
        Assert.True(inv.AddAccItemToInvoice(1, 1))
        Assert.True(inv.AddAccItemToInvoice(1, 2))
        Assert.True(inv.ChangeAppFlag(1, 1))
        ' A submitted invoice cannot be voided, so ApplyFlag is cleared by hand before the next
        ' try.
        Assert.False(inv.ChangeDeleteFlag(1, 1))
        Assert.Equal("发票已提交,不能直接作废处理！", inv.ErrorMessage)
        Exec(svc, "update SvcInvoice set ApplyFlag=0 where InvoiceID=1")
        Assert.True(inv.ChangeDeleteFlag(1, 1), inv.ErrorMessage)
        ' Voiding sets DeleteFlag and zeroes the total.
        Assert.Equal({CObj(1), 0D}, Row(svc, "select DeleteFlag, TotalFeeAmount from SvcInvoice where InvoiceID=1").ItemArray)
        ' No account of pre-invoice 5 is on another invoice any more, so it is reset.
        Assert.Equal(0, Scalar(svc, "select PrintFlag from SvcInvoice where InvoiceID=5"))
        ' The void also releases the accounts and removes the print lines.
        Assert.Equal(0, Scalar(svc, "select count(*) from SvcAccount where InvoID=1") + Scalar(svc, "select count(*) from SvcInvoiceFee"))
        ' Turning a voided invoice back to valid is refused.
        Assert.False(inv.ChangeDeleteFlag(1, 0))
        Assert.Equal("发票已作废,相关费用已被移除,不可直接恢复为有效", inv.ErrorMessage)
    End Sub

    <Fact>
    Public Sub MakeReverseInvo_NegatedCopyAndFeeCopies_ThenCancelInvo()
        Dim svc = Seed()
        Dim inv = Invoice(svc)
        Assert.True(inv.AddAccItemToInvoice(1, 1))
        ' The reversal takes the next ID, 2.
        Dim lRed As Integer = inv.MakeReverseInvo(1)
        Assert.Equal(2, lRed)
        ' The reversal points back to invoice 1 through OldInvoID, has TransFlag 2 and the negated
        ' total, -100.
        Assert.Equal({CObj(1), 2, -100D}, Row(svc, "select OldInvoID, TransFlag, TotalFeeAmount from SvcInvoice where InvoiceID=2").ItemArray)
        Assert.Equal(-100D, Scalar(svc, "select FeeAmount from SvcInvoiceFee where InvoiceID=2"))
        ' One fee copy negated on the reversal, one free copy to invoice again.
        Assert.Equal({CObj(-100D), 1, 1}, Row(svc, "select TotalFeeAmount, ConfirmFlag, AccFeeCategoryType from SvcAccount where InvoID=2").ItemArray)
        ' The seed's accounts end at 4; the free copy is AccountID 6, unconfirmed and positive, so
        ' the fee can be invoiced again.
        Assert.Equal({CObj(100D), 0, 2}, Row(svc, "select TotalFeeAmount, ConfirmFlag, AccFeeCategoryType from SvcAccount where AccountID=6").ItemArray)
        ' Reversing the reversal is refused.
        Assert.Equal(0, inv.MakeReverseInvo(2))
        Assert.Equal("发票已经红冲，不可操作！", inv.ErrorMessage)
        ' CancelInvo removes the reversal and the account copies attached to it.
        Assert.True(inv.CancelInvo(2))
        Assert.Equal(0, Scalar(svc, "select count(*) from SvcInvoice where InvoiceID=2") + Scalar(svc, "select count(*) from SvcAccount where InvoID=2"))
    End Sub

    <Fact>
    Public Sub InvoiceNumber_UsedOrNot()
        Dim svc = Seed()
        Exec(svc, "update SvcInvoice set AccountCode='No1'")
        Dim inv = Invoice(svc)
        ' No1 is already used by invoice 1, so it is refused for invoice 2 but accepted for
        ' invoice 1 itself.
        Assert.False(inv.invCode("No1", 2))
        Assert.Equal("发票号填写重复，请仔细检查", inv.ErrorMessage)
        Assert.True(inv.invCode("No1", 1))
        inv.AccountCode = "No1"
        inv.DepartmentNo = "01"
        ' CheckAccountCodeRepeat reads the AccountCode and DepartmentNo properties and returns
        ' False when the code is taken.
        Assert.False(inv.CheckAccountCodeRepeat())
        inv.AccountCode = "No2"
        Assert.True(inv.CheckAccountCodeRepeat())
    End Sub

    <Fact>
    Public Sub ChkSendAndLargeBillToDtl_SplitAndReversedDetails()
        Dim svc = Seed()
        Exec(svc, "insert into SvcInvoiceFee (InvoiceID, PrintFeeName) values (1,'Freight')")
        Dim inv = Invoice(svc)
        Dim strMsg As String = ""
        ' ChkSend reports through strMsg; an unsubmitted invoice fails.
        Assert.False(inv.ChkSend(1, 0, strMsg))
        Assert.Equal("未开票！", strMsg)
        Exec(svc, "update SvcInvoice set ApplyFlag=1, TotalFeeAmount=250000")
        Assert.True(inv.ChkSend(1, 0, strMsg))
        Dim big = Invoice(svc)
        big.LoadFromDB(1)
        ' The split is checked on a separately loaded copy of invoice 1.
        Assert.True(inv.LargeBillToDtl(big, 0))
        ' Trace: 250000 gives two details of 99000 plus a first detail of the remaining 250000 -
        ' 198000 = 52000.
        Assert.Equal("52000,99000,99000", String.Join(",", svc.DB_ExecSelectSQLTable("select DtlFeeAmount from SvcInvoiceDtl order by InvoiceDtlID").Rows.Cast(Of DataRow).Select(Function(r) CInt(r(0)))))
        ' Each detail gets its own number ('H' joined to its ID with SQL ||), which the reversed
        ' split records in YFPHM.
        Exec(svc, "update SvcInvoiceDtl set FPHM='H'||InvoiceDtlID")
        Exec(svc, "insert into SvcInvoice (InvoiceID, OldInvoID, TotalFeeAmount) values (2,1,-250000)")
        Dim red = Invoice(svc)
        red.LoadFromDB(2)
        Assert.True(inv.LargeBillToDtl(red, 1))
        ' Reversing with mode 1 gives three details that sum to -250000, each with an empty FPHM
        ' and a YFPHM set.
        Assert.Equal({CObj(-250000D), 3L}, Row(svc, "select sum(DtlFeeAmount), count(YFPHM) from SvcInvoiceDtl where InvoiceID=2 and FPHM=''").ItemArray.Select(Function(v) If(TypeOf v Is Integer, CObj(CLng(v)), v)).ToArray())
        Exec(svc, "update SvcInvoice set TotalFeeAmount=500 where InvoiceID=1")
        big.LoadFromDB(1)
        ' A total of 500 is refused.
        Assert.False(inv.LargeBillToDtl(big, 0))
        Assert.Equal("金额小于10w!", inv.ErrorMessage)
    End Sub

    <Fact>
    Public Sub MakeChkNote_NoteFromFees_ThenFeeIDsOfTheNote()
        Dim svc = Seed()
        Dim strFlow As String = ""
        ' Fees 2 and 3 make the first note of the day.
        Assert.True(Invoice(svc).MakeChkNote("2,3", 0, 1, "C1", strFlow))
        Assert.Equal("CHK" & Format(Now, "yyMMdd") & "001", strFlow)
        ' Trace: 200 + 300 = 500.
        Assert.Equal(500D, Scalar(svc, "select ChkTotalAmount from SvcCheckNote"))
        ' Both accounts are stamped with the note number and confirmed.
        Assert.Equal(2, Scalar(svc, "select count(*) from SvcAccount where CHKNumber='" & strFlow & "' and ConfirmFlag=1"))
        ' A fee already on a note gives that note's number (dbo.Fun_FMSCheckNote); no new note.
        Dim strAgain As String = ""
        ' Fee 2 is already on a note, so that note's number is returned and no row is added.
        Assert.True(Invoice(svc).MakeChkNote("2", 0, 1, "C1", strAgain))
        Assert.Equal(strFlow, strAgain)
        Assert.Equal(1, Scalar(svc, "select count(*) from SvcCheckNote"))

        ' Note 1 is the one just made and lists fees 2 and 3.
        Assert.Equal("2,3", SvcInvoice.GetGetFeeIDsByChkID(svc, "1"))
        Assert.Equal("2,3", SvcInvoice.GetChkBreakFeeIDs(svc, "1", 1060))
        ' Both fees have tax rate type 1060, so a rate of 1000 finds none.
        Assert.Equal("", SvcInvoice.GetChkBreakFeeIDs(svc, "1", 1000))
        ' A fee whose account refuses the stamp (invoiced) gives False with the reason and no number.
        Exec(svc, "update SvcAccount set PrintFlag=1 where AccountID=4")
        Dim inv = Invoice(svc)
        Dim strRefused As String = ""
        Assert.False(inv.MakeChkNote("4", 0, 1, "C2", strRefused))
        Assert.Equal({"费用已做开票相关操作,不能直接修改！", ""}, {inv.ErrorMessage, strRefused})
        ' A note that cannot be saved gives False and no number.
        Exec(svc, "create trigger NoNote before insert on SvcCheckNote begin select raise(abort, 'refused'); end")
        Dim strNone As String = ""
        Assert.False(Invoice(svc).MakeChkNote("1", 0, 1, "C1", strNone))
        Assert.Equal("", strNone)
    End Sub

    <Fact>
    Public Sub Approvals_SetAndReset_RefusedOutOfOrderOrWithoutRight()
        Dim svc = Seed()
        Exec(svc, "update SvcAccount set InvoID=1 where AccountID=1")
        Exec(svc, "update SvcInvoice set AccountCode='No1'")
        Dim inv = Invoice(svc)
        ' Approvals must come in order: second needs first, and first needs a submitted invoice.
        Assert.False(inv.SecondSH(1))
        Assert.Equal("未进行一级审核，不能进行二级审核操作", inv.ErrorMessage)
        Assert.False(inv.FirstInvSH(1, 1))
        Assert.Equal("未提交开票，不能进行审核操作", inv.ErrorMessage)
        Exec(svc, "update SvcInvoice set ApplyFlag=1")
        ' Group BMS-01 gives user 0001 the right to give the first approval.
        Exec(svc, "insert into SysSetUserGroup values ('0001','BMS-01')")
        Assert.True(inv.FirstInvSH(1, 1), inv.ErrorMessage)
        ' The first approval stamps the invoice's linked account: PrintFlag 1 and the invoice's
        ' AccountCode No1 as its InvoiceCode.
        Assert.Equal({CObj(1), "No1"}, Row(svc, "select PrintFlag, InvoiceCode from SvcAccount where AccountID=1").ItemArray)
        Assert.True(inv.SecondSH(1))
        ' ReturnSH clears both approval flags.
        Assert.True(inv.ReturnSH(1))
        Assert.Equal({CObj(0), 0}, Row(svc, "select FirstSHFlag, SecondSHFlag from SvcInvoice").ItemArray)
        Assert.True(inv.FirstSH(1))
        Assert.Equal({CObj(1), "0001"}, Row(svc, "select FirstSHFlag, FirstSHPersonNo from SvcInvoice").ItemArray)
        ' Business approval is refused while the current user is 0001.
        Assert.False(inv.BusinessInvSH(1, 1))
        Assert.Equal("无权操作，只有业务审核人可点此按钮！", inv.ErrorMessage)
        Exec(svc, "insert into MTEmployee (EmployeeNo) values ('USR-A')")
        ' Parameter 101 is set through the shared SysServer, so it is changed to employee USR-A
        ' only for this call and then put back for other tests.
        SysServer.LG_SetParaStr(101, "USR-A")
        Assert.True(inv.BusinessInvSH(1, 1))
        SysServer.LG_SetParaStr(101, "0001")
        Assert.Equal({CObj(1), "USR-A"}, Row(svc, "select BusinessSHFlag, BusinessSHPersonNo from SvcInvoice").ItemArray)
    End Sub

    <Fact>
    Public Sub CheckInvItemAndPartnerLookups()
        Dim svc = Seed()
        Exec(svc, "insert into SvcBillingInfo (ObjectNo, CurrencyType, TaxCode, RMBBankName) values ('C1',0,'T1','Bank A')")
        Exec(svc, "update SvcInvoice set ApplyFlag=1")
        Dim inv = Invoice(svc)
        inv.LoadFromDB(1)
        ' Items are combined with Or; this invoice has ApplyFlag 1 and no PrintFlag, and the
        ' combination passes while ApplyFlag0 and None fail.
        Assert.True(inv.CheckInvItem(SvcInvoice.InvCheckItem.ApplyFlag1 Or SvcInvoice.InvCheckItem.PrintFlag1))
        Assert.False(inv.CheckInvItem(SvcInvoice.InvCheckItem.ApplyFlag0))
        Assert.False(inv.CheckInvItem(SvcInvoice.InvCheckItem.None))
        Assert.Equal("Cust One", inv.GetMTObjectName("C1"))
        ' C2 has a nonempty customcode, so it is returned instead of the name; C1's empty
        ' customcode falls back to ObjectNameC.
        Assert.Equal("CT2", inv.GetMTObjectName("C2"))
        ' Without an argument the loaded invoice's partner C1 is used; an empty partner finds
        ' nothing.
        Assert.Equal("Bank A", inv.GetBuyInvoicing().Single().RMBBankName)
        Assert.Empty(inv.GetBuyInvoicing(""))
    End Sub

End Class
