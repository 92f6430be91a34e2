''' <summary>Check notes (SvcCheckNote, SvcCheckNoteDetail): the old CheckStatus path and the flag path.</summary>
Public Class CheckNoteTests

    ''' <summary>
    ''' Accounts 1 (receivable 500) and 2 (payable 300), confirmed; account 3 (receivable 200)
    ''' unconfirmed; fees 1-3 on them and fee 4 (50) without an account; empty receivable note 1.
    ''' </summary>
    Private Shared Function Seed() As SysServer
        Dim svc = NewService()
        ' CreditDebitType 1 is receivable and 0 payable; account 3 is the only one not confirmed.
        Exec(svc, "insert into SvcAccount (AccountID, TotalFeeAmount, CreditDebitType, AccExchRate, ConfirmFlag, FeeObjectNo, DepartmentNo, HBillID) values " &
                  "(1,500,1,1,1,'C1','01',3),(2,300,0,1,1,'C1','01',3),(3,200,1,1,0,'C1','01',3)")
        ' Fee 4 has AccountID -1, so it has no account yet.
        Exec(svc, "insert into SvcOrderFee (OrderFeeID, AccountID, FeeAmount, FeeObjectNo, HBillID, OrderBillID) values (1,1,500,'C1',3,8),(2,2,300,'C1',3,8),(3,3,200,'C1',3,8),(4,-1,50,'C1',3,8)")
        ' Note 1 is a receivable check note (type 0, direction 1) at rate 1 for department 01.
        Exec(svc, "insert into SvcCheckNote (CheckNoteID, CheckNoteType, ChkCdtDbtType, ChkExchRate, DepartmentNo, MakingPersonNo) values (1,0,1,1,'01','0001')")
        Return svc
    End Function

    Private Shared Function Note(svc As SysServer) As SvcCheckNote
        Dim o As New SvcCheckNote
        o.SetService(svc)
        Return o
    End Function

    <Fact>
    Public Sub SvcCheckNoteAndDetail_RowLifecycle()
        Dim svc = Seed()
        Dim n = Note(svc)
        n.CheckObjectNo = "C9"
        Assert.True(n.SaveToDB(), n.ErrorMessage)
        ' The seed already holds note 1, so a new note gets a larger id.
        Assert.True(n.CheckNoteID > 1)
        Dim n2 = Note(svc)
        Assert.True(n2.LoadFromDB(n.CheckNoteID))
        n2.CheckNote = "memo"
        Assert.True(n2.SaveToDB(), n2.ErrorMessage)
        Assert.Equal("memo", Scalar(svc, "select CheckNote from SvcCheckNote where CheckNoteID=" & n.CheckNoteID))
        Assert.True(n2.Delete(n.CheckNoteID))
        Assert.Equal(1, Scalar(svc, "select count(*) from SvcCheckNote"))

        Dim d As New SvcCheckNoteDetail
        d.SetService(svc)
        d.CheckNoteID = 1
        d.FeeAmount = 10
        Assert.True(d.SaveToDB(), d.ErrorMessage)
        Dim d2 As New SvcCheckNoteDetail
        d2.SetService(svc)
        Assert.True(d2.LoadFromDB(d.CheckNoteDetailID))
        d2.ExchRate = 7
        Assert.True(d2.SaveToDB(), d2.ErrorMessage)
        ' Only one detail row exists, so the unfiltered select reads the edited one.
        Assert.Equal(7D, Scalar(svc, "select ExchRate from SvcCheckNoteDetail"))
        Assert.True(d2.Delete(d.CheckNoteDetailID))
        Assert.Equal(0, Scalar(svc, "select count(*) from SvcCheckNoteDetail"))

        ' A failure that the base class reports reaches the class's ErrorMessage.
        Exec(svc, "drop table SvcCheckNote")
        Dim n3 = Note(svc)
        Assert.False(n3.SaveToDB())
        Assert.Contains("SvcCheckNote", n3.ErrorMessage)
    End Sub

    <Fact>
    Public Sub MakeAddAcc_AddsDetailsLinksAccountsAndTotals()
        Dim svc = Seed()
        Dim n = Note(svc)
        ' Adding account 1 links it to note 1 and sets its CheckAmount to its full 500.
        Assert.True(n.MakeAddAcc(1, 1), n.ErrorMessage)
        Assert.Equal(1, Scalar(svc, "select CheckNoteID from SvcAccount where AccountID=1"))
        Assert.Equal(500D, Scalar(svc, "select CheckAmount from SvcAccount where AccountID=1"))
        ' Account 1 is already on the note, so "1,2" adds only account 2, and the note ends with 2
        ' details, not 3.
        Assert.True(n.MakeAddAcc(1, "1,2"), n.ErrorMessage)
        Assert.Equal(2, Scalar(svc, "select count(*) from SvcCheckNoteDetail where CheckNoteID=1"))
        ' Debit 500 less credit 300 on a receivable note.
        Dim r = Row(svc, "select ChkTotalDebitRMB, ChkTotalCreditRMB, ChkTotalAmount from SvcCheckNote where CheckNoteID=1")
        Assert.Equal({500D, 300D, 200D}, r.ItemArray)

        ' An empty id string is refused with its own message.
        Assert.False(n.MakeAddAcc(1, ""))
        Assert.Equal("不可没有AccountID值!", n.ErrorMessage)
        Exec(svc, "update SvcCheckNote set CheckStatus=1")
        ' With the note's CheckStatus set to 1, adding account 3 fails.
        Assert.False(Note(svc).MakeAddAcc(1, "3"))
    End Sub

    <Fact>
    Public Sub MakeAddFee_AddsFeesMakingAccountsWhereMissing()
        Dim svc = Seed()
        Exec(svc, "insert into SvcOrderFee (OrderFeeID, AccountID, FeeAmount, OrderBillID) values (5,-1,70,8)")
        Dim n = Note(svc)
        ' Fee 4 has no account, so one is made for it (id above the seeded 3) and joins note 1.
        Assert.True(n.MakeAddFee(1, 4), n.ErrorMessage)
        Dim lAcc = CInt(Scalar(svc, "select AccountID from SvcOrderFee where OrderFeeID=4"))
        Assert.True(lAcc > 3)
        Assert.Equal(1, Scalar(svc, "select CheckNoteID from SvcAccount where AccountID=" & lAcc))
        ' Fee 1 reuses account 1, and fee 5 gets another new account.
        Assert.True(n.MakeAddFee(1, "1,5"), n.ErrorMessage)
        Assert.True(CInt(Scalar(svc, "select AccountID from SvcOrderFee where OrderFeeID=5")) > lAcc)
        Assert.Equal(3, Scalar(svc, "select count(*) from SvcCheckNoteDetail where CheckNoteID=1"))
        ' 500 + 50 + 70 = 620 across the three details.
        Assert.Equal(620D, Scalar(svc, "select sum(FeeAmount) from SvcCheckNoteDetail where CheckNoteID=1"))
        Assert.False(n.MakeAddFee(1, ""))
        Assert.Equal("不可没有FeeID值!", n.ErrorMessage)
    End Sub

    <Fact>
    Public Sub MakeFromAccAndMakeFromFee_MakeANewNote()
        Dim svc = Seed()
        Dim n = Note(svc)
        ' MakeFromAcc creates a new note and leaves its id in CheckNoteID.
        Assert.True(n.MakeFromAcc("1,2"), n.ErrorMessage)
        Assert.True(n.CheckNoteID > 1)
        Assert.Equal(2, Scalar(svc, "select count(*) from SvcCheckNoteDetail where CheckNoteID=" & n.CheckNoteID))

        Dim n2 = Note(svc)
        Assert.True(n2.MakeFromFee("3,4"), n2.ErrorMessage)
        Assert.NotEqual(n.CheckNoteID, n2.CheckNoteID)
        ' Fees 3 and 4 give 200 + 50 = 250; fee 4 gets its account on the way, as MakeAddFee does.
        Assert.Equal(250D, Scalar(svc, "select sum(FeeAmount) from SvcCheckNoteDetail where CheckNoteID=" & n2.CheckNoteID))
    End Sub

    <Fact>
    Public Sub MakeCheckTotal_NegatedForPayableNote_RefusesNoId()
        Dim svc = Seed()
        ' The note becomes payable (direction 0) at note rate 2. The details are 500 at rate 1 on
        ' receivable account 1 (debit) and 300 at rate 2 on payable account 2 (credit 600).
        Exec(svc, "update SvcCheckNote set ChkCdtDbtType=0, ChkExchRate=2")
        Exec(svc, "insert into SvcCheckNoteDetail (CheckNoteID, AccountID, FeeAmount, ExchRate) values (1,1,500,1),(1,2,300,2)")
        Dim n = Note(svc)
        Assert.True(n.MakeCheckTotal(1), n.ErrorMessage)
        ' (500 - 600) / 2, negated.
        Assert.Equal(50D, Scalar(svc, "select ChkTotalAmount from SvcCheckNote"))
        ' Id 0 is refused.
        Assert.False(n.MakeCheckTotal(0))
    End Sub

    <Fact>
    Public Sub MakeCancel_VoidsNoteDetachesDetailsRecalculatesAccounts()
        Dim svc = Seed()
        Dim n = Note(svc)
        n.MakeAddAcc(1, "1,2")
        ' Cancelling sets CheckStatus 20 and appends the canceller's number to the note text. It
        ' keeps the details but detaches their accounts, and recalculates each account's
        ' CheckAmount to 0.
        Assert.True(n.MakeCancel(1), n.ErrorMessage)
        Assert.Equal(20, Scalar(svc, "select CheckStatus from SvcCheckNote"))
        Assert.Contains("作废人:0001", CStr(Scalar(svc, "select CheckNote from SvcCheckNote")))
        Assert.Equal(0, Scalar(svc, "select count(*) from SvcCheckNoteDetail where AccountID>0"))
        Assert.Equal(0D, Scalar(svc, "select sum(CheckAmount) from SvcAccount"))
        ' The accounts leave the note, so another note can take them.
        Assert.Equal(0, Scalar(svc, "select count(*) from SvcAccount where CheckNoteID=1"))
        ' A note that does not exist cannot be cancelled.
        Assert.False(Note(svc).MakeCancel(9))
    End Sub

    <Fact>
    Public Sub AddAccItemToCheckNote_AddsDetailStampsAccountAndLogs()
        Dim svc = Seed()
        Exec(svc, "update SvcCheckNote set CheckNoteFlowCode='CHK261215001', CheckNoteCode='N-1'")
        ' A rate of 1 from currency 0 to 0 for department 01 becomes the new detail's ExchRate.
        Exec(svc, "insert into TsExchRate (CurrInit, CurrTo, ExchDate, ExchRate, DepartmentNo) values (0,0,'2026-01-01 00:00:00',1,'01')")
        Dim n = Note(svc)
        Assert.True(n.AddAccItemToCheckNote(1, 1), n.ErrorMessage)
        Dim d = Row(svc, "select FeeAmount, ExchRate from SvcCheckNoteDetail where CheckNoteID=1 and AccountID=1")
        Assert.Equal({500D, 1D}, d.ItemArray)
        Dim a = Row(svc, "select CheckFlag, CHKNumber, FeeChkCode from SvcAccount where AccountID=1")
        ' The account is stamped as checked, with the note's flow code as CHKNumber and the note's
        ' code as FeeChkCode.
        Assert.Equal({CObj(1), "CHK261215001", "N-1"}, a.ItemArray)
        Assert.Equal(500D, Scalar(svc, "select ChkTotalAmount from SvcCheckNote"))
        ' The log row names the action and the fee id.
        Assert.Equal("添加费用明细 费用ID1", Scalar(svc, "select OperateNote from SysAccLog where CheckNoteID=1"))

        ' The checks refuse an account already on the note, an unconfirmed account (3), and any
        ' addition once the note is printed.
        Assert.False(n.AddAccItemToCheckNote(1, 1))
        Assert.Equal("费用已经添加到对账单,不能重复使用费用！", n.ErrorMessage)
        Assert.False(n.AddAccItemToCheckNote(1, 3))
        Assert.Equal("未确认费用，不能新增费用明细", n.ErrorMessage)
        Exec(svc, "update SvcCheckNote set PrintFlag=1")
        Assert.False(n.AddAccItemToCheckNote(1, 2))
        Assert.Equal("已打印,不能新增费用明细!", n.ErrorMessage)
    End Sub

    <Fact>
    Public Sub DeleteAccItemFromCheckNote_RemovesDetailAndClearsStamps()
        Dim svc = Seed()
        Exec(svc, "update SvcCheckNote set CheckNoteFlowCode='CHK261215001'")
        Dim n = Note(svc)
        Assert.True(n.AddAccItemToCheckNote(1, 1), n.ErrorMessage)
        Dim lDetail = CInt(Scalar(svc, "select CheckNoteDetailID from SvcCheckNoteDetail"))
        Assert.True(n.DeleteAccItemFromCheckNote(1, lDetail), n.ErrorMessage)
        Assert.Equal(0, Scalar(svc, "select count(*) from SvcCheckNoteDetail"))
        ' Removing the detail also takes the check stamp off the account: flag back to 0 and
        ' CHKNumber emptied.
        Assert.Equal({CObj(0), ""}, Row(svc, "select CheckFlag, CHKNumber from SvcAccount where AccountID=1").ItemArray)

        ' The same detail id again fails when the detail is loaded.
        Assert.False(n.DeleteAccItemFromCheckNote(1, lDetail))
        Assert.Equal("明细数据加载失败！", n.ErrorMessage)
        Exec(svc, "insert into SvcCheckNoteDetail (CheckNoteDetailID, CheckNoteID, AccountID, FeeAmount) values (50,1,1,500)")
        Exec(svc, "update SvcAccount set OverFlag=1 where AccountID=1")
        ' A written-off account (OverFlag 1) cannot leave the note.
        Assert.False(n.DeleteAccItemFromCheckNote(1, 50))
        Assert.Equal("已销账不允许移除费用", n.ErrorMessage)
    End Sub

    <Fact>
    Public Sub RecalculateCheckNoteAndAccount_DirectionTotalsAndPaymentState()
        Dim svc = Seed()
        Exec(svc, "insert into SvcCheckNoteDetail (CheckNoteID, AccountID, FeeAmount, ExchRate) values (1,1,100,7),(1,2,800,1)")
        Dim n = Note(svc)
        ' Account 1 gives 100 at rate 7 = 700 debit, and account 2 gives 800 credit; since the
        ' credit side is larger, the direction turns to payable (0) and the total is 800-700=100.
        Assert.True(n.RecalculateCheckNote(1), n.ErrorMessage)
        ' Credit 800 against debit 700: a payable note of 100.
        Assert.Equal({CObj(0), 100D}, Row(svc, "select ChkCdtDbtType, ChkTotalAmount from SvcCheckNote").ItemArray)

        ' Note 2 is a payment request (type 1); the middle argument of RecalculateAccount is the
        ' account.
        Exec(svc, "insert into SvcCheckNote (CheckNoteID, CheckNoteType) values (2,1)")
        Exec(svc, "insert into SvcCheckNoteDetail (CheckNoteID, AccountID, FeeAmount) values (2,1,200)")
        Assert.True(n.RecalculateAccount(2, 1, 1), n.ErrorMessage)
        ' 200 paid of 500 gives PayFlag 1; once the full 500 is paid, the next call gives 2.
        Assert.Equal({200D, CObj(1)}, Row(svc, "select PaidAmount, PayFlag from SvcAccount where AccountID=1").ItemArray)
        Exec(svc, "update SvcCheckNoteDetail set FeeAmount=500 where CheckNoteID=2")
        Assert.True(n.RecalculateAccount(2, 1, 1))
        Assert.Equal(2, Scalar(svc, "select PayFlag from SvcAccount where AccountID=1"))
        Assert.True(n.RecalculateAccount(1, 2, 0))
        ' With 0 as the last argument, account 2's CheckFlag comes back 0.
        Assert.Equal(0, Scalar(svc, "select CheckFlag from SvcAccount where AccountID=2"))

        Exec(svc, "update SvcCheckNote set FinishFlag=1 where CheckNoteID=1")
        ' A finished note (FinishFlag 1) can no longer be recalculated.
        Assert.False(n.RecalculateCheckNote(1))
    End Sub

    <Fact>
    Public Sub JumpChkPayMent_MakesOrFindsThePaymentRequest()
        Dim svc = Seed()
        Exec(svc, "update SvcCheckNote set CheckObjectNo='C1'")
        Exec(svc, "insert into SvcCheckNoteDetail (CheckNoteID, AccountID, FeeAmount) values (1,1,500),(1,2,300)")
        Dim n = Note(svc)
        ' The note's details lead to fee ids "1,2".
        Assert.Equal("1,2", n.GetFeeIDsByAccChkID(1))
        ' A payment request is made for the note's accounts: type 1, same object, and a flow code
        ' starting with APA and today's yyMMdd.
        Dim lPay = n.JumpChkPayMent(1)
        Assert.True(lPay > 1, n.ErrorMessage)
        Dim p = Row(svc, "select CheckNoteType, CheckObjectNo, CheckNoteFlowCode from SvcCheckNote where CheckNoteID=" & lPay)
        Assert.Equal(1, p("CheckNoteType"))
        Assert.Equal("C1", p("CheckObjectNo"))
        Assert.StartsWith("APA" & Format(Now, "yyMMdd"), CStr(p("CheckNoteFlowCode")))
        ' Account 1's full 500 is requested, so PayFlag is 2.
        Assert.Equal({CObj(500D), 2}, Row(svc, "select PaidAmount, PayFlag from SvcAccount where AccountID=1").ItemArray)
        ' A second call finds the existing request instead of making another, so only two notes
        ' exist.
        Assert.Equal(lPay, n.JumpChkPayMent(1))
        Assert.Equal(2, Scalar(svc, "select count(*) from SvcCheckNote"))
    End Sub

    <Fact>
    Public Sub ChangeApplyCheckOverPrintFlags_SetAndLog_RefuseReadOnlyGroup()
        Dim svc = Seed()
        Dim n = Note(svc)
        ' Each setter stamps person 0001 and logs a row whose note ends in 'Y'.
        Assert.True(n.ChangeApplyFlag(1, 1), n.ErrorMessage)
        Assert.True(n.ChangrCheckOverFlag(1, 1), n.ErrorMessage)
        Assert.True(n.ChangePrintFlag(1, 1), n.ErrorMessage)
        Dim r = Row(svc, "select ApplyFlag, ApplyPersonNo, CheckOverFlag, CheckOverPersonNo, PrintFlag, PrintPersonNo from SvcCheckNote")
        Assert.Equal({CObj(1), "0001", 1, "0001", 1, "0001"}, r.ItemArray)
        Assert.Equal(3, Scalar(svc, "select count(*) from SysAccLog where CheckNoteID=1 and OperateNote like '%Y'"))

        ' Membership of group 038 makes person 0001 read-only; the setters then refuse, and
        ' ApplyFlag stays 1.
        Exec(svc, "insert into SysSetUserGroup values ('0001','038')")
        Assert.False(n.ChangeApplyFlag(1, 0))
        Assert.Equal("对不起，你的权限只读无法操作哦，喵~", n.ErrorMessage)
        Assert.False(n.ChangrCheckOverFlag(1, 0))
        Assert.Equal(1, Scalar(svc, "select ApplyFlag from SvcCheckNote"))
    End Sub

    <Fact>
    Public Sub ChangeFinishFlag_FinishesNoteAndSetsItsAccountsFlags()
        Dim svc = Seed()
        ' Note 2 is a receivable check note (type 0), note 3 a payment request (type 1).
        Exec(svc, "insert into SvcCheckNote (CheckNoteID, CheckNoteType, CheckStatus) values (2,0,20)")
        Exec(svc, "insert into SvcCheckNote (CheckNoteID, CheckNoteType) values (3,1)")
        Exec(svc, "insert into SvcCheckNoteDetail (CheckNoteID, AccountID, FeeAmount) values (2,1,500)")
        Exec(svc, "insert into SvcCheckNoteDetail (CheckNoteID, AccountID, FeeAmount) values (3,1,500)")
        Dim n = Note(svc)
        ' Finishing check note 2 sets FinishFlag and the person and moves CheckStatus from 20 to
        ' 0; its account gets CheckFlag 1 while PayFlag stays 0.
        Assert.True(n.ChangeFinishFlag(2, 1), n.ErrorMessage)
        Assert.Equal({CObj(1), 0, "0001"}, Row(svc, "select FinishFlag, CheckStatus, FinishPersonNo from SvcCheckNote where CheckNoteID=2").ItemArray)
        Assert.Equal({CObj(1), 0}, Row(svc, "select CheckFlag, PayFlag from SvcAccount where AccountID=1").ItemArray)
        ' Unfinishing the note takes the account's CheckFlag back to 0.
        Assert.True(n.ChangeFinishFlag(2, 0))
        Assert.Equal(0, Scalar(svc, "select CheckFlag from SvcAccount where AccountID=1"))
        ' Finishing the payment request sets the account's PayFlag to 1 and leaves CheckFlag at 0.
        Assert.True(n.ChangeFinishFlag(3, 1))
        Assert.Equal({CObj(0), 1}, Row(svc, "select CheckFlag, PayFlag from SvcAccount where AccountID=1").ItemArray)
    End Sub

    <Fact>
    Public Sub ChangeDeleteFlag_VoidsAndDetaches_RefusesWrittenOffAccount()
        Dim svc = Seed()
        Exec(svc, "insert into SvcCheckNoteDetail (CheckNoteID, AccountID, FeeAmount) values (1,1,500)")
        Exec(svc, "update SvcAccount set CheckFlag=1, CheckNoteID=1 where AccountID=1")
        Dim n = Note(svc)
        Exec(svc, "update SvcAccount set OverFlag=1 where AccountID=1")
        ' Any written-off account on the note blocks voiding it.
        Assert.False(n.ChangeDeleteFlag(1, 1))
        Assert.Equal("所选中单子包含已销账或已开票的费用，不允许作废，如数据问题，请联系财务处理！", n.ErrorMessage)
        Exec(svc, "update SvcAccount set OverFlag=0 where AccountID=1")
        ' Voiding sets DeleteFlag 1, marks the detail's AccountID -1, and frees the account
        ' (CheckFlag 0, CheckNoteID -1).
        Assert.True(n.ChangeDeleteFlag(1, 1), n.ErrorMessage)
        Assert.Equal(1, Scalar(svc, "select DeleteFlag from SvcCheckNote"))
        Assert.Equal(-1, Scalar(svc, "select AccountID from SvcCheckNoteDetail"))
        Assert.Equal({CObj(0), -1}, Row(svc, "select CheckFlag, CheckNoteID from SvcAccount where AccountID=1").ItemArray)
        Assert.True(n.ChangeDeleteFlag(1, 0))
        Assert.Equal(0, Scalar(svc, "select DeleteFlag from SvcCheckNote"))
        ' On a payment request (type 1) the change clears its accounts' pay flag, not their check flag.
        Exec(svc, "insert into SvcCheckNote (CheckNoteID, CheckNoteType) values (2,1)")
        Exec(svc, "insert into SvcCheckNoteDetail (CheckNoteID, AccountID, FeeAmount) values (2,2,300)")
        Exec(svc, "update SvcAccount set CheckFlag=1, PayFlag=1 where AccountID=2")
        Assert.True(n.ChangeDeleteFlag(2, 0), n.ErrorMessage)
        Assert.Equal({CObj(1), 0}, Row(svc, "select CheckFlag, PayFlag from SvcAccount where AccountID=2").ItemArray)
    End Sub

    <Fact>
    Public Sub DeleteCheckNote_DeletesEmptyNote_RefusesNoteWithDetails()
        Dim svc = Seed()
        Exec(svc, "insert into SvcCheckNote (CheckNoteID) values (2)")
        Exec(svc, "insert into SvcCheckNoteDetail (CheckNoteID, AccountID, FeeAmount) values (1,1,500)")
        Dim n = Note(svc)
        ' Only a note without details can be deleted; note 1 still has one.
        Assert.True(n.DeleteCheckNote(2), n.ErrorMessage)
        Assert.Equal(0, Scalar(svc, "select count(*) from SvcCheckNote where CheckNoteID=2"))
        Assert.False(n.DeleteCheckNote(1))
        Assert.Equal("请先移除对账明细后，再删除对账单！", n.ErrorMessage)
    End Sub

    <Fact>
    Public Sub FlowNo_NextNumberOfTheDayPerPrefix()
        Dim svc = Seed()
        Dim strDay = Format(Now, "yyMMdd")
        Dim n = Note(svc)
        ' The code is CHK for type 0 or APA for type 1, then yyMMdd, then a three-digit counter;
        ' the highest code of the day, 009, leads to 010, and each prefix counts on its own.
        Assert.Equal("CHK" & strDay & "001", n.FlowNo(0))
        Exec(svc, "update SvcCheckNote set CheckNoteFlowCode='CHK" & strDay & "009'")
        Assert.Equal("CHK" & strDay & "010", n.FlowNo(0))
        Assert.Equal("APA" & strDay & "001", n.FlowNo(1))
    End Sub

    <Fact>
    Public Sub ChangeDetailExchangeRateAndAmount_SaveAndRecalculate()
        Dim svc = Seed()
        Exec(svc, "insert into SvcCheckNote (CheckNoteID, CheckNoteType) values (2,1),(3,1)")
        Exec(svc, "insert into SvcCheckNoteDetail (CheckNoteDetailID, CheckNoteID, AccountID, FeeAmount, ExchRate) values (10,2,2,100,1),(11,3,2,150,1)")
        Dim n = Note(svc)
        ' Rate 7 on 100 makes note 2's total 700.
        Assert.True(n.ChangeDetailExchangeRate(10, 7), n.ErrorMessage)
        Assert.Equal(7D, Scalar(svc, "select ExchRate from SvcCheckNoteDetail where CheckNoteDetailID=10"))
        Assert.Equal(700D, Scalar(svc, "select ChkTotalAmount from SvcCheckNote where CheckNoteID=2"))
        ' The account's PaidAmount sums its requests: 120 here plus 150 on note 3 makes 270.
        Assert.True(n.ChangeDetailAmount(10, 120), n.ErrorMessage)
        Assert.Equal(270D, Scalar(svc, "select PaidAmount from SvcAccount where AccountID=2"))
        ' Account 2 is 300; 150 is requested on another note, so at most 150 is left.
        Assert.False(n.ChangeDetailAmount(10, 151))
        Assert.Equal("修改金额不能操作费用金额(去除了其他付款申请单已申请的金额)", n.ErrorMessage)
    End Sub

    <Fact>
    Public Sub CheckItem_TrueWhenNoteHasDetails()
        Dim svc = Seed()
        Dim n = Note(svc)
        ' A note counts as having items only once a detail exists.
        Assert.False(n.CheckItem(1))
        Exec(svc, "insert into SvcCheckNoteDetail (CheckNoteID, AccountID, FeeAmount) values (1,1,500)")
        Assert.True(n.CheckItem(1))
    End Sub

    <Fact>
    Public Sub VerifyCheckNote_FeesFitOneNote()
        Dim svc = Seed()
        Dim n = Note(svc)
        ' The accounts must all be confirmed and share object, currency and department; quoted ids
        ' such as '2' are accepted in the list.
        Assert.True(n.VerifyCheckNote("1,2"), n.ErrorMessage)
        Assert.False(n.VerifyCheckNote(""))
        Assert.Equal("请选择费用！", n.ErrorMessage)
        Assert.False(n.VerifyCheckNote("1,3"))
        Assert.Equal("选中费用必须确认", n.ErrorMessage)
        Exec(svc, "update SvcAccount set CurrencyType=2 where AccountID=2")
        Assert.False(n.VerifyCheckNote("1,'2'"))
        Assert.Equal("选中费用的费用对象/币制/分公司必须一致", n.ErrorMessage)
    End Sub

    <Fact>
    Public Sub MKAccCheckNote_MakesReceivableNoteFromFees()
        Dim svc = Seed()
        Exec(svc, "insert into MTObject (ObjectNo) values ('C1')")
        Exec(svc, "insert into MTContact (ObjectNo, ContactNo, Mobile, EMail) values ('C1','K1','138','k@x')")
        Dim n = Note(svc)
        ' The new receivable note takes contact K1 and phone 138 from C1's MTContact row,
        ' department 01 from the accounts, and the first CHK flow code of the day; both accounts
        ' get CheckFlag 1.
        Assert.True(n.MKAccCheckNote("1,2"), n.ErrorMessage)
        Dim r = Row(svc, "select CheckNoteType, CheckObjectNo, CheckContactNo, CheckContactTel, DepartmentNo, CheckNoteFlowCode from SvcCheckNote where CheckNoteID=" & n.CheckNoteID)
        Assert.Equal({CObj(0), "C1", "K1", "138", "01", "CHK" & Format(Now, "yyMMdd") & "001"}, r.ItemArray)
        Assert.Equal(2, Scalar(svc, "select count(*) from SvcCheckNoteDetail where CheckNoteID=" & n.CheckNoteID))
        Assert.Equal(2, Scalar(svc, "select count(*) from SvcAccount where CheckFlag=1"))
        ' Ids that match nothing are refused with a message.
        Assert.False(n.MKAccCheckNote("99"))
        Assert.Equal("未找到符合条件的账单!", n.ErrorMessage)
    End Sub

    <Fact>
    Public Sub SvcCheckNoteDetail_ModifyAndDelete()
        Dim svc = Seed()
        Dim n = Note(svc)
        n.MakeAddAcc(1, "1,2")
        Dim lDetail = CInt(Scalar(svc, "select CheckNoteDetailID from SvcCheckNoteDetail where AccountID=1"))
        Dim d As New SvcCheckNoteDetail
        d.SetService(svc)
        ' 400 of the 500 bill makes CheckAmount 400 and CheckFlag 2.
        Assert.True(d.MakeCheckNodeDetailModeify(lDetail, 400), d.ErrorMessage)
        Assert.Equal(400D, Scalar(svc, "select CheckAmount from SvcAccount where AccountID=1"))
        Assert.Equal(2, Scalar(svc, "select CheckFlag from SvcAccount where AccountID=1"))
        ' On a positive bill, a negative amount is refused, and so is any amount above the bill's
        ' 500.
        Assert.False(d.MakeCheckNodeDetailModeify(lDetail, -5))
        Assert.Equal("账单金额大于0,对账明细金额必须大于0", d.ErrorMessage)
        Assert.False(d.MakeCheckNodeDetailModeify(lDetail, 501))
        Assert.Equal("对账单明细合计不能大于账单金额", d.ErrorMessage)
        ' The sign follows the bill of 500, not the line: a line stored as 0 takes 300.
        Exec(svc, "update SvcCheckNoteDetail set FeeAmount=0 where CheckNoteDetailID=" & lDetail)
        Assert.True(d.MakeCheckNodeDetailModeify(lDetail, 300), d.ErrorMessage)

        ' Deleting the detail frees account 1 (CheckAmount 0, CheckNoteID -1); only payable
        ' account 2's 300 is left on the receivable note, so its total is 0-300=-300.
        Assert.True(d.MakeCheckNodeDetailDelete(lDetail), d.ErrorMessage)
        Assert.Equal({0D, CObj(-1)}, Row(svc, "select CheckAmount, CheckNoteID from SvcAccount where AccountID=1").ItemArray)
        Assert.Equal(-300D, Scalar(svc, "select ChkTotalAmount from SvcCheckNote"))
    End Sub

End Class
