''' <summary>Pre-invoices and their conversion to real invoices (SvcInvoiceBase, SvcInvoicePre, SvcInvoiceReal).</summary>
Public Class PreInvoiceTests

    ''' <summary>
    ''' Confirmed receivable accounts 1 (100), 2 (200), 3 (300) of C1 and 4 (50) of C2, tax rate
    ''' 1060, each with its order fee 1-4 on house bill 3 (made 2026); accounts 1 and 3 on check
    ''' notes CHK1 and CHK2; open pre-invoice 2 of C1; the login's department 01 belongs to OWN.
    ''' </summary>
    Private Shared Function Seed() As SysServer
        Dim svc = NewService()
        ' OWN is the seller whose tax code OT1 and bank appear on the real invoices made below. C2
        ' has no MTObject row.
        Exec(svc, "insert into MTObject (ObjectNo, ObjectNameC, TaxCode, RMBBankName) values ('C1','Cust One','T1',''),('OWN','Own Co','OT1','Own Bank')")
        Exec(svc, "insert into MTDepartment (DepartmentNo, CompanyNo) values ('01','OWN')")
        Exec(svc, "insert into SvcHBill (HBillID, OrderBillID, MakingDate) values (3,8,'2026-11-01 00:00:00')")
        Exec(svc, "insert into MTFeeType (FeeTypeNo, OPSubjectCode) values ('002','Freight')")
        ' Tax is 6% of each fee (6, 12, 18, 3), which gives the totals of 600 and 36 and the 300
        ' and 18 asserted later.
        Exec(svc, "insert into SvcAccount (AccountID, ConfirmFlag, CreditDebitType, TotalFeeAmount, TaxAmount, ExchangeRate, FeeObjectNo, AccountObjectNo, TaxRateType, HBillID, OrderBillID, UnitPrice, Unit, FeeTypeNo) values " &
                  "(1,1,1,100,6,1,'C1','C1',1060,3,8,100,1,'002'),(2,1,1,200,12,1,'C1','C1',1060,3,8,200,1,'002'),(3,1,1,300,18,1,'C1','C1',1060,3,8,300,1,'002'),(4,1,1,50,3,1,'C2','C2',1060,3,8,50,1,'002')")
        Exec(svc, "insert into SvcOrderFee (OrderFeeID, AccountID, HBillID, OrderBillID, CreditDebitType) values (1,1,3,8,1),(2,2,3,8,1),(3,3,3,8,1),(4,4,3,8,1)")
        Exec(svc, "insert into SvcCheckNote (CheckNoteID, CheckNoteFlowCode) values (1,'CHK1'),(2,'CHK2')")
        ' Only accounts 1 and 3 are on check notes, so a pre-invoice made from 1, 2 and 3 lists
        ' CHK1 and CHK2.
        Exec(svc, "insert into SvcCheckNoteDetail (CheckNoteID, AccountID) values (1,1),(2,3)")
        ' Invoice 2 is an open pre-invoice of C1. It serves as the template whose header the new
        ' pre-invoices copy.
        Exec(svc, "insert into SvcInvoice (InvoiceID, InvoiceCode, CreditDebitType, TaxRate, AccountObjectNo, InnerType) values (2,'YINV-1',1,1060,'C1',2)")
        Return svc
    End Function

    Private Shared Function Pre(svc As SysServer) As SvcInvoicePre
        Dim o As New SvcInvoicePre
        o.SetService(svc)
        Return o
    End Function

    ''' <summary>Pre-invoice 3 made from fees 1-3, submitted, with its links and print lines.</summary>
    Private Shared Function MadePre(svc As SysServer) As SvcInvoicePre
        Dim p = Pre(svc)
        Dim tmpl = Pre(svc)
        tmpl.LoadFromDB(2)
        Dim strCode As String = ""
        ' The returned string is the new InvoiceID; 3 follows the seeded invoice 2.
        Assert.Equal("3", p.MakeVerfiyInvoBase(svc, "1,2,3", tmpl, strCode))
        Return p
    End Function

    <Fact>
    Public Sub AddAccItemAndMakVerfiyInvoice_LinkFeesToPreInvoice()
        Dim svc = Seed()
        Dim p = Pre(svc)
        Assert.True(p.AddAccItemToVerfiyInvoice(2, 1), p.ErrorMessage)
        ' Adds accounts 2 and 3 to pre-invoice 2, which already holds account 1.
        Assert.True(p.MakVerfiyInvoice("2,3", 2, 0))
        Assert.Equal(3, Scalar(svc, "select count(*) from SvcAccInvReal where InvoiceId=2"))
        ' Totals are recalculated from the linked accounts: 100+200+300=600 and 6+12+18=36.
        Assert.Equal({CObj(600D), 36D}, Row(svc, "select TotalFeeAmount, TotalTaxAmount from SvcInvoice where InvoiceID=2").ItemArray)
        Exec(svc, "update SvcAccount set ConfirmFlag=0 where AccountID=4")
        ' Switching the partner to C2 leaves the unconfirmed flag as the only reason for the
        ' refusal checked below.
        Exec(svc, "update SvcInvoice set AccountObjectNo='C2' where InvoiceID=2")
        Assert.False(p.AddAccItemToVerfiyInvoice(2, 4))
        Assert.Equal("未确认费用，不能新增费用明细", p.ErrorMessage)
    End Sub

    <Fact>
    Public Sub ChkFeeToInvoBase_OnePartnerOneCurrency()
        Dim svc = Seed()
        Dim p = Pre(svc)
        Assert.True(p.ChkFeeToInvoBase("1,2", 0, 0, 1))
        ' Accounts 1 and 4 belong to C1 and C2, so the partner check fails.
        Assert.False(p.ChkFeeToInvoBase("1,4", 0, 0, 1))
        Assert.Equal("请检查所选费用！<BR>费用对象未统一<BR>", p.ErrorMessage)
    End Sub

    <Fact>
    Public Sub MakeVerfiyInvoBase_PreInvoiceWithLinksLinesAndCheckNoteCodes()
        Dim svc = Seed()
        Dim tmpl = Pre(svc)
        tmpl.LoadFromDB(2)
        Dim strCode As String = ""
        Assert.Equal("3", Pre(svc).MakeVerfiyInvoBase(svc, "1,2,3", tmpl, strCode))
        ' The code is the template's YINV prefix, today's yyMMdd and a three-digit sequence
        ' starting at 001.
        Assert.Equal("YINV" & Format(Now, "yyMMdd") & "001", strCode)
        ' InteriorInvoiceType 0 marks a pre-invoice and ApplyFlag 1 marks it as submitted. The
        ' check-note codes of accounts 1 and 3 are joined with a comma.
        Assert.Equal({CObj(0), 1, 600D, 36D, "CHK1,CHK2"}, Row(svc, "select InteriorInvoiceType, ApplyFlag, TotalFeeAmount, TotalTaxAmount, ChkNoteFlowCode from SvcInvoice where InvoiceID=3").ItemArray)
        Assert.Equal(3, Scalar(svc, "select count(*) from SvcAccount where ProInvoceID='3'"))
        Dim p = Pre(svc)
        Assert.True(p.VerfiyInvoiceAccToInvoiceFee(3, "Service"))
        Assert.Equal(600D, Scalar(svc, "select sum(FeeAmount) from SvcInvoiceFee where InvoiceID=3 and PrintFeeName='Service'"))
        Exec(svc, "update SvcAccount set TotalFeeAmount=0, TaxAmount=0 where AccountID=3")
        ' Recalculation re-reads the accounts: with account 3 zeroed, the totals fall to
        ' 100+200=300 and 6+12=18.
        Assert.True(p.RecalculateVerfiyInvoice(3))
        Assert.Equal({CObj(300D), 18D}, Row(svc, "select TotalFeeAmount, TotalTaxAmount from SvcInvoice where InvoiceID=3").ItemArray)
        ' Fees already on pre-invoice 3 cannot be taken again. The method then returns the text
        ' "False" and sets ErrorMessage.
        Assert.Equal("False", p.MakeVerfiyInvoBase(svc, "1,2,3", tmpl, strCode))
        Assert.Equal("未找到可转预票的费用，请查询所选是否正确，或者寻求管理员的帮助！", p.ErrorMessage)
        ' A receipt (InnerType 170) prints the fees that point at it.
        Exec(svc, "update SvcInvoice set InnerType=170 where InvoiceID=3")
        Exec(svc, "update SvcOrderFee set InvoiceID=3 where OrderFeeID in (1,2)")
        Assert.True(p.VerfiyInvoiceAccToInvoiceFee(3), p.ErrorMessage)
        ' Only order fees 1 and 2 point at invoice 3, so the receipt prints 100+200=300.
        Assert.Equal(300D, Scalar(svc, "select sum(FeeAmount) from SvcInvoiceFee where InvoiceID=3"))
        ' Only the group at tax code 1000 takes InvoiceType 0; the template keeps its type.
        Exec(svc, "insert into SvcAccount (AccountID, ConfirmFlag, CreditDebitType, TotalFeeAmount, AccountObjectNo, TaxRateType, UnitPrice) values (5,1,1,40,'C1',1000,40),(6,1,1,60,'C1',1060,60)")
        Exec(svc, "insert into SvcOrderFee (OrderFeeID, AccountID, CreditDebitType) values (5,5,1),(6,6,1)")
        tmpl.InvoiceType = 1
        ' Accounts 5 and 6 have different tax codes and yield one pre-invoice for each, 4 and 5.
        Assert.Equal("4,5", p.MakeVerfiyInvoBase(svc, "5,6", tmpl, strCode))
        Assert.Equal("1000 0;1060 1", Lines(svc.DB_ExecSelectSQLTable("select TaxRate, InvoiceType from SvcInvoice where InvoiceID in (4,5) order by TaxRate"), "TaxRate", "InvoiceType"))
        Assert.Equal(1, tmpl.InvoiceType)
    End Sub

    <Fact>
    Public Sub SplitAccAndSplitAccount_PiecesWithLinks()
        Dim svc = Seed()
        MadePre(svc)
        Dim p = Pre(svc)
        ' Account 3 (300) is split into 100 and 200. The original keeps the last piece, and new
        ' account 5 gets the first.
        Assert.True(p.SplitAcc("3", New List(Of Decimal) From {100D, 200D}), p.ErrorMessage)
        Assert.Equal({CObj(200D), 3}, Row(svc, "select TotalFeeAmount, ProfitID from SvcAccount where AccountID=3").ItemArray)
        ' ProfitID 3 on both pieces ties them to the original account.
        Assert.Equal({CObj(100D), 3}, Row(svc, "select TotalFeeAmount, ProfitID from SvcAccount where AccountID=5").ItemArray)
        Assert.Equal(1, Scalar(svc, "select count(*) from SvcAccInvReal where AccountId=5 and InvoiceId=3"))
        ' The new piece inherits the original's check-note row and pre-invoice link.
        Assert.Equal(1, Scalar(svc, "select count(*) from SvcCheckNoteDetail where AccountID=5 and CheckNoteID=2"))
        Assert.False(p.SplitAcc("1", New List(Of Decimal) From {100D}))
        Assert.Equal("只有一条拆分记录，猜测未拆分", p.ErrorMessage)
        Exec(svc, "update SvcAccount set TotalFeeAmount=250000 where AccountID=4")
        Assert.True(p.SplitAccount(4))
        ' Worked case: 250000 is split into pieces of at most 100000. The two new accounts take
        ' 100000 each and the original keeps the remaining 50000.
        Assert.Equal("50000,100000,100000", String.Join(",", svc.DB_ExecSelectSQLTable("select TotalFeeAmount from SvcAccount where AccountID=4 or ProfitID=4 order by AccountID").Rows.Cast(Of DataRow).Select(Function(r) CInt(r(0)))))
        ' Account 1's 100 is no more than 100000, so automatic splitting is refused.
        Assert.False(p.SplitAccount(1))
        Assert.Equal("拆开的费用低于等于十万，不允许自动拆分！", p.ErrorMessage)
    End Sub

    <Fact>
    Public Sub ChangecheckInvo_FindsThePreInvoiceOfCheckNotes()
        Dim svc = Seed()
        Dim p = Pre(svc)
        Dim lInv As Integer
        Assert.True(p.ChangecheckInvo("1", 1, lInv))
        MadePre(svc)
        Assert.False(p.ChangecheckInvo("1,2", 1, lInv))
        ' lInv returns 3, the pre-invoice that now holds the check notes' accounts.
        Assert.Equal(3, lInv)
    End Sub

    <Fact>
    Public Sub makeActualInv_RealInvoiceFromPreInvoice_MarksProgress()
        Dim svc = Seed()
        MadePre(svc)
        Dim p = Pre(svc)
        ' Converts pre-invoice 3 into real invoice 4 (InteriorInvoiceType 1). Seller data reaches
        ' it through the department 01 → OWN link.
        Assert.True(p.makeActualInv("3", 0, ""), p.ErrorMessage)
        Assert.Equal({CObj(1), 600D, "OT1", "Own Bank"}, Row(svc, "select InteriorInvoiceType, TotalFeeAmount, USDTaxCode, USDBankName from SvcInvoice where InvoiceID=4").ItemArray)
        Assert.Equal(3, Scalar(svc, "select count(*) from SvcAccount where InvoID=4"))
        ' PrintFlag 1 on the pre-invoice marks it as fully converted. Compare the 2 after a
        ' partial conversion below.
        Assert.Equal(1, Scalar(svc, "select PrintFlag from SvcInvoice where InvoiceID=3"))
        Exec(svc, "update SvcAccount set TotalFeeAmount=200000 where AccountID=3")
        Exec(svc, "update SvcAccount set InvoID=-1")
        ' With account 3 raised to 200000 and every InvoID set to −1, no real invoice is created
        ' and the error text is checked.
        Assert.False(p.makeActualInv("3", 0, ""))
        Assert.Contains("无法生成实票", p.ErrorMessage)
    End Sub

    <Fact>
    Public Sub makeActualInv_ForeignCurrencyTakesTheCompanysBillingInfoOfThatCurrency()
        Dim svc = Seed()
        Exec(svc, "update SvcAccount set CurrencyType=2")
        Exec(svc, "insert into SvcBillingInfo (ObjectNo, CurrencyType, TaxCode, RMBBankName) values ('OWN',1,'USD-T','USD Bank'),('OWN',2,'EUR-T','EUR Bank')")
        MadePre(svc)
        Assert.True(Pre(svc).makeActualInv("3", 0, ""))
        ' For currency 2, the seller data comes from OWN's SvcBillingInfo row of that currency,
        ' not from the currency-1 row or from MTObject.
        Assert.Equal({CObj("EUR-T"), "EUR Bank"}, Row(svc, "select USDTaxCode, USDBankName from SvcInvoice where InvoiceID=4").ItemArray)
    End Sub

    <Fact>
    Public Sub OpenTicketAndDetailAccount_RealInvoicesFromPreInvoice()
        Dim svc = Seed()
        MadePre(svc)
        Dim p = Pre(svc)
        Assert.True(p.DetailAccount("1,2", 3), p.ErrorMessage)
        ' DetailAccount makes one real invoice per listed account, here 100 and 200.
        Assert.Equal("100,200", String.Join(",", svc.DB_ExecSelectSQLTable("select TotalFeeAmount from SvcInvoice where InteriorInvoiceType=1 order by InvoiceID").Rows.Cast(Of DataRow).Select(Function(r) CInt(r(0)))))
        Assert.Equal(2, Scalar(svc, "select PrintFlag from SvcInvoice where InvoiceID=3"))
        ' OpenTicket places the remaining account 3 on a new real invoice, after which PrintFlag
        ' returns to 1.
        Assert.True(p.OpenTicket("3"), p.ErrorMessage)
        Assert.Equal(1, Scalar(svc, "select count(*) from SvcAccount where AccountID=3 and InvoID>3"))
        Assert.Equal(1, Scalar(svc, "select PrintFlag from SvcInvoice where InvoiceID=3"))
    End Sub

    <Fact>
    Public Sub DeleteInv_DeletesPreInvoice_RefusesSettledFees()
        Dim svc = Seed()
        MadePre(svc)
        Dim p = Pre(svc)
        ' A submitted pre-invoice (ApplyFlag 1) cannot be deleted.
        Assert.False(p.DeleteInv(3))
        Assert.Equal("发票已提交,不能直接删除处理！", p.ErrorMessage)
        Exec(svc, "update SvcInvoice set ApplyFlag=0 where InvoiceID=3")
        Exec(svc, "update SvcAccount set OverFlag=1 where AccountID=2")
        Assert.False(p.DeleteInv(3))
        Assert.Equal("所选中单子包含已销账或已经转实票的费用，不允许删除，如数据问题，请联系管理员进行处理！", p.ErrorMessage)
        Exec(svc, "update SvcAccount set OverFlag=0")
        Assert.True(p.DeleteInv(3))
        ' Deleting removes the invoice and its account links and clears ProInvoceID, so all three
        ' counts are 0.
        Assert.Equal(0, Scalar(svc, "select count(*) from SvcInvoice where InvoiceID=3") + Scalar(svc, "select count(*) from SvcAccInvReal") + Scalar(svc, "select count(*) from SvcAccount where ProInvoceID<>''"))
    End Sub

    <Fact>
    Public Sub Reversals_CopiesCarryTheOriginalNumber_UnauditedRefused()
        Dim svc = Seed()
        MadePre(svc)
        Dim p = Pre(svc)
        Assert.True(p.makeActualInv("3", 0, ""))
        Exec(svc, "update SvcInvoice set FirstSHFlag=1, InvoiceDate='2026-12-01 00:00:00', AccountCode='No4' where InvoiceID=4")
        ' Invoice 4 is audited (FirstSHFlag 1). The call returns −1 on success and marks the
        ' original deleted.
        Assert.Equal(-1, p.PredictReverseInvol(4))
        Assert.Equal(1, Scalar(svc, "select DeleteFlag from SvcInvoice where InvoiceID=4"))
        Assert.Equal({CObj(600D), "No4"}, Row(svc, "select TotalFeeAmount, OldAccountCode from SvcInvoice where InvoiceCode like '%_BF'").ItemArray)
        ' It makes two copies that both keep the original AccountCode: _BF with +600 and _HC with
        ' −600.
        Assert.Equal({CObj(-600D), "No4"}, Row(svc, "select TotalFeeAmount, OldAccountCode from SvcInvoice where InvoiceCode like '%_HC'").ItemArray)

        Exec(svc, "insert into SvcInvoice (InvoiceID, InvoiceCode, AccountCode, FirstSHFlag, InvoiceDate) values (20,'INV9','No9',1,'2026-12-01 00:00:00')")
        Assert.Equal(-1, p.MakeReverseInvol(20))
        ' MakeReverseInvol suffixes the code with _XS and clears the audit flag.
        Assert.Equal({CObj("INV9_XS"), 0}, Row(svc, "select InvoiceCode, FirstSHFlag from SvcInvoice where InvoiceID=20").ItemArray)
        ' The fees, free again, go on a new real invoice, which is reversed with its pre-invoice.
        Assert.True(p.makeActualInv("3", 0, ""))
        Dim lReal As Integer = Scalar(svc, "select max(InvoiceID) from SvcInvoice where InteriorInvoiceType=1")
        Exec(svc, "update SvcInvoice set FirstSHFlag=1, InvoiceDate='2026-12-01 00:00:00', AccountCode='No7', InvoiceCode='INV7' where InvoiceID=" & lReal)
        Assert.Equal(-1, p.StatementReverseInvol(lReal))
        ' StatementReverseInvol also leaves two copies whose codes start with the original code
        ' and an underscore.
        Assert.Equal(2, Scalar(svc, "select count(*) from SvcInvoice where InvoiceCode like 'INV7_%'"))
        Exec(svc, "update SvcInvoice set InvoiceDate='2026-12-01 00:00:00' where InvoiceID=20")
        ' Invoice 20 lost its audit flag in the earlier call, so a second reversal returns 0 with
        ' the message below.
        Assert.Equal(0, p.MakeReverseInvol(20))
        Assert.Equal("发票未审核，不可红冲！", p.ErrorMessage)
    End Sub

    <Fact>
    Public Sub GetInvByIdsAndCheckCreateInvPreToReal()
        Dim svc = Seed()
        MadePre(svc)
        Exec(svc, "update SvcInvoice set AccountCode='10' where InvoiceID=2")
        Exec(svc, "update SvcInvoice set AccountCode='9' where InvoiceID=3")
        ' The order of the Pre result is not asserted, so it is sorted first.
        Assert.Equal({2, 3}, SvcInvoicePre.GetInvByIds(svc, "3,2").Select(Function(x) x.InvoiceID).OrderBy(Function(x) x))
        ' The expected order 3, 2 puts AccountCode 9 before 10, which a text sort of the codes
        ' would reverse.
        Assert.Equal({3, 2}, SvcInvoiceReal.GetInvByIds(svc, {"2", "3"}).Select(Function(x) x.InvoiceID))
        ' An empty id string yields an empty list.
        Assert.Empty(SvcInvoicePre.GetInvByIds(svc, ""))

        Dim p = Pre(svc)
        Dim lst = SvcInvoicePre.GetInvByIds(svc, "2,3")
        ' Invoice 2 was never submitted, so the whole list is refused.
        Assert.False(p.CheckCreateInvPreToReal(lst))
        Assert.Equal("存在未提交的预开票不能生成实体票", p.ErrorMessage)
        Exec(svc, "update SvcInvoice set ApplyFlag=1")
        Assert.True(p.CheckCreateInvPreToReal(SvcInvoicePre.GetInvByIds(svc, "2,3")))
        ' The overload taking True refuses an empty list.
        Assert.False(p.CheckCreateInvPreToReal(True, New List(Of SvcInvoicePre)))
        Assert.Equal("未指定发票", p.ErrorMessage)
    End Sub

End Class
