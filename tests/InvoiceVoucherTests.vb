''' <summary>Invoice vouchers (FinInvoiceVoucherTB) and the purchase-invoice register (SvcInvoiceSupplierTB).</summary>
Public Class InvoiceVoucherTests

    ''' <summary>
    ''' Invoice 1 of Cust One (CRM code C001/S0001) with two freight print lines, 106 and 212 at 6 %;
    ''' its maker 0001, its approver 0002 of department SHA; purchase invoices P-77 (300 + 18) and P-78.
    ''' </summary>
    Private Shared Function Seed() As SysServer
        Dim svc = NewService()
        Exec(svc, "insert into MTEmployee (EmployeeNo, EmployeeNameC, CountryNo) values ('0001','Li Lei',''),('0002','Wang','01')")
        Exec(svc, "insert into MTDepartment (DepartmentNo, DepartmentNameE) values ('01','SHA')")
        Exec(svc, "insert into SysConst (ConvertIdx, ConstValue, Language0) values (61,0,'CNY')")
        Exec(svc, "insert into CRMBase (CRMBaseNameC, StandarCode) values ('Cust One','C001/S0001')")
        ' saleCode and buyCode become the tax lines' codes in output and input vouchers.
        Exec(svc, "insert into MTFeeType (FeeTypeNo, OPSubjectCode, TaxAmount, ValidFlag, saleCode, saleProduct, buyCode, buyProduct) values ('002','*运输服务*国际运费',1060,1,'2221','P01','2222','P02')")
        Exec(svc, "insert into SvcInvoice (InvoiceID, InvoiceCode, InvoiceDate, ObjectName, AnnexNum, MakingPersonNo, BusinessSHPersonNo) values (1,'INV1','2026-12-01 00:00:00','Cust One',2,'0001','0002')")
        ' Trace: 106 + 212 = 318 gross, which at 6 % is 300 net plus 18 tax; Units 1 + 2 give
        ' quantity 3.
        Exec(svc, "insert into SvcInvoiceFee (InvoiceID, PrintFeeName, TaxAmount, FeeAmount, Unit) values (1,'*运输服务*国际运费',1060,106,1),(1,'*运输服务*国际运费',1060,212,2)")
        ' P-77's 300 and 18 match invoice 1; P-78's 1 and 1 do not.
        Exec(svc, "insert into SvcInvoiceSupplierTB (AccountCode, TotalAmount, TotalTax) values ('P-77',300,18),('P-78',1,1)")
        Return svc
    End Function

    Private Shared Function Voucher(svc As SysServer) As FinInvoiceVoucherTB
        Dim o As New FinInvoiceVoucherTB
        o.SetService(svc)
        Return o
    End Function

    Private Shared Function Lines(svc As SysServer, strWhere As String) As String
        ' Amounts are formatted with the invariant culture and "0.##", so comparisons don't depend
        ' on locale or trailing zeros.
        Return String.Join(";", svc.DB_ExecSelectSQLTable("select VoucherType, SAPCode, SAPNumber, VoucherAmount from FinInvoiceVoucherTB where " & strWhere & " order by TaskID").Rows.Cast(Of DataRow).
                           Select(Function(r) r(0) & " " & r(1) & " " & r(2) & " " & CDec(r(3)).ToString("0.##", Globalization.CultureInfo.InvariantCulture)))
    End Function

    <Fact>
    Public Sub Rows_LoadSaveChangeCopyDelete()
        Dim svc = Seed()
        Dim v = Voucher(svc)
        ' A new voucher must be given NewNOData before its first save.
        v.ObjStatus = AWSysBase.SysConst.SysObjStatusConstants.NewNOData
        v.VoucherName = "manual"
        Assert.True(v.SaveToDB(), v.ErrorMessage)
        Assert.True(v.LoadFromDB(v.TaskID))
        v.VoucherName = "changed"
        Assert.True(v.SaveToDB())
        Assert.True(v.CopyFromDB(v.TaskID))
        Assert.True(v.SaveToDB())
        Assert.Equal(2, Scalar(svc, "select count(*) from FinInvoiceVoucherTB where VoucherName='changed'"))
        Assert.True(v.Delete())
        ' A second Delete of the same object is refused with the message below.
        Assert.False(v.Delete())
        Assert.Equal("请输入编号!", v.ErrorMessage)

        Dim sup As New SvcInvoiceSupplierTB
        sup.SetService(svc)
        sup.AccountCode = "P-90"
        ' A supplier row saved without a status is refused; EnmNew is required.
        Assert.False(sup.SaveToDB())
        Assert.Equal("当前对象状态错误!", sup.ErrorMessage)
        sup.ObjStatus = AWSysBase.SysConst.SysObjStatusConstants.EnmNew
        Assert.True(sup.SaveToDB())
        Assert.True(sup.LoadFromDB(sup.SupInvoiceID))
        sup.Remarks = "checked"
        Assert.True(sup.SaveToDB())
        Assert.True(sup.CopyFromDB(sup.SupInvoiceID))
        Assert.True(sup.SaveToDB())
        Assert.Equal(2, Scalar(svc, "select count(*) from SvcInvoiceSupplierTB where Remarks='checked'"))
        Assert.True(sup.Delete())
    End Sub

    <Fact>
    Public Sub ChangeFinishAndDeleteFlag_ListedLinesOnly()
        Dim svc = Seed()
        Exec(svc, "insert into FinInvoiceVoucherTB (TaskID) values (1),(2),(3)")
        Dim v = Voucher(svc)
        Assert.True(v.ChangeFinishFlag("1,2"))
        Assert.True(v.ChangeDeleteFlag("3"))
        ' "3;delete" is not a plain ID list, so it is refused and row 3 keeps FinishFlag 0.
        Assert.False(v.ChangeFinishFlag("3;delete"))
        Assert.Equal("1 0;1 0;0 1", String.Join(";", svc.DB_ExecSelectSQLTable("select FinishFlag, DeleteFlag from FinInvoiceVoucherTB order by TaskID").Rows.Cast(Of DataRow).Select(Function(r) r(0) & " " & r(1))))
        ' Deleting stamps the current user 0001.
        Assert.Equal("0001", Scalar(svc, "select DeletePersonNo from FinInvoiceVoucherTB where TaskID=3"))
    End Sub

    <Fact>
    Public Sub InsertInvoiceVoucherOutput_ThreeDRLinesPerGroup_RegeneratedOnRerun()
        Dim svc = Seed()
        Dim v = Voucher(svc)
        Assert.True(v.InsertInvoiceVoucherOutput("1"))
        ' Trace: the customer line takes the CRM code before the slash, C001, with 318; tax -18
        ' and revenue -300 balance it to zero.
        Assert.Equal("DR 01 C001 318;DR 50 2221 -18;DR 50 6001010000 -300", Lines(svc, "DeleteFlag=0"))
        ' The date comes from InvoiceDate, CNY from SysConst 61, and quantity 1 + 2 = 3;
        ' Assignment joins the approver's department with the fee name after its last asterisk.
        Assert.Equal({CObj("FIV" & Format(Now, "yyMMdd") & "001"), "20261201", "3", "CNY", 3D, "SHA/国际运费"}, Row(svc, "select VoucherCode, VoucherDate, Reference, Currency, Quantity, Assignment from FinInvoiceVoucherTB where VoucherDetailID=3").ItemArray)
        Assert.Equal(1, Scalar(svc, "select VoucherFlag from SvcInvoice"))
        ' Running again marks the previous three lines deleted and writes new ones.
        Assert.True(v.InsertInvoiceVoucherOutput("1"))
        Assert.Equal(3, Scalar(svc, "select count(*) from FinInvoiceVoucherTB where DeleteFlag=1"))
        ' An empty ID list ends in InvalidCastException instead of False.
        Assert.Throws(Of InvalidCastException)(Function() v.InsertInvoiceVoucherOutput(""))
    End Sub

    <Fact>
    Public Sub InsertInvoiceVoucherInput_ThreeKRLinesWithSupplier_ThenNextCode()
        Dim svc = Seed()
        Dim v = Voucher(svc)
        Assert.True(v.InsertInvoiceVoucherInput("1"))
        ' Input lines take the supplier code after the slash, S0001, with -318, and the buy code
        ' 2222 for tax.
        Assert.Equal("KR 31 S0001 -318;KR 40 2222 18;KR 40 6401010000 300", Lines(svc, "FVType=2"))
        Assert.Equal("S0001", Scalar(svc, "select SupplierCode from FinInvoiceVoucherTB where VoucherDetailID=1"))
        ' This voucher used code 001, so the next code is 002.
        Assert.Equal("FIV" & Format(Now, "yyMMdd") & "002", v.GetFlowNo())
    End Sub

    <Fact>
    Public Sub UpdateSupInvoiceAccountCode_LinksWhenAmountsMatch()
        Dim svc = Seed()
        Dim sup As New SvcInvoiceSupplierTB
        sup.SetService(svc)
        ' Only one purchase invoice may be chosen.
        Assert.False(sup.UpdateSupInvoiceAccountCode(1, "1,2"))
        Assert.Equal("只能勾选一张进项发票！", sup.ErrorMessage)
        ' P-78's 1 and 1 do not match the 300 net and 18 tax of invoice 1.
        Assert.False(sup.UpdateSupInvoiceAccountCode(1, "2"))
        Assert.Equal("进项发票税额和不含税金额不一致，请核对！", sup.ErrorMessage)
        Assert.True(sup.UpdateSupInvoiceAccountCode(1, "1"))
        Assert.Equal("P-77", Scalar(svc, "select AccountCode from SvcInvoice"))
        ' Linking copies P-77 onto the invoice and marks the purchase invoice signed in; a second
        ' link is refused.
        Assert.Equal(1, Scalar(svc, "select SigninStatus from SvcInvoiceSupplierTB where SupInvoiceID=1"))
        Assert.False(sup.UpdateSupInvoiceAccountCode(1, "1"))
        Assert.Equal("已勾选进项发票！", sup.ErrorMessage)
    End Sub

End Class
