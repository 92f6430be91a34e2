''' <summary>The one-table row classes: load, save new, change and save, copy, delete.</summary>
Public Class RowClassTests

    ''' <summary>
    ''' Each test here takes one row class through the same cycle on a fresh database: insert a new
    ''' object, reload it into a second object, change and save it, copy it to a new row, then
    ''' delete it. The counts are exact because no other rows exist.
    ''' </summary>
    <Fact>
    Public Sub FinBankCash_RowLifecycle()
        ' NewService makes a new database file on every call, so the count(*) checks after the
        ' delete see only the rows this test made.
        Dim svc = NewService()
        Dim o As New FinBankCash
        o.SetService(svc)
        o.BankAmount = 1000.5
        ' The apostrophe checks that a quote character is saved and read back unchanged; the
        ' reload below compares the name exactly.
        o.CdtDbtObjectName = "O'Brien Ltd"
        ' The value has a time part, so the comparison after the reload checks that the hours and
        ' minutes survive, not just the day.
        o.BankDate = #2026-12-01 10:30:00#
        ' On a new object, SaveToDB inserts a row. ErrorMessage is passed as the assert message so
        ' a failed save shows its reason.
        Assert.True(o.SaveToDB(), o.ErrorMessage)
        ' The save fills in the key, and a positive value shows that the insert assigned one.
        Dim lID = o.BankCashID
        Assert.True(lID > 0)

        Dim o2 As New FinBankCash
        o2.SetService(svc)
        Assert.True(o2.LoadFromDB(lID))
        Assert.Equal("O'Brien Ltd", o2.CdtDbtObjectName)
        Assert.Equal(#2026-12-01 10:30:00#, o2.BankDate)
        ' The object was loaded, so this save updates the same row instead of adding one; the
        ' query by the same key proves it.
        o2.BankAmount = 800
        Assert.True(o2.SaveToDB(), o2.ErrorMessage)
        ' Scalar returns the column value as an Object, and it is compared with the Decimal 800D,
        ' so the column must come back as a Decimal.
        Assert.Equal(800D, Scalar(svc, "select BankAmount from FinBankCash where BankCashID=" & lID))

        ' CopyFromDB takes the row's values into an unsaved object, so the save that follows
        ' inserts a row with a new key; two rows then have amount 800.
        Assert.True(o2.CopyFromDB(lID))
        Assert.True(o2.SaveToDB(), o2.ErrorMessage)
        Assert.NotEqual(lID, o2.BankCashID)
        Assert.Equal(2, Scalar(svc, "select count(*) from FinBankCash where BankAmount=800"))

        ' Only the original row is deleted here, and the copy remains, which leaves a count of 1.
        Assert.True(o2.Delete(lID))
        Assert.Equal(1, Scalar(svc, "select count(*) from FinBankCash"))
        ' o2 still holds the copy's key, yet Delete with no argument is refused and sets the
        ' message that asks for an ID.
        Assert.False(o2.Delete())
        Assert.Equal("请输入编号!", o2.ErrorMessage)
    End Sub

    <Fact>
    Public Sub FinBankCashDtl_RowLifecycle()
        Dim svc = NewService()
        Dim o As New FinBankCashDtl
        o.SetService(svc)
        ' BankCashID 7 has no parent row. It only groups the original and its copy for the count
        ' further down.
        o.BankCashID = 7
        o.FeeAmount = 120.25
        Assert.True(o.SaveToDB(), o.ErrorMessage)
        Dim lID = o.BankCashDtlID
        Assert.True(lID > 0)

        Dim o2 As New FinBankCashDtl
        o2.SetService(svc)
        Assert.True(o2.LoadFromDB(lID))
        Assert.Equal(120.25, o2.FeeAmount)
        ' VoucherID was never set, and it reads back as -1 after the reload.
        Assert.Equal(-1, o2.VoucherID)
        o2.VoucherID = 3
        Assert.True(o2.SaveToDB(), o2.ErrorMessage)
        Assert.Equal(3, Scalar(svc, "select VoucherID from FinBankCashDtl where BankCashDtlID=" & lID))

        Assert.True(o2.CopyFromDB(lID))
        Assert.True(o2.SaveToDB(), o2.ErrorMessage)
        Assert.Equal(2, Scalar(svc, "select count(*) from FinBankCashDtl where BankCashID=7"))

        Assert.True(o2.Delete(lID))
        Assert.Equal(1, Scalar(svc, "select count(*) from FinBankCashDtl"))
        ' A new object with no row loaded is used for the Delete call without an ID, and that call
        ' is refused.
        Dim o3 As New FinBankCashDtl
        o3.SetService(svc)
        Assert.False(o3.Delete())
        Assert.Equal("请输入编号!", o3.ErrorMessage)
    End Sub

    <Fact>
    Public Sub WXConsult_RowLifecycle_LogsEditsNamedBySetting30001()
        Dim svc = NewService()
        ' Setting 30001 holds a field name, Consultname here. Edits to that field get written to
        ' Console.Error, and edits to other fields do not.
        Exec(svc, "update SysSystemValue set SystemValue='Consultname' where SystemID=30001")
        Dim o As New WXConsult
        o.SetService(svc)
        o.Consultname = "Li"
        o.ConsultTel = "555"
        Assert.True(o.SaveToDB(), o.ErrorMessage)
        Dim lID = o.ConsultID
        Assert.True(lID > 0)

        Dim o2 As New WXConsult
        o2.SetService(svc)
        Assert.True(o2.LoadFromDB(lID))
        Dim debug As New IO.StringWriter()
        Dim oldErr = Console.Error
        ' Console.Error is sent to a StringWriter so the property setters' output can be read. The
        ' Finally block puts the old writer back even if a setter throws.
        Console.SetError(debug)
        Try
            o2.Consultname = "Wang"
            o2.ConsultTel = "666"
        Finally
            Console.SetError(oldErr)
        End Try
        Assert.Contains("blCodeOld: Li", debug.ToString())
        Assert.Contains("blCodeNew: Wang", debug.ToString())
        ' The old phone value does not show up, so the ConsultTel edit was not logged.
        Assert.DoesNotContain("555", debug.ToString())
        Assert.True(o2.SaveToDB(), o2.ErrorMessage)
        Assert.Equal("Wang", Scalar(svc, "select Consultname from WXConsult where ConsultID=" & lID))

        Assert.True(o2.CopyFromDB(lID))
        Assert.True(o2.SaveToDB(), o2.ErrorMessage)
        Assert.Equal(2, Scalar(svc, "select count(*) from WXConsult where ConsultTel='666'"))

        Assert.True(o2.Delete(lID))
        Assert.Equal(1, Scalar(svc, "select count(*) from WXConsult"))
        ' This class uses a different message when Delete has no ID.
        Assert.False(o2.Delete())
        Assert.Equal("请输入删除编号!", o2.ErrorMessage)
        ' The row with this key was already deleted, so the delete fails while loading it and
        ' reports the load error.
        Assert.False(o2.Delete(lID))
        Assert.Equal("LoadDataFromDB错误!", o2.ErrorMessage)
    End Sub

    <Fact>
    Public Sub WXContactus_RowLifecycle()
        Dim svc = NewService()
        Dim o As New WXContactus
        o.SetService(svc)
        o.ContactusTitle = "Head office"
        o.ContactusDate = #2026-11-02 08:00:00#
        Assert.True(o.SaveToDB(), o.ErrorMessage)
        Dim lID = o.ContactusID
        Assert.True(lID > 0)

        Dim o2 As New WXContactus
        o2.SetService(svc)
        Assert.True(o2.LoadFromDB(lID))
        Assert.Equal(#2026-11-02 08:00:00#, o2.ContactusDate)
        o2.ContactusTEL = "021-1234"
        Assert.True(o2.SaveToDB(), o2.ErrorMessage)
        Assert.Equal("021-1234", Scalar(svc, "select ContactusTEL from WXContactus where ContactusID=" & lID))

        Assert.True(o2.CopyFromDB(lID))
        Assert.True(o2.SaveToDB(), o2.ErrorMessage)
        Assert.Equal(2, Scalar(svc, "select count(*) from WXContactus where ContactusTitle='Head office'"))

        Assert.True(o2.Delete(lID))
        Assert.Equal(1, Scalar(svc, "select count(*) from WXContactus"))
        Assert.False(o2.Delete())
        Assert.Equal("请输入删除编号!", o2.ErrorMessage)
    End Sub

    <Fact>
    Public Sub WXMenuItem_RowLifecycle()
        Dim svc = NewService()
        Dim o As New WXMenuItem
        o.SetService(svc)
        o.ItemName = "News"
        o.OrderIdx = 4
        Assert.True(o.SaveToDB(), o.ErrorMessage)
        Dim lID = o.WXMenuItemID
        Assert.True(lID > 0)

        Dim o2 As New WXMenuItem
        o2.SetService(svc)
        Assert.True(o2.LoadFromDB(lID))
        Assert.Equal(4, o2.OrderIdx)
        o2.ItemLink = "/news"
        Assert.True(o2.SaveToDB(), o2.ErrorMessage)
        Assert.Equal("/news", Scalar(svc, "select ItemLink from WXMenuItem where WXMenuItemID=" & lID))

        Assert.True(o2.CopyFromDB(lID))
        Assert.True(o2.SaveToDB(), o2.ErrorMessage)
        Assert.Equal(2, Scalar(svc, "select count(*) from WXMenuItem where ItemName='News'"))

        Assert.True(o2.Delete(lID))
        Assert.Equal(1, Scalar(svc, "select count(*) from WXMenuItem"))
        Dim o3 As New WXMenuItem
        o3.SetService(svc)
        Assert.False(o3.Delete())
        Assert.Equal("请输入编号!", o3.ErrorMessage)
    End Sub

    ''' <summary>
    ''' WXSPHZPZX reads and writes the WXMenuItem table, which is why the checks below query
    ''' WXMenuItem.
    ''' </summary>
    <Fact>
    Public Sub WXSPHZPZX_RowLifecycle_OnMenuItemTable()
        Dim svc = NewService()
        Dim o As New WXSPHZPZX
        o.SetService(svc)
        o.ItemName = "Goods"
        o.MenuData = #2026-10-10 12:00:00#
        Assert.True(o.SaveToDB(), o.ErrorMessage)
        Dim lID = o.WXMenuItemID
        Assert.True(lID > 0)

        Dim o2 As New WXSPHZPZX
        o2.SetService(svc)
        Assert.True(o2.LoadFromDB(lID))
        Assert.Equal(#2026-10-10 12:00:00#, o2.MenuData)
        o2.AuthFlag = 1
        Assert.True(o2.SaveToDB(), o2.ErrorMessage)
        ' The AuthFlag change is read straight from WXMenuItem, which shows that this class saved
        ' it there.
        Assert.Equal(1, Scalar(svc, "select AuthFlag from WXMenuItem where WXMenuItemID=" & lID))

        Assert.True(o2.CopyFromDB(lID))
        Assert.True(o2.SaveToDB(), o2.ErrorMessage)
        Assert.Equal(2, Scalar(svc, "select count(*) from WXMenuItem where ItemName='Goods'"))

        Assert.True(o2.Delete(lID))
        Assert.Equal(1, Scalar(svc, "select count(*) from WXMenuItem"))
        Dim o3 As New WXSPHZPZX
        o3.SetService(svc)
        Assert.False(o3.Delete())
        Assert.Equal("请输入编号!", o3.ErrorMessage)
    End Sub

    <Fact>
    Public Sub WXRecruit_RowLifecycle()
        Dim svc = NewService()
        Dim o As New WXRecruit
        o.SetService(svc)
        o.RecruitTitle = "Accountant"
        ' intorder is saved and then compared after the reload, so the value must round-trip as a
        ' whole number.
        o.intorder = 2
        Assert.True(o.SaveToDB(), o.ErrorMessage)
        Dim lID = o.RecruitID
        Assert.True(lID > 0)

        Dim o2 As New WXRecruit
        o2.SetService(svc)
        Assert.True(o2.LoadFromDB(lID))
        Assert.Equal(2, o2.intorder)
        o2.RecruitDesc = "Ledgers"
        Assert.True(o2.SaveToDB(), o2.ErrorMessage)
        Assert.Equal("Ledgers", Scalar(svc, "select RecruitDesc from WXRecruit where RecruitID=" & lID))

        Assert.True(o2.CopyFromDB(lID))
        Assert.True(o2.SaveToDB(), o2.ErrorMessage)
        Assert.Equal(2, Scalar(svc, "select count(*) from WXRecruit where RecruitTitle='Accountant'"))

        Assert.True(o2.Delete(lID))
        Assert.Equal(1, Scalar(svc, "select count(*) from WXRecruit"))
        Assert.False(o2.Delete())
        Assert.Equal("请输入删除编号!", o2.ErrorMessage)
    End Sub

End Class
