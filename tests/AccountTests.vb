Imports Fennoza.AWFinMain.SvcAccountNew

''' <summary>Accounts (SvcAccount, SvcAccountNew, SvcAccountService), order fees and operation logs.</summary>
Public Class AccountTests

    Private Shared Function NewAccount(svc As SysServer) As SvcAccount
        Dim o As New SvcAccount
        o.SetService(svc)
        Return o
    End Function

    ''' <summary>
    ''' Round trip of one SvcAccount row: the insert hands back a positive AccountID, a fresh object
    ''' reloads the row, an edit reaches the table only through SaveToDB, and Delete removes the row
    ''' so that a later load fails.
    ''' </summary>
    <Fact>
    Public Sub SvcAccount_RowLifecycle()
        Dim svc = NewService()
        Dim o = NewAccount(svc)
        o.TotalFeeAmount = 500
        o.AccountObjectNo = "C001"
        ' Passing ErrorMessage as the assertion text makes a failed save report the class's own
        ' error.
        Assert.True(o.SaveToDB(), o.ErrorMessage)
        Dim lID = o.AccountID
        Assert.True(lID > 0)

        Dim o2 = NewAccount(svc)
        Assert.True(o2.LoadFromDB(lID))
        Assert.Equal("C001", o2.AccountObjectNo)
        ' HBillID was never set on the saved object, yet it reads back as -1, so an unset link is
        ' stored as -1 and not as 0.
        Assert.Equal(-1, o2.HBillID)
        o2.AccountNote = "edited"
        Assert.True(o2.SaveToDB(), o2.ErrorMessage)
        Assert.Equal("edited", Scalar(svc, "select AccountNote from SvcAccount where AccountID=" & lID))

        ' The count of 0 shows that the row itself is gone, not just the object; LoadFromDB on the
        ' missing id then returns False and does not throw.
        Assert.True(o2.Delete(lID))
        Assert.Equal(0, Scalar(svc, "select count(*) from SvcAccount"))
        Assert.False(NewAccount(svc).LoadFromDB(lID))
    End Sub

    ''' <summary>
    ''' MakeReCalculateCheckAmount sums an account's SvcCheckNoteDetail FeeAmount into CheckAmount
    ''' and sets CheckFlag by comparing that sum with TotalFeeAmount.
    ''' </summary>
    <Fact>
    Public Sub MakeReCalculateCheckAmount_SetsAmountAndFlag()
        Dim svc = NewService()
        Exec(svc, "insert into SvcAccount (AccountID, TotalFeeAmount) values (1, 500),(2, 500),(3, 500)")
        ' Account 1 has details 200+300=500 of its 500, so CheckFlag becomes 1. Account 2 has 100
        ' of 500, so CheckFlag becomes 2. Account 3 has no detail, so it gets amount 0 and flag 0.
        Exec(svc, "insert into SvcCheckNoteDetail (CheckNoteID, AccountID, FeeAmount) values (1,1,200),(2,1,300),(1,2,100)")
        Dim o = NewAccount(svc)
        Assert.True(o.MakeReCalculateCheckAmount(1), o.ErrorMessage)
        Assert.True(o.MakeReCalculateCheckAmount(2), o.ErrorMessage)
        Assert.True(o.MakeReCalculateCheckAmount(3), o.ErrorMessage)
        Dim tab = svc.DB_ExecSelectSQLTable("select CheckAmount, CheckFlag, CheckPersonNo from SvcAccount order by AccountID")
        Assert.Equal({500D, 100D, 0D}, tab.AsEnumerable().Select(Function(r) r.Field(Of Decimal)("CheckAmount")))
        Assert.Equal({1, 2, 0}, tab.AsEnumerable().Select(Function(r) r.Field(Of Integer)("CheckFlag")))
        ' CheckPersonNo is stamped with "0001", the person number that the SysAccLog rows below
        ' also carry, only on accounts that got a check amount; account 3 keeps the empty string.
        Assert.Equal("0001", tab.Rows(0)("CheckPersonNo"))
        Assert.Equal("", tab.Rows(2)("CheckPersonNo"))
        ' An AccountID of 0 is refused with False.
        Assert.False(o.MakeReCalculateCheckAmount(0))
    End Sub

    ''' <summary>
    ''' The rate is the newest TsExchRate row dated on or before the asked date; system value 15000
    ''' decides whether the department narrows the search, and 1 is the fallback.
    ''' </summary>
    <Fact>
    Public Sub MakeGetExchRate_NewestRateOnOrBeforeDate_DepartmentWhenSet()
        Dim svc = NewService()
        ' Rows from currency 0 to 2 are 7.1 (November, department 01), 7.2 (December, 02) and 7.3
        ' (January, after the asked date); the row from 5 to 2 at 9 is newer than 7.2 but is not
        ' picked, so only rows from currency 0 count here.
        Exec(svc, "insert into TsExchRate (CurrInit, CurrTo, ExchDate, ExchRate, DepartmentNo) values " &
                  "(0,2,'2026-11-01 00:00:00',7.1,'01'),(0,2,'2026-12-01 00:00:00',7.2,'02'),(0,2,'2027-01-01 00:00:00',7.3,'01'),(5,2,'2026-12-10 00:00:00',9,'01')")
        Dim o = NewAccount(svc)
        ' With the switch off, the department is ignored: 7.2 is the newest row up to 15 December,
        ' and 7.3 is too late.
        Assert.Equal(7.2D, o.MakeGetExchRate(2, #2026-12-15#, ""))
        Exec(svc, "update SysSystemValue set SystemValue='1' where SystemID=15000")
        ' With SystemValue '1', the result becomes 7.1, the newest row of department 01, even
        ' though the department argument is empty.
        Assert.Equal(7.1D, o.MakeGetExchRate(2, #2026-12-15#, ""))
        ' Currency 3 has no rate row at all, so the result is 1.
        Assert.Equal(1D, o.MakeGetExchRate(3, #2026-12-15#, "01"))
        Exec(svc, "drop table TsExchRate")
        ' With the rate table dropped, asking for currency 0 still yields 1, and no exception
        ' reaches the test.
        Assert.Equal(1D, o.MakeGetExchRate(0, #2026-12-15#, ""))
    End Sub

    ''' <summary>
    ''' These shared builders turn a list of pre-invoice ids, real-invoice ids or account ids, given
    ''' as a comma string or as an array, into loaded account objects.
    ''' </summary>
    <Fact>
    Public Sub AccountLists_ByPreInvoiceIdAndRealInvoice()
        Dim svc = NewService()
        ' Account 1 has pre-invoice 7 and real invoice 4; account 2 has pre-invoice 9 and no real
        ' invoice; account 3 has real invoice 4 only; -1 marks no link.
        Exec(svc, "insert into SvcAccount (AccountID, InvPreID, InvoID, TotalFeeAmount) values (1, 7, 4, 10),(2, 9, -1, 20),(3, -1, 4, 30)")
        ' ids sorts the AccountIDs, so the assertions do not depend on the order in which the
        ' lists come back.
        Dim ids = Function(l As IEnumerable(Of AWFMSMainBase.SvcAccount)) l.Select(Function(a) a.AccountID).OrderBy(Function(x) x).ToArray()
        ' The empty entry in "7,,9" is skipped, and the call still finds accounts 1 and 2.
        Assert.Equal({1, 2}, ids(SvcAccount.GetAccByInvPre(svc, "7,,9")))
        Assert.Equal({2}, ids(SvcAccount.GetAccByInvPre(svc, {"9"})))
        Assert.Equal({1}, ids(SvcAccountNew.GetAccByInvPre(svc, {"7"})))
        ' An empty id string gives an empty list rather than an error.
        Assert.Empty(SvcAccount.GetAccByInvPre(svc, ""))
        Assert.Equal({1, 3}, ids(SvcAccount.GetAccByIds(svc, "3,1")))
        Assert.Equal({2}, ids(SvcAccount.GetAccByIds(svc, {"2"})))
        Assert.Equal({1, 3}, ids(SvcAccountNew.GetAccByInvReal(svc, "4")))
        ' An empty array also gives an empty list.
        Assert.Empty(SvcAccountNew.GetAccByInvReal(svc, New String() {}))

        ' The accounts come back loaded: a change saves.
        Dim acc = SvcAccount.GetAccByIds(svc, "2")(0)
        ' The listed account carries the row's values, and its SaveToDB updates row 2 instead of
        ' inserting a new row.
        Assert.Equal(20D, acc.TotalFeeAmount)
        acc.AccountNote = "from list"
        Assert.True(acc.SaveToDB(), acc.ErrorMessage)
        Assert.Equal("from list", Scalar(svc, "select AccountNote from SvcAccount where AccountID=2"))
    End Sub

    ''' <summary>
    ''' CheckAccItem takes a combination of AccCheckItem values and returns True as soon as one
    ''' asked condition holds on the account.
    ''' </summary>
    <Fact>
    Public Sub CheckAccItem_TrueWhenAnyAskedFlagHolds()
        Dim svc = NewService()
        Dim acc As New SvcAccountNew
        acc.SetService(svc)
        acc.ConfirmFlag = 1
        acc.PayFlag = 0
        Assert.True(acc.CheckAccItem(AccCheckItem.ConfirmFlag1))
        ' CheckFlag is still 0, so CheckFlag1 fails, but PayFlag0 holds, and one match is enough.
        Assert.True(acc.CheckAccItem(AccCheckItem.CheckFlag1 Or AccCheckItem.PayFlag0))
        Assert.False(acc.CheckAccItem(AccCheckItem.ConfirmFlag0 Or AccCheckItem.PayFlag1))
        ' None asks for no condition, so nothing can match.
        Assert.False(acc.CheckAccItem(AccCheckItem.None))
        ' AccVoucherID was never set, which counts as not existing; after "12" is set, the
        ' opposite item holds.
        Assert.True(acc.CheckAccItem(AccCheckItem.AccVoucherIDNotExists))
        acc.AccVoucherID = "12"
        Assert.True(acc.CheckAccItem(AccCheckItem.AccVoucherIDExists))
        Assert.False(acc.CheckAccItem(AccCheckItem.RedFlag1))
        acc.RedFlag = 1
        Assert.True(acc.CheckAccItem(AccCheckItem.RedFlag1))
        Assert.False(acc.CheckAccItem(AccCheckItem.RedFlag0))
        ' StatementFlag and AccProFlag are both still 0, so neither item with 1 matches.
        Assert.False(acc.CheckAccItem(AccCheckItem.StatementFlag1 Or AccCheckItem.AccProFlag1))
        acc.StatementFlag = 1
        Assert.True(acc.CheckAccItem(AccCheckItem.StatementFlag1))
        acc.SuperChangeFlag = 1
        acc.PrintPreFlag = 1
        ' Both flags asked at 0 are now 1, so the combination fails.
        Assert.False(acc.CheckAccItem(AccCheckItem.SuperChangeFlag0 Or AccCheckItem.PrintPreFlag0))

        ' The service variant has its own AccCheckItem and takes the account as an argument; for
        ' Nothing it answers False without throwing.
        Dim service As New SvcAccountService
        Assert.True(service.CheckAccItem(SvcAccountService.AccCheckItem.PayFlag0, acc))
        Assert.False(service.CheckAccItem(SvcAccountService.AccCheckItem.PayFlag0, Nothing))
    End Sub

    ''' <summary>
    ''' The first argument chooses between clearing (True) and setting (False); a second account,
    ''' when given, receives the values.
    ''' </summary>
    <Fact>
    Public Sub SetConfirmFlagAndSetRedFlag_SetClearAndCopy()
        Dim svc = NewService()
        ' Parameter 101 is set on the class itself, not on svc, and supplies the person number
        ' that the flag setters stamp.
        SysServer.LG_SetParaStr(101, "E77")
        Dim service As New SvcAccountService
        Dim acc = NewAccount(svc), copy = NewAccount(svc)

        ' Setting gives flag 1, person E77 and today's date.
        service.SetConfirmFlag(False, acc, Nothing)
        Assert.Equal(1, acc.ConfirmFlag)
        Assert.Equal("E77", acc.ConfirmPersonNo)
        Assert.Equal(Today, acc.ConfirmDate.Date)
        ' With a copy target, the copy ends up with acc's flag 1 and person E77.
        service.SetConfirmFlag(True, acc, copy)
        Assert.Equal(1, copy.ConfirmFlag)
        Assert.Equal("E77", copy.ConfirmPersonNo)
        service.SetConfirmFlag(True, acc, Nothing)
        Assert.Equal(0, acc.ConfirmFlag)
        ' Clearing resets the date to 1 January 1900, not to Nothing.
        Assert.Equal(#1900-01-01#, acc.ConfirmDate)

        ' SetRedFlag's copy argument is optional.
        service.SetRedFlag(False, acc)
        Assert.Equal(1, acc.RedFlag)
        Assert.Equal("E77", acc.RedPersonNo)
        service.SetRedFlag(True, acc, copy)
        Assert.Equal(1, copy.RedFlag)
        service.SetRedFlag(True, acc)
        Assert.Equal(0, acc.RedFlag)
        ' Clearing the red flag also empties RedPersonNo.
        Assert.Equal("", acc.RedPersonNo)
    End Sub

    <Fact>
    Public Sub SvcOrderFee_RowLifecycle()
        Dim svc = NewService()
        Dim o As New SvcOrderFee
        o.SetService(svc)
        o.FeeAmount = 120
        Assert.True(o.SaveToDB(), o.ErrorMessage)
        Dim lID = o.OrderFeeID
        Assert.True(lID > 0)
        ' A fee saved without an account is stored with AccountID -1, the value that MakeFeeToAcc
        ' below treats as not yet billed.
        Assert.Equal(-1, Scalar(svc, "select AccountID from SvcOrderFee where OrderFeeID=" & lID))

        Dim o2 As New SvcOrderFee
        o2.SetService(svc)
        Assert.True(o2.LoadFromDB(lID))
        o2.OrderFeeNote = "changed"
        Assert.True(o2.SaveToDB(), o2.ErrorMessage)
        Assert.Equal("changed", Scalar(svc, "select OrderFeeNote from SvcOrderFee where OrderFeeID=" & lID))
        ' Delete takes the id explicitly, here the id of the loaded row.
        Assert.True(o2.Delete(lID))
        Assert.Equal(0, Scalar(svc, "select count(*) from SvcOrderFee"))
    End Sub

    <Fact>
    Public Sub SvcOrderFee_SaveFailure_ReachesErrorMessage()
        Dim svc = NewService()
        ' With its table dropped, SaveToDB fails, and the database error, which names the table,
        ' reaches ErrorMessage.
        Exec(svc, "drop table SvcOrderFee")
        Dim o As New SvcOrderFee
        o.SetService(svc)
        Assert.False(o.SaveToDB())
        Assert.Contains("SvcOrderFee", o.ErrorMessage)
    End Sub

    ''' <summary>
    ''' MakeFeeToAcc builds one SvcAccount per fee, copies the fee's figures onto it and writes the
    ''' new AccountID back on the fee; the id overload returns that id, and the list, object and
    ''' string overloads return True or False.
    ''' </summary>
    <Fact>
    Public Sub MakeFeeToAcc_MakesAnAccountForEachUnbilledFee()
        Dim svc = NewService()
        For i = 1 To 7
            ' Fee i has amount i*100, tax 6, rate 7.2, object "C" & i, HBill 3 and OrderBill 8, so
            ' each account can be traced back to its fee.
            Exec(svc, "insert into SvcOrderFee (OrderFeeID, FeeAmount, TaxAmount, ExchangeRate, FeeObjectNo, CreditDebitType, CurrencyType, HBillID, OrderBillID) " &
                      "values (" & i & "," & i * 100 & ",6,7.2,'C" & i & "',1,2,3,8)")
        Next
        Dim o As New SvcOrderFee
        o.SetService(svc)
        Dim lAcc = o.MakeFeeToAcc(1)
        Assert.True(lAcc > 0, o.ErrorMessage)
        Dim acc = svc.DB_ExecSelectSQLTable("select * from SvcAccount where AccountID=" & lAcc).Rows(0)
        ' Field mapping: FeeObjectNo goes to AccountObjectNo, FeeAmount to TotalFeeAmount,
        ' TaxAmount to TotalTaxAmount and ExchangeRate to AccExchRate.
        Assert.Equal("C1", acc("AccountObjectNo"))
        Assert.Equal(100D, acc("TotalFeeAmount"))
        Assert.Equal(6D, acc("TotalTaxAmount"))
        Assert.Equal(7.2D, acc("AccExchRate"))
        Assert.Equal(3, acc("HBillID"))
        Assert.Equal(8, acc("OrderBillID"))
        ' The fee now points at the account made for it.
        Assert.Equal(lAcc, Scalar(svc, "select AccountID from SvcOrderFee where OrderFeeID=1"))

        ' The remaining fees go through the other overloads: a list of ids, a list of loaded fee
        ' objects, and a comma string whose empty entry is skipped.
        Assert.True(o.MakeFeeToAcc(New List(Of Integer) From {2, 3}))
        Dim fees As New List(Of AWFMSMainBase.SvcOrderFee)
        For Each id In {4, 5}
            Dim f As New SvcOrderFee
            f.SetService(svc)
            f.LoadFromDB(id)
            fees.Add(f)
        Next
        Assert.True(o.MakeFeeToAcc(fees))
        Assert.True(o.MakeFeeToAcc("6,,7"))
        ' All 7 fees join an account whose AccountObjectNo is 'C' followed by the fee's own id, so
        ' each fee got its own account.
        Assert.Equal(7, Scalar(svc, "select count(*) from SvcOrderFee f join SvcAccount a on a.AccountID=f.AccountID and a.AccountObjectNo='C'||f.OrderFeeID"))

        ' Fee 1 already has an account, so a second attempt returns -1 with the no-repeat message.
        Assert.Equal(-1, o.MakeFeeToAcc(1))
        Assert.Equal("费用无法重复生成账单", o.ErrorMessage)
        ' Id 0 and the unknown id 99 fail with different messages: the first fails the id check,
        ' the second fails when the fee is loaded.
        Assert.Equal(-1, o.MakeFeeToAcc(0))
        Assert.Equal("查询数据为非法数据", o.ErrorMessage)
        Assert.Equal(-1, o.MakeFeeToAcc(99))
        Assert.Equal("费用数据加载出错！", o.ErrorMessage)
    End Sub

    ''' <summary>
    ''' These two row classes also offer Delete without an argument, which removes the row they
    ''' hold.
    ''' </summary>
    <Fact>
    Public Sub SvcOrderProfitMonthAndTsInputFee_RowLifecycle()
        Dim svc = NewService()
        Dim p As New SvcOrderProfitMonth
        p.SetService(svc)
        p.HBillID = 3
        p.IncomeRMB = 1000
        Assert.True(p.SaveToDB(), p.ErrorMessage)
        Dim p2 As New SvcOrderProfitMonth
        p2.SetService(svc)
        Assert.True(p2.LoadFromDB(p.OrderProfitMonthID))
        p2.CostRMB = 600
        Assert.True(p2.SaveToDB(), p2.ErrorMessage)
        ' Only one profit row exists, so selecting it by HBillID=3 finds the edited row.
        Assert.Equal(600D, Scalar(svc, "select CostRMB from SvcOrderProfitMonth where HBillID=3"))
        Assert.True(p2.Delete())
        Assert.Equal(0, Scalar(svc, "select count(*) from SvcOrderProfitMonth"))

        Dim t As New TsInputFee
        t.SetService(svc)
        t.FeeGroupNo = "G1"
        Assert.True(t.SaveToDB(), t.ErrorMessage)
        Dim t2 As New TsInputFee
        t2.SetService(svc)
        Assert.True(t2.LoadFromDB(t.InputFeeID))
        t2.UnitPrice = 2.5D
        Assert.True(t2.SaveToDB(), t2.ErrorMessage)
        Assert.Equal(2.5D, Scalar(svc, "select UnitPrice from TsInputFee where FeeGroupNo='G1'"))
        Assert.True(t2.Delete())
        Assert.Equal(0, Scalar(svc, "select count(*) from TsInputFee"))
    End Sub

    ''' <summary>
    ''' Each SysAccLog writer adds one row, puts its id in its own column, leaves the other id
    ''' columns at 0 and stamps person 0001.
    ''' </summary>
    <Fact>
    Public Sub SysAccLogWriters_OneRowEachWithTheirIds()
        Dim svc = NewService()
        SysAccLog.InvoiceLog(svc, 11, "inv")
        SysAccLog.CheckNoteLog(svc, 12, "chk")
        SysAccLog.AccountLog(svc, 13, "acc")
        ' The two-number overloads put HBillID (AccountLog) or OrderBillID (OblAccountLog) beside
        ' the AccountID.
        SysAccLog.AccountLog(svc, 14, 3, "acc hbl")
        SysAccLog.OblAccountLog(svc, 15, 8, "acc obl")
        Dim rows = svc.DB_ExecSelectSQLTable("select InvoiceID, CheckNoteID, AccountID, HBillID, OrderBillID, OperateNote, OperatePersonNo from SysAccLog order by SysAccLogID").Rows
        ' cells joins a row's values with commas, so each row compares as one string.
        Dim cells = Function(r As DataRow) String.Join(",", r.ItemArray.Select(Function(v) CStr(v)))
        Assert.Equal("11,0,0,0,0,inv,0001", cells(rows(0)))
        Assert.Equal("0,12,0,0,0,chk,0001", cells(rows(1)))
        Assert.Equal("0,0,13,0,0,acc,0001", cells(rows(2)))
        Assert.Equal("0,0,14,3,0,acc hbl,0001", cells(rows(3)))
        Assert.Equal("0,0,15,0,8,acc obl,0001", cells(rows(4)))
    End Sub

End Class
