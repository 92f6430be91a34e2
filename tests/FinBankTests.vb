''' <summary>FinBank: held and used amounts of bank receipts, their log, deletion and settlement.</summary>
Public Class FinBankTests

    ''' <summary>
    ''' Inserts a receipt with its bank amount and already-used amount (OverFeeAmount) and takes the
    ''' highest ID as the new receipt's ID.
    ''' </summary>
    Private Shared Function Receipt(svc As SysServer, dBank As Double, dUsed As Double) As Integer
        Exec(svc, "insert into FinBankCash (BankAmount, OverFeeAmount, MakingDate) values (" & dBank & "," & dUsed & ",'2026-12-01 00:00:00')")
        Return CInt(Scalar(svc, "select max(BankCashID) from FinBankCash"))
    End Function

    ''' <summary>
    ''' VoucherID marks each detail row; in these tests -1 and 0 rows count as held and rows with a
    ''' voucher count as used.
    ''' </summary>
    Private Shared Sub Detail(svc As SysServer, lBank As Integer, dAmount As Double, lVoucher As Integer, strDate As String)
        Exec(svc, "insert into FinBankCashDtl (BankCashID, FeeAmount, VoucherID, MakingDate) values (" & lBank & "," & dAmount & "," & lVoucher & ",'" & strDate & "')")
    End Sub

    Private Shared Function NewBank(svc As SysServer) As FinBank
        Dim o As New FinBank
        o.SetService(svc)
        Return o
    End Function

    <Fact>
    Public Sub ChangeOccany_SetsHeldAmountAndLogs()
        Dim svc = NewService()
        ' Held total traced: 150 (voucher -1) + 100 (voucher 0) = 250; the 600 row with voucher 5
        ' is left out.
        Dim lID = Receipt(svc, 1000, 600)
        Detail(svc, lID, 150, -1, "2026-12-02 00:00:00")
        Detail(svc, lID, 100, 0, "2026-12-03 00:00:00")
        Detail(svc, lID, 600, 5, "2026-12-04 00:00:00")

        Dim o = NewBank(svc)
        Assert.True(o.ChangeOccany(lID), o.ErrorMessage)
        Assert.Equal(250D, Scalar(svc, "select OccupyAmount from FinBankCash where BankCashID=" & lID))
        ' One log row is written, keyed to the receipt through Out5ID, with operator number
        ' "0001".
        Dim log = svc.DB_ExecSelectSQLTable("select * from SysAccLog")
        Assert.Equal(1, log.Rows.Count)
        Assert.Equal(lID, log.Rows(0)("Out5ID"))
        Assert.Equal("0001", log.Rows(0)("OperatePersonNo"))
        Assert.Equal("使用银行流水金额，修改占用为250", log.Rows(0)("OperateNote"))

        ' A receipt that does not exist fails.
        Assert.False(NewBank(svc).ChangeOccany(999))
    End Sub

    <Fact>
    Public Sub ChangeOccany_OverHeld_ClearsNewestHeldRowOfThatReceiptOnly()
        Dim svc = NewService()
        ' Receipt A can hold at most 100, but its held rows total 80 + 70 = 150.
        Dim lA = Receipt(svc, 100, 0)
        Dim lB = Receipt(svc, 1000, 0)
        Detail(svc, lA, 80, -1, "2026-12-02 00:00:00")
        Detail(svc, lA, 70, -1, "2026-12-03 00:00:00")
        Detail(svc, lB, 10, -1, "2026-12-09 00:00:00")

        Dim o = NewBank(svc)
        ' Over the limit the call returns False and removes only A's newest held row (70, dated
        ' the 3rd), leaving 80; B's later row of 10 stays.
        Assert.False(o.ChangeOccany(lA))
        Assert.Equal("请注意，已经清空占用金额，您的占用金额已经操作流水最大金额。", o.ErrorMessage)
        Assert.Equal(80D, Scalar(svc, "select sum(FeeAmount) from FinBankCashDtl where BankCashID=" & lA))
        Assert.Equal(10D, Scalar(svc, "select sum(FeeAmount) from FinBankCashDtl where BankCashID=" & lB))
    End Sub

    <Fact>
    Public Sub ChangeOccany_UnknownReceipt_Refused()
        Dim svc = NewService()
        Dim o = NewBank(svc)
        ' An unknown receipt stops at loading, with its own message.
        Assert.False(o.ChangeOccany(42))
        Assert.Equal("流水单加载失败，请联系管理员！", o.ErrorMessage)
    End Sub

    <Fact>
    Public Sub RecalculateBankCash_RebuildsUsedAndHeld()
        Dim svc = NewService()
        Dim lID = Receipt(svc, 1000, 0)
        ' Used is rebuilt from the voucher rows: 300.5 + 200 = 500.5; held is the -1 row, 50.
        Detail(svc, lID, 300.5, 7, "2026-12-02 00:00:00")
        Detail(svc, lID, 200, 8, "2026-12-02 00:00:00")
        Detail(svc, lID, 50, -1, "2026-12-02 00:00:00")

        Dim o = NewBank(svc)
        Assert.True(o.RecalculateBankCash(lID), o.ErrorMessage)
        Dim row = svc.DB_ExecSelectSQLTable("select OverFeeAmount, OccupyAmount from FinBankCash where BankCashID=" & lID).Rows(0)
        Assert.Equal(500.5D, row("OverFeeAmount"))
        Assert.Equal(50D, row("OccupyAmount"))

        ' Recalculating a missing receipt fails with the data-load message.
        Assert.False(o.RecalculateBankCash(99))
        Assert.Equal("数据加载出错！", o.ErrorMessage)
    End Sub

    <Fact>
    Public Sub FinBancashLog_WritesOneRowForTheReceipt()
        Dim svc = NewService()
        ' The service is passed in explicitly, and exactly one log row is written for receipt 12.
        NewBank(svc).FinBancashLog(svc, 12, "note")
        Dim log = svc.DB_ExecSelectSQLTable("select Out5ID, OperateNote, OperatePersonNo from SysAccLog")
        Assert.Equal(1, log.Rows.Count)
        Assert.Equal(12, log.Rows(0)("Out5ID"))
        Assert.Equal("note", log.Rows(0)("OperateNote"))
        Assert.Equal("0001", log.Rows(0)("OperatePersonNo"))
    End Sub

    <Fact>
    Public Sub DeleteBank_DeletesUnusedReceiptAndDetails_RefusesUsedOne()
        Dim svc = NewService()
        Dim lID = Receipt(svc, 500, 0)
        ' The second receipt already has 100 used and a voucher detail, which is what blocks its
        ' deletion below.
        Dim lUsed = Receipt(svc, 500, 100)
        Detail(svc, lID, 20, -1, "2026-12-02 00:00:00")
        Detail(svc, lUsed, 100, 3, "2026-12-02 00:00:00")

        Dim o = NewBank(svc)
        ' Deleting an unused receipt removes its details too and logs a note carrying its ID.
        Assert.True(o.DeleteBank(lID), o.ErrorMessage)
        Assert.Equal(0, Scalar(svc, "select count(*) from FinBankCash where BankCashID=" & lID))
        Assert.Equal(0, Scalar(svc, "select count(*) from FinBankCashDtl where BankCashID=" & lID))
        Assert.Equal("删除银行流水，ID为" & lID, Scalar(svc, "select OperateNote from SysAccLog where Out5ID=" & lID))

        ' A used receipt is refused and its detail row is left in place.
        Assert.False(o.DeleteBank(lUsed))
        Assert.Equal("该销账单已使用，无法删除，请注意！", o.ErrorMessage)
        Assert.Equal(1, Scalar(svc, "select count(*) from FinBankCashDtl where BankCashID=" & lUsed))
    End Sub

    ''' <summary>Two receipts of 300 and 200; note 1 (total 500) has details 1 (200) and 2 (300).</summary>
    Private Shared Function CheckData() As SysServer
        ' On a fresh service the two receipts get IDs 1 and 2, which the theory's lists rely on.
        Dim svc = NewService()
        Receipt(svc, 300, 0)
        Receipt(svc, 200, 0)
        Exec(svc, "insert into SvcAccount (AccountID) values (1);insert into SvcAccount (AccountID) values (2)")
        Exec(svc, "insert into SvcCheckNote (CheckNoteID, ChkTotalAmount) values (1, 500)")
        Exec(svc, "insert into SvcCheckNoteDetail (CheckNoteDetailID, CheckNoteID, AccountID, FeeAmount) values (1, 1, 1, 200);" &
                  "insert into SvcCheckNoteDetail (CheckNoteDetailID, CheckNoteID, AccountID, FeeAmount) values (2, 1, 2, 300)")
        Return svc
    End Function

    ''' <summary>
    ''' Type 1 pays receipts 300 + 200 = 500 against the note total 500; type 2 pays receipt 2 (200)
    ''' against detail 1 (200); type 3 pays receipt 1 (300) with detail 1 (200) and still settles,
    ''' so these cases show no amount match for type 3.
    ''' </summary>
    <Theory>
    <InlineData(1, "1,2", "1,2")>
    <InlineData(2, "2", "1")>
    <InlineData(3, "1", "1")>
    Public Sub MakeFinBankCashCheck_SettlesReceiptsAndNotes(lType As Integer, strBanks As String, strDetails As String)
        Dim svc = CheckData()
        Dim o = NewBank(svc)
        Assert.True(o.MakeFinBankCashCheck(strBanks, strDetails, lType), o.ErrorMessage)
        ' A settled receipt has OverFeeAmount equal to BankAmount, so the count must equal the
        ' number of listed IDs.
        Dim tab = svc.DB_ExecSelectSQLTable("select count(*) from FinBankCash where BankCashID in (" & strBanks & ") and OverFeeAmount=BankAmount")
        Assert.Equal(strBanks.Split(","c).Length, tab.Rows(0)(0))
        Dim note = svc.DB_ExecSelectSQLTable("select FinishFlag, CheckStatus from SvcCheckNote where CheckNoteID=1").Rows(0)
        Assert.Equal(1, note("FinishFlag"))
        ' The note is marked finished and CheckStatus records the settlement type.
        Assert.Equal(lType, note("CheckStatus"))
    End Sub

    <Fact>
    Public Sub MakeFinBankCashCheck_RefusesBadListsAndMismatches()
        Dim svc = CheckData()
        Dim o = NewBank(svc)
        ' An empty item in the ID list is refused before any amounts are compared.
        Assert.False(o.MakeFinBankCashCheck("1,,2", "1", 1))
        Assert.Equal("参数不正确！", o.ErrorMessage)
        ' Type 1 compares the receipts with the note total: 300 against 500.
        Assert.False(o.MakeFinBankCashCheck("1", "1,2", 1))
        Assert.Equal("现场总金额(300)与对账单总金额(500)不一致，不允许操作完成！", o.ErrorMessage)
        ' Type 2 compares the receipts with the selected details instead: 300 against detail 1's
        ' 200.
        Assert.False(o.MakeFinBankCashCheck("1", "1", 2))
        Assert.Equal("现场总金额(300)与对账单明细总金额(200)不一致，不允许操作完成！", o.ErrorMessage)
        ' None of the refused attempts finishes the note.
        Assert.Equal(0, Scalar(svc, "select FinishFlag from SvcCheckNote where CheckNoteID=1"))
    End Sub

End Class
