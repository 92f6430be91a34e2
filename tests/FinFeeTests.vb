''' <summary>FinFee: a fee with its account, its confirmation and the copies and notes made from it.</summary>
Public Class FinFeeTests

    ''' <summary>
    ''' House bill 3 of order bill 8. Fee/account 1: receivable 500 (type 002, currency 2, rate 7);
    ''' 2: collect-and-pay payable 300; 3: collect-and-pay receivable 200. None confirmed.
    ''' </summary>
    Private Shared Function Seed() As SysServer
        ' Each account has a fee row with the same ID; accounts 2 and 3 have AccountType 4, and
        ' CreditDebitType 1 marks receivables and 0 payables.
        Dim svc = NewService()
        Exec(svc, "insert into SvcHBill (HBillID, OrderBillID, MakingDate) values (3, 8, '2026-01-01 00:00:00')")
        Exec(svc, "insert into SvcOrderBill (OrderBillID) values (8)")
        Exec(svc, "insert into SvcCustomer (HBillID, OrderBillID, CustomerNo) values (3,8,'CUS3'),(-1,8,'CUS8')")
        Exec(svc, "insert into SvcAccount (AccountID, TotalFeeAmount, CreditDebitType, AccountType, FeeTypeNo, CurrencyType, ExchangeRate, FeeObjectNo, HBillID, OrderBillID, MakingPersonNo) values " &
                  "(1,500,1,0,'002',2,7,'C1',3,8,'0001'),(2,300,0,4,'003',0,1,'P1',3,8,'0001'),(3,200,1,4,'003',0,1,'C1',3,8,'0001')")
        Exec(svc, "insert into SvcOrderFee (OrderFeeID, AccountID, CreditDebitType, HBillID, OrderBillID) values (1,1,1,3,8),(2,2,0,3,8),(3,3,1,3,8)")
        Return svc
    End Function

    Private Shared Function Fee(svc As SysServer) As FinFee
        Dim o As New FinFee
        o.SetService(svc)
        Return o
    End Function

    <Fact>
    Public Sub LoadFromDBAndByAccount_LoadTheFeeWithItsAccount()
        Dim svc = Seed()
        Dim f = Fee(svc)
        ' Loading by fee ID also loads the linked account into Obj_Acc.
        Assert.True(f.LoadFromDB(1), f.ErrorMessage)
        Assert.Equal(1, f.Obj_Acc.AccountID)
        Assert.Equal(500D, f.Obj_Acc.TotalFeeAmount)
        ' Loading by account ID finds the fee that points to it: account 2 gives fee 2.
        Assert.True(f.LoadFromDBByAccount(2), f.ErrorMessage)
        Assert.Equal(2, f.Obj_Fee.OrderFeeID)
        Assert.False(Fee(svc).LoadFromDB(-1))
        Assert.False(Fee(svc).LoadFromDBByAccount(99))
    End Sub

    <Fact>
    Public Sub SaveToDB_NewFeeInsertsAccountThenFee_RefusesLockedBill()
        Dim svc = Seed()
        Dim f = Fee(svc)
        ' With no IDs set, SaveToDB inserts the account first and then the fee, so the fee row can
        ' carry the new AccountID.
        f.Obj_Acc.HBillID = 3
        f.Obj_Fee.HBillID = 3
        f.Obj_Acc.TotalFeeAmount = 120
        Assert.True(f.SaveToDB(), f.ErrorMessage)
        Assert.True(f.Obj_Acc.AccountID > 3)
        Assert.Equal(f.Obj_Acc.AccountID, Scalar(svc, "select AccountID from SvcOrderFee where OrderFeeID=" & f.Obj_Fee.OrderFeeID))

        ' A closed house bill, found through Obj_Acc.HBillID, blocks saving a new fee.
        Exec(svc, "update SvcHBill set MBLCloseFlag=1")
        Dim f2 = Fee(svc)
        f2.Obj_Acc.HBillID = 3
        Assert.False(f2.SaveToDB())
        Assert.Equal("分单已锁单", f2.ErrorMessage)
    End Sub

    <Fact>
    Public Sub SaveToDB_EditSavesBoth_RefusesCheckedFee_SaveToDBNewDoesNot()
        Dim svc = Seed()
        Dim f = Fee(svc)
        f.LoadFromDB(1)
        f.Obj_Acc.AccountNote = "edited"
        f.Obj_Fee.OrderFeeNote = "edited too"
        ' Editing a loaded fee writes both the account and the fee row.
        Assert.True(f.SaveToDB(), f.ErrorMessage)
        Assert.Equal({CObj("edited"), "edited too"}, Row(svc, "select a.AccountNote, f.OrderFeeNote from SvcAccount a join SvcOrderFee f on f.AccountID=a.AccountID where a.AccountID=1").ItemArray)

        ' A checked account makes SaveToDB refuse the edit, while SaveToDBNew still writes it.
        Exec(svc, "update SvcAccount set CheckFlag=1 where AccountID=1")
        f.LoadFromDB(1)
        f.Obj_Acc.AccountNote = "again"
        Assert.False(f.SaveToDB())
        Assert.Equal("费用已做对账相关操作,不能直接修改！", f.ErrorMessage)
        Assert.True(f.SaveToDBNew())
        Assert.Equal("again", Scalar(svc, "select AccountNote from SvcAccount where AccountID=1"))
    End Sub

    <Fact>
    Public Sub Delete_RemovesFeeAndAccountAndLogs_RefusesConfirmedOrNoId()
        Dim svc = Seed()
        Dim f = Fee(svc)
        ' Deleting removes the fee and its account and logs the account ID, house bill ID and a
        ' note with the fee ID.
        Assert.True(f.Delete(1), f.ErrorMessage)
        Assert.Equal(0, Scalar(svc, "select count(*) from SvcOrderFee where OrderFeeID=1"))
        Assert.Equal(0, Scalar(svc, "select count(*) from SvcAccount where AccountID=1"))
        Assert.Equal({CObj(1), 3, "删除了费用 费用ID1"}, Row(svc, "select AccountID, HBillID, OperateNote from SysAccLog").ItemArray)

        ' ID 0 is refused, and so is a confirmed account.
        Assert.False(f.Delete(0))
        Assert.Equal("不是有效参数,无法完成相关操作！", f.ErrorMessage)
        Exec(svc, "update SvcAccount set ConfirmFlag=1 where AccountID=2")
        Assert.False(f.Delete(2))
        Assert.Equal("费用已确认,不能直接删除！", f.ErrorMessage)
    End Sub

    <Fact>
    Public Sub ChangeConfirmFlag_ConfirmsAndLogs_RefusesSameFlag()
        Dim svc = Seed()
        Dim f = Fee(svc)
        ' Confirming stores the flag and operator "0001" and logs the change.
        Assert.True(f.ChangeConfirmFlag(1, 1), f.ErrorMessage)
        Assert.Equal({CObj(1), "0001"}, Row(svc, "select ConfirmFlag, ConfirmPersonNo from SvcAccount where AccountID=1").ItemArray)
        Assert.Equal("将确认标志修改为Y", Scalar(svc, "select OperateNote from SysAccLog where AccountID=1"))
        ' Setting the flag it already has is refused.
        Assert.False(f.ChangeConfirmFlag(1, 1))
        Assert.Equal("已是当前状态，请勿重复操作！", f.ErrorMessage)
        ' Unconfirming clears the confirming operator to an empty string.
        Assert.True(f.ChangeConfirmFlag(1, 0), f.ErrorMessage)
        Assert.Equal({CObj(0), ""}, Row(svc, "select ConfirmFlag, ConfirmPersonNo from SvcAccount where AccountID=1").ItemArray)
    End Sub

    <Fact>
    Public Sub ChangeConfirmFlag_CollectAndPayPayable_MakesMirrorReceivableAndCheckNote()
        Dim svc = Seed()
        Dim f = Fee(svc)
        ' Confirming collect-and-pay payable 2 adds a receivable copy for the house-bill customer
        ' CUS3: unconfirmed, amount 300. It also adds a check note for the payable's party P1
        ' holding account 2.
        Assert.True(f.ChangeConfirmFlag(2, 1), f.ErrorMessage)
        Dim mirror = Row(svc, "select AccountID, CreditDebitType, FeeObjectNo, ConfirmFlag, TotalFeeAmount from SvcAccount where AccountID>3")
        Assert.Equal({1, CObj("CUS3"), 0, 300D}, mirror.ItemArray.Skip(1))
        Assert.Equal(1, Scalar(svc, "select count(*) from SvcCheckNoteDetail where AccountID=2"))
        Assert.Equal("P1", Scalar(svc, "select CheckObjectNo from SvcCheckNote"))
        ' A mirror that cannot be saved fails the confirm, and no note is made for it.
        Dim svc2 = Seed()
        ' With YSFeeChkFlag set and every account insert aborted by the trigger, the confirm
        ' returns False and no check note is made.
        Exec(svc2, "update SvcAccount set YSFeeChkFlag=1 where AccountID=2")
        Exec(svc2, "create trigger NoMirror before insert on SvcAccount begin select raise(abort, 'refused'); end")
        Assert.False(Fee(svc2).ChangeConfirmFlag(2, 1))
        Assert.Equal(0, Scalar(svc2, "select count(*) from SvcCheckNote"))
    End Sub

    <Fact>
    Public Sub ChangeConfirmFlagNewAndDSDF_ConfirmWithTheirFollowUps()
        Dim svc = Seed()
        Dim f = Fee(svc)
        ' This variant bills the copy to the master-bill customer CUS8, not the house-bill
        ' customer.
        Assert.True(f.ChangeConfirmFlagNew(2, 1), f.ErrorMessage)
        Assert.Equal("CUS8", Scalar(svc, "select FeeObjectNo from SvcAccount where AccountID>3 and CreditDebitType=1"))
        Assert.False(f.ChangeConfirmFlagNew(2, 1))
        Assert.Equal("已是当前状态，请勿重复操作！", f.ErrorMessage)

        ' The collect-and-pay confirm works on receivable 3 and adds it to a check note; account
        ' 1, of AccountType 0, is refused.
        Assert.True(f.ChangeDSDFConfirmFlag(3, 1), f.ErrorMessage)
        Assert.Equal(1, Scalar(svc, "select ConfirmFlag from SvcAccount where AccountID=3"))
        Assert.Equal(1, Scalar(svc, "select count(*) from SvcCheckNoteDetail where AccountID=3"))
        Assert.False(f.ChangeDSDFConfirmFlag(1, 1))
        Assert.Equal("不是代收代付费用应收，不允许确认！", f.ErrorMessage)
    End Sub

    <Fact>
    Public Sub MakeDSDFYS_CopiesAsOpenReceivable()
        Dim svc = Seed()
        Exec(svc, "update SvcAccount set ConfirmFlag=1, CheckFlag=1 where AccountID=2")
        Dim lNew As Integer = -1
        ' The copy of confirmed, checked payable 2 is a receivable to OBJ9 with both flags reset
        ' and the amount 300 kept; the new fee ID comes back through lNew.
        Assert.True(Fee(svc).MakeDSDFYS(2, "OBJ9", lNew))
        Assert.True(lNew > 3)
        Dim r = Row(svc, "select a.CreditDebitType, a.FeeObjectNo, a.ConfirmFlag, a.CheckFlag, a.TotalFeeAmount, f.CreditDebitType from SvcOrderFee f join SvcAccount a on a.AccountID=f.AccountID where f.OrderFeeID=" & lNew)
        Assert.Equal({CObj(1), "OBJ9", 0, 0, 300D, 1}, r.ItemArray)
        ' An unknown fee gives no copy.
        Assert.False(Fee(svc).MakeDSDFYS(99, "OBJ9", lNew))
    End Sub

    <Fact>
    Public Sub MakeChkNote_MakesNoteWithTheFeesDetail()
        Dim svc = Seed()
        ' The note gets type 0, currency type 2, party C1 and department "01"; its flow code is
        ' "CHK", today's yyMMdd and sequence 001 for the first note of the day.
        Assert.True(Fee(svc).MakeChkNote(1, 2, 7, "C1"))
        Dim n = Row(svc, "select CheckNoteID, CheckNoteType, ChkCurrType, CheckObjectNo, DepartmentNo, CheckNoteFlowCode from SvcCheckNote")
        Assert.Equal({CObj(0), 2, "C1", "01", "CHK" & Format(Now, "yyMMdd") & "001"}, n.ItemArray.Skip(1))
        Assert.Equal({CObj(500D), 7D}, Row(svc, "select FeeAmount, ExchRate from SvcCheckNoteDetail where AccountID=1").ItemArray)
        ' The account is stamped with the note's number and marked confirmed and checked.
        Assert.Equal({CObj("CHK" & Format(Now, "yyMMdd") & "001"), 1, 1}, Row(svc, "select CHKNumber, ConfirmFlag, CheckFlag from SvcAccount where AccountID=1").ItemArray)
        ' A fee whose account refuses the stamp (invoiced) gives False with the reason.
        Exec(svc, "update SvcAccount set PrintFlag=1 where AccountID=3")
        Dim f = Fee(svc)
        ' An invoiced account refuses the stamp, so making the note fails with the account's
        ' reason.
        Assert.False(f.MakeChkNote(3, 0, 1, "C1"))
        Assert.Equal("费用已做开票相关操作,不能直接修改！", f.ErrorMessage)
        ' A note that cannot be saved gives False.
        Exec(svc, "create trigger NoNote before insert on SvcCheckNote begin select raise(abort, 'refused'); end")
        ' When the note itself cannot be inserted, the call returns False.
        Assert.False(Fee(svc).MakeChkNote(2, 2, 7, "C1"))
    End Sub

    <Fact>
    Public Sub GetExchRate_LatestRateToTheEndOfTheDay_OneWhenNone()
        Dim svc = Seed()
        ' Rates: 7.1 (department 01, Dec 1), 7.2 (department 02, Dec 15 18:00), 7.3 (department
        ' 01, Dec 16).
        Exec(svc, "insert into TsExchRate (CurrInit, CurrTo, ExchDate, ExchRate, DepartmentNo) values (0,2,'2026-12-01 00:00:00',7.1,'01'),(0,2,'2026-12-15 18:00:00',7.2,'02'),(0,2,'2026-12-16 00:00:00',7.3,'01')")
        ' Asked at Dec 15 08:00, the search still reaches the 18:00 rate, because it runs to the
        ' end of that day; the Dec 16 rate is too late.
        Assert.Equal(7.2D, FinFee.GetExchRate(svc, 0, 2, #2026-12-15 08:00:00#))
        ' Limited to department 01, the latest rate on or before the day is Dec 1's 7.1.
        Assert.Equal(7.1D, FinFee.GetExchRate(svc, 0, 2, #2026-12-15#, "01"))
        ' No rate exists for currency 2 to 0, so the result is 1.
        Assert.Equal(1D, FinFee.GetExchRate(svc, 2, 0, #2026-12-15#))
    End Sub

    <Fact>
    Public Sub ChangFinancial_SetsTheHouseBillsFlag()
        Dim svc = Seed()
        Dim f = Fee(svc)
        ' The flag is set on the house bill together with operator "0001" and today's date.
        Assert.True(f.ChangFinancial(3, 1), f.ErrorMessage)
        Dim r = Row(svc, "select FinancialOKflag, FinancialOKPerSonNo, FinancialOKDate from SvcHBill")
        Assert.Equal({CObj(1), "0001"}, r.ItemArray.Take(2))
        Assert.Equal(Today, CDate(r("FinancialOKDate")).Date)
    End Sub

    <Fact>
    Public Sub ACCNo_DepartmentMonthAndNextSequence()
        Dim svc = Seed()
        ' Codes are the department text, then yyMM, then a four-digit sequence for that month.
        SysServer.LG_SetParaStr(100, "UXA")
        Dim strMonth = "UXA" & Format(Now, "yyMM")
        Assert.Equal(strMonth & "0001", Fee(svc).ACCNo())
        Exec(svc, "update SvcAccount set AccountCode='" & strMonth & "0007' where AccountID=1")
        ' The next code is one past the highest code this month: 0007 gives 0008.
        Assert.Equal(strMonth & "0008", Fee(svc).ACCNo())
    End Sub

    <Fact>
    Public Sub CopyFee_SavesTheTwoCopies()
        Dim svc = Seed()
        ' Copying fee 1 (500) with 20 added gives a receivable to OBJ7 at 520. It also gives a
        ' payable to "0388" with unit price 0 and total 500, both under department "UXA".
        Assert.True(Fee(svc).CopyFee(1, "OBJ7", 20))
        Dim tab = svc.DB_ExecSelectSQLTable("select FeeObjectNo, CreditDebitType, UnitPrice, TotalFeeAmount, DepartmentNo from SvcAccount where AccountID>3 order by AccountID")
        Assert.Equal(2, tab.Rows.Count)
        Assert.Equal({CObj("OBJ7"), 1, 520D, 520D, "UXA"}, tab.Rows(0).ItemArray)
        Assert.Equal({CObj("0388"), 0, 0D, 500D, "UXA"}, tab.Rows(1).ItemArray)
        ' Each copied fee row carries the same house bill as its account.
        Assert.Equal(0, Scalar(svc, "select count(*) from SvcOrderFee f join SvcAccount a on a.AccountID=f.AccountID where a.AccountID>3 and f.HBillID<>a.HBillID"))
        ' An unknown fee cannot be copied.
        Assert.False(Fee(svc).CopyFee(99, "OBJ7", 0))
    End Sub

End Class
