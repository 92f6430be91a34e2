' Keeps one fee as two linked records, an order-fee row (objFee) and an account row (objAcc), and
' loads, saves and deletes them as a pair. The link is objFee.AccountID, which points at
' objAcc.AccountID. Saves and deletes are guarded by the account's workflow flags: confirmation,
' reconciliation, payment, invoicing, write-off, posting, closing and voucher. The confirm-flag
' methods reload the pair, check who may change it and in which bill state, then save through
' SaveToDB. For collection-on-behalf (DSDF) fees they also create derived fees and check notes,
' and write an account log entry. Database work runs through G_objService, which SetService must
' first set and pass to both halves; strErrorMsg holds the message for the last failure.
Imports AWSysBase
Imports AWFMSMain
Imports ADODB
Imports Fennoza.AWSysScript

Public Class FinFee
    Inherits SysBaseCargo

#Region "属性"
    ''' <summary>
    ''' Message for the last failure. The load paths append to it rather than replace it, so it can
    ''' still hold text from an earlier failed call on the same instance.
    ''' </summary>
    Private strErrorMsg As String
    ''' <summary>
    ''' Order-fee half of the pair. It is created with the instance, and its AccountID joins it to
    ''' objAcc.
    ''' </summary>
    Private objFee As New SvcOrderFee
    ''' <summary>
    ''' Account half of the pair. It carries the amounts, the counterparty and every workflow flag
    ''' that the guards in this class test.
    ''' </summary>
    Private objAcc As New SvcAccount

    ''' <summary>
    ''' Gives callers the order-fee half. ChangeConfirmFlagNew uses it to fill a new fee's fields
    ''' before saving it.
    ''' </summary>
    Public ReadOnly Property Obj_Fee() As SvcOrderFee
        Get
            Return objFee
        End Get
    End Property
    ''' <summary>
    ''' Gives callers the account half. The confirm methods and the DSDF copy logic read and set its
    ''' flags through it.
    ''' </summary>
    Public ReadOnly Property Obj_Acc() As SvcAccount
        Get
            Return objAcc
        End Get
    End Property

    ''' <summary>
    ''' 业务状态
    ''' </summary>
    Public Overloads Property ObjStatus As SysConst.SysObjStatusConstants
        Get
            ' A new pair (objFee is STATUS_NULL) reports NULL whatever objAcc says. Otherwise
            ' either half being EDIT makes the pair EDIT, and it reports READ only when neither
            ' is. Example: fee READ and account EDIT gives EDIT.
            If objFee.ObjStatus = SysConst.SysObjStatusConstants.STATUS_NULL Then
                Return objFee.ObjStatus
            Else
                Dim blnEdit As Boolean = False
                If objFee.ObjStatus = SysConst.SysObjStatusConstants.STATUS_EDIT Then
                    blnEdit = True
                End If
                If objAcc.ObjStatus = SysConst.SysObjStatusConstants.STATUS_EDIT Then
                    blnEdit = True
                End If
                If blnEdit = True Then
                    Return SysConst.SysObjStatusConstants.STATUS_EDIT
                End If
                Return SysConst.SysObjStatusConstants.STATUS_READ
            End If
        End Get
        Set(ByVal Value As SysConst.SysObjStatusConstants)
            ' The early exit compares only objFee's status. If objFee already has Value, objAcc
            ' keeps whatever status it had.
            If objFee.ObjStatus = Value Then
                Exit Property
            End If
            ' Both halves get the same status, so a later SaveToDB treats them consistently as new
            ' or edited.
            objFee.ObjStatus = Value
            objAcc.ObjStatus = Value

        End Set
    End Property

    ''' <summary>
    ''' 提示信息
    ''' </summary>
    Public ReadOnly Property ErrorMessage() As String
        Get
            Return strErrorMsg
        End Get
    End Property


#End Region
#Region "构造函数和解析函数"
    Sub New()
        ' Clears both halves so a fresh instance starts with no loaded data.
        ClearData()
    End Sub

    Public Function SetService(ByRef objSvc As SysServer) As Boolean
        ' Only a connected service is accepted. Otherwise the method returns False and
        ' G_objService and the halves are left unchanged.
        If objSvc.DB_IsConnect() Then
            G_objService = objSvc
            ' Both halves must receive the same service, or their own loads and saves would have
            ' no connection to use.
            SetServiceOther()
            Return True
        End If
        Return False
    End Function
#End Region

#Region "数据库操作和与DB相关的函数和子程序"
    Public Function LoadFromDB(ByVal lMyOrderFeeID As Integer) As Boolean
        Dim bResult As Boolean = False
        ' Runtime errors and a failed load both end at L1, which clears both halves so no partial
        ' pair remains.
        On Error GoTo L1
        ' A negative ID is refused before any query runs. Zero is not rejected here and goes on to
        ' the load.
        If lMyOrderFeeID < 0 Then
            strErrorMsg = "数据不存在,lMyOrderFeeID不能小于0"
            Return False
        End If
        ' LoadDataFromDB reports success from the order-fee load alone. The account load it
        ' performs is not checked.
        If LoadDataFromDB(lMyOrderFeeID) = True Then
            bResult = True
        Else
            GoTo L1
        End If
        Return bResult
L1:
        ' Clearing here means that after a failed load the caller always holds an empty pair, not
        ' a stale one.
        ClearData()
        ' The runtime error text is appended to any message already recorded, such as the one from
        ' LoadDataFromDB.
        strErrorMsg = strErrorMsg & ErrorToString()
        Return False
    End Function

    Public Function LoadFromDBByAccount(ByVal lMyAccountID As Integer) As Boolean
        Dim bResult As Boolean = False
        ' Same shape as LoadFromDB, but it starts from the account ID and then looks up the
        ' matching order fee.
        On Error GoTo L1
        If lMyAccountID < 0 Then
            strErrorMsg = "数据不存在,lMyAccountID不能小于0"
            Return False
        End If
        ' Returns False, which makes this method clear both halves, when the account exists but no
        ' order-fee row refers to it.
        If LoadDataFromDBByAccount(lMyAccountID) = True Then
            bResult = True
        Else
            GoTo L1
        End If
        Return bResult
L1:
        ClearData()
        strErrorMsg = strErrorMsg & ErrorToString()
        Return False
    End Function

    ''' <summary>
    ''' 保存时将订单和订单费用拆为两部分处理
    ''' </summary>
    ''' <returns></returns>
    Public Function SaveToDB() As Boolean
        ' Starts True. In the edit path a failed order-fee save sets it to False, but the account
        ' is still saved afterwards.
        Dim bResult As Boolean = True
        On Error GoTo L1
        ' For a new fee, the house-bill row is read first. A fee without a house bill (an order
        ' bill's fee) has no row and skips the house-bill checks.
        If objFee.ObjStatus = SysConst.SysObjStatusConstants.STATUS_NULL Then '--新建
            ' The house-bill ID comes from the account half. It is joined into the query as an
            ' integer.
            Dim lHBillID = Obj_Acc.HBillID
            Dim sGetSQL As String = "select * from svchbill where hbillID=" & lHBillID

            Dim dt As DataTable = G_objService.DB_ExecSelectSQLTable(sGetSQL, False)
            If dt.Rows.Count > 0 Then
            ' Both flags are read with Val, so a stored 1 means set. A locked bill and a deleted
            ' bill each stop the save before anything is written.
            If Val(dt.Rows(0)("MBLCloseFlag").ToString()) = 1 Then
                strErrorMsg = "分单已锁单"
                GoTo L1
            End If

            If Val(dt.Rows(0)("DeleteFlag").ToString()) = 1 Then
                strErrorMsg = "分单已删除"
                GoTo L1
            End If
            End If
            ' This check is limited to positive house-bill IDs. It refuses bills whose making date
            ' is before the cutoff fixed in the code.
            If lHBillID > 0 Then
                If CDate(dt.Rows(0)("makingdate").ToString()) < CDate("2018-10-01") Then
                    strErrorMsg = "10月份之前业务数据无法操作"
                    GoTo L1
                End If
            End If

            ' The account is saved first so that its AccountID exists and can be copied into
            ' objFee before the fee is saved. With the order reversed, the fee row would be stored
            ' without its link. If the later fee save fails, the account save is not undone here.
            If Not objAcc.SaveToDB Then
                strErrorMsg = objAcc.ErrorMessage
                GoTo L1
            Else
                objFee.AccountID = objAcc.AccountID
            End If

            If Not objFee.SaveToDB Then
                strErrorMsg = objFee.ErrorMessage
                GoTo L1
            End If
        Else '--编辑
            ' Edit path. Any reconciliation, invoicing, write-off or posting state refuses the
            ' edit, and these guards return directly without going through L1.
            If objAcc.CheckFlag <> TabSysSetting.EnumCheckFlag.CheckFlag_No Then
                strErrorMsg = "费用已做对账相关操作,不能直接修改！"
                Return False
            End If
            If objAcc.PrintFlag <> TabSysSetting.EnumPrintFlag.PrintFlag_No Then
                strErrorMsg = "费用已做开票相关操作,不能直接修改！"
                Return False
            End If
            If objAcc.OverFlag <> TabSysSetting.EnumOverFlag.OverFlag_No Then
                strErrorMsg = "费用已做销账相关操作,不能直接修改！"
                Return False
            End If
            If objAcc.FinOverFlag <> TabSysSetting.EnumFinOverFlag.FinOverFlag_No Then
                strErrorMsg = "费用已做过账相关操作,不能直接修改！"
                Return False
            End If
            ' Closing blocks an edit only when the fee is also confirmed. Example: FinCloseFlag
            ' set with ConfirmFlag not Yes passes this guard.
            If objAcc.FinCloseFlag <> TabSysSetting.EnumFinCloseFlag.FinCloseFlag_No And objAcc.ConfirmFlag = TabSysSetting.EnumConfirmFlag.ConfirmFlag_Yes Then
                strErrorMsg = "费用已做关账相关操作,不能直接修改！"
                Return False
            End If
            ' A fee with a voucher or an invoice ID above zero is refused. Either one means the
            ' amounts are already referenced elsewhere.
            If objAcc.AccVoucherID > 0 Then
                strErrorMsg = "费用已生成相关凭证,不能直接修改！"
                Return False
            End If
            If objAcc.InvoID > 0 Then
                strErrorMsg = "费用已做开票相关操作,不能直接修改！"
                Return False
            End If

            ' The voucher is loaded by the account's AccVoucherID. It is reached only when that ID
            ' is not positive, since the guard above returned otherwise.
            Dim AccvoucherID As Integer = Obj_Acc.AccVoucherID
            Dim objvoucher As New AWFMSMainBase.FinVoucher
            objvoucher.LoadFromDB(AccvoucherID)
            '校验费用凭证是否已完成或已记账
            If objvoucher.VOverFlag = TabSysSetting.EnumVOverFlag.VOverFlag_Yes Or objvoucher.VConfirmFlag = TabSysSetting.EnumConfirmFlag.ConfirmFlag_Yes Then
                strErrorMsg = "已完成或已记账不能再加保存"
                Return False
            End If


            ' Edit order is fee first, then account. A fee failure records its message and
            ' continues, so account changes are still written and the method returns False. An
            ' account failure returns False at once.
            If Not objFee.SaveToDB Then
                strErrorMsg = objFee.ErrorMessage
                bResult = False
            End If

            If Not objAcc.SaveToDB Then
                strErrorMsg = objAcc.ErrorMessage
                GoTo L1
            End If
        End If
        Return bResult
L1:
        Return False
    End Function

    Public Function SaveToDBNew() As Boolean
        ' Same two-part save as SaveToDB but with no house-bill, flag or voucher guards.
        ' MakeDSDFYS uses it to store a copy built from an already confirmed fee.
        Dim bResult As Boolean = True
        On Error GoTo L1
        If objFee.ObjStatus = SysConst.SysObjStatusConstants.STATUS_NULL Then '--新建
            ' New pair: the account is saved first for the same reason as in SaveToDB, so the new
            ' AccountID can be copied into the fee.
            If Not objAcc.SaveToDB Then
                strErrorMsg = objAcc.ErrorMessage
                GoTo L1
            Else
                objFee.AccountID = objAcc.AccountID
            End If

            If Not objFee.SaveToDB Then
                strErrorMsg = objFee.ErrorMessage
                GoTo L1
            End If

        Else '--编辑
            ' Edit pair: a fee failure only sets the result to False, and an account failure
            ' returns immediately.
            If Not objFee.SaveToDB Then
                strErrorMsg = objFee.ErrorMessage
                bResult = False
            End If

            If Not objAcc.SaveToDB Then
                strErrorMsg = objAcc.ErrorMessage
                GoTo L1
            End If
        End If
        Return bResult
L1:
        Return False
    End Function

    Public Function Delete(ByVal lMyOrderFeeID As Integer) As Boolean
        ' Zero and negative IDs are refused before any load.
        If lMyOrderFeeID <= 0 Then
            strErrorMsg = "不是有效参数,无法完成相关操作！"
            Return False
        End If
        ' The pair is reloaded, so the guards below test the stored flags and any unsaved
        ' in-memory changes are replaced.
        If LoadFromDB(lMyOrderFeeID) = False Then
            Return False
        End If
        ' A confirmed fee, or one with reconciliation, payment request, invoicing, write-off,
        ' posting or closing state, cannot be deleted. Unlike the edit guard, closing blocks a
        ' delete even for an unconfirmed fee.
        If objAcc.ConfirmFlag <> TabSysSetting.EnumConfirmFlag.ConfirmFlag_No Then
            strErrorMsg = "费用已确认,不能直接删除！"
            Return False
        End If
        If objAcc.CheckFlag <> TabSysSetting.EnumCheckFlag.CheckFlag_No Then
            strErrorMsg = "费用已做对账相关操作,不能直接删除！"
            Return False
        End If
        If objAcc.PayFlag <> TabSysSetting.EnumPayFlag.PayFlag_No Then
            strErrorMsg = "费用已做付款申请相关操作,不能直接删除！"
            Return False
        End If
        If objAcc.PrintFlag <> TabSysSetting.EnumPrintFlag.PrintFlag_No Then
            strErrorMsg = "费用已做开票相关操作,不能直接删除！"
            Return False
        End If
        If objAcc.OverFlag <> TabSysSetting.EnumOverFlag.OverFlag_No Then
            strErrorMsg = "费用已做销账相关操作,不能直接删除！"
            Return False
        End If
        If objAcc.FinOverFlag <> TabSysSetting.EnumFinOverFlag.FinOverFlag_No Then
            strErrorMsg = "费用已做过账相关操作,不能直接删除！"
            Return False
        End If
        If objAcc.FinCloseFlag <> TabSysSetting.EnumFinCloseFlag.FinCloseFlag_No Then
            strErrorMsg = "费用已做关账相关操作,不能直接删除！"
            Return False
        End If
        ' A generated voucher also blocks the delete.
        If objAcc.AccVoucherID > 0 Then
            strErrorMsg = "费用已生成相关凭证,不能直接删除！"
            Return False
        End If

        ' These IDs are read before the account is deleted and are then used for the log entry.
        Dim lAccountID As Integer = objAcc.AccountID
        Dim lHBillID As Integer = objAcc.HBillID
        Dim lOrderBillID As Integer = objAcc.OrderBillID

        ' The account is deleted by objFee.AccountID. If that fails, the order-fee row is left in
        ' place and an error is returned.
        If Not objAcc.Delete(objFee.AccountID) Then
            strErrorMsg = "费用删除出错"
            Return False
        End If
        ' The order-fee row is removed only when it has a positive ID.
        If objFee.OrderFeeID > 0 Then
            objFee.Delete(objFee.OrderFeeID)
        End If
        ' A fee with no house bill (HBillID zero or less) is logged against its order bill.
        ' Otherwise it is logged against the house bill.
        If lHBillID <= 0 Then
            SysAccLog.OblAccountLog(G_objService, lAccountID, lOrderBillID, "删除了费用 费用ID" & lAccountID & "主单ID为" & lOrderBillID)
        Else
            SysAccLog.AccountLog(G_objService, lAccountID, lHBillID, "删除了费用 费用ID" & lAccountID)
        End If

        Return True
    End Function

    Public Sub ClearData()
        ' Resets both halves together so they never hold data from different fees.
        objFee.ClearData(False)
        objAcc.ClearData(False)
    End Sub

    Private Sub SetServiceOther()
        ' Hands the one shared service to both halves. SetService calls this only after it has
        ' confirmed the connection.
        objFee.SetService(G_objService)
        objAcc.SetService(G_objService)

    End Sub

    Private Function LoadDataFromDB(ByVal lMyOrderFeeID As Integer) As Boolean
        Dim bResult As Boolean = False
        On Error GoTo L0
        ' The account is loaded through the AccountID the fee row holds, so the fee must load
        ' first.
        If objFee.LoadFromDB(lMyOrderFeeID) = True Then
            objAcc.LoadFromDB(objFee.AccountID)
            bResult = True
        Else
            Return bResult
        End If
        Return bResult
L0:
        ' Only runtime errors reach L0. A plain False from the fee load returns without a message.
        strErrorMsg = strErrorMsg & ErrorToString()
        Return False
    End Function

    Private Function LoadDataFromDBByAccount(ByVal lMyAccountID As Integer) As Boolean
        Dim bResult As Boolean = False
        On Error GoTo L0
        ' Loads the account first, then finds its order fee through SvcOrderFee.AccountID.
        If objAcc.LoadFromDB(lMyAccountID) = True Then
            Dim sSQLSel As String
            sSQLSel = "Select OrderFeeID from SvcOrderFee where AccountID=" & lMyAccountID
            Dim rsTemp As DataTable = G_objService.DB_ExecSelectSQLTable(sSQLSel, False)
            If rsTemp IsNot Nothing Then
                ' Only the first matching row is used. No matching row leaves the result False
                ' even though the account itself loaded.
                If rsTemp.Rows.Count > 0 Then '找到
                    objFee.LoadFromDB(rsTemp.Rows(0)("OrderFeeID"))
                    bResult = True
                End If
            End If
        Else
            Return bResult
        End If
        Return bResult
L0:
        strErrorMsg = strErrorMsg & ErrorToString()
        Return False
    End Function
#End Region

#Region "相关函数"
    Public Function ChangeConfirmFlag(ByVal lMyOrderFeeID As Integer, ByVal lMyConfirmFlag As Integer) As Boolean
        ' Reloads the pair so the checks below run against the stored flags.
        If LoadFromDB(lMyOrderFeeID) = False Then
            Return False
        End If
        ' Asking for the state the fee already has is refused, so repeated clicks change nothing.
        If objAcc.ConfirmFlag = lMyConfirmFlag Then
            strErrorMsg = "已是当前状态，请勿重复操作！"
            Return False
        End If
        '分单完成之后，应收费用不能取消确认
        If lMyConfirmFlag = TabSysSetting.EnumConfirmFlag.ConfirmFlag_No Then
            ' The house-bill checks run only when HBillID is not -1. A credit fee on a house bill
            ' whose status is ZPEvent5 cannot be unconfirmed.
            If Not Obj_Acc.HBillID = -1 Then
                Dim objhbill As New SvcHBill
                objhbill.SetService(G_objService)
                objhbill.LoadFromDB(Obj_Acc.HBillID)
                If objhbill.StatusHBillType = TabSysSetting.EnumStatusHBill.ZPEvent5 And Obj_Acc.CreditDebitType = TabSysSetting.EnumCreditDebit.CreditDebitType_Credit Then
                    strErrorMsg = "分单已经完成，费用无法取消！"
                    Return False
                End If

                ' The manager check is skipped when the bill's air/sea type and import/export type
                ' are both Other. Otherwise the query lists employees whose position contains the
                ' manager title and who share a user group with the employee number from
                ' LG_GetParaStr(101).
                If objhbill.AirSeaType = TabSysSetting.EnumAirSeaType.AirSeaType_Other And objhbill.ImExType = TabSysSetting.EnumImExType.ImExType_Other Then
                Else
                    Dim sSQL As String = " select MTEmployee.EmployeeNo from MTEmployee,SysSetUserGroup " +
                                        "where MTEmployee.EmployeeNo =SysSetUserGroup.EmployeeNo and Position like '%经理%' " +
                                        "and UserGroupNo =(select UserGroupNo from SysSetUserGroup where EmployeeNo='" & Replace(G_objService.LG_GetParaStr(101), "'", "''") & "') "
                    Dim rs1 As Recordset = G_objService.DB_ExecSelectSQL(sSQL, False)
                    Dim i As Integer = 0
                    If Not rs1.EOF Then
                        If objAcc.ConfirmFlag = TabSysSetting.EnumConfirmFlag.ConfirmFlag_No Then

                        Else
                            ' i counts managers who differ from the LG_GetParaStr(101) value, and
                            ' counts only when that value is also not the fee's maker. If every
                            ' row counts, the change is refused. Example: two managers, and the
                            ' user is neither of them nor the maker, gives i = 2, which equals
                            ' RecordCount, so it is refused. If the user is the maker, i = 0 and
                            ' the change is allowed.
                            For j As Integer = 0 To rs1.RecordCount - 1
                                If G_objService.SB_MyTrim(rs1.Fields("EmployeeNo").Value) <> G_objService.LG_GetParaStr(101) And Obj_Acc.MakingPersonNo <> G_objService.LG_GetParaStr(101) Then
                                    i = i + 1
                                End If
                                rs1.MoveNext()
                            Next
                            If i = rs1.RecordCount Then
                                strErrorMsg = "请联系本部门的经理或费用制单人来进行相关的操作！"
                                Return False

                            End If
                        End If
                    End If
                End If
            End If
            '条件：已对账且为应收
            If Obj_Acc.CheckFlag = TabSysSetting.EnumCheckFlag.CheckFlag_Yes And Obj_Acc.CreditDebitType = TabSysSetting.EnumCreditDebit.CreditDebitType_Debit Then
                strErrorMsg = "分单已对账，费用无法取消确认！"
                Return False
            End If
        End If

        ' Unconfirming resets the date to the placeholder and clears the person. Confirming stamps
        ' Now and the LG_GetParaStr(101) value.
        If lMyConfirmFlag = TabSysSetting.EnumConfirmFlag.ConfirmFlag_No Then
            objAcc.ConfirmDate = CDate("1900-01-01")
            objAcc.ConfirmFlag = lMyConfirmFlag
            objAcc.ConfirmPersonNo = ""
        Else
            objAcc.ConfirmDate = Now
            objAcc.ConfirmFlag = lMyConfirmFlag
            objAcc.ConfirmPersonNo = G_objService.LG_GetParaStr(101)
        End If

        ' Unless the loaded fee reports STATUS_NULL, SaveToDB takes its edit branch. A reconciled,
        ' invoiced, written-off, posted, closed or vouchered fee can therefore still be refused at
        ' this point.
        If Not SaveToDB() Then
            strErrorMsg = strErrorMsg & objAcc.ErrorMessage
            Return False
        Else

            If lMyConfirmFlag = TabSysSetting.EnumConfirmFlag.ConfirmFlag_Yes Then

                ' Confirming a credit DSDF fee creates the mirrored fee through MakeDSDFYS, using
                ' the customer of the part bill loaded by HBillID. It then records a check note
                ' for the original against its own counterparty.
                If objAcc.AccountType = TabSysSetting.EnumAccountType.AccountType_DSDF And objAcc.CreditDebitType = TabSysSetting.EnumCreditDebit.CreditDebitType_Credit Then
                    Dim objCBPartBill As New SvcCBPartBill
                    objCBPartBill.SetService(G_objService)
                    If Not Obj_Acc.HBillID = -1 Then
                        objCBPartBill.LoadFromDB(Obj_Acc.HBillID)
                    End If
                    Dim lNewOrderFeeID As Integer = -1
                    If Not MakeDSDFYS(lMyOrderFeeID, objCBPartBill.Obj_Customer.CustomerNo, lNewOrderFeeID) Then
                        Return False
                    End If

                    MakeChkNote(lMyOrderFeeID, objAcc.CurrencyType, objAcc.ExchangeRate, objAcc.FeeObjectNo)
                    ' The new mirrored fee gets its own check note only when YSFeeChkFlag is Yes.
                    ' lNewOrderFeeID holds its ID, as set by MakeDSDFYS.
                    If objAcc.YSFeeChkFlag = TabSysSetting.YesNoType.Yes Then
                        MakeChkNote(lNewOrderFeeID, objAcc.CurrencyType, objAcc.ExchangeRate, objCBPartBill.Obj_Customer.CustomerNo)
                    End If
                End If
                ' A confirmed debit DSDF fee gets only a check note for itself.
                If objAcc.AccountType = TabSysSetting.EnumAccountType.AccountType_DSDF And objAcc.CreditDebitType = TabSysSetting.EnumCreditDebit.CreditDebitType_Debit Then
                    MakeChkNote(lMyOrderFeeID, objAcc.CurrencyType, objAcc.ExchangeRate, objAcc.FeeObjectNo)
                End If

            End If


            ' The log goes to the order bill or the house bill by the same HBillID rule as Delete,
            ' and it records the new flag as N or Y.
            If Obj_Acc.HBillID <= 0 Then
                SysAccLog.OblAccountLog(G_objService, objAcc.AccountID, objAcc.OrderBillID, "将确认标志修改为" & IIf(objAcc.ConfirmFlag = TabSysSetting.EnumConfirmFlag.ConfirmFlag_No, "N", "Y"))
            Else
                SysAccLog.AccountLog(G_objService, objAcc.AccountID, objAcc.HBillID, "将确认标志修改为" & IIf(objAcc.ConfirmFlag = TabSysSetting.EnumConfirmFlag.ConfirmFlag_No, "N", "Y"))
            End If

        End If
        Return True
    End Function

    Public Function ChangeConfirmFlagNew(ByVal lMyOrderFeeID As Integer, ByVal lMyConfirmFlag As Integer) As Boolean
        ' Variant of ChangeConfirmFlag. It has no manager check and adds an order-bill status
        ' check. On confirm it builds the mirrored debit fee field by field instead of calling
        ' MakeDSDFYS, and it creates no check notes.
        If LoadFromDB(lMyOrderFeeID) = False Then
            Return False
        End If
        If objAcc.ConfirmFlag = lMyConfirmFlag Then
            strErrorMsg = "已是当前状态，请勿重复操作！"
            Return False
        End If
        '分单完成之后，应收费用不能取消确认
        If lMyConfirmFlag = TabSysSetting.EnumConfirmFlag.ConfirmFlag_No Then
            If Not Obj_Acc.HBillID = -1 Then
                Dim objhbill As New SvcHBill
                objhbill.SetService(G_objService)
                objhbill.LoadFromDB(Obj_Acc.HBillID)
                If objhbill.StatusHBillType = TabSysSetting.EnumStatusHBill.ZPEvent5 And Obj_Acc.CreditDebitType = TabSysSetting.EnumCreditDebit.CreditDebitType_Credit Then
                    strErrorMsg = "分单已经完成，费用无法取消！"
                    Return False
                End If
            End If

            ' When OrderBillID is not -1, a credit fee whose order bill status is ZBEvent5 or any
            ' higher value cannot be unconfirmed.
            If Not Obj_Acc.OrderBillID = -1 Then
                Dim objorder As New SvcOrderBill
                objorder.SetService(G_objService)
                objorder.LoadFromDB(Obj_Acc.OrderBillID)
                If objorder.StatusOrderBillType >= TabSysSetting.EnumStatusHBill.ZBEvent5 And Obj_Acc.CreditDebitType = TabSysSetting.EnumCreditDebit.CreditDebitType_Credit Then
                    strErrorMsg = "分单已经完成，费用无法取消！"
                    Return False
                End If
            End If

            '条件：已对账且为应收
            If Obj_Acc.CheckFlag = TabSysSetting.EnumCheckFlag.CheckFlag_Yes And Obj_Acc.CreditDebitType = TabSysSetting.EnumCreditDebit.CreditDebitType_Debit Then
                strErrorMsg = "分单已对账，费用无法取消确认！"
                Return False
            End If
        End If

        If lMyConfirmFlag = TabSysSetting.EnumConfirmFlag.ConfirmFlag_No Then
            objAcc.ConfirmDate = CDate("1900-01-01")
            objAcc.ConfirmFlag = lMyConfirmFlag
            objAcc.ConfirmPersonNo = ""
        Else
            objAcc.ConfirmDate = Now
            objAcc.ConfirmFlag = lMyConfirmFlag
            objAcc.ConfirmPersonNo = G_objService.LG_GetParaStr(101)
        End If

        ' The result of this save decides everything that follows. On failure the message is the
        ' one SaveToDB recorded.
        If Not SaveToDB() Then
            Return False
        Else
            '如果点击确定后，对账标志系统自动生成一张同内容，金额相反的应收费用。业务备注：新生成的应收费用生成标记，应收费用跟原来的付款费用要勾选相对应的账单流水号，方便在销账来的时候生成关联比对信息进行自动销账
            If lMyConfirmFlag = TabSysSetting.EnumConfirmFlag.ConfirmFlag_Yes And Obj_Acc.CreditDebitType = TabSysSetting.EnumCreditDebit.CreditDebitType_Credit And Obj_Acc.AccountType = TabSysSetting.EnumAccountType.AccountType_DSDF Then
                ' A separate FinFee is built from scratch. It starts cleared by its constructor
                ' and shares this instance's service.
                Dim objNewFee As New FinFee
                objNewFee.SetService(G_objService)

                objNewFee.Obj_Acc.SectionNo = Obj_Acc.SectionNo
                objNewFee.Obj_Acc.MakingDate = Obj_Acc.MakingDate
                objNewFee.Obj_Acc.FeeTypeNo = Obj_Acc.FeeTypeNo
                objNewFee.Obj_Acc.AccountType = Obj_Acc.AccountType
                objNewFee.Obj_Acc.MakingPersonNo = Obj_Acc.MakingPersonNo
                ' The copy is always the debit side of the original credit fee.
                objNewFee.Obj_Acc.CreditDebitType = TabSysSetting.EnumCreditDebit.CreditDebitType_Debit
                ' The tax rate is chosen here, not copied from the original: fee type "459" gets
                ' TaxRate_Ohter and every other type gets TaxRate_6.
                If objNewFee.Obj_Acc.FeeTypeNo = "459" Then
                    objNewFee.Obj_Acc.TaxRateType = TabSysSetting.EnumTaxRate.TaxRate_Ohter
                Else
                    objNewFee.Obj_Acc.TaxRateType = TabSysSetting.EnumTaxRate.TaxRate_6
                End If

                objNewFee.Obj_Acc.UnitPrice = Obj_Acc.UnitPrice
                objNewFee.Obj_Acc.Unit = Obj_Acc.Unit
                objNewFee.Obj_Acc.TotalFeeAmount = Obj_Acc.TotalFeeAmount
                objNewFee.Obj_Acc.CurrencyType = Obj_Acc.CurrencyType
                objNewFee.Obj_Acc.ExchangeRate = Obj_Acc.ExchangeRate
                objNewFee.Obj_Acc.InnerFeeType = Obj_Acc.InnerFeeType
                objNewFee.Obj_Acc.AccountNote = Obj_Acc.AccountNote
                objNewFee.Obj_Acc.DepartmentNo = Obj_Acc.DepartmentNo
                objNewFee.Obj_Acc.CostBranchNo = Obj_Acc.CostBranchNo
                objNewFee.Obj_Acc.ExternalAuthority = Obj_Acc.ExternalAuthority
                objNewFee.Obj_Acc.AccountPayType = Obj_Acc.AccountPayType
                objNewFee.Obj_Acc.TotalTaxAmount = Obj_Acc.TotalTaxAmount
                objNewFee.Obj_Acc.TaxAmount = Obj_Acc.TaxAmount

                objNewFee.Obj_Fee.OrderFeeNote = Obj_Fee.OrderFeeNote
                objNewFee.Obj_Acc.AccountNote = Obj_Acc.AccountNote
                objNewFee.Obj_Fee.OrderBillID = Obj_Fee.OrderBillID
                objNewFee.Obj_Acc.OrderBillID = Obj_Acc.OrderBillID

                objNewFee.Obj_Acc.InnerType = TabSysSetting.EnumInnerType.DSDF
                ' The copy's counterparty is the customer of the whole bill loaded by the
                ' original's OrderBillID.
                Dim objCBWholeBill As New SvcCBWholeBill
                objCBWholeBill.SetService(G_objService)
                objCBWholeBill.LoadFromDB(Obj_Acc.OrderBillID)
                objNewFee.Obj_Acc.FeeObjectNo = objCBWholeBill.Obj_Customer.CustomerNo
                ' Marking it new makes SaveToDB take its new-fee branch, which runs the house-bill
                ' checks and saves the account before the fee.
                objNewFee.ObjStatus = SysConst.SysObjStatusConstants.STATUS_NULL
                objNewFee.SaveToDB()
            End If
            If Obj_Acc.HBillID <= 0 Then
                SysAccLog.OblAccountLog(G_objService, objAcc.AccountID, objAcc.OrderBillID, "将确认标志修改为" & IIf(objAcc.ConfirmFlag = TabSysSetting.EnumConfirmFlag.ConfirmFlag_No, "N", "Y"))
            Else
                SysAccLog.AccountLog(G_objService, objAcc.AccountID, objAcc.HBillID, "将确认标志修改为" & IIf(objAcc.ConfirmFlag = TabSysSetting.EnumConfirmFlag.ConfirmFlag_No, "N", "Y"))
            End If

        End If
        Return True
    End Function

    '代收代付确认只是代付和两个代收进行确认，代收的应收费用不会单独进行确认，需要临沂的代付反确认之后才能进行，确认之后审核人和审核不能和制单人相同
    Public Function ChangeDSDFConfirmFlag(ByVal lMyOrderFeeID As Integer, ByVal lMyConfirmFlag As Integer) As Boolean
        If LoadFromDB(lMyOrderFeeID) = False Then
            Return False
        End If

        ' The manager check here has no air/sea exemption and runs before the house-bill check.
        ' There is no refusal of an unchanged state in this method.
        If lMyConfirmFlag = TabSysSetting.EnumConfirmFlag.ConfirmFlag_No Then
            Dim sSQL As String = " select MTEmployee.EmployeeNo from MTEmployee,SysSetUserGroup " +
                                 "where MTEmployee.EmployeeNo =SysSetUserGroup.EmployeeNo and Position like '%经理%' " +
                                 "and UserGroupNo =(select UserGroupNo from SysSetUserGroup where EmployeeNo='" & Replace(G_objService.LG_GetParaStr(101), "'", "''") & "') "
            Dim rs1 As Recordset = G_objService.DB_ExecSelectSQL(sSQL, False)
            Dim i As Integer = 0
            If Not rs1.EOF Then
                If objAcc.ConfirmFlag = TabSysSetting.EnumConfirmFlag.ConfirmFlag_No Then

                Else
                    For j As Integer = 0 To rs1.RecordCount - 1
                        If G_objService.SB_MyTrim(rs1.Fields("EmployeeNo").Value) <> G_objService.LG_GetParaStr(101) And Obj_Acc.MakingPersonNo <> G_objService.LG_GetParaStr(101) Then
                            i = i + 1
                        End If
                        rs1.MoveNext()
                    Next
                    If i = rs1.RecordCount Then
                        strErrorMsg = "请联系本部门的经理或费用制单人来进行相关的操作！"
                        Return False
                    End If
                End If
            End If
            ' Same completed-house-bill rule as ChangeConfirmFlag: a credit fee on a ZPEvent5
            ' house bill cannot be unconfirmed.
            If Not Obj_Acc.HBillID = -1 Then
                Dim objhbill As New SvcHBill
                objhbill.SetService(G_objService)
                objhbill.LoadFromDB(Obj_Acc.HBillID)
                If objhbill.StatusHBillType = TabSysSetting.EnumStatusHBill.ZPEvent5 And Obj_Acc.CreditDebitType = TabSysSetting.EnumCreditDebit.CreditDebitType_Credit Then
                    strErrorMsg = "分单已经完成，费用无法取消！"
                    Return False
                End If
            End If
            '条件：已对账且为应收
            If Obj_Acc.CheckFlag = TabSysSetting.EnumCheckFlag.CheckFlag_Yes And Obj_Acc.CreditDebitType = TabSysSetting.EnumCreditDebit.CreditDebitType_Debit Then
                strErrorMsg = "分单已对账，费用无法取消确认！"
                Return False
            End If
        End If
        If lMyConfirmFlag = TabSysSetting.EnumConfirmFlag.ConfirmFlag_Yes Then
            ' Confirming is refused only when the fee is both non-DSDF and non-credit. Example: a
            ' non-DSDF credit fee passes, and so does a DSDF debit fee.
            If Not (objAcc.AccountType = TabSysSetting.EnumAccountType.AccountType_DSDF) And objAcc.CreditDebitType <> TabSysSetting.EnumCreditDebit.CreditDebitType_Credit Then
                strErrorMsg = "不是代收代付费用应收，不允许确认！"
                Return False
            End If
        End If


        ' Both directions stamp Now and the current user value. Unlike ChangeConfirmFlag,
        ' unconfirming does not reset the date or clear the person.
        objAcc.ConfirmDate = Now
        objAcc.ConfirmFlag = lMyConfirmFlag
        objAcc.ConfirmPersonNo = G_objService.LG_GetParaStr(101)

        If Not SaveToDB() Then
            Return False
        Else
            If lMyConfirmFlag = TabSysSetting.EnumConfirmFlag.ConfirmFlag_Yes Then
                ' Only confirming a debit DSDF fee creates a check note.
                If objAcc.AccountType = TabSysSetting.EnumAccountType.AccountType_DSDF And objAcc.CreditDebitType = TabSysSetting.EnumCreditDebit.CreditDebitType_Debit Then
                    MakeChkNote(lMyOrderFeeID, objAcc.CurrencyType, objAcc.ExchangeRate, objAcc.FeeObjectNo)
                End If
            End If
            If Obj_Acc.HBillID <= 0 Then
                SysAccLog.OblAccountLog(G_objService, objAcc.AccountID, objAcc.OrderBillID, "将确认标志修改为" & IIf(objAcc.ConfirmFlag = TabSysSetting.EnumConfirmFlag.ConfirmFlag_No, "N", "Y"))
            Else
                SysAccLog.AccountLog(G_objService, objAcc.AccountID, objAcc.HBillID, "将确认标志修改为" & IIf(objAcc.ConfirmFlag = TabSysSetting.EnumConfirmFlag.ConfirmFlag_No, "N", "Y"))
            End If

        End If
        Return True
    End Function

    '生成代收代付应收
    Public Function MakeDSDFYS(ByVal lMyOrderFeeID As Integer, ByVal strFeeOBj As String, ByRef lNewOrderFeeID As Integer) As Boolean
        ' Works on a separate loaded FinFee, so this instance's pair is left untouched.
        Dim objmybill As New FinFee
        objmybill.SetService(G_objService)
        If (objmybill.LoadFromDB(lMyOrderFeeID) = False) Then
            Return False
        End If

        ' Marking the loaded copy new makes SaveToDBNew insert it as a fresh pair rather than
        ' overwrite the original.
        objmybill.ObjStatus = SysConst.SysObjStatusConstants.STATUS_NULL
        ' Both halves get CreditDebitType 1. Confirmation, invoice, reconciliation, payment,
        ' write-off and posting fields are reset so the copy starts unprocessed, and its
        ' counterparty is replaced by strFeeOBj.
        objmybill.objAcc.CreditDebitType = 1
        objmybill.objFee.CreditDebitType = 1
        objmybill.objAcc.ConfirmFlag = 0
        objmybill.objAcc.ConfirmDate = CDate("1900-01-01")
        objmybill.objAcc.ConfirmPersonNo = ""
        objmybill.objAcc.FeeObjectNo = strFeeOBj
        objmybill.objAcc.InvoID = -1
        objmybill.objAcc.CheckFlag = 0
        objmybill.objAcc.CHKNumber = 0
        objmybill.objAcc.PayFlag = 0
        objmybill.objAcc.APANumber = ""
        objmybill.objAcc.FeeAPACode = ""
        objmybill.objAcc.OverFlag = 0
        objmybill.objAcc.FinOverFlag = 0


        ' SaveToDBNew is used because the copy keeps the original's data, which SaveToDB's new-fee
        ' house-bill checks could refuse.
        If (objmybill.SaveToDBNew() = False) Then
            strErrorMsg = objmybill.ErrorMessage
            Return False
        End If
        ' Read only after a successful save. ChangeConfirmFlag passes it on to MakeChkNote.
        lNewOrderFeeID = objmybill.objFee.OrderFeeID
        Return True
    End Function

    Public Function MakeChkNote(ByVal lMyOrderFeeID As Integer, ByVal lCurrencyType As Integer, ByVal cExchRate As Decimal, ByVal strObjNo As String) As Boolean
        ' Builds a DSDF check-note header and saves it. It then adds a detail line for the fee's
        ' account, stamps the account as confirmed with the note's flow code, and recalculates the
        ' note.
        Dim objnote As New SvcCheckNote
        objnote.SetService(G_objService)
        objnote.ClearData(False)
        objnote.ObjStatus = SysConst.SysObjStatusConstants.STATUS_NULL
        ' The flow code is taken before the header is saved. It is later copied into the account's
        ' CHKNumber.
        objnote.CheckNoteFlowCode = objnote.FlowNo(0)
        objnote.MakingPersonNo = G_objService.LG_GetParaStr(101)
        objnote.MakingDate = Now
        objnote.DepartmentNo = G_objService.LG_GetParaStr(100)
        objnote.AirSeaType = 0
        objnote.ImExType = 0
        ' The header uses the lCurrencyType passed in, while the detail line below uses the
        ' account's own currency.
        objnote.ChkCurrType = lCurrencyType
        objnote.ChkCdtDbtType = TabSysSetting.EnumCreditDebit.CreditDebitType_Credit '0
        objnote.CheckNoteType = TabSysSetting.EnumCheckNoteType.CheckNoteType_DSDF
        objnote.CheckObjectNo = strObjNo

        ' Nothing is detailed if the header save fails, and the method returns False.
        If objnote.SaveToDB Then
            Dim objorderfee As New FinFee
            objorderfee.SetService(G_objService)
            ' The fee is reloaded into its own FinFee, so this instance's pair is not changed by
            ' the stamping.
            If objorderfee.LoadFromDB(lMyOrderFeeID) Then
                Dim objnoteDetail As New SvcCheckNoteDetail
                objnoteDetail.SetService(G_objService)
                objnoteDetail.ClearData(False)
                objnoteDetail.ObjStatus = SysConst.SysObjStatusConstants.STATUS_NULL
                objnoteDetail.AccountID = objorderfee.Obj_Acc.AccountID
                objnoteDetail.CheckNoteID = objnote.CheckNoteID
                objnoteDetail.CurrencyType = objorderfee.Obj_Acc.CurrencyType
                objnoteDetail.ExchRate = cExchRate
                objnoteDetail.MakingDate = Now
                objnoteDetail.MakingPersonNo = G_objService.LG_GetParaStr(101)
                objnoteDetail.FeeAmount = objorderfee.Obj_Acc.TotalFeeAmount
                ' An account that is already reconciled gets no detail line. The note is still
                ' recalculated below, unless the account refuses its stamp.
                If objorderfee.Obj_Acc.CheckFlag <> TabSysSetting.EnumCheckFlag.CheckFlag_Yes Then
                    If objnoteDetail.SaveToDB() Then
                        ' The stamp is saved through SaveToDB, so its edit guards can refuse it.
                        ' The method then returns False, with the header and detail line already
                        ' saved.
                        objorderfee.Obj_Acc.CHKNumber = objnote.CheckNoteFlowCode
                        objorderfee.Obj_Acc.ConfirmFlag = 1
                        objorderfee.Obj_Acc.ConfirmPersonNo = G_objService.LG_GetParaStr(101)
                        objorderfee.Obj_Acc.ConfirmDate = Now
                        If Not objorderfee.SaveToDB() Then
                            strErrorMsg = objorderfee.ErrorMessage
                            Return False
                        End If
                        ' The account's total on the note is recalculated only after the stamped
                        ' account has been saved.
                        objnote.RecalculateAccount(objnote.CheckNoteID, objorderfee.Obj_Acc.AccountID, 0)
                    End If
                End If
            End If
            ' This runs whenever the header was saved and no account refused its stamp, even if
            ' no detail line was added.
            If objnote.RecalculateCheckNote(objnote.CheckNoteID, 0) = False Then
                ' A failed note recalculation is written to the debug log with the note ID, and
                ' False is returned.
                G_objService.Sys_WriteDebug("收付标志修改错误！", objnote.CheckNoteID)
                Return False
            End If
        Else
            strErrorMsg = objnote.ErrorMessage
            Return False
        End If
        Return True
    End Function

    Public Shared Function GetExchRate(ByVal G_objService As SysServer, ByVal lMyCurrFrom As Integer, ByVal lMyCurrTo As Integer,
                                ByVal dtMyDate As Date, Optional ByVal strMyDepartmentNo As String = "") As Decimal
        Dim sSQL As String
        ' Defaults to 1 when no rate row is found, and a zero result is also turned into 1. A
        ' stored NULL rate comes back as 1 through isnull.
        GetExchRate = 1
        sSQL = ""
        ' A blank or whitespace-only department means no department filter. The query takes the
        ' newest rate dated up to the end of dtMyDate's day. Example: with rates 7.1 dated three
        ' days earlier and 7.2 dated two days later, it returns 7.1.
        If strMyDepartmentNo.Trim.Length = 0 Then
            sSQL = "select top 1 isnull(ExchRate,1) as Rate from TsExchRate where CurrInit =" & lMyCurrFrom &
                   " and CurrTo =" & lMyCurrTo &
                   " and ExchDate<='" & Format(dtMyDate, "yyyy-MM-dd 23:59:59") & "' order by ExchDate desc"
        Else
            sSQL = "select top 1 isnull(ExchRate,1) as Rate from TsExchRate where CurrInit =" & lMyCurrFrom &
                   " and CurrTo =" & lMyCurrTo &
                   " and ExchDate<='" & Format(dtMyDate, "yyyy-MM-dd 23:59:59") & "'  and DepartmentNo='" & Replace(strMyDepartmentNo, "'", "''") & "' order by ExchDate desc"
        End If
        Dim rsTemp As DataTable = G_objService.DB_ExecSelectSQLTable(sSQL, False)
        If rsTemp IsNot Nothing Then
            If rsTemp.Rows.Count > 0 Then
                ' SB_MyVal converts the stored value before the zero check below.
                GetExchRate = G_objService.SB_MyVal(rsTemp.Rows(0)("Rate"))
            End If
        End If
        GetExchRate = IIf(GetExchRate = 0, 1, GetExchRate)
    End Function

    Public Function ChangFinancial(ByVal lHBillID As Integer, ByVal ltype As Integer) As Boolean
        ' Sets the house bill's financial-OK flag to ltype and stamps Now and the
        ' LG_GetParaStr(101) value. The result is only whether DB_ExecUpdateSQL reports success.
        Dim sSQL As String = "Update SvcHBill set FinancialOKflag=" & ltype & " ,FinancialOKDate='" & Now & "',FinancialOKPerSonNo='" & Replace(G_objService.LG_GetParaStr(101), "'", "''") & "'" &
             " where HBillID=" & lHBillID

        If G_objService.DB_ExecUpdateSQL(sSQL, False) = False Then
            strErrorMsg = "税金确认失败！"
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' 生成账单流水号
    ''' </summary>
    ''' <returns></returns>
    Public Function ACCNo() As String
        ' The code is the LG_GetParaStr(100) prefix followed by yyMM. The filter matches the first
        ' seven characters of 11-character codes, so codes line up only when prefix plus yyMM is
        ' seven characters long. Example: a three-character prefix, four yyMM digits and the
        ' suffix 0001 make 11 characters.
        Dim sNo = G_objService.LG_GetParaStr(100)
        Try
            sNo = sNo & Format(Now, "yyMM")
            Dim strGenNo As String = G_objService.SB_GetNextIndex("Svcaccount", "AccountCode", "substring(AccountCode,1,7)='" & Replace(sNo, "'", "''") & "'and len(AccountCode)=11", "0001")

            ' A result longer than five characters is taken as a complete code. A shorter one is a
            ' suffix appended to the prefix.
            If strGenNo.Length > 5 Then
                sNo = strGenNo
            Else
                sNo = sNo & strGenNo
            End If
        Catch ex As Exception
            ' Failures are written to the debug log and rethrown, so the caller still sees the
            ' exception.
            G_objService.Sys_WriteDebug("ACCNo", ex.Message)
            Throw ex
        End Try
        Return sNo
    End Function
#End Region

    '生成凭证

#Region "生成凭证"
    '制作凭证公用保存时需要调用生成凭证函数供生成凭证调用
    Public Function CopyFee(ByVal lMyOrderFeeID As Integer, ByVal strFeeObjNo As String, ByVal nmAddFee As Decimal) As Boolean
        ' This objFee is a local FinFee and hides the field of the same name. It is the source
        ' fee, and two more fees are created from it on the same house bill.
        Dim objFee As New FinFee, objNewFee As New FinFee, objNewFee2 As New FinFee

        objFee.SetService(G_objService)
        objNewFee.SetService(G_objService)
        objNewFee2.SetService(G_objService)

        If objFee.LoadFromDB(lMyOrderFeeID) = False Then
            Return False
        End If
        objNewFee.ClearData()
        objNewFee.ObjStatus = SysConst.SysObjStatusConstants.STATUS_NULL
        ' The first copy gets unit 1 and a unit price equal to the source total, plus nmAddFee for
        ' fee type "002". Example: total 100 and nmAddFee 20 give 120 for type "002" and 100 for
        ' any other type.
        If objFee.objAcc.FeeTypeNo = "002" Then
            objNewFee.objAcc.UnitPrice = objFee.objAcc.TotalFeeAmount + nmAddFee
        Else
            objNewFee.objAcc.UnitPrice = objFee.objAcc.TotalFeeAmount
        End If
        objNewFee.objAcc.Unit = 1
        objNewFee.objAcc.FeeObjectNo = strFeeObjNo
        objNewFee.objAcc.FeeTypeNo = objFee.objAcc.FeeTypeNo
        objNewFee.objAcc.HBillID = objFee.objAcc.HBillID
        objNewFee.objFee.HBillID = objFee.objAcc.HBillID
        ' The total is recomputed from Unit times UnitPrice, so with Unit 1 it equals the price
        ' chosen above.
        objNewFee.objAcc.TotalFeeAmount = objNewFee.objAcc.Unit * objNewFee.objAcc.UnitPrice
        objNewFee.objAcc.CreditDebitType = objFee.objAcc.CreditDebitType
        objNewFee.objFee.CreditDebitType = objFee.objAcc.CreditDebitType
        objNewFee.objAcc.DepartmentNo = "UXA"
        objNewFee.objAcc.CurrencyType = objFee.objAcc.CurrencyType
        objNewFee.objFee.CurrencyType = objFee.objAcc.CurrencyType
        objNewFee.objAcc.TaxRateType = objFee.objAcc.TaxRateType
        objNewFee.objAcc.ExchangeRate = objFee.objAcc.ExchangeRate
        objNewFee.objAcc.AccountType = objFee.objAcc.AccountType
        objNewFee.objAcc.TranseferType = objFee.objAcc.TranseferType
        objNewFee.objAcc.AccountPayType = objFee.objAcc.AccountPayType
        objNewFee.objAcc.AccountNote = objFee.objAcc.AccountNote

        objNewFee.objAcc.MakingDate = Now
        objNewFee.objAcc.MakingPersonNo = G_objService.LG_GetParaStr(101)


        ' If the first copy saves but the second fails, the first stays stored and the method
        ' returns False.
        If objNewFee.SaveToDB() = False Then
            strErrorMsg = objNewFee.ErrorMessage
            Return False
        End If
        objNewFee2.ClearData()
        objNewFee2.ObjStatus = SysConst.SysObjStatusConstants.STATUS_NULL
        ' The second copy goes to the fixed counterparty "0388" with CreditDebitType 0. It keeps
        ' the source's unit, unit price and total unchanged.
        objNewFee2.objAcc.FeeObjectNo = "0388"
        objNewFee2.objAcc.CreditDebitType = 0
        objNewFee2.objFee.CreditDebitType = 0
        objNewFee2.objAcc.FeeTypeNo = objFee.objAcc.FeeTypeNo
        objNewFee2.objAcc.HBillID = objFee.objAcc.HBillID
        objNewFee2.objFee.HBillID = objFee.objAcc.HBillID
        objNewFee2.objAcc.CurrencyType = objFee.objAcc.CurrencyType
        objNewFee2.objFee.CurrencyType = objFee.objAcc.CurrencyType
        objNewFee2.objAcc.TaxRateType = objFee.objAcc.TaxRateType
        objNewFee2.objAcc.ExchangeRate = objFee.objAcc.ExchangeRate
        objNewFee2.objAcc.AccountType = objFee.objAcc.AccountType
        objNewFee2.objAcc.TranseferType = objFee.objAcc.TranseferType
        objNewFee2.objAcc.AccountPayType = objFee.objAcc.AccountPayType
        objNewFee2.objAcc.UnitPrice = objFee.objAcc.UnitPrice
        objNewFee2.objAcc.Unit = objFee.objAcc.Unit
        objNewFee2.objAcc.TotalFeeAmount = objFee.objAcc.TotalFeeAmount

        objNewFee2.objAcc.DepartmentNo = "UXA"
        objNewFee2.objAcc.MakingDate = Now
        objNewFee2.objAcc.MakingPersonNo = G_objService.LG_GetParaStr(101)

        If objNewFee2.SaveToDB() = False Then
            strErrorMsg = objNewFee2.ErrorMessage
            Return False
        End If
        Return True
    End Function
    '-------修改价格时客商信誉额度和值判断，小于的话可以修改
    Private Function ChangeFeeMoney(ByVal lObjNo As String, ByVal nmtotalmoney As Decimal) As Boolean
        ' Credit-limit check for a counterparty. A counterparty that cannot be loaded, or has
        ' DebitCount of zero or less, is always allowed.
        Dim objmd As New AWSvcMain.MTObject()
        objmd.SetService(G_objService)
        If objmd.LoadFromDB(lObjNo) Then
            If Val(objmd.DebitCount) <= 0 Then
                Return True
            End If
            Dim debitmoney As Decimal = objmd.DebitCount '信誉额度
            Dim totalmoney As Decimal '当前值
            ' Adds up TotalFeeAmount of this counterparty's CreditDebitType 0 accounts that have
            ' no invoice (InvoID <= 0) and InnerType 0, 100 or 200.
            Dim sSQL As String = "select isnull(sum(TotalFeeAmount),0) money  from SvcAccount where FeeObjectNo='" & Replace(lObjNo, "'", "''") & "' and CreditDebitType=0 and InvoID<=0 and (InnerType=0 or InnerType=100 or InnerType=200) "
            Dim rstm As DataTable = G_objService.DB_ExecSelectSQLTable(sSQL, False)
            If rstm.Rows.Count > 0 Then
                totalmoney = Val(rstm.Rows(0)("money").ToString())
                ' The new amount is added before comparing, and a total equal to the limit still
                ' passes. Example: limit 1000 with 900 existing allows 100 (total 1000) and
                ' refuses 150 (total 1050).
                totalmoney = totalmoney + nmtotalmoney
                If totalmoney > debitmoney Then
                    strErrorMsg = "警告：该供应商信誉额度超出，不可添加费用，请联系管理员调整信用额度！"
                    Return False
                Else
                    Return True
                End If
            End If
        End If
        Return True
    End Function
#End Region

End Class
