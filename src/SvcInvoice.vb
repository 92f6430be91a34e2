' Extends the base invoice record with the operations that attach fee accounts (SvcAccount rows)
' to an invoice, recompute its totals, rebuild its printable lines in SvcInvoiceFee and move it
' through submit, print, void, receive, transmit, review and reversal states. The instance is both
' the service and the current invoice: most methods start with LoadFromDB, so Me's fields hold
' whichever invoice the last call loaded, and RecalculateInvoice reloads Me again before saving.
' The usual order is to link accounts, then run RecalculateInvoice, then InvoiceAccToInvoiceFeeNew
' to regenerate print lines; the void and reversal paths undo or mirror those links. Failures
' return False (or 0/-1 for ID-returning methods) and leave their text in yk, read through
' ErrorMessage. Caller-supplied ID lists mostly pass through ToIDList before being spliced into
' SQL.
Imports ADODB
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json.Schema
Imports Newtonsoft.Json
Public Class SvcInvoice
    Inherits AWFMSMainBase.SvcInvoice
    ''' <summary>
    ''' Holds the text of the last failure. ChkFeeToInvo clears it and then appends, MakeAddFee
    ''' appends without clearing, and ChkSend reports through its ByRef argument instead, so yk is
    ''' left as it was there.
    ''' </summary>
    Protected yk As String

    ''' <summary>
    ''' Returns yk, the last message set by a failing call, else the base's. Most methods do not clear it on
    ''' success, so it may still hold an older message.
    ''' </summary>
    Public Property ErrorMessage() As String
        Get
            ' A failure that the base class reports is in MyBase.ErrorMessage.
            Return If(String.IsNullOrEmpty(yk), MyBase.ErrorMessage, yk)
        End Get
        Set(value As String)
            yk = value
        End Set
    End Property


    <Obsolete("use AddAccItemToInvoice", False)>
    Function MakeAddAcc(lMyInoviceID As Integer, strAccIDs As String) As Boolean
        Dim oInvoice As New SvcInvoice
        ' Both helper objects receive this instance's G_objService, so their loads and saves go
        ' through the same service as Me.
        Call oInvoice.SetService(Me.G_objService)
        Dim oInvAcc As New AWFMSMainBase.SvcInvoAcc
        Call oInvAcc.SetService(Me.G_objService)

        If oInvoice.LoadFromDB(lMyInoviceID) = True Then
        Else
            yk = "未找到符合条件的账单!"
            Return False
        End If


        Dim lIdx As Integer

        Dim strSQL As String = ""
        Dim strTmpID As String = ""
        ' Each comma item goes through SB_MyVal and only positive results join the OR chain; with
        ' "5,7" the chain is " Or SvcAccount.AccountID=5 Or SvcAccount.AccountID=7".
        For lIdx = 1 To Me.G_objService.SB_SeperateGetCount(strAccIDs, ",")
            Dim lMyID As Integer = Me.G_objService.SB_MyVal(Me.G_objService.SB_SeperateGetItem(strAccIDs, lIdx, ","))
            If lMyID > 0 Then
                strTmpID += " Or SvcAccount.AccountID=" & lMyID
            End If
        Next lIdx

        If strTmpID.Length > 0 Then
            ' Right(length - 3) drops the leading " Or" (three characters), so the example becomes
            ' " And ( SvcAccount.AccountID=5 Or SvcAccount.AccountID=7)", ready to follow the base
            ' WHERE condition.
            strTmpID = " And (" & Right(strTmpID, strTmpID.Length - 3) & ")"
        End If

        ' An empty chain means no usable ID. Returning here keeps the SELECT and UPDATE below from
        ' running with only the uninvoiced filter, which would match every uninvoiced account.
        If strTmpID.Length = 0 Then
            yk = "不可没有AccountID值!"
            Return False
        End If


        strSQL = ""
        Dim rs As AdoDB.Recordset

        ' Uses the same uninvoiced filter as the UPDATE below, so the SvcInvoAcc rows written in
        ' the loop correspond to the accounts whose InvoID the UPDATE sets; accounts already on an
        ' invoice are skipped by both.
        Dim strSQLMain = "Select AccountID,AccountObjectNo,CreditDebitType,AccountType,CurrencyType,TotalFeeAmount,InvoID,AccExchRate,TotalFeeAmount,CheckAmount From SvcAccount Where isnull(InvoID,-1)<1 " & strTmpID
        rs = New AdoDB.Recordset
        Call Me.G_objService.DB_GetRecordSet(rs, strSQLMain, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockReadOnly, -1)
        If Not rs.EOF Then rs.MoveFirst()

        Do Until rs.EOF
            ' oInvAcc is reused for every row: ClearData wipes the previous account's values and
            ' New1 marks it as a fresh record, the same preparation this class uses for every
            ' object it creates.
            Call oInvAcc.ClearData(False)

            oInvAcc.ObjStatus = AWSysBase.SysConst.SysObjStatusConstants.New1
            oInvAcc.AccountID = Me.G_objService.SB_MyVal(rs.Fields("AccountID").Value)
            oInvAcc.InvoiceID = lMyInoviceID
            Call oInvAcc.SaveToDB()

            rs.MoveNext()
        Loop


        ' Kept after the SELECT: running it first would make the isnull(InvoID,-1)<1 filter
        ' exclude these very accounts and the loop would write no SvcInvoAcc rows.
        strSQL = "Update SvcAccount Set InvoID=" & lMyInoviceID & " Where isnull(InvoID,-1)<1 " & strTmpID
        Call Me.G_objService.DB_ExecUpdateSQL(strSQL, False)
        Return True
    End Function

    <Obsolete("use AddAccItemToInvoice", False)>
    Function MakeAddFee(lMyInoviceID As Integer, strFeeIDs As String) As Boolean

        Dim oFinFee As New SvcOrderFee
        Call oFinFee.SetService(Me.G_objService)

        Dim oInvoice As New SvcInvoice
        Call oInvoice.SetService(Me.G_objService)

        ' In-memory staging table with one row per requested fee, holding its account, order bill
        ' and the invoice its account already sits on, so the selection loop below needs no
        ' further queries.
        Dim objTableFee As New DataTable
        objTableFee.Columns.Add("OrderFeeID", Type.GetType("System.Int32"))
        objTableFee.Columns.Add("AccountID", Type.GetType("System.Int32"))
        objTableFee.Columns.Add("OrderBillID", Type.GetType("System.Int32"))
        objTableFee.Columns.Add("InvoiceID", Type.GetType("System.Int32"))

        If oInvoice.LoadFromDB(lMyInoviceID) = True Then
        Else
            Return False
        End If

        Dim lIdx As Integer

        Dim strSQL As String = ""
        Dim strTmpID As String = ""
        For lIdx = 1 To Me.G_objService.SB_SeperateGetCount(strFeeIDs, ",")
            Dim lMyID As Integer = Me.G_objService.SB_MyVal(Me.G_objService.SB_SeperateGetItem(strFeeIDs, lIdx, ","))
            If lMyID > 0 Then
                strTmpID += " Or SvcOrderFee.OrderFeeID=" & lMyID
            End If
        Next lIdx

        If strTmpID.Length > 0 Then
            strTmpID = " And (" & Right(strTmpID, strTmpID.Length - 3) & ")"
        End If

        If strTmpID.Length = 0 Then
            yk = "不可没有FeeID值!"
            Return False
        End If



        strSQL = ""
        Dim rs As AdoDB.Recordset

        ' The left join keeps fees whose AccountID matches no SvcAccount row; their InvoID comes
        ' back null and goes through SB_MyVal like the other columns.
        strSQL = "Select SvcOrderFee.OrderFeeID,SvcOrderFee.AccountID,SvcAccount.InvoID,SvcOrderFee.OrderBillID From SvcOrderFee Left Join SvcAccount On SvcOrderFee.AccountID=SvcAccount.AccountID Where 1=1 " & strTmpID
        rs = Me.G_objService.DB_ExecSelectSQL(strSQL, False)

        Do Until rs.EOF

            Dim oAcc As DataRow = objTableFee.NewRow
            oAcc("OrderFeeID") = Me.G_objService.SB_MyVal(rs.Fields("OrderFeeID").Value)
            oAcc("AccountID") = Me.G_objService.SB_MyVal(rs.Fields("AccountID").Value)
            oAcc("OrderBillID") = Me.G_objService.SB_MyVal(rs.Fields("OrderBillID").Value)
            oAcc("InvoiceID") = Me.G_objService.SB_MyVal(rs.Fields("InvoID").Value)

            ' A fee with a negative AccountID and a positive OrderBillID gets an account from
            ' MakeFeeToAcc; if that returns 0 or less the row keeps its negative AccountID and is
            ' later reported instead of merged.
            If oAcc("AccountID") < 0 Then
                If oAcc("OrderBillID") > 0 Then
                    Dim lAccountID As Integer = oFinFee.MakeFeeToAcc(rs.Fields("OrderFeeID").Value)
                    If lAccountID > 0 Then
                        oAcc("AccountID") = lAccountID
                    End If
                End If
            End If
            objTableFee.Rows.Add(oAcc)

            rs.MoveNext()
        Loop

        Dim lAcc As Integer = 0
        Dim strMergeID As String = ""
        For lIdx = 0 To objTableFee.Rows.Count() - 1
            ' Mergeable means a positive account not yet on an invoice (InvoiceID below 1).
            ' Example: fees 11 and 12 with accounts 5 and 9 and no invoice build strMergeID
            ' "5,9,", trimmed below to "5,9". The messages quote the zero-based table index lIdx.
            If objTableFee.Rows(lIdx)("AccountID") > 0 And objTableFee.Rows(lIdx)("InvoiceID") < 1 Then
                strMergeID += objTableFee.Rows(lIdx)("AccountID") & ","
                lAcc += 1
            Else
                If objTableFee.Rows(lIdx)("InvoiceID") > 0 Then
                    yk = yk & "第" & lIdx & "行已生成过发票!<BR>"
                End If
                If objTableFee.Rows(lIdx)("OrderBillID") > 0 Then
                    yk = yk & "第" & lIdx & "没有对应托单!<BR>"
                End If
            End If
        Next lIdx

        ' Nothing qualified returns False without calling MakeAddAcc; otherwise MakeAddAcc's own
        ' checks and result decide the outcome.
        If strMergeID.Length > 0 Then
            strMergeID = Left(strMergeID, strMergeID.Length - 1)
            Return Me.MakeAddAcc(lMyInoviceID, strMergeID)
        Else
            Return False
        End If

    End Function
    ''' <summary>
    ''' Entry point for existing callers; forwards unchanged to AddAccItemToInvoiceNew.
    ''' </summary>
    Function AddAccItemToInvoice(lMyInvoiceID As Integer, lMyAccountID As Integer) As Boolean
        Return AddAccItemToInvoiceNew(lMyInvoiceID, lMyAccountID)
    End Function

    ''' <summary>
    ''' Attaches one account to one invoice after a chain of guards. Every guard runs before any
    ''' write, so a refusal leaves the database unchanged. Me is loaded as the invoice and later
    ''' reloaded by RecalculateInvoice, so the lines after that call read the freshly saved record.
    ''' Returns False with yk set at the first failed guard or save.
    ''' </summary>
    Function AddAccItemToInvoiceNew(lMyInvoiceID As Integer, lMyAccountID As Integer) As Boolean

        Dim oInvoice As New AWFMSMain.SvcCBPartBill
        Dim oInvAcc As New AWFMSMainBase.SvcAccount
        Call oInvoice.SetService(Me.G_objService)
        Call oInvAcc.SetService(Me.G_objService)

        If Me.LoadFromDB(lMyInvoiceID) = True Then
        Else
            yk = "发票数据加载失败！"
            Return False
        End If

        ' Any of these six flags equal to 1 blocks editing: submitted, printed, voided, received,
        ' transmitted or first-level reviewed. Only the value 1 blocks; 0 and any other value let
        ' the call through.
        If Me.ApplyFlag = 1 Then
            yk = "发票已提交申请,当前阶段不能添加明细！"
            Return False
        End If

        If Me.PrintFlag = 1 Then
            yk = "发票已打印,当前阶段不能添加明细！"
            Return False
        End If

        If Me.DeleteFlag = 1 Then
            yk = "发票已作废,当前阶段不能添加明细！"
            Return False
        End If

        If Me.ReceiveFlag = 1 Then
            yk = "发票已签收,当前阶段不能添加明细！"
            Return False
        End If

        If Me.TransFlag = 1 Then
            yk = "发票已传输,当前阶段不能添加明细！"
            Return False
        End If

        If Me.FirstSHFlag = 1 Then
            yk = "发票已审核,当前阶段不能添加明细！"
            Return False
        End If

        ' The account is loaded as its own SvcAccount object and must be confirmed (ConfirmFlag
        ' not 0) before it may join an invoice.
        Dim oMyAcc As New SvcAccount
        Call oMyAcc.SetService(Me.G_objService)
        If oMyAcc.LoadFromDB(lMyAccountID) = True Then
        Else
            yk = "费用数据加载失败！"
            Return False
        End If
        '加入判断 费用是否已经被确认
        If oMyAcc.ConfirmFlag = 0 Then
            yk = "未确认费用，不能新增费用明细"
            Return False
        End If

        ' Direction must match only for InvoiceType 0 or 1; for other types, such as 2, an account
        ' of the opposite direction may be added and RecalculateInvoice then subtracts it.
        If Me.InvoiceType = 0 Or Me.InvoiceType = 1 Then
            If Me.CreditDebitType <> oMyAcc.CreditDebitType Then
                yk = "国内发票收付方向需和发票收付方向一致！"
                Return False
            End If
        End If

        ' Currency, tax rate (invoice TaxRate against the account's TaxRateType) and accounting
        ' object must all equal the invoice's, so every account on one invoice shares one
        ' currency, one rate and one counterparty.
        If Me.CurrencyType <> oMyAcc.CurrencyType Then
            yk = "同一张发票只能添加相同的币种的费用！"
            Return False
        End If

        If Me.TaxRate <> oMyAcc.TaxRateType Then
            yk = "同一张发票只能添加相同的税率的费用！"
            Return False
        End If

        If Me.AccountObjectNo <> oMyAcc.AccountObjectNo Then
            yk = "同一张发票只能添加相同客户的费用！"
            Return False
        End If
        ' An account with a positive InvoID is refused, so one account cannot be placed on two
        ' invoices through this path.
        If oMyAcc.InvoID > 0 Then
            yk = "当前费用已经添加到发票中,不能够重复添加！"
            Return False
        End If

        ' For InnerType 170 the account's InvoID is left alone; that type's link lives in
        ' SvcOrderFee.InvoiceID, which RecalculateInvoice reads for 170 and which this method does
        ' not write.
        If Me.InnerType <> 170 Then
            oMyAcc.InvoID = lMyInvoiceID

            If oMyAcc.SaveToDB() = True Then
            Else
                yk = "费用数据保存失败！"
                Return False
            End If

        End If

        If oInvAcc.LoadFromDB(lMyAccountID) = True Then

        End If
        ' Reloads Me, re-sums the linked accounts and saves; it has to follow the InvoID save
        ' above so the new account is counted.
        If Me.RecalculateInvoice(lMyInvoiceID, 0) = False Then
            Return False
        End If
        ' Set after the recalculation, which reloads Me.
        If Me.HBillID <= 0 Then
            ' An invoice with no HBillID takes the account's, so the first account added decides
            ' it; later accounts never replace a positive value.
            Me.HBillID = oMyAcc.HBillID
            Me.SaveToDB()
        End If

        ' InvoiceType 2 keeps its existing print lines; other types have all SvcInvoiceFee rows
        ' deleted and regenerated from the linked accounts.
        If Me.InvoiceType <> 2 Then
            If InvoiceAccToInvoiceFeeNew(lMyInvoiceID) = False Then
                Return False
            End If
        End If
        Return True
    End Function

    '合票打印
    Function ManyAccountInInvoice(strKeyIDs As String, straccountobj As String, strinvobj As String, lInvoModeFlag As Integer, cTax As Decimal) As Integer
        Dim strsqll As String = ""

        Dim lCreditDebitType = 1

        If Me.ChkFeeToInvo(strKeyIDs, 0, 0, 1) = False Then
            Return 0
        End If

        ' Me is reused as the new record: ClearData drops the previously loaded invoice and New1
        ' marks it for creation. TaxRate is set here and overwritten with cTax further down, so
        ' cTax is what gets saved.
        Call Me.ClearData(False)
        Me.ObjStatus = AWSysBase.SysConst.SysObjStatusConstants.New1
        Me.TaxRate = 1000
        Me.InvoiceCode = Me.FlowNo
        Me.CreditDebitType = lCreditDebitType
        Me.InvoiceType = 0                                     '实收
        Me.AccountObjectNo = straccountobj                '往来单位
        Me.OverObject = strinvobj             '开票单位

        ' The printed name comes from the billing unit strinvobj while AccountObjectNo holds the
        ' counterparty straccountobj; AddAccItemToInvoiceNew later compares accounts against
        ' AccountObjectNo, not OverObject.
        Me.ObjectName = Me.GetMTObjectName(strinvobj)
        Me.DepartmentNo = Me.G_objService.LG_GetParaStr(100)
        Me.MakingPersonNo = Me.G_objService.LG_GetParaStr(101)
        Me.MakingDate = Now()
        Me.LatestDate = Now()
        Me.LatestPersonNo = Me.G_objService.LG_GetParaStr(101)
        ' Created with ApplyFlag 1, so AddAccItemToInvoiceNew and DeleteAccItemFromInvoice will
        ' refuse to change its lines afterwards; MakInvoice below is what links the fees.
        Me.ApplyFlag = 1
        Me.ApplyDate = Now()
        Me.ApplyPersonNo = Me.G_objService.LG_GetParaStr(101)
        Me.TaxRate = cTax
        Me.InvoModeFlag = lInvoModeFlag
        ' Linking happens only after a successful save, because MakInvoice needs the saved
        ' InvoiceID to stamp SvcAccount.InvoID.
        If Me.SaveToDB() = True Then
            If Me.MakInvoice(strKeyIDs, Me.InvoiceID, lCreditDebitType) Then
            End If
        End If


        Return Me.InvoiceID
    End Function

    ''' <summary>
    ''' Creates one invoice header per house bill in strHBLIDs that has at least one qualifying
    ''' receivable: not invoiced (InvoID below 0), direction 1, currency 0, confirmed, AccountType 0
    ''' and InnerFeeType 0. Header fields are copied from the bill, order and port rows; no
    ''' account's InvoID is set here. Each saved invoice's code is appended to strOKMsg followed by
    ''' ";", and rows whose save fails add nothing.
    ''' </summary>
    Public Sub KPByJob(strHBLIDs As String, OverObjNo As String, lCurrencyType As Integer, cExchRate As Decimal, lFeeNameType As Integer, InvoModeFlag As Integer, cTax As Decimal, ByRef strOKMsg As String)
        strHBLIDs = ToIDList(strHBLIDs)
        Dim sSQL = ""
        sSQL = "select SvcHBill.HBillID,SvcHBill.MasterCode,SvcAccount.CreditDebitType"
        sSQL = sSQL & " ,isnull(sum(TotalFeeAmount),0) as SumTotalFe "
        sSQL = sSQL & " ,SvcOrderBill.VessleName,SvcOrderBill.Voyage,SvcOrderBill.ShippingDate"
        sSQL = sSQL & " ,SvcOrderBill.DRCode,SvcHBill.HBLSalesNo,SvcHBill.BLCode"
        sSQL = sSQL & " ,SvcOrderPort.LoadingPortName,SvcOrderPort.DeliveryPortName"
        sSQL = sSQL & " from SvcAccount "
        sSQL = sSQL & " inner join SvcHBill on  SvcAccount.HBillID =SvcHBill.HBillID "
        sSQL = sSQL & " inner join SvcOrderBill on SvcOrderBill.OrderBillID =SvcHBill.OrderBillID"
        sSQL = sSQL & " inner join SvcOrderPort on SvcHBill.OrderPortID=SvcOrderPort.OrderPortID "
        ' These conditions sit in the last inner join's ON clause; for an inner join that filters
        ' rows exactly as a WHERE would.
        sSQL = sSQL & " And  InvoID<0 and CreditDebitType=1 and CurrencyType =0 and ConfirmFlag=1 and AccountType=0 and InnerFeeType=0 "

        sSQL = sSQL & " And SvcHBill.HBillID in(" & strHBLIDs & ")"
        ' Grouping by the bill, direction and shipping columns yields one row per house bill when
        ' its order and port data are single-valued, and each row becomes one invoice.
        sSQL = sSQL & " group by SvcHBill.HBillID,SvcHBill.MasterCode,SvcAccount.CreditDebitType,SvcOrderBill.VessleName,SvcOrderBill.Voyage,SvcOrderBill.ShippingDate,SvcOrderBill.DRCode,SvcHBill.HBLSalesNo,SvcHBill.BLCode,SvcOrderPort.LoadingPortName,SvcOrderPort.DeliveryPortName"

        Dim datatemp As DataTable = Me.G_objService.DB_ExecSelectSQLTable(sSQL, False)
        For rowindex = 0 To datatemp.Rows.Count - 1 Step 1

            ' Me is cleared and re-marked New1 on every row, so values from the previous row's
            ' invoice do not carry into the next one.
            Call Me.ClearData(False)
            Me.ObjStatus = AWSysBase.SysConst.SysObjStatusConstants.New1
            Me.HBillID = Me.G_objService.SB_MyVal(datatemp.Rows(rowindex)("HBillID"))
            ' A new FlowNo per row. The query fixes the accounts' currency at 0, while the
            ' header's CurrencyType comes from lCurrencyType.
            Me.InvoiceCode = Me.FlowNo
            Me.CreditDebitType = 1
            Me.InvoiceType = 0                                     '实收
            Me.CurrencyType = lCurrencyType
            Me.TaxRate = cTax
            Me.InvoModeFlag = InvoModeFlag    '离线开票
            Me.AccountObjectNo = OverObjNo                '往来单位
            Me.OverObject = OverObjNo             '开票单位
            Me.ObjectName = Me.GetMTObjectName(OverObjNo)
            Me.InvoiceNote = Me.G_objService.SB_MyTrim(datatemp.Rows(rowindex)("MasterCode"))
            Me.USDExchangeRate = cExchRate
            Me.DepartmentNo = Me.G_objService.LG_GetParaStr(100)
            Me.MakingPersonNo = Me.G_objService.LG_GetParaStr(101)
            Me.MakingDate = Now()
            Me.LatestDate = Now()
            Me.LatestPersonNo = Me.G_objService.LG_GetParaStr(101)
            Me.VessleName = Me.G_objService.SB_MyTrim(datatemp.Rows(rowindex)("VessleName"))
            Me.Voyage = Me.G_objService.SB_MyTrim(datatemp.Rows(rowindex)("Voyage"))
            Me.VoyageDate = Me.G_objService.DB_MyDate(datatemp.Rows(rowindex)("ShippingDate"))
            Me.DRCode = Me.G_objService.SB_MyTrim(datatemp.Rows(rowindex)("DRCode"))
            Me.LoadingPortName = Me.G_objService.SB_MyTrim(datatemp.Rows(rowindex)("LoadingPortName"))
            Me.DeliveryPortName = Me.G_objService.SB_MyTrim(datatemp.Rows(rowindex)("DeliveryPortName"))
            Me.InvoSales = Me.G_objService.SB_MyTrim(datatemp.Rows(rowindex)("HBLSalesNo"))
            Me.InvoHBLCode = Me.G_objService.SB_MyTrim(datatemp.Rows(rowindex)("BLCode"))

            If Me.SaveToDB Then
                strOKMsg = strOKMsg & Me.InvoiceCode & ";"
            End If
        Next
    End Sub
    ''' <summary>
    ''' Returns MTObject's customcode when it is non-empty, else ObjectNameC, trimmed; an unknown
    ''' strNo or a Nothing table gives an empty string. Single quotes in strNo are doubled before it
    ''' goes into the literal.
    ''' </summary>
    Function GetMTObjectName(strNo As String) As String
        Dim strRev = ""
        Dim sSQL As String = "select (case when customcode <>'' then customcode else ObjectNameC end ) as ObjectNameC from MTObject where ObjectNo='" & Replace(strNo, "'", "''") & "'"
        Dim datatemp As DataTable = Me.G_objService.DB_ExecSelectSQLTable(sSQL, False)
        If Not datatemp Is Nothing Then
            If datatemp.Rows.Count > 0 Then
                Dim oRow As DataRow = datatemp.Rows(0)
                strRev = Me.G_objService.SB_MyTrim(oRow("ObjectNameC"))
            End If
        End If
        Return strRev
    End Function

    ''' <summary>
    ''' Detaches one account and refreshes the invoice. For InnerType 170 it clears
    ''' SvcOrderFee.InvoiceID for that account and applies no status guard; otherwise it applies
    ''' five of the guards used when adding (FirstSHFlag is not among them) and sets the account's
    ''' InvoID to -1. It then recalculates, rebuilds print lines for types other than 2, and blanks
    ''' the shipping fields once no account remains linked.
    ''' </summary>
    Function DeleteAccItemFromInvoice(lMyInvoiceID As Integer, lMyAccountID As Integer) As Boolean

        If Me.LoadFromDB(lMyInvoiceID) = True Then
        Else
            yk = "发票数据加载失败！"
            Return False
        End If

        If (Me.InnerType = 170) Then
            ' The failure message carries the SQL text, so the user can hand it on together with
            ' the invoice code.
            Dim strUpdate = "Update svcOrderfee set InvoiceID=-1 where accountID=" & lMyAccountID
            If Me.G_objService.DB_ExecUpdateSQL(strUpdate, False) = True Then

            Else
                yk = "费用明细脱离失败,请记住当前发票流水,联系系统管理员！" & strUpdate
                Return False
            End If
        Else

            If Me.ApplyFlag = 1 Then
                yk = "发票已提交申请,当前阶段不能添加明细！"
                Return False
            End If

            If Me.PrintFlag = 1 Then
                yk = "发票已打印,当前阶段不能添加明细！"
                Return False
            End If

            If Me.DeleteFlag = 1 Then
                yk = "发票已作废,当前阶段不能添加明细！"
                Return False
            End If

            If Me.ReceiveFlag = 1 Then
                yk = "发票已签收,当前阶段不能添加明细！"
                Return False
            End If


            If Me.TransFlag = 1 Then
                yk = "发票已传输,当前阶段不能添加明细！"
                Return False
            End If

            Dim oMyAcc As New SvcAccount
            Call oMyAcc.SetService(Me.G_objService)
            If oMyAcc.LoadFromDB(lMyAccountID) = True Then
            Else
                yk = "费用数据加载失败！"
                Return False
            End If

            oMyAcc.InvoID = -1

            If oMyAcc.SaveToDB() = True Then
            Else
                yk = "费用数据保存失败！"
                Return False
            End If
        End If

        If Me.RecalculateInvoice(lMyInvoiceID, 0) = False Then
            Return False
        End If

        If Me.InvoiceType <> 2 Then
            If InvoiceAccToInvoiceFee(lMyInvoiceID) = False Then
                Return False
            End If
        End If


        ' Checks whether any SvcAccount still points at this invoice through InvoID. Me was
        ' reloaded by RecalculateInvoice, so the blanking below saves onto current data;
        ' 1900-01-01 is the empty-date value used throughout this class.
        Dim strSQL = "select SvcInvoice.InvoiceID from SvcInvoice,SvcAccount where SvcAccount.InvoID =SvcInvoice.InvoiceID AND SvcInvoice.InvoiceID =" & lMyInvoiceID
        Dim datatemp As DataTable = Me.G_objService.DB_ExecSelectSQLTable(strSQL, False)
        If datatemp Is Nothing Then
        Else
            If (datatemp.Rows.Count > 0) Then
            Else
                Me.VessleName = ""
                Me.Voyage = ""
                Me.VoyageDate = CDate("1900-01-01")
                Me.DRCode = ""
                Me.LoadingPortName = ""
                Me.DeliveryPortName = ""
                Me.JOBNO = ""
                Me.InvoSales = ""
                Me.SaveToDB()
            End If
        End If
        Return True
    End Function
    ''' <summary>
    ''' Same steps as DeleteAccItemFromInvoice, except that it calls InvoiceAccToInvoiceFeeNew
    ''' directly; the other method reaches the same routine through InvoiceAccToInvoiceFee, so both
    ''' give the same result.
    ''' </summary>
    Function DeleteAccItemFromInvoiceNew(lMyInvoiceID As Integer, lMyAccountID As Integer) As Boolean

        If Me.LoadFromDB(lMyInvoiceID) = True Then
        Else
            yk = "发票数据加载失败！"
            Return False
        End If

        If (Me.InnerType = 170) Then
            Dim strUpdate = "Update svcOrderfee set InvoiceID=-1 where accountID=" & lMyAccountID
            If Me.G_objService.DB_ExecUpdateSQL(strUpdate, False) = True Then

            Else
                yk = "费用明细脱离失败,请记住当前发票流水,联系系统管理员！" & strUpdate
                Return False
            End If
        Else

            If Me.ApplyFlag = 1 Then
                yk = "发票已提交申请,当前阶段不能添加明细！"
                Return False
            End If

            If Me.PrintFlag = 1 Then
                yk = "发票已打印,当前阶段不能添加明细！"
                Return False
            End If

            If Me.DeleteFlag = 1 Then
                yk = "发票已作废,当前阶段不能添加明细！"
                Return False
            End If

            If Me.ReceiveFlag = 1 Then
                yk = "发票已签收,当前阶段不能添加明细！"
                Return False
            End If


            If Me.TransFlag = 1 Then
                yk = "发票已传输,当前阶段不能添加明细！"
                Return False
            End If

            Dim oMyAcc As New SvcAccount
            Call oMyAcc.SetService(Me.G_objService)
            If oMyAcc.LoadFromDB(lMyAccountID) = True Then
            Else
                yk = "费用数据加载失败！"
                Return False
            End If

            oMyAcc.InvoID = -1

            If oMyAcc.SaveToDB() = True Then
            Else
                yk = "费用数据保存失败！"
                Return False
            End If
        End If

        If Me.RecalculateInvoice(lMyInvoiceID, 0) = False Then
            Return False
        End If

        If Me.InvoiceType <> 2 Then
            If InvoiceAccToInvoiceFeeNew(lMyInvoiceID) = False Then
                Return False
            End If
        End If


        ' With no account left linked through InvoID, the voyage, port, job and sales fields are
        ' cleared and saved, as in DeleteAccItemFromInvoice.
        Dim strSQL = "select SvcInvoice.InvoiceID from SvcInvoice,SvcAccount where SvcAccount.InvoID =SvcInvoice.InvoiceID AND SvcInvoice.InvoiceID =" & lMyInvoiceID
        Dim datatemp As DataTable = Me.G_objService.DB_ExecSelectSQLTable(strSQL, False)
        If datatemp Is Nothing Then
        Else
            If (datatemp.Rows.Count > 0) Then
            Else
                Me.VessleName = ""
                Me.Voyage = ""
                Me.VoyageDate = CDate("1900-01-01")
                Me.DRCode = ""
                Me.LoadingPortName = ""
                Me.DeliveryPortName = ""
                Me.JOBNO = ""
                Me.InvoSales = ""
                Me.SaveToDB()
            End If
        End If
        Return True
    End Function
    ''' <summary>
    ''' Reloads Me, sums the linked accounts into TotalFeeAmount, TotalTaxAmount and OverFeeAmount,
    ''' and saves. Accounts in the invoice's direction add and all others subtract. OverFeeAmount
    ''' converts each fee by its ExchangeRate, using 1 when the rate is 0 or less.
    ''' </summary>
    Function RecalculateInvoice(lMyInvoiceID As Integer, Optional lChangeDirectFlag As Integer = 0) As Boolean

        If Me.LoadFromDB(lMyInvoiceID) = True Then
        Else
            yk = "发票数据加载失败！"
            Return False
        End If
        Dim strSQL = ""
        ' InnerType 170 invoices find their accounts through SvcOrderFee.InvoiceID, all others
        ' through SvcAccount.InvoID; the add, delete and void methods write the matching column
        ' for each type.
        If Me.InnerType = 170 Then
            strSQL = "select SvcAccount.* from SvcAccount inner join svcorderfee on svcorderfee.accountid=svcaccount.accountID where  InvoiceID=" & lMyInvoiceID

        Else

            strSQL = "select * from SvcAccount where InvoID=" & lMyInvoiceID
        End If
        Dim datatemp As DataTable = Me.G_objService.DB_ExecSelectSQLTable(strSQL, False)

        ' Field(Of Integer) and Field(Of Decimal) throw on DBNull, so every linked account needs
        ' non-null CreditDebitType, TotalFeeAmount, TaxAmount and ExchangeRate for the sums to
        ' run. q0 and q1 are deferred queries, enumerated once by Count and again by ToList.
        Dim q0 = From q In datatemp Where q.Field(Of Integer)("CreditDebitType") = Me.CreditDebitType Select q
        ' Totals restart at zero, so an invoice with no linked accounts is saved with all three
        ' totals 0, as happens after a void.
        Me.TotalFeeAmount = 0
        Me.TotalTaxAmount = 0
        Me.OverFeeAmount = 0
        ' Worked example, invoice direction 1: account A direction 1, fee 100, tax 6, rate 7;
        ' account B direction 2, fee 20, tax 1, rate 7. Both branches give TotalFeeAmount 80 and
        ' OverFeeAmount 700 - 140 = 560. For InvoiceType 2 tax stays unconverted, 6 - 1 = 5; for
        ' other types it is converted, 42 - 7 = 35.
        If Me.InvoiceType = 2 Then
            '合同明细的总和
            If q0.Count > 0 Then
                q0.ToList.ForEach(Sub(x)
                                      Me.TotalFeeAmount += x.Field(Of Decimal)("TotalFeeAmount")
                                      Me.TotalTaxAmount += x.Field(Of Decimal)("TaxAmount")
                                      Me.OverFeeAmount += x.Field(Of Decimal)("TotalFeeAmount") * IIf(x.Field(Of Decimal)("ExchangeRate") > 0, x.Field(Of Decimal)("ExchangeRate"), 1)
                                  End Sub)
            End If

            Dim q1 = From q In datatemp Where q.Field(Of Integer)("CreditDebitType") <> Me.CreditDebitType Select q
            If q1.Count > 0 Then
                q1.ToList.ForEach(Sub(x)
                                      Me.TotalFeeAmount -= x.Field(Of Decimal)("TotalFeeAmount")
                                      Me.TotalTaxAmount -= x.Field(Of Decimal)("TaxAmount")
                                      Me.OverFeeAmount -= x.Field(Of Decimal)("TotalFeeAmount") * IIf(x.Field(Of Decimal)("ExchangeRate") > 0, x.Field(Of Decimal)("ExchangeRate"), 1)
                                  End Sub)
            End If
        Else
            '非合同的明细累计
            If q0.Count > 0 Then
                q0.ToList.ForEach(Sub(x)
                                      Me.TotalFeeAmount += x.Field(Of Decimal)("TotalFeeAmount")
                                      Me.TotalTaxAmount += x.Field(Of Decimal)("TaxAmount") * IIf(x.Field(Of Decimal)("ExchangeRate") > 0, x.Field(Of Decimal)("ExchangeRate"), 1)
                                      Me.OverFeeAmount += x.Field(Of Decimal)("TotalFeeAmount") * IIf(x.Field(Of Decimal)("ExchangeRate") > 0, x.Field(Of Decimal)("ExchangeRate"), 1)  '开票额为费用金额*开票汇率
                                  End Sub)
            End If

            Dim q1 = From q In datatemp Where q.Field(Of Integer)("CreditDebitType") <> Me.CreditDebitType Select q
            If q1.Count > 0 Then
                q1.ToList.ForEach(Sub(x)
                                      Me.TotalFeeAmount -= x.Field(Of Decimal)("TotalFeeAmount")
                                      Me.TotalTaxAmount -= x.Field(Of Decimal)("TaxAmount") * IIf(x.Field(Of Decimal)("ExchangeRate") > 0, x.Field(Of Decimal)("ExchangeRate"), 1)
                                      Me.OverFeeAmount -= x.Field(Of Decimal)("TotalFeeAmount") * IIf(x.Field(Of Decimal)("ExchangeRate") > 0, x.Field(Of Decimal)("ExchangeRate"), 1)
                                  End Sub)
            End If
        End If


        ' A failed save sets yk and returns False; the recomputed totals then exist only on Me.
        If Me.SaveToDB = True Then
        Else
            yk = "计算保存出错！"
            Return False
        End If
        Return True

    End Function
    ''' <summary>
    ''' Entry point for existing callers; forwards to InvoiceAccToInvoiceFeeNew, so both produce
    ''' identical print lines.
    ''' </summary>
    Public Function InvoiceAccToInvoiceFee(lMyInvoiceID As Integer, Optional ByVal strFeeName As String = "") As Boolean
        Return InvoiceAccToInvoiceFeeNew(lMyInvoiceID, strFeeName)
    End Function

    ''' <summary>
    ''' Regenerates an invoice's print lines from its linked accounts. Every existing SvcInvoiceFee
    ''' row of the invoice is deleted first, then one row is inserted per group of the query chosen
    ''' by Cumulativesum. Only accounts that have an SvcOrderFee row and a non-zero TotalFeeAmount
    ''' are included. A failed insert returns False with the old lines already gone and the new
    ''' lines saved so far kept.
    ''' </summary>
    Public Function InvoiceAccToInvoiceFeeNew(lMyInvoiceID As Integer, Optional ByVal strFeeName As String = "") As Boolean
        Dim strSQL = "Delete SvcInvoiceFee where InvoiceID=" & lMyInvoiceID
        Me.G_objService.DB_ExecUpdateSQL(strSQL, False)
        '金额数据
        Dim sSQL = ""
        ' The TaxAmount column of the result is isnull(TaxRateType,0), so the print line's
        ' TaxAmount ends up holding the group's tax rate type; both assignments to it below read
        ' that same value.
        sSQL = "    select SvcAccount.CreditDebitType,SvcAccount.TaxRateType,"

        sSQL = sSQL & "  sum(isnull(SvcAccount.TotalFeeAmount,0)) TotalFeeAmount,isnull(SvcAccount.TaxRateType,0)TaxAmount  ,"
        ' Cumulativesum 0 keeps one line per unit price within direction, tax rate and fee
        ' subject; Unit is the summed fee divided by that price, or by 1 when the price is null or
        ' not positive. Example: fees 100 and 150 at price 50 and rate 7 give Unit 5, UnitPrice 50
        ' and TotalAmount 1750.
        If Me.Cumulativesum = 0 Then
            sSQL = sSQL & "     SvcAccount.UnitPrice,(sum(isnull(SvcAccount.TotalFeeAmount,0))/(case when isnull(SvcAccount.UnitPrice,0)>0 then isnull(SvcAccount.UnitPrice,0) else 1 end)) Unit ,"
            sSQL = sSQL & " isnull(MTFeeType.OPSubjectCode,'') FeeTypeNameC, sum(isnull(( case when isnull(SvcAccount.ExchangeRate,1) =0 then 1 else isnull(SvcAccount.ExchangeRate,1) end) *SvcAccount.TotalFeeAmount,0)) TotalAmount"
            sSQL = sSQL & " from SvcAccount"
            sSQL = sSQL & " inner join SvcOrderFee on SvcOrderFee.AccountID =  SvcAccount.AccountID"
            sSQL = sSQL & " left join MTFeeType on MTFeeType.FeeTypeNo =SvcAccount.FeeTypeNo "
            sSQL = sSQL & " where  SvcAccount.TotalFeeAmount<>0 and  SvcAccount.InvoID= " & lMyInvoiceID
            sSQL = sSQL & "  group by SvcAccount.CreditDebitType,SvcAccount.TaxRateType,isnull(MTFeeType.OPSubjectCode,''),SvcAccount.UnitPrice "
        ElseIf Me.Cumulativesum = 1 Then
            sSQL = sSQL & "    sum(SvcAccount.Unit) Unit,(sum(isnull(SvcAccount.TotalFeeAmount,0))/ sum(SvcAccount.Unit))  UnitPrice,"
            sSQL = sSQL & " isnull(MTFeeType.OPSubjectCode,'') FeeTypeNameC, sum(isnull(( case when isnull(SvcAccount.ExchangeRate,1) =0 then 1 else isnull(SvcAccount.ExchangeRate,1) end) *SvcAccount.TotalFeeAmount,0)) TotalAmount"
            sSQL = sSQL & " from SvcAccount"
            sSQL = sSQL & " inner join SvcOrderFee on SvcOrderFee.AccountID =  SvcAccount.AccountID"
            sSQL = sSQL & " left join MTFeeType on MTFeeType.FeeTypeNo =SvcAccount.FeeTypeNo "
            sSQL = sSQL & " where    SvcAccount.TotalFeeAmount<>0 and SvcAccount.InvoID= " & lMyInvoiceID
            sSQL = sSQL & "  group by SvcAccount.CreditDebitType,SvcAccount.TaxRateType,isnull(MTFeeType.OPSubjectCode,'')"
        Else
            sSQL = sSQL & "  1  Unit,sum(isnull(SvcAccount.TotalFeeAmount,0))  UnitPrice,"
            sSQL = sSQL & " isnull(MTFeeType.OPSubjectCode,'') FeeTypeNameC, sum(isnull(( case when isnull(SvcAccount.ExchangeRate,1) =0 then 1 else isnull(SvcAccount.ExchangeRate,1) end) *SvcAccount.TotalFeeAmount,0)) TotalAmount"
            sSQL = sSQL & " from SvcAccount"
            sSQL = sSQL & " inner join SvcOrderFee on SvcOrderFee.AccountID =  SvcAccount.AccountID"
            sSQL = sSQL & " left join MTFeeType on MTFeeType.FeeTypeNo =SvcAccount.FeeTypeNo "
            sSQL = sSQL & " where   SvcAccount.TotalFeeAmount<>0 and  SvcAccount.InvoID= " & lMyInvoiceID
            sSQL = sSQL & "  group by SvcAccount.CreditDebitType,SvcAccount.TaxRateType,isnull(MTFeeType.OPSubjectCode,'')"
        End If


        Dim datatemp As DataTable = Me.G_objService.DB_ExecSelectSQLTable(sSQL, False)
        For Each oFeeRow As DataRow In datatemp.Rows
            Dim oInvoFee As New SvcInvoiceFee
            Call oInvoFee.SetService(Me.G_objService)
            oInvoFee.ObjStatus = AWSysBase.SysConst.SysObjStatusConstants.New1
            Call oInvoFee.ClearData(False)

            oInvoFee.CreditDebitType = oFeeRow("CreditDebitType")
            ' TotalAmount sums each fee times its ExchangeRate, treating null or 0 as 1; it feeds
            ' both FeeAmount and PrintAmount, while Unit and UnitPrice stay in the fee's own
            ' currency.
            oInvoFee.FeeAmount = oFeeRow("TotalAmount")
            oInvoFee.TaxAmount = oFeeRow("TaxAmount")
            oInvoFee.InvoiceID = lMyInvoiceID
            oInvoFee.PrintAmount = oFeeRow("TotalAmount")
            oInvoFee.UnitPrice = oFeeRow("UnitPrice")
            oInvoFee.Unit = oFeeRow("Unit")
            oInvoFee.TaxAmount = oFeeRow("TaxRateType")
            oInvoFee.BLCode = ""
            oInvoFee.FeeNote = ""
            oInvoFee.LatestDate = Now()
            oInvoFee.LatestPersonNo = Me.G_objService.LG_GetParaStr(101)
            oInvoFee.MakingDate = Now()
            oInvoFee.MakingPersonNo = Me.G_objService.LG_GetParaStr(101)
            ' A non-empty strFeeName prints every line under that one name; otherwise each line
            ' shows the fee type's OPSubjectCode, or empty text when the fee type has none.
            If strFeeName <> "" Then
                oInvoFee.PrintFeeName = strFeeName
            Else
                oInvoFee.PrintFeeName = oFeeRow("FeeTypeNameC")

            End If
            If oInvoFee.SaveToDB() Then
            Else
                yk = "合并数据保存失败,请尝试重新操作！"
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Variant of InvoiceAccToInvoiceFeeNew without grouping: one print line per qualifying
    ''' account, ordered by unit price and then AccountID, each with its own converted amount. It
    ''' deletes and rebuilds the invoice's lines in the same way and stops at the first failed
    ''' insert.
    ''' </summary>
    Public Function InvoiceAccToInvoiceFeeNewByBusiness(lMyInvoiceID As Integer, Optional ByVal strFeeName As String = "") As Boolean
        Dim strSQL = "Delete SvcInvoiceFee where InvoiceID=" & lMyInvoiceID
        Me.G_objService.DB_ExecUpdateSQL(strSQL, False)
        '金额数据
        Dim sSQL = ""
        sSQL = " select SvcAccount.CreditDebitType,SvcAccount.TaxRateType,SvcAccount.TotalFeeAmount,isnull(SvcAccount.TaxRateType,0) TaxAmount,"
        sSQL = sSQL & " SvcAccount.UnitPrice,(isnull(SvcAccount.TotalFeeAmount,0)/(case when isnull(SvcAccount.UnitPrice,0)>0 then isnull(SvcAccount.UnitPrice,0) else 1 end)) Unit,"
        sSQL = sSQL & " isnull(MTFeeType.OPSubjectCode,'') FeeTypeNameC, isnull(( case when isnull(SvcAccount.ExchangeRate,1) =0 then 1 else isnull(SvcAccount.ExchangeRate,1) end) *SvcAccount.TotalFeeAmount,0) TotalAmount "
        sSQL = sSQL & " from SvcAccount inner join SvcOrderFee on SvcOrderFee.AccountID =  SvcAccount.AccountID "
        sSQL = sSQL & " left join MTFeeType on MTFeeType.FeeTypeNo =SvcAccount.FeeTypeNo where  SvcAccount.TotalFeeAmount<>0 and  SvcAccount.InvoID= " & lMyInvoiceID
        sSQL = sSQL & "  order by SvcAccount.UnitPrice,SvcAccount.AccountID"

        Dim datatemp As DataTable = Me.G_objService.DB_ExecSelectSQLTable(sSQL, False)
        For Each oFeeRow As DataRow In datatemp.Rows
            Dim oInvoFee As New SvcInvoiceFee
            Call oInvoFee.SetService(Me.G_objService)
            oInvoFee.ObjStatus = AWSysBase.SysConst.SysObjStatusConstants.New1
            Call oInvoFee.ClearData(False)

            oInvoFee.CreditDebitType = oFeeRow("CreditDebitType")
            oInvoFee.FeeAmount = oFeeRow("TotalAmount")
            oInvoFee.TaxAmount = oFeeRow("TaxAmount")
            oInvoFee.InvoiceID = lMyInvoiceID
            oInvoFee.PrintAmount = oFeeRow("TotalAmount")
            oInvoFee.UnitPrice = oFeeRow("UnitPrice")
            oInvoFee.Unit = oFeeRow("Unit")
            oInvoFee.TaxAmount = oFeeRow("TaxRateType")
            oInvoFee.BLCode = ""
            oInvoFee.FeeNote = ""
            oInvoFee.LatestDate = Now()
            oInvoFee.LatestPersonNo = Me.G_objService.LG_GetParaStr(101)
            oInvoFee.MakingDate = Now()
            oInvoFee.MakingPersonNo = Me.G_objService.LG_GetParaStr(101)
            If strFeeName <> "" Then
                oInvoFee.PrintFeeName = strFeeName
            Else
                oInvoFee.PrintFeeName = oFeeRow("FeeTypeNameC")

            End If
            If oInvoFee.SaveToDB() Then
            Else
                yk = "数据保存失败,请尝试重新操作！"
                Return False
            End If
        Next

        Return True
    End Function
    ''' <summary>
    ''' Combines chosen print lines that share a print name into one line per invoice and name, then
    ''' deletes the originals. Lines whose direction differs from the invoice's are subtracted: line
    ''' "A" of 100 in the invoice's direction and line "A" of 30 in the other become one "A" line of
    ''' 70. New lines are saved before the delete, so a failed insert leaves the originals, while a
    ''' failed delete leaves both.
    ''' </summary>
    Function MergeInvoiceFeeBySameName(strMyInvoiceFeeIDs As String) As Boolean
        strMyInvoiceFeeIDs = ToIDList(strMyInvoiceFeeIDs)

        If strMyInvoiceFeeIDs.Length = 0 Then
            yk = "无有效参数,无法完成相关操作！"
            Return False
        End If
        Dim strSQL = ""
        strSQL = "Select sum( Case When SvcInvoice.CreditDebitType=SvcInvoiceFee.CreditDebitType "
        strSQL = strSQL & " Then Isnull(FeeAmount,0) else Isnull(FeeAmount,0)*-1 end )  as Amount"
        strSQL = strSQL & " ,sum( Case When SvcInvoice.CreditDebitType=SvcInvoiceFee.CreditDebitType "
        strSQL = strSQL & " Then Isnull(SvcInvoiceFee.TaxAmount,0) else Isnull(SvcInvoiceFee.TaxAmount,0)*-1 end )as Tax"
        strSQL = strSQL & " ,SvcInvoice.CreditDebitType,SvcInvoiceFee.InvoiceID,SvcInvoiceFee.PrintFeeName "
        strSQL = strSQL & " from SvcInvoiceFee"
        strSQL = strSQL & " inner join SvcInvoice on SvcInvoice.InvoiceID =SvcInvoiceFee.InvoiceID"
        ' The ID filter sits in the join's ON clause, so print lines not listed are left out of
        ' the sums.
        strSQL = strSQL & "  and SvcInvoiceFee.InvoiceFeeID in (" & strMyInvoiceFeeIDs & ")"
        strSQL = strSQL & " group by SvcInvoiceFee.InvoiceID,SvcInvoiceFee.PrintFeeName,SvcInvoice.CreditDebitType"


        Dim datatemp As DataTable = Me.G_objService.DB_ExecSelectSQLTable(strSQL, False)

        If datatemp Is Nothing Then
            yk = "未找到相关数据,无法完成相关操作！"
            Return False
        End If

        For Each orow As DataRow In datatemp.Rows
            Dim oInvoFee As New SvcInvoiceFee
            Call oInvoFee.SetService(Me.G_objService)
            oInvoFee.ObjStatus = AWSysBase.SysConst.SysObjStatusConstants.New1
            Call oInvoFee.ClearData(False)

            ' The merged line takes the invoice's direction, because its amount is already signed
            ' relative to it, and is written as one unit whose unit price equals the amount.
            oInvoFee.CreditDebitType = orow("CreditDebitType")
            oInvoFee.UnitType = 0
            oInvoFee.FeeAmount = orow("Amount")
            oInvoFee.InvoiceID = CInt(orow("InvoiceID"))
            oInvoFee.PrintFeeName = CStr(orow("PrintFeeName"))
            oInvoFee.PrintAmount = oInvoFee.FeeAmount
            oInvoFee.UnitPrice = oInvoFee.FeeAmount
            oInvoFee.Unit = 1
            oInvoFee.BLCode = ""
            oInvoFee.FeeNote = ""
            oInvoFee.FeeTypeNo = ""
            oInvoFee.LatestDate = Now()
            oInvoFee.LatestPersonNo = Me.G_objService.LG_GetParaStr(101)
            oInvoFee.MakingDate = Now()
            oInvoFee.MakingPersonNo = Me.G_objService.LG_GetParaStr(101)
            If oInvoFee.SaveToDB() Then
            Else
                yk = "合并数据保存失败,请尝试重新操作！"
                Return False
            End If

        Next
        strSQL = "Delete SvcInvoiceFee where SvcInvoiceFee.InvoiceFeeID in (" & strMyInvoiceFeeIDs & ")"

        If Me.G_objService.DB_ExecUpdateSQL(strSQL, False) = True Then
            Return True
        Else
            yk = "操作执行失败！"
            Return False
        End If
    End Function
    ''' <summary>
    ''' Same merge as MergeInvoiceFeeBySameName, but TaxAmount is also part of the grouping, so
    ''' lines with equal names and different tax values stay separate and each merged line keeps its
    ''' tax value.
    ''' </summary>
    Function MergeInvoiceFeeBySameNameNew(strMyInvoiceFeeIDs As String) As Boolean
        strMyInvoiceFeeIDs = ToIDList(strMyInvoiceFeeIDs)

        If strMyInvoiceFeeIDs.Length = 0 Then
            yk = "无有效参数,无法完成相关操作！"
            Return False
        End If
        Dim strSQL = ""
        strSQL = "Select sum( Case When SvcInvoice.CreditDebitType=SvcInvoiceFee.CreditDebitType "
        strSQL = strSQL & " Then Isnull(FeeAmount,0) else Isnull(FeeAmount,0)*-1 end )  as Amount"
        strSQL = strSQL & " ,Isnull(SvcInvoiceFee.TaxAmount,0) as Tax"
        strSQL = strSQL & " ,SvcInvoice.CreditDebitType,SvcInvoiceFee.InvoiceID,SvcInvoiceFee.PrintFeeName "
        strSQL = strSQL & " from SvcInvoiceFee"
        strSQL = strSQL & " inner join SvcInvoice on SvcInvoice.InvoiceID =SvcInvoiceFee.InvoiceID"
        strSQL = strSQL & "  and SvcInvoiceFee.InvoiceFeeID in (" & strMyInvoiceFeeIDs & ")"
        strSQL = strSQL & " group by SvcInvoiceFee.InvoiceID,SvcInvoiceFee.PrintFeeName,SvcInvoice.CreditDebitType,Isnull(SvcInvoiceFee.TaxAmount,0)"


        Dim datatemp As DataTable = Me.G_objService.DB_ExecSelectSQLTable(strSQL, False)

        If datatemp Is Nothing Then
            yk = "未找到相关数据,无法完成相关操作！"
            Return False
        End If

        For Each orow As DataRow In datatemp.Rows
            Dim oInvoFee As New SvcInvoiceFee
            Call oInvoFee.SetService(Me.G_objService)
            oInvoFee.ObjStatus = AWSysBase.SysConst.SysObjStatusConstants.New1
            Call oInvoFee.ClearData(False)

            oInvoFee.CreditDebitType = orow("CreditDebitType")
            oInvoFee.UnitType = 0
            oInvoFee.FeeAmount = orow("Amount")
            oInvoFee.TaxAmount = orow("Tax")
            oInvoFee.InvoiceID = CInt(orow("InvoiceID"))
            oInvoFee.PrintFeeName = CStr(orow("PrintFeeName"))
            oInvoFee.PrintAmount = oInvoFee.FeeAmount
            oInvoFee.UnitPrice = oInvoFee.FeeAmount
            oInvoFee.Unit = 1
            oInvoFee.BLCode = ""
            oInvoFee.FeeNote = ""
            oInvoFee.FeeTypeNo = ""
            oInvoFee.LatestDate = Now()
            oInvoFee.LatestPersonNo = Me.G_objService.LG_GetParaStr(101)
            oInvoFee.MakingDate = Now()
            oInvoFee.MakingPersonNo = Me.G_objService.LG_GetParaStr(101)
            If oInvoFee.SaveToDB() Then
            Else
                yk = "合并数据保存失败,请尝试重新操作！"
                Return False
            End If

        Next
        strSQL = "Delete SvcInvoiceFee where SvcInvoiceFee.InvoiceFeeID in (" & strMyInvoiceFeeIDs & ")"

        If Me.G_objService.DB_ExecUpdateSQL(strSQL, False) = True Then
            Return True
        Else
            yk = "操作执行失败！"
            Return False
        End If
    End Function

    ''' <summary>
    ''' Collapses the listed print lines into one line named strMyFeeName. The IDs must belong
    ''' to one invoice, because only the first grouped row is saved while the delete removes
    ''' every listed line. When none of them exist, it is refused.
    ''' </summary>
    Function MergeInviceFeeAllAsOne(strMyInvoiceFeeIDs As String, Optional strMyFeeName As String = "服务费", Optional lInvoiceID As Integer = -1) As Boolean
        strMyInvoiceFeeIDs = ToIDList(strMyInvoiceFeeIDs)
        If strMyInvoiceFeeIDs.Length = 0 Then
            yk = "无有效参数,无法完成相关操作！"
            Return False
        End If
        Dim strSQL = ""
        ' Both CASE branches return the same value, so lines are added regardless of direction,
        ' unlike the name merge which subtracts opposite-direction lines: 100 and 30 give 130
        ' here.
        strSQL = "Select  sum( Case When SvcInvoice.CreditDebitType=SvcInvoiceFee.CreditDebitType "
        strSQL = strSQL & " Then Isnull(FeeAmount,0) else Isnull(FeeAmount,0) end )  as Amount"
        strSQL = strSQL & " ,sum( Case When SvcInvoice.CreditDebitType=SvcInvoiceFee.CreditDebitType "
        strSQL = strSQL & " Then Isnull(SvcInvoiceFee.TaxAmount,0) else Isnull(SvcInvoiceFee.TaxAmount,0) end )as Tax"
        strSQL = strSQL & " ,SvcInvoiceFee.InvoiceID,SvcInvoice.CreditDebitType "
        strSQL = strSQL & " from SvcInvoiceFee"
        strSQL = strSQL & " inner join SvcInvoice on SvcInvoice.InvoiceID =SvcInvoiceFee.InvoiceID"
        strSQL = strSQL & " And SvcInvoiceFee.InvoiceFeeID in (" & strMyInvoiceFeeIDs & ")"
        strSQL = strSQL & " group by SvcInvoiceFee.InvoiceID,SvcInvoice.CreditDebitType"


        Dim datatemp As DataTable = Me.G_objService.DB_ExecSelectSQLTable(strSQL, False)

        If datatemp Is Nothing OrElse datatemp.Rows.Count = 0 Then
            yk = "未找到相关数据,无法完成相关操作！"
            Return False
        End If

        Dim oInvoFee As New SvcInvoiceFee
        Call oInvoFee.SetService(Me.G_objService)
        oInvoFee.ObjStatus = AWSysBase.SysConst.SysObjStatusConstants.New1
        Call oInvoFee.ClearData(False)

        oInvoFee.CreditDebitType = datatemp.Rows(0)("CreditDebitType")
        oInvoFee.UnitType = 0
        oInvoFee.FeeAmount = datatemp.Rows(0)("Amount")
        oInvoFee.InvoiceID = datatemp.Rows(0)("InvoiceID")
        oInvoFee.PrintAmount = oInvoFee.FeeAmount
        oInvoFee.UnitPrice = oInvoFee.FeeAmount
        oInvoFee.Unit = 1
        oInvoFee.BLCode = ""
        oInvoFee.FeeNote = ""
        oInvoFee.FeeTypeNo = ""
        oInvoFee.LatestDate = Now()
        oInvoFee.LatestPersonNo = Me.G_objService.LG_GetParaStr(101)
        oInvoFee.MakingDate = Now()
        oInvoFee.MakingPersonNo = Me.G_objService.LG_GetParaStr(101)
        oInvoFee.PrintFeeName = strMyFeeName
        If oInvoFee.SaveToDB() Then
        Else
            yk = "合并数据保存失败,请尝试重新操作！"
            Return False
        End If
        strSQL = "Delete SvcInvoiceFee where SvcInvoiceFee.InvoiceFeeID in (" & strMyInvoiceFeeIDs & ")"

        If Me.G_objService.DB_ExecUpdateSQL(strSQL, False) = True Then
            Return True
        Else
            yk = "操作执行失败！"
            Return False
        End If
    End Function
    ''' <summary>
    ''' Like MergeInviceFeeAllAsOne, with TaxAmount also grouped and copied onto the new line. Lines
    ''' with different tax values form separate result rows, while only Rows(0) is inserted and
    ''' every listed line is deleted, so callers pass lines that share one invoice and one tax
    ''' value.
    ''' </summary>
    Function MergeInviceFeeAllAsOneNew(strMyInvoiceFeeIDs As String, Optional strMyFeeName As String = "服务费", Optional lInvoiceID As Integer = -1) As Boolean
        strMyInvoiceFeeIDs = ToIDList(strMyInvoiceFeeIDs)
        If strMyInvoiceFeeIDs.Length = 0 Then
            yk = "无有效参数,无法完成相关操作！"
            Return False
        End If
        Dim strSQL = ""
        strSQL = "Select  sum( Case When SvcInvoice.CreditDebitType=SvcInvoiceFee.CreditDebitType "
        strSQL = strSQL & " Then Isnull(FeeAmount,0) else Isnull(FeeAmount,0) end )  as Amount"
        strSQL = strSQL & " ,Isnull(SvcInvoiceFee.TaxAmount,0) as Tax"
        strSQL = strSQL & " ,SvcInvoiceFee.InvoiceID,SvcInvoice.CreditDebitType "
        strSQL = strSQL & " from SvcInvoiceFee"
        strSQL = strSQL & " inner join SvcInvoice on SvcInvoice.InvoiceID =SvcInvoiceFee.InvoiceID"
        strSQL = strSQL & " And SvcInvoiceFee.InvoiceFeeID in (" & strMyInvoiceFeeIDs & ")"
        strSQL = strSQL & " group by SvcInvoiceFee.InvoiceID,SvcInvoice.CreditDebitType,Isnull(SvcInvoiceFee.TaxAmount,0)"


        Dim datatemp As DataTable = Me.G_objService.DB_ExecSelectSQLTable(strSQL, False)

        If datatemp Is Nothing OrElse datatemp.Rows.Count = 0 Then
            yk = "未找到相关数据,无法完成相关操作！"
            Return False
        End If

        Dim oInvoFee As New SvcInvoiceFee
        Call oInvoFee.SetService(Me.G_objService)
        oInvoFee.ObjStatus = AWSysBase.SysConst.SysObjStatusConstants.New1
        Call oInvoFee.ClearData(False)

        oInvoFee.CreditDebitType = datatemp.Rows(0)("CreditDebitType")
        oInvoFee.UnitType = 0
        oInvoFee.FeeAmount = datatemp.Rows(0)("Amount")
        oInvoFee.TaxAmount = datatemp.Rows(0)("Tax")
        oInvoFee.InvoiceID = datatemp.Rows(0)("InvoiceID")
        oInvoFee.PrintAmount = oInvoFee.FeeAmount
        oInvoFee.UnitPrice = oInvoFee.FeeAmount
        oInvoFee.Unit = 1
        oInvoFee.BLCode = ""
        oInvoFee.FeeNote = ""
        oInvoFee.FeeTypeNo = ""
        oInvoFee.LatestDate = Now()
        oInvoFee.LatestPersonNo = Me.G_objService.LG_GetParaStr(101)
        oInvoFee.MakingDate = Now()
        oInvoFee.MakingPersonNo = Me.G_objService.LG_GetParaStr(101)
        oInvoFee.PrintFeeName = strMyFeeName
        If oInvoFee.SaveToDB() Then
        Else
            yk = "合并数据保存失败,请尝试重新操作！"
            Return False
        End If
        strSQL = "Delete SvcInvoiceFee where SvcInvoiceFee.InvoiceFeeID in (" & strMyInvoiceFeeIDs & ")"

        If Me.G_objService.DB_ExecUpdateSQL(strSQL, False) = True Then
            Return True
        Else
            yk = "操作执行失败！"
            Return False
        End If
    End Function
    ''' <summary>
    ''' Loads one print line by ID, replaces its PrintFeeName and saves. A merge or an
    ''' InvoiceAccToInvoiceFeeNew rebuild creates new lines with names of its own, so this change
    ''' does not survive them.
    ''' </summary>
    Function ChangeInvoiceFeeName(lMyInvoiceFeeID As String, strMyFeeName As String) As Boolean
        Dim oInvoFee As New SvcInvoiceFee
        Call oInvoFee.SetService(Me.G_objService)
        If oInvoFee.LoadFromDB(lMyInvoiceFeeID) = True Then

        Else
            yk = "发票打印费用加载失败！"
            Return False
        End If

        oInvoFee.PrintFeeName = strMyFeeName

        If oInvoFee.SaveToDB() = True Then
        Else
            yk = "发票打印费用保存失败！"
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Same load, change and save pattern as ChangeInvoiceFeeName, writing lTAXName into TaxName; a
    ''' later rebuild of the print lines recreates them without this value.
    ''' </summary>
    Function ChangeInvoiceTax(lMyInvoiceFeeID As String, lTAXName As Integer) As Boolean
        Dim oInvoFee As New SvcInvoiceFee
        Call oInvoFee.SetService(Me.G_objService)
        If oInvoFee.LoadFromDB(lMyInvoiceFeeID) = True Then

        Else
            yk = "发票打印费用加载失败！"
            Return False
        End If

        oInvoFee.TaxName = lTAXName

        If oInvoFee.SaveToDB() = True Then
        Else
            yk = "发票打印费用保存失败！"
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Builds the next invoice code as INV + yyMMdd + a three-digit sequence, twelve characters in
    ''' all. The filter limits SB_GetNextIndex to twelve-character codes starting with today's
    ''' nine-character prefix, with "001" as the seed. A result longer than three characters is
    ''' taken as the whole code; a three-character result is appended to the prefix. Errors are
    ''' written to the debug log and rethrown.
    ''' </summary>
    Function FlowNo() As String      '流水号生成
        Dim strFirst = "INV"
        Try
            strFirst += Format(Now(), "yyMMdd")
            Dim strTmpFlow As String = Me.G_objService.SB_GetNextIndex("SvcInvoice", "InvoiceCode", "substring(InvoiceCode,1,9)='" & strFirst & "'and len(InvoiceCode)=12", "001")
            If strTmpFlow.Length > 3 Then
                strFirst = strTmpFlow
            Else
                strFirst += strTmpFlow
            End If
        Catch ex As Exception
            Me.G_objService.Sys_WriteDebug("FlowNo", ex.Message)
            Throw ex
        End Try
        Return strFirst
    End Function

    ''' <summary>
    ''' Same scheme with prefix YINV, so the prefix has ten characters and codes have thirteen; only
    ''' YINV codes are counted, independent of the INV sequence.
    ''' </summary>
    Function YFlowNo() As String      '流水号生成
        Dim strFirst = "YINV"
        Try
            strFirst += Format(Now(), "yyMMdd")
            Dim strTmpFlow As String = Me.G_objService.SB_GetNextIndex("SvcInvoice", "InvoiceCode", "substring(InvoiceCode,1,10)='" & strFirst & "'and len(InvoiceCode)=13", "001")
            If strTmpFlow.Length > 3 Then
                strFirst = strTmpFlow
            Else
                strFirst += strTmpFlow
            End If
        Catch ex As Exception
            Me.G_objService.Sys_WriteDebug("FlowNo", ex.Message)
            Throw ex
        End Try
        Return strFirst
    End Function

    ''' <summary>
    ''' Same scheme as YFlowNo with prefix GINV; its debug entry is logged under the name "FlowNo"
    ''' like the other two.
    ''' </summary>
    Function GFlowNo() As String      '流水号生成
        Dim strFirst = "GINV"
        Try
            strFirst += Format(Now(), "yyMMdd")
            Dim strTmpFlow As String = Me.G_objService.SB_GetNextIndex("SvcInvoice", "InvoiceCode", "substring(InvoiceCode,1,10)='" & strFirst & "'and len(InvoiceCode)=13", "001")
            If strTmpFlow.Length > 3 Then
                strFirst = strTmpFlow
            Else
                strFirst += strTmpFlow
            End If
        Catch ex As Exception
            Me.G_objService.Sys_WriteDebug("FlowNo", ex.Message)
            Throw ex
        End Try
        Return strFirst
    End Function

    ''' <summary>
    ''' Sets ApplyFlag to lMyApplyFlag after three guards: repeating a submit (already 1, asked 1)
    ''' is refused, an invoice with TransFlag 1 or more is refused, and a first-level reviewed one
    ''' is refused. Withdrawing with 0 is allowed whenever those locks are off. The log says N only
    ''' for 0; any other value logs Y.
    ''' </summary>
    Function ChangeAppFlag(lMyInvoiceID As Integer, lMyApplyFlag As Integer) As Boolean
        If Me.LoadFromDB(lMyInvoiceID) = True Then
        Else
            yk = "发票信息加载失败！"
            Return False
        End If

        If Me.ApplyFlag = 1 And lMyApplyFlag = 1 Then
            yk = "发票已提交，不可重复操作！"
            Return False
        End If

        If Me.TransFlag < 1 Then
        Else
            yk = "发票已锁定不可操作！"
            Return False
        End If

        If Me.FirstSHFlag = 1 Then
            yk = "发票已审核，不可操作！"
            Return False
        End If
        Me.ApplyFlag = lMyApplyFlag
        Me.ApplyDate = Now()
        Me.ApplyPersonNo = Me.G_objService.LG_GetParaStr(101)

        If Me.SaveToDB() = True Then
            Call SysAccLog.InvoiceLog(Me.G_objService, lMyInvoiceID, "将提交标志修改为" & IIf(lMyApplyFlag = 0, "N", "Y"))
            Return True
        Else
            yk = "发票信息保存失败！"
            Return False
        End If
    End Function

    ''' <summary>
    ''' Sets PrintFlag and stamps the print date, person and InvoiceDate. Users whose
    ''' SysSetUserGroup row has UserGroupNo 38 are refused (only the first returned row is read),
    ''' and so is any invoice with TransFlag 1 or more.
    ''' </summary>
    Function ChangePrintFlag(lMyInvoiceID As Integer, lMyPrintFlag As Integer) As Boolean
        If Me.LoadFromDB(lMyInvoiceID) = True Then
        Else
            yk = "发票信息加载失败！"
            Return False
        End If
        Dim sql As String = " select UserGroupNo from SysSetUserGroup where EmployeeNo ='" & Me.G_objService.LG_GetParaStr(101) & "' "
        Dim rd As ADODB.Recordset = Me.G_objService.DB_ExecSelectSQL(sql, False)
        If Not rd.EOF Then
            If Me.G_objService.SB_MyVal(rd.Fields("UserGroupNo").Value) = 38 Then
                yk = "对不起，你的权限只读无法操作哦，喵~"
                Return False
            End If
        End If
        If Me.TransFlag < 1 Then
        Else
            yk = "发票已锁定不可操作！"
            Return False
        End If

        ' For AccountType 2 the invoice is submitted first. ChangeAppFlag reloads Me and saves,
        ' and printing goes on whatever it returns, so an invoice that is already submitted is
        ' refused there and still printed here.
        If Me.AccountType = 2 Then
            '在打印之前执行提交操作
            Call ChangeAppFlag(lMyInvoiceID, 1)
        End If

        Me.PrintFlag = lMyPrintFlag
        Me.PrintDate = Now()
        Me.InvoiceDate = Now()
        Me.PrintPersonNo = Me.G_objService.LG_GetParaStr(101)
        If Me.SaveToDB() = True Then
            Call SysAccLog.InvoiceLog(Me.G_objService, lMyInvoiceID, "将打印标志修改为" & IIf(lMyPrintFlag = 0, "N", "Y"))
        Else
            yk = "发票信息保存失败！"
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Writes lMyDeleteFlag into DeleteFlag and releases the invoice's accounts. A non-zero
    ''' lRedType bypasses the transmitted, reviewed and submitted guards. A voided invoice cannot be
    ''' set back, and any account with OverFlag 1 or more blocks the void. Me is saved with the flag
    ''' before the accounts are detached, so a failure in the detach step leaves a voided invoice
    ''' still holding accounts, and that message asks the user to keep the invoice code.
    ''' </summary>
    Function ChangeDeleteFlag(lMyInvoiceID As Integer, lMyDeleteFlag As Integer, Optional ByVal lRedType As Integer = 0) As Boolean
        If Me.LoadFromDB(lMyInvoiceID) = True Then
        Else
            yk = "发票信息加载失败！"
            Return False
        End If

        If Me.TransFlag >= 1 And lRedType = 0 Then
            yk = "发票已传输,不可操作！"
            Return False
        End If
        ' Same UserGroupNo 38 lookup as ChangePrintFlag, reading only the first SysSetUserGroup
        ' row.
        Dim sql As String = " select UserGroupNo from SysSetUserGroup where EmployeeNo ='" & Me.G_objService.LG_GetParaStr(101) & "' "
        Dim rd As ADODB.Recordset = Me.G_objService.DB_ExecSelectSQL(sql, False)
        If Not rd.EOF Then
            If Me.G_objService.SB_MyVal(rd.Fields("UserGroupNo").Value) = 38 Then
                yk = "只允许038(财务组),执行此动作"
                Return False
            End If
        End If

        If Me.FirstSHFlag = 1 And lRedType = 0 Then
            yk = "发票已审核,不能直接作废处理！"
            Return False
        End If
        If Me.ApplyFlag = 1 And lRedType = 0 Then
            yk = "发票已提交,不能直接作废处理！"
            Return False
        End If
        If Me.DeleteFlag = 1 Then
            yk = "发票已作废,相关费用已被移除,不可直接恢复为有效"
            Return False
        End If
        ' Only direction-1 invoices not of InnerType 170 refresh, through MakeBeforehand, the
        ' print state of the invoice recorded in SvcAccInvReal; it runs while the accounts are
        ' still attached, and every path of it that completes returns True.
        If Me.CreditDebitType = 1 Then
            If Me.InnerType <> 170 Then
                If Me.MakeBeforehand(lMyInvoiceID) = False Then
                    Return False
                End If
            End If
        End If
        '检查发票下是否有已销账的费用
        Dim strsql = "select  AccountID from svcAccount where OverFlag>=1 And invoID =" & lMyInvoiceID
        ' Settled accounts (OverFlag 1 or more) block the void; a Nothing table is treated as none
        ' found.
        Dim dtb As DataTable = Me.G_objService.DB_ExecSelectSQLTable(strsql, False)
        If dtb Is Nothing Then
        Else
            If dtb.Rows.Count > 0 Then
                yk = "所选中单子包含已销账费用，不允许作废，如数据问题，请联系财务处理！"
                Return False
            End If
        End If
        Me.DeleteFlag = lMyDeleteFlag
        Me.DeleteDate = Now()
        Me.DeletePersonNo = Me.G_objService.LG_GetParaStr(101)


        If Me.SaveToDB() = False Then
            yk = "发票信息保存失败！"
            Return False
        End If


        '费用的开票标志修改为N
        Dim strsql1 = "select distinct AccountID from svcAccount where invoID =" & lMyInvoiceID
        ' Every account still on the invoice has its print flag, date and person cleared and an
        ' account log written; accounts that fail to load or save are skipped without stopping the
        ' void.
        Dim dtb1 As DataTable = Me.G_objService.DB_ExecSelectSQLTable(strsql1, False)
        If dtb1 Is Nothing Then
        Else
            For rowindex = 0 To dtb1.Rows.Count - 1 Step 1

                Dim Acc As New SvcAccount
                Call Acc.SetService(Me.G_objService)
                If Acc.LoadFromDB(Me.G_objService.SB_MyVal(dtb1.Rows(rowindex)("AccountID").ToString)) Then

                    Acc.PrintFlag = 0
                    Acc.PrintDate = CDate("1900-01-01 00:00:00.000")
                    Acc.PrintPersonNo = ""
                    If Acc.SaveToDB Then
                        SysAccLog.AccountLog(Me.G_objService, Me.G_objService.SB_MyVal(dtb1.Rows(rowindex)("AccountID").ToString), "发票作废将费用开票标志修改为N")
                    End If
                End If
            Next
        End If
        '已开票标志清零
        Dim strUpdate As String = ""
        ' Detaching follows the link column of the type: SvcOrderFee.InvoiceID for InnerType 170,
        ' SvcAccount.InvoID otherwise. Print lines are deleted only on the non-170 path and only
        ' when lRedType is 0, so a call with a non-zero lRedType keeps them.
        If Me.InnerType = 170 Then
            strUpdate = "Update svcOrderfee set InvoiceID=-1 where InvoiceID=" & lMyInvoiceID
            If Me.G_objService.DB_ExecUpdateSQL(strUpdate, False) = True Then
            Else
                yk = "费用明细脱离失败,请记住当前发票流水,联系系统管理员！"
                Return False
            End If
        Else
            strUpdate = "Update SvcAccount set InvoID=-1 where InvoID=" & lMyInvoiceID
            If Me.G_objService.DB_ExecUpdateSQL(strUpdate, False) = True Then
            Else
                yk = "费用明细脱离失败,请记住当前发票流水,联系系统管理员！"
                Return False
            End If
            If lRedType = 0 Then
                Dim strDelSQL As String = "Delete SvcInvoiceFee where InvoiceID=" & lMyInvoiceID
                Call Me.G_objService.DB_ExecUpdateSQL(strDelSQL, False)
            End If
        End If

        ' With the links removed, the recalculation finds no accounts and saves zero totals; it
        ' also reloads Me.
        Call Me.RecalculateInvoice(lMyInvoiceID, 0)

        Call SysAccLog.InvoiceLog(Me.G_objService, lMyInvoiceID, "将作废标志修改为" & IIf(lMyDeleteFlag = 0, "N", "Y"))
        Return True
    End Function

    ''' <summary>
    ''' Sets ReceiveFlag with the same UserGroupNo 38 and TransFlag guards as ChangePrintFlag. The
    ''' current receive state is not checked, so setting the same value twice succeeds and logs
    ''' twice.
    ''' </summary>
    Function ChangeReceiveFlag(lMyInvoiceID As Integer, lMyReceiveFlag As Integer) As Boolean
        If Me.LoadFromDB(lMyInvoiceID) = True Then
        Else
            yk = "发票信息加载失败！"
            Return False
        End If
        Dim sql As String = " select UserGroupNo from SysSetUserGroup where EmployeeNo ='" & Me.G_objService.LG_GetParaStr(101) & "' "
        Dim rd As ADODB.Recordset = Me.G_objService.DB_ExecSelectSQL(sql, False)
        If Not rd.EOF Then
            If Me.G_objService.SB_MyVal(rd.Fields("UserGroupNo").Value) = 38 Then
                yk = "对不起，你的权限只读无法操作哦，喵~"
                Return False
            End If
        End If
        If Me.TransFlag < 1 Then
        Else
            yk = "发票已锁定不可操作！"
            Return False
        End If

        Me.ReceiveFlag = lMyReceiveFlag
        Me.ReceiveDate = Now()
        Me.ReceivePersonNo = Me.G_objService.LG_GetParaStr(101)

        If Me.SaveToDB() = True Then
            Call SysAccLog.InvoiceLog(Me.G_objService, lMyInvoiceID, "将签收标志修改为" & IIf(lMyReceiveFlag = 0, "N", "Y"))
            Return True
        Else
            yk = "发票信息保存失败！"
            Return False
        End If
    End Function

    ''' <summary>
    ''' Sets TransFlag to any requested value; the only guard is the UserGroupNo 38 lookup, so this
    ''' is also the path that clears the TransFlag lock that the other methods check.
    ''' </summary>
    Function ChangeTransFlag(lMyInvoiceID As Integer, lMyTransFlag As Integer) As Boolean
        If Me.LoadFromDB(lMyInvoiceID) = True Then
        Else
            yk = "发票信息加载失败！"
            Return False
        End If
        Dim sql As String = " select UserGroupNo from SysSetUserGroup where EmployeeNo ='" & Me.G_objService.LG_GetParaStr(101) & "' "
        Dim rd As ADODB.Recordset = Me.G_objService.DB_ExecSelectSQL(sql, False)
        If Not rd.EOF Then
            If Me.G_objService.SB_MyVal(rd.Fields("UserGroupNo").Value) = 38 Then
                yk = "对不起，你的权限只读无法操作哦，喵~"
                Return False
            End If
        End If
        Me.TransFlag = lMyTransFlag

        Me.TransDate = Now()
        Me.TransPersonNo = Me.G_objService.LG_GetParaStr(101)
        If Me.SaveToDB() = True Then
            Call SysAccLog.InvoiceLog(Me.G_objService, lMyInvoiceID, "将传输标志修改为" & IIf(lMyTransFlag = 0, "N", "Y"))
            Return True
        Else
            yk = "发票信息保存失败！"
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns False when another non-voided invoice already uses code as its trimmed AccountCode.
    ''' For lmyinvID above 0 that invoice itself is excluded, so re-saving an invoice with its own
    ''' code passes. An empty code passes even when other invoices have blank codes.
    ''' </summary>
    Public Function invCode(code As String, lmyinvID As Integer) As Boolean
        Dim sql As String
        Dim dtb As DataTable
        If lmyinvID > 0 Then
            sql = "select AccountCode from SvcInvoice where DeleteFlag<>1 and ISNULL(RTRIM(accountcode),'')='" & Replace(code, "'", "''") & "' and InvoiceID <>" & lmyinvID
            dtb = Me.G_objService.DB_ExecSelectSQLTable(sql, False)
        Else
            sql = "select AccountCode from SvcInvoice where DeleteFlag<>1 and ISNULL(RTRIM(accountcode),'')='" & Replace(code, "'", "''") & "' "
            dtb = Me.G_objService.DB_ExecSelectSQLTable(sql, False)
        End If
        If dtb.Rows.Count > 0 Then
            Me.G_objService.Sys_WriteDebug("x", 1)
            If code <> "" Then
                yk = "发票号填写重复，请仔细检查"
                Return False
            End If
        End If
        Return True
    End Function
    ''' <summary>
    ''' Creates a red reversal of an invoice and returns its new InvoiceID: 0 when the load fails or
    ''' TransFlag is already 2, -1 when the reversal header fails to save. Me becomes the reversal:
    ''' the loaded invoice gets a new code, negated totals, OldInvoID pointing back and TransFlag
    ''' set to lTransFlag, is saved under status New0, and the new InvoiceID is read back. Example:
    ''' totals 1000, 7000 and 60 become -1000, -7000 and -60.
    ''' </summary>
    Public Function MakeReverseInvo(lMyInvoiceID As Integer, Optional lTransFlag As Integer = 2) As Integer
        Dim lMakeReverseInvoID As Integer = -1
        Dim strSQL As String
        If Me.LoadFromDB(lMyInvoiceID) = True Then
        Else
            yk = "发票信息加载失败！"
            Return 0
        End If

        If Me.TransFlag = 2 Then
            yk = "发票已经红冲，不可操作！"
            Return 0
        End If
        Me.ObjStatus = AWSysBase.SysConst.SysObjStatusConstants.New0
        Me.InvoiceCode = Me.FlowNo
        Me.LatestPersonNo = Me.G_objService.LG_GetParaStr(101)
        Me.AccountCode = ""
        Me.LatestDate = Now()
        Me.InvoiceDate = Now()
        Me.TotalFeeAmount = Me.TotalFeeAmount * -1
        Me.OverFeeAmount = Me.OverFeeAmount * -1
        Me.TotalTaxAmount = Me.TotalTaxAmount * -1
        Me.ConNote = ""
        ' OldInvoID ties the reversal to the original; LargeBillToDtl follows it to find the
        ' details it mirrors.
        Me.OldInvoID = lMyInvoiceID
        ' The default lTransFlag of 2 is the value the guard above refuses, so a reversal created
        ' with the default cannot itself be reversed.
        Me.TransFlag = lTransFlag
        Me.ChkNoteFlowCode = ""
        If Me.SaveToDB() Then
            lMakeReverseInvoID = Me.InvoiceID
        End If

        If lMakeReverseInvoID > 0 Then
            ' Each print line of the original is loaded, pointed at the reversal, negated in
            ' FeeAmount, Unit, PrintAmount and TaxAmount, and saved under New0 like the header,
            ' giving the reversal the mirror image of the original lines.
            Dim oFeeData As New SvcInvoiceFee
            Dim datatemp As DataTable
            strSQL = "select InvoiceFeeID from SvcInvoiceFee where InvoiceID=" & lMyInvoiceID
            datatemp = Me.G_objService.DB_ExecSelectSQLTable(strSQL, False)

            If datatemp Is Nothing Then
            Else
                If datatemp.Rows.Count > 0 Then
                    Call oFeeData.SetService(Me.G_objService)
                    For Each orow As DataRow In datatemp.Rows
                        Dim lFeeDataID As Integer = Me.G_objService.SB_MyVal(orow("InvoiceFeeID"))
                        If oFeeData.LoadFromDB(lFeeDataID) = True Then
                            oFeeData.ObjStatus = AWSysBase.SysConst.SysObjStatusConstants.New0
                            oFeeData.InvoiceID = lMakeReverseInvoID
                            oFeeData.FeeAmount = oFeeData.FeeAmount * -1
                            oFeeData.Unit = oFeeData.Unit * -1
                            oFeeData.PrintAmount = oFeeData.PrintAmount * -1
                            oFeeData.TaxAmount = oFeeData.TaxAmount * -1
                            oFeeData.MakingDate = Now()
                            oFeeData.MakingPersonNo = Me.G_objService.LG_GetParaStr(101)
                            Call oFeeData.SaveToDB()
                        End If
                    Next orow
                End If
            End If
            Dim oFeeDataINv As New FinFee
            Dim oFeeDataReInv As New FinFee
            ' For each order fee on the original invoice, two account records are derived from the
            ' same fee: a negated one tied to the reversal (category 1, confirmed and printed) and
            ' a positive, unlinked, unconfirmed one (category 2) that can be invoiced again. Both
            ' record the original invoice in OldInvoID.
            strSQL = "select SvcOrderFee.OrderFeeID from SvcAccount inner join SvcOrderFee on SvcOrderFee.AccountID =SvcAccount.AccountID and InvoID =" & lMyInvoiceID
            datatemp = Me.G_objService.DB_ExecSelectSQLTable(strSQL, False)

            If datatemp Is Nothing Then
            Else
                If datatemp.Rows.Count > 0 Then
                    Call oFeeDataINv.SetService(Me.G_objService)
                    Call oFeeDataReInv.SetService(Me.G_objService)
                    For Each orow As DataRow In datatemp.Rows
                        Dim lFeeDataID As Integer = Me.G_objService.SB_MyVal(orow("OrderFeeID"))
                        ' Marks the original account as category 1 in SQL before the FinFee
                        ' objects are loaded, so both loads start from the updated row.
                        Me.G_objService.DB_ExecUpdateSQL("update SvcAccount set AccFeeCategoryType =1 from  SvcOrderFee inner join SvcAccount on SvcOrderFee.AccountID =SvcAccount.AccountID and SvcOrderFee.OrderFeeID =" & lFeeDataID, False)
                        If oFeeDataINv.LoadFromDB(lFeeDataID) = True Then
                            oFeeDataINv.ObjStatus = AWSysBase.SysConst.SysObjStatusConstants.New0
                            oFeeDataINv.Obj_Acc.InvoID = lMakeReverseInvoID
                            oFeeDataINv.Obj_Acc.TotalFeeAmount = oFeeDataINv.Obj_Acc.TotalFeeAmount * -1
                            oFeeDataINv.Obj_Acc.UnitPrice = oFeeDataINv.Obj_Acc.UnitPrice * -1
                            oFeeDataINv.Obj_Acc.OverFeeAmount = 0
                            oFeeDataINv.Obj_Acc.AccVoucherID = -1
                            oFeeDataINv.Obj_Acc.MakingDate = Now()

                            oFeeDataINv.Obj_Acc.ConfirmFlag = 1
                            oFeeDataINv.Obj_Acc.ConfirmPersonNo = Me.G_objService.LG_GetParaStr(101)
                            oFeeDataINv.Obj_Acc.ConfirmDate = Now()
                            oFeeDataReInv.Obj_Acc.CHKNumber = ""
                            oFeeDataINv.Obj_Acc.PayFlag = 0
                            oFeeDataINv.Obj_Acc.PayPersonNo = ""
                            oFeeDataINv.Obj_Acc.PayDate = CDate("1900-01-01")
                            oFeeDataINv.Obj_Acc.PaidAmount = 0
                            oFeeDataINv.Obj_Acc.APANumber = ""
                            oFeeDataINv.Obj_Acc.PrintFlag = 1
                            oFeeDataINv.Obj_Acc.PrintPersonNo = Me.G_objService.LG_GetParaStr(101)
                            oFeeDataINv.Obj_Acc.PrintDate = Now()
                            oFeeDataINv.Obj_Acc.OverFlag = 0
                            oFeeDataINv.Obj_Acc.OverPersonNo = ""
                            oFeeDataINv.Obj_Acc.OverDate = CDate("1900-01-01")
                            oFeeDataINv.Obj_Acc.LockFeeDate = CDate("1900-01-01")
                            oFeeDataINv.Obj_Acc.FinOverFlag = 0
                            oFeeDataINv.Obj_Acc.FinOverPersonNo = ""
                            oFeeDataINv.Obj_Acc.FinOverDate = CDate("1900-01-01")
                            oFeeDataINv.Obj_Acc.AccFeeCategoryType = 1
                            oFeeDataINv.Obj_Acc.OldInvoID = lMyInvoiceID
                            Call oFeeDataINv.SaveToDBNew()
                        End If
                        ' Loaded again from the database rather than reusing oFeeDataINv, whose
                        ' amounts were just negated, so this record keeps the original sign.
                        If oFeeDataReInv.LoadFromDB(lFeeDataID) = True Then
                            oFeeDataReInv.ObjStatus = AWSysBase.SysConst.SysObjStatusConstants.New0
                            oFeeDataReInv.Obj_Acc.InvoID = -1

                            oFeeDataReInv.Obj_Acc.AccVoucherID = -1
                            oFeeDataReInv.Obj_Acc.OverFeeAmount = 0
                            oFeeDataReInv.Obj_Acc.ConfirmFlag = 0
                            oFeeDataReInv.Obj_Acc.ConfirmPersonNo = ""
                            oFeeDataReInv.Obj_Acc.ConfirmDate = CDate("1900-01-01")
                            oFeeDataReInv.Obj_Acc.PrintFlag = 0
                            oFeeDataReInv.Obj_Acc.PrintPersonNo = ""
                            oFeeDataReInv.Obj_Acc.PrintDate = CDate("1900-01-01")
                            oFeeDataReInv.Obj_Acc.OverFlag = 0
                            oFeeDataReInv.Obj_Acc.OverPersonNo = ""
                            oFeeDataReInv.Obj_Acc.OverDate = CDate("1900-01-01")
                            oFeeDataReInv.Obj_Acc.LockFeeDate = CDate("1900-01-01")
                            oFeeDataReInv.Obj_Acc.CHKNumber = ""
                            oFeeDataReInv.Obj_Acc.CheckFlag = 0
                            oFeeDataReInv.Obj_Acc.CheckPersonNo = ""
                            oFeeDataReInv.Obj_Acc.CheckDate = CDate("1900-01-01")
                            oFeeDataReInv.Obj_Acc.PayFlag = 0
                            oFeeDataReInv.Obj_Acc.PayPersonNo = ""
                            oFeeDataReInv.Obj_Acc.PayDate = CDate("1900-01-01")
                            oFeeDataReInv.Obj_Acc.PaidAmount = 0
                            oFeeDataReInv.Obj_Acc.MakingDate = Now()
                            oFeeDataReInv.Obj_Acc.APANumber = ""
                            oFeeDataReInv.Obj_Acc.FinOverFlag = 0
                            oFeeDataReInv.Obj_Acc.FinOverPersonNo = ""
                            oFeeDataReInv.Obj_Acc.FinOverDate = CDate("1900-01-01")
                            oFeeDataReInv.Obj_Acc.AccFeeCategoryType = 2
                            oFeeDataReInv.Obj_Acc.OldInvoID = lMyInvoiceID
                            Call oFeeDataReInv.SaveToDBNew()
                        End If
                    Next orow
                End If
            End If
        End If
        Return lMakeReverseInvoID
    End Function
    ''' <summary>
    ''' Precondition check before a send, reporting through strErrMsg instead of yk. The first test
    ''' passes when InvoiceType is 0 or the direction is 1; type 1 with direction 1, for example,
    ''' passes. The invoice must be submitted and not voided. For lOPType 0 an invoice with
    ''' TransFlag 1 and SendType 1 is refused; for any other value it must have TransFlag other than
    ''' 0 and must not combine TransFlag 2 with SendType 1.
    ''' </summary>
    Function ChkSend(lMyInvoiceID As Integer, lOPType As Integer, Optional ByRef strErrMsg As String = "") As Boolean

        Dim lMakeReverseInvoID As Integer = -1
        If Me.LoadFromDB(lMyInvoiceID) = True Then
        Else
            strErrMsg = "发票信息加载失败！"
            Return False
        End If

        If Me.InvoiceType <> 0 And Me.CreditDebitType <> 1 Then
            strErrMsg = "发票类型(收付标志不符合要求, 请检查)!"
            Return False
        End If

        If Me.ApplyFlag = 0 Then
            strErrMsg = "未开票！"
            Return False
        End If

        If Me.DeleteFlag = 1 Then
            strErrMsg = "发票已作废！"
            Return False
        End If


        If lOPType = 0 Then
            If Me.TransFlag = 1 And Me.SendType = 1 Then
                strErrMsg = "发票已发送成功！"
                Return False
            End If
        Else

            If Me.TransFlag = 0 Then
                strErrMsg = "未发送税金报文！"
                Return False
            End If

            If Me.TransFlag = 2 And Me.SendType = 1 Then
                strErrMsg = "已发送红冲！"
                Return False
            End If

        End If

        Return True
    End Function
    ''' <summary>
    ''' Splits a large invoice into SvcInvoiceDtl rows of at most 99000 each; totals below 100000 in
    ''' absolute value are refused. Detail amounts are taken from the absolute total, so the
    ''' direction is not carried into them. For lOPType other than 0 it instead copies the details
    ''' of the invoice named by OldInvoID as negated rows.
    ''' </summary>
    Function LargeBillToDtl(oInvo As SvcInvoice, lOPType As Integer) As Boolean
        Dim oInvoDtl As New SvcInvoiceDtl
        Call oInvoDtl.SetService(Me.G_objService)
        If Math.Abs(oInvo.TotalFeeAmount) < 100000 Then
            yk = "金额小于10w!"
            Return False
        End If
        Dim iCount As Integer
        iCount = Fix(Math.Abs(oInvo.TotalFeeAmount) / 99000) '向下取整数 5654/999=5.66....  iCount=5
        If lOPType = 0 Then
            ' Loops iCount + 1 times: the first row takes the remainder and the rest 99000 each.
            ' For 250000, iCount is 2 and the rows are 52000, 99000 and 99000. An exact multiple
            ' such as 198000 gives a first row of 0.
            For iIndex = 0 To iCount
                ' oInvoDtl is reused; each pass re-marks it New0 and draws a new flow number
                ' before saving.
                oInvoDtl.ObjStatus = AWSysBase.SysConst.SysObjStatusConstants.New0
                oInvoDtl.InvoiceID = oInvo.InvoiceID
                oInvoDtl.InvoiceDtlFlowNo = oInvoDtl.GetDtlFlowNo
                oInvoDtl.DtlCurrencyType = oInvo.CurrencyType
                If iIndex = 0 Then
                    oInvoDtl.DtlFeeAmount = Math.Abs(oInvo.TotalFeeAmount) Mod 99000
                Else
                    oInvoDtl.DtlFeeAmount = 99000
                End If
                ' The detail's fee name is the first print line's PrintFeeName, or the fixed
                ' fallback text when the invoice has no print line; the query is repeated on every
                ' pass.
                Dim strSQL As String = "select PrintFeeName from SvcInvoiceFee where InvoiceID =" & oInvo.InvoiceID
                Dim dtb As DataTable = Me.G_objService.DB_ExecSelectSQLTable(strSQL, False)
                If dtb IsNot Nothing AndAlso dtb.Rows.Count > 0 Then
                    oInvoDtl.DtlFeeTypeName = Me.G_objService.SB_MyTrim(dtb.Rows(0)("PrintFeeName"))
                Else
                    oInvoDtl.DtlFeeTypeName = "*经纪代理服务*代理国际运费"
                End If

                oInvoDtl.SaveToDB()
            Next iIndex
        Else
            '生成红冲发票明细
            If oInvo.OldInvoID < 0 Then
                yk = "红冲发票明细生成失败"
                Return False
            Else
                ' Reversal details mirror the original's: the amount is negated and the original
                ' FPDM and FPHM move into YFPDM and YFPHM and are cleared, so the new rows keep
                ' the reference to the original numbers.
                Dim strSQL As String = "select  * from  SvcInvoiceDtl where InvoiceID =" & oInvo.OldInvoID
                Dim dtb As DataTable = Me.G_objService.DB_ExecSelectSQLTable(strSQL, False)
                If dtb Is Nothing Then
                Else
                    For rowindex = 0 To dtb.Rows.Count - 1 Step 1
                        If oInvoDtl.LoadFromDB(Me.G_objService.SB_MyVal(dtb.Rows(rowindex)("InvoiceDtlID").ToString)) Then
                            oInvoDtl.ObjStatus = AWSysBase.SysConst.SysObjStatusConstants.New0
                            oInvoDtl.InvoiceID = oInvo.InvoiceID
                            oInvoDtl.InvoiceDtlFlowNo = oInvoDtl.GetDtlFlowNo
                            oInvoDtl.DtlCurrencyType = oInvo.CurrencyType
                            oInvoDtl.DtlFeeAmount = oInvoDtl.DtlFeeAmount * -1
                            oInvoDtl.YFPDM = oInvoDtl.FPDM
                            oInvoDtl.YFPHM = oInvoDtl.FPHM
                            oInvoDtl.FPDM = ""
                            oInvoDtl.FPHM = ""
                            oInvoDtl.SaveToDB()
                        End If
                    Next
                End If
            End If
        End If
        Return True

    End Function

    ''' <summary>
    ''' Links the accounts behind the given order fees to lMyInvoID, then rebuilds print lines and
    ''' totals. The UPDATE has to come first because both later steps find accounts by
    ''' SvcAccount.InvoID. Accounts are relinked whatever their current InvoID; ManyAccountInInvoice
    ''' checks that through ChkFeeToInvo beforehand. lDBType becomes RecalculateInvoice's second
    ''' argument.
    ''' </summary>
    Function MakInvoice(strFeeIDs As String, lMyInvoID As Integer, lDBType As Integer) As Boolean
        strFeeIDs = ToIDList(strFeeIDs)
        Dim strSQL As String

        strSQL = "update SvcAccount set  SvcAccount.InvoID =" & lMyInvoID & " from SvcOrderFee "
        strSQL = strSQL & " inner join SvcAccount on SvcOrderFee.AccountID =SvcAccount.AccountID "
        strSQL = strSQL & " And  SvcOrderFee.OrderFeeID in (" & strFeeIDs & ")"
        Me.G_objService.DB_ExecUpdateSQL(strSQL, False)


        If InvoiceAccToInvoiceFee(lMyInvoID) = False Then
            yk = "生成打印明细失败"
            Return False
        End If

        If Me.RecalculateInvoice(lMyInvoID, lDBType) = False Then
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Same steps as MakInvoice; it calls InvoiceAccToInvoiceFeeNew directly, which MakInvoice
    ''' reaches through its forwarder, so both behave alike.
    ''' </summary>
    Function MakInvoiceNew(strFeeIDs As String, lMyInvoID As Integer, lDBType As Integer) As Boolean
        strFeeIDs = ToIDList(strFeeIDs)
        Dim strSQL As String

        strSQL = "update SvcAccount set  SvcAccount.InvoID =" & lMyInvoID & " from SvcOrderFee "
        strSQL = strSQL & " inner join SvcAccount on SvcOrderFee.AccountID =SvcAccount.AccountID "
        strSQL = strSQL & " And  SvcOrderFee.OrderFeeID in (" & strFeeIDs & ")"
        Me.G_objService.DB_ExecUpdateSQL(strSQL, False)


        If InvoiceAccToInvoiceFeeNew(lMyInvoID) = False Then
            yk = "生成打印明细失败"
            Return False
        End If

        If Me.RecalculateInvoice(lMyInvoID, lDBType) = False Then
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Validates a set of order fees for invoicing, collecting every problem into yk instead of
    ''' stopping at the first. yk is cleared first, so any earlier message is lost, and a non-empty
    ''' yk at the end means failure. Fees with AccountID -1 or lower are ignored by every query, and
    ''' an exchange rate of 0 is reported.
    ''' </summary>
    Function ChkFeeToInvo(strFeeIDs As String, lAccountType As Integer, lCurrtype As Integer, ExchRate As Decimal) As Boolean
        strFeeIDs = ToIDList(strFeeIDs)
        If strFeeIDs.Length <= 0 Then
            yk = "无有效费用，不能开票"
            Return False
        End If

        Dim strSQL As String
        Dim rs As AdoDB.Recordset
        yk = ""
        If ExchRate = 0 Then
            yk = yk & "汇率不能为0<BR>"
        End If

        strSQL = "select SvcAccount.CurrencyType from SvcOrderFee "
        strSQL = strSQL & " inner join SvcAccount on SvcOrderFee.AccountID =SvcAccount.AccountID"
        strSQL = strSQL & " And SvcOrderFee.AccountID>-1 "
        strSQL = strSQL & " And  SvcOrderFee.OrderFeeID in (" & strFeeIDs & ")"
        strSQL = strSQL & " Group By SvcAccount.CurrencyType "
        rs = Me.G_objService.DB_ExecSelectSQL(strSQL, False)
        ' More than one currency group among the fees fails the check; a single currency passes.
        If rs.RecordCount > 1 Then
            yk = yk & "费用币制不一致<BR>"
        End If

        ' Because of the left join, fees whose FeeObjectNo has no MTObject row group under a null
        ' TaxCode; one such fee plus one with a real code makes two groups and fails.
        strSQL = "select MTObject.TaxCode from SvcOrderFee "
        strSQL = strSQL & " inner join SvcAccount on SvcOrderFee.AccountID =SvcAccount.AccountID"
        strSQL = strSQL & " left join MTObject on SvcAccount.FeeObjectNo=MTObject.ObjectNo"
        strSQL = strSQL & " where SvcOrderFee.AccountID>-1 "
        strSQL = strSQL & " And  SvcOrderFee.OrderFeeID in (" & strFeeIDs & ")"
        strSQL = strSQL & " Group By MTObject.TaxCode "
        rs = Me.G_objService.DB_ExecSelectSQL(strSQL, False)
        If rs.RecordCount > 1 Then
            yk = yk & "纳税人识别号未统一<BR>"
        End If

        ' Any fee whose account has InnerFeeType other than 0 fails here, and the next query fails
        ' any account already on an invoice (InvoID above 0).
        strSQL = "select SvcAccount.InnerFeeType from SvcOrderFee "
        strSQL = strSQL & " inner join SvcAccount on SvcOrderFee.AccountID =SvcAccount.AccountID"
        strSQL = strSQL & " And SvcOrderFee.AccountID>-1 And SvcAccount.InnerFeeType<>0 "
        strSQL = strSQL & " And  SvcOrderFee.OrderFeeID in (" & strFeeIDs & ")"
        rs = Me.G_objService.DB_ExecSelectSQL(strSQL, False)
        If rs.RecordCount > 0 Then
            yk = yk & "费用不是外部结算类型<BR>"
        End If

        strSQL = "select SvcAccount.InvoID from SvcOrderFee "
        strSQL = strSQL & " inner join SvcAccount on SvcOrderFee.AccountID =SvcAccount.AccountID"
        strSQL = strSQL & " And SvcOrderFee.AccountID>-1 And SvcAccount.InvoID>0 "
        strSQL = strSQL & " And  SvcOrderFee.OrderFeeID in (" & strFeeIDs & ")"
        rs = Me.G_objService.DB_ExecSelectSQL(strSQL, False)
        If rs.RecordCount > 0 Then
            yk = yk & "费用已开票<BR>"
        End If

        ' The header text is prefixed only when problems were found, giving one message with a
        ' break-separated line per problem.
        If yk.Length > 0 Then
            yk = "请检查所选费用！<BR>" & yk
            Return False
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Returns, as a comma list, the order-fee IDs of accounts on the given check notes that are
    ''' not yet invoiced (InvoID 0 or below). The trailing comma is removed and no match gives an
    ''' empty string. Being Shared, it takes the service object as a parameter.
    ''' </summary>
    Public Shared Function GetGetFeeIDsByChkID(G_objService As AWSysBase.SysServer, strChkID As String) As String
        strChkID = ToIDList(strChkID)

        Dim sSQL As String = ""
        Dim strbuf As String = ""

        sSQL = "select SvcOrderFee.OrderFeeID from SvcCheckNoteDetail "
        sSQL = sSQL & " inner JOIN SvcAccount on SvcCheckNoteDetail.AccountID =SvcAccount.AccountID"
        sSQL = sSQL & " and  SvcCheckNoteDetail.CheckNoteID  in (" & strChkID & ") And SvcAccount.InvoID <=0"
        sSQL = sSQL & " inner JOIN SvcOrderFee on SvcAccount.AccountID=SvcOrderFee.AccountID "
        Dim rs As AdoDB.Recordset
        rs = G_objService.DB_ExecSelectSQL(sSQL, False)

        Do Until rs.EOF
            strbuf = strbuf & G_objService.SB_MyTrim(rs.Fields("OrderFeeID").Value) & ","
            rs.MoveNext()
        Loop

        If strbuf.Length > 1 Then
            strbuf = Left(strbuf, strbuf.Length - 1)
        End If
        Return strbuf
    End Function
    ''' <summary>
    ''' Deletes the invoice's print lines and the invoice row in one batch, then detaches every
    ''' account pointing at it through InvoID, with no status guard. The function declares no return
    ''' type, so True comes back as Object.
    ''' </summary>
    Public Function CancelInvo(linvoID As Integer)
        Dim strSQL As String = ""
        strSQL = "Delete SvcInvoiceFee  where InvoiceID=" & linvoID & vbCrLf
        strSQL = strSQL & " Delete SvcInvoice  where InvoiceID=" & linvoID
        Me.G_objService.DB_ExecUpdateSQL(strSQL, False)

        Dim strUpdate = "Update SvcAccount set InvoID=-1 Where InvoID=" & linvoID
        Me.G_objService.DB_ExecUpdateSQL(strUpdate, False)

        Return True
    End Function
    ''' <summary>
    ''' Sets first-level review on a submitted invoice not yet reviewed. Load and save failures copy
    ''' the base class's message into yk.
    ''' </summary>
    Function FirstSH(lInvoID As Integer) As Boolean
        If Me.LoadFromDB(lInvoID) Then
        Else
            yk = MyBase.ErrorMessage
            Return False
        End If

        If Me.ApplyFlag = 0 Then
            yk = "未提交开票，不能进行审核操作"
            Return False
        End If

        If Me.FirstSHFlag = 1 Then
            yk = "已审核，请勿重复操作"
            Return False
        End If

        Me.FirstSHFlag = 1
        Me.FirstSHPersonNo = Me.G_objService.LG_GetParaStr(101)
        Me.FirstSHTime = Now()

        If Me.SaveToDB = True Then
        Else
            yk = MyBase.ErrorMessage
            Return False
        End If

        Return True

    End Function
    ''' <summary>
    ''' Sets (SHflag 1) or clears (SHflag 0) first-level review, refusing a repeat of the current
    ''' state and any invoice with TransFlag 1. Approval needs a BMS-01 group row, with the value
    ''' "XX" of parameter 101 exempt; clearing is limited to the stored reviewer and a few fixed
    ''' codes. The result is then copied onto every linked account's PrintFlag and InvoiceCode.
    ''' </summary>
    Function FirstInvSH(lInvoID As Integer, SHflag As Integer) As Boolean
        If Me.LoadFromDB(lInvoID) Then
        Else
            yk = MyBase.ErrorMessage
            Return False
        End If

        If Me.ApplyFlag = 0 Then
            yk = "未提交开票，不能进行审核操作"
            Return False
        End If

        If Me.FirstSHFlag = 1 And SHflag = 1 Then
            yk = "已审核，请勿重复操作"
            Return False
        End If
        If Me.FirstSHFlag = 0 And SHflag = 0 Then
            yk = "已取消审核，请勿重复操作"
            Return False
        End If
        If Me.TransFlag = 1 Then
            yk = "发票已开票,不能进行审核操作！"
            Return False
        End If

        If SHflag = 1 Then
            Dim strGroupSQL As String = " select usergroupno from syssetusergroup where employeeno ='" & Me.G_objService.LG_GetParaStr(101) & "'and usergroupno in('BMS-01')"
            Dim rs As AdoDB.Recordset = Me.G_objService.DB_ExecSelectSQL(strGroupSQL, False)
            ' rs.EOF means no BMS-01 row was found for the value of parameter 101; And evaluates
            ' both sides, and only "XX" is exempt.
            If rs.EOF And Me.G_objService.LG_GetParaStr(101) <> "XX" Then
                yk = "无权操作，只有财务组可点此按钮！"
                Return False
            End If
            Me.FirstSHFlag = 1
            Me.FirstSHPersonNo = Me.G_objService.LG_GetParaStr(101)
            Me.FirstSHTime = Now()
            If SHflag = 1 Then
                Me.InvoiceDate = Now()
            Else
                Me.InvoiceDate = CDate("1900-01-01")
            End If
        Else
            ' Allowed when the value of parameter 101 equals FirstSHPersonNo or one of the listed
            ' codes; anyone else is refused.
            If Me.FirstSHPersonNo = Me.G_objService.LG_GetParaStr(101) Or Me.G_objService.LG_GetParaStr(101) = "USR-F" Or Me.G_objService.LG_GetParaStr(101) = "XX" Or Me.G_objService.LG_GetParaStr(101) = "USR-H" Then
            Else
                yk = "你无权取消审核，请联系相应审核人进行取消审核！"
                Return False
            End If

            Me.FirstSHFlag = 0
            Me.FirstSHPersonNo = ""
            Me.FirstSHTime = CDate("1900-01-01")
            Me.InvoiceDate = CDate("1900-01-01")
        End If

        If Me.SaveToDB = True Then
        Else
            yk = MyBase.ErrorMessage
            Return False
        End If
        '费用的开票标志修改为Y
        Dim strsql = "select distinct AccountID from svcAccount where invoID =" & lInvoID
        ' Accounts on the invoice mirror the review state: PrintFlag takes SHflag, person and date
        ' are stamped or cleared, and InvoiceCode is copied from the invoice's AccountCode in both
        ' cases. Accounts that fail to load or save are skipped.
        Dim dtb As DataTable = Me.G_objService.DB_ExecSelectSQLTable(strsql, False)
        If dtb Is Nothing Then
        Else
            For rowindex = 0 To dtb.Rows.Count - 1 Step 1

                Dim Acc As New SvcAccount
                Call Acc.SetService(Me.G_objService)
                If Acc.LoadFromDB(Me.G_objService.SB_MyVal(dtb.Rows(rowindex)("AccountID").ToString)) Then

                    If SHflag = 1 Then
                        Acc.PrintFlag = SHflag
                        Acc.PrintPersonNo = Me.G_objService.LG_GetParaStr(101)
                        Acc.PrintDate = Now()
                        Acc.InvoiceCode = Me.AccountCode
                    Else
                        Acc.PrintFlag = SHflag
                        Acc.PrintPersonNo = ""
                        Acc.PrintDate = CDate("1900-01-01")
                        Acc.InvoiceCode = Me.AccountCode
                    End If

                    If Acc.SaveToDB Then
                        SysAccLog.AccountLog(Me.G_objService, Me.G_objService.SB_MyVal(dtb.Rows(rowindex)("AccountID").ToString), "将费用开票标志修改为" & IIf(SHflag = 0, "N", "Y"))
                    End If
                End If
            Next
        End If
        Return True

    End Function
    ''' <summary>
    ''' Second-level review needs FirstSHFlag other than 0 and refuses a repeat; unlike FirstInvSH
    ''' it changes no accounts and checks no permission.
    ''' </summary>
    Function SecondSH(lInvoID As Integer) As Boolean
        If Me.LoadFromDB(lInvoID) Then
        Else
            yk = MyBase.ErrorMessage
            Return False
        End If

        If Me.FirstSHFlag = 0 Then
            yk = "未进行一级审核，不能进行二级审核操作"
            Return False
        End If

        If Me.SecondSHFlag = 1 Then
            yk = "已审核，请勿重复操作"
            Return False
        End If

        Me.SecondSHFlag = 1
        Me.SecondSHPersonNo = Me.G_objService.LG_GetParaStr(101)
        Me.SecondSHTime = Now()

        If Me.SaveToDB = True Then
        Else
            yk = MyBase.ErrorMessage
            Return False
        End If

        Return True
    End Function
    ''' <summary>
    ''' Clears both review levels with no state or permission guard.
    ''' </summary>
    Function ReturnSH(lInvoID As Integer) As Boolean


        If Me.LoadFromDB(lInvoID) Then
        Else
            yk = MyBase.ErrorMessage
            Return False
        End If

        Me.FirstSHFlag = 0
        Me.SecondSHFlag = 0

        If Me.SaveToDB = True Then
        Else
            yk = MyBase.ErrorMessage
            Return False
        End If

        Return True
    End Function
    ''' <summary>
    ''' Returns a check-note code for a set of order fees, creating the note when needed. If any of
    ''' the fees' accounts already has CheckFlag 1, the code Fun_FMSCheckNote gives for the first
    ''' such row is returned and nothing is created. Otherwise a new SvcCheckNote is saved, one
    ''' detail is added per fee whose account is not checked, each such account is confirmed and
    ''' given the note code, and the note is recalculated.
    ''' </summary>
    Function MakeChkNote(strFeeIDs As String, lCurrencyType As Integer, cExchRate As Decimal, strObjNo As String, ByRef strCheckFlowNo As String) As Boolean
        strFeeIDs = ToIDList(strFeeIDs)

        Dim sSQL As String = ""
        sSQL = "select dbo.[Fun_FMSCheckNote](SvcAccount.AccountID,0) CHKNumber from SvcAccount "
        sSQL = sSQL & " inner join SvcOrderFee on SvcOrderFee.AccountID =SvcAccount.AccountID "
        sSQL = sSQL & " and SvcAccount.CheckFlag =1 "
        sSQL = sSQL & " and SvcOrderFee.OrderFeeID in(" & strFeeIDs & ")"

        Dim rsTmp As ADODB.Recordset
        rsTmp = Me.G_objService.DB_ExecSelectSQL(sSQL, False)

        If rsTmp.EOF = False Then
            strCheckFlowNo = Me.G_objService.SB_MyTrim(rsTmp.Fields("CHKNumber").Value)
            Return True
        End If

        Dim oChk As New SvcCheckNote
        Call oChk.SetService(Me.G_objService)
        Call oChk.ClearData(False)

        oChk.ObjStatus = AWSysBase.SysConst.SysObjStatusConstants.New1
        oChk.CheckNoteFlowCode = oChk.FlowNo(0)
        oChk.MakingPersonNo = Me.G_objService.LG_GetParaStr(101)
        oChk.MakingDate = Now()

        ' An empty parameter 100 falls back to the department "UTC".
        If Me.G_objService.LG_GetParaStr(100) <> "" Then
            oChk.DepartmentNo = Me.G_objService.LG_GetParaStr(100)
        Else
            oChk.DepartmentNo = "UTC"
        End If

        oChk.AirSeaType = 0
        oChk.ImExType = 0
        oChk.ChkCurrType = lCurrencyType
        oChk.ChkCdtDbtType = 0
        oChk.CheckNoteType = 0
        oChk.CheckObjectNo = strObjNo
        oChk.ISFMSFlag = 1


        If oChk.SaveToDB() = True Then
            Dim lIdx, lFeeID As Integer
            For lIdx = 1 To Me.G_objService.SB_SeperateGetCount(strFeeIDs, ",")
                ' strFeeIDs was normalized by ToIDList, so each item is numeric text and converts
                ' to Integer.
                lFeeID = Me.G_objService.SB_SeperateGetItem(strFeeIDs, lIdx, ",")
                Dim oFinFee As New FinFee
                Call oFinFee.SetService(Me.G_objService)
                If oFinFee.LoadFromDB(lFeeID) = True Then
                    Dim oDtl As New SvcCheckNoteDetail
                    Call oDtl.SetService(Me.G_objService)
                    Call oDtl.ClearData(False)

                    oDtl.ObjStatus = AWSysBase.SysConst.SysObjStatusConstants.New1
                    oDtl.AccountID = oFinFee.Obj_Acc.AccountID
                    oDtl.CheckNoteID = oChk.CheckNoteID
                    oDtl.CurrencyType = oFinFee.Obj_Acc.CurrencyType
                    oDtl.ExchRate = cExchRate
                    oDtl.MakingDate = Now()
                    oDtl.MakingPersonNo = Me.G_objService.LG_GetParaStr(101)
                    oDtl.FeeAmount = oFinFee.Obj_Acc.TotalFeeAmount
                    ' Accounts with CheckFlag 1 get no detail. For the others, a failed detail
                    ' save skips the account, while a failed account save returns False and leaves
                    ' the note and the earlier details saved.
                    If oFinFee.Obj_Acc.CheckFlag <> 1 Then
                        If oDtl.SaveToDB Then
                            oFinFee.Obj_Acc.CHKNumber = oChk.CheckNoteFlowCode
                            oFinFee.Obj_Acc.ConfirmFlag = 1
                            oFinFee.Obj_Acc.ConfirmPersonNo = Me.G_objService.LG_GetParaStr(101)
                            oFinFee.Obj_Acc.ConfirmDate = Now()
                            If Not oFinFee.SaveToDB() Then
                                yk = oFinFee.ErrorMessage
                                Return False
                            End If
                            oChk.RecalculateAccount(oChk.CheckNoteID, oFinFee.Obj_Acc.AccountID, 0)
                        End If
                    End If
                End If
            Next
            ' Recalculates the whole note once all details exist; a failure is written to the
            ' debug log with the note ID and returns False with yk left as it was.
            If Not oChk.RecalculateCheckNote(oChk.CheckNoteID, 0) Then
                Me.G_objService.Sys_WriteDebug("收付标志修改错误！", oChk.CheckNoteID)
                Return False
            End If

        Else
            yk = oChk.ErrorMessage
            Return False
        End If
        strCheckFlowNo = oChk.CheckNoteFlowCode
        Return True
    End Function
    ''' <summary>
    ''' Like GetGetFeeIDsByChkID but without the not-invoiced filter, and with an optional tax-rate
    ''' filter: a negative TaxRate returns fees of every rate.
    ''' </summary>
    Public Shared Function GetChkBreakFeeIDs(G_objService As AWSysBase.SysServer, lChkID As String, TaxRate As Integer) As String
        lChkID = ToIDList(lChkID)

        Dim sSQL As String = ""
        Dim strbuf As String = ""

        sSQL = "select SvcOrderFee.OrderFeeID from SvcCheckNoteDetail "
        sSQL = sSQL & " inner JOIN SvcAccount on SvcCheckNoteDetail.AccountID =SvcAccount.AccountID"
        sSQL = sSQL & " and  SvcCheckNoteDetail.CheckNoteID in( " & lChkID & ")"
        If TaxRate >= 0 Then
            sSQL += "   and SvcAccount.TaxRateType=' " & TaxRate & "' "
        End If
        sSQL = sSQL & " inner JOIN SvcOrderFee on SvcAccount.AccountID=SvcOrderFee.AccountID "


        Dim rs As AdoDB.Recordset
        rs = G_objService.DB_ExecSelectSQL(sSQL, False)

        Do Until rs.EOF
            strbuf = strbuf & G_objService.SB_MyTrim(rs.Fields("OrderFeeID").Value) & ","
            rs.MoveNext()
        Loop

        If strbuf.Length > 1 Then
            strbuf = Left(strbuf, strbuf.Length - 1)
        End If
        Return strbuf
    End Function


    ''' <summary>
    ''' Tests the loaded invoice against a combination of InvCheckItem bits and returns True as soon
    ''' as any requested condition holds, so bits combine as OR. Example: ApplyFlag1 Or PrintFlag1
    ''' is True when ApplyFlag is 1 or PrintFlag is 1. Bits with no test here, such as RedFlag,
    ''' ResetFlag, AccOverFlag, ExportFlag and PayFlag, never make it True. It reads Me's fields, so
    ''' LoadFromDB has to run first.
    ''' </summary>
    Public Function CheckInvItem(items As InvCheckItem) As Boolean

        ' None is -1, which has every bit set; without this early return it would satisfy every
        ' test below.
        If items = InvCheckItem.None Then
            Return False
        Else
            ' ApplyFlag
            If (items And InvCheckItem.ApplyFlag0) <> 0 Then
                If Me.ApplyFlag = 0 Then
                    Return True
                End If
            End If


            If (items And InvCheckItem.ApplyFlag1) <> 0 Then
                If Me.ApplyFlag = 1 Then
                    Return True
                End If
            End If


            If (items And InvCheckItem.ApplyFlag2) <> 0 Then
                If Me.ApplyFlag = 2 Then
                    Return True
                End If
            End If




            ' PrintFlag
            If (items And InvCheckItem.PrintFlag0) <> 0 Then
                If Me.PrintFlag = 0 Then
                    Return True
                End If
            End If


            If (items And InvCheckItem.PrintFlag1) <> 0 Then
                If Me.PrintFlag = 1 Then
                    Return True
                End If
            End If


            If (items And InvCheckItem.PrintFlag2) <> 0 Then
                If Me.PrintFlag = 2 Then
                    Return True
                End If
            End If

            ' TransFlag
            If (items And InvCheckItem.TransFlag0) <> 0 Then
                If Me.TransFlag = 0 Then
                    Return True
                End If
            End If


            If (items And InvCheckItem.TransFlag1) <> 0 Then
                If Me.TransFlag = 1 Then
                    Return True
                End If
            End If


            If (items And InvCheckItem.TransFlag2) <> 0 Then
                If Me.TransFlag = 2 Then
                    Return True
                End If
            End If

            ' DeleteFlag
            If (items And InvCheckItem.DeleteFlag0) <> 0 Then
                If Me.DeleteFlag = 0 Then
                    Return True
                End If
            End If

            If (items And InvCheckItem.DeleteFlag1) <> 0 Then
                If Me.DeleteFlag = 1 Then
                    Return True
                End If
            End If

            ' ReceiveFlag
            If (items And InvCheckItem.ReceiveFlag0) <> 0 Then
                If Me.ReceiveFlag = 0 Then
                    Return True
                End If
            End If

            If (items And InvCheckItem.ReceiveFlag1) <> 0 Then
                If Me.ReceiveFlag = 1 Then
                    Return True
                End If
            End If

            If (items And InvCheckItem.ReceiveFlag2) <> 0 Then
                If Me.ReceiveFlag = 2 Then
                    Return True
                End If
            End If


            ' InteriorInvoiceType
            If (items And InvCheckItem.InteriorInvoiceType0) <> 0 Then
                If Me.InteriorInvoiceType = 0 Then
                    Return True
                End If
            End If

            If (items And InvCheckItem.InteriorInvoiceType1) <> 0 Then
                If Me.InteriorInvoiceType = 1 Then
                    Return True
                End If
            End If

            If (items And InvCheckItem.InteriorInvoiceType2) <> 0 Then
                If Me.InteriorInvoiceType = 2 Then
                    Return True
                End If
            End If


            '  InvoiceType 
            If (items And InvCheckItem.InvoiceType0) <> 0 Then
                If Me.InvoiceType = 0 Then
                    Return True
                End If
            End If

            If (items And InvCheckItem.InvoiceType1) <> 0 Then
                If Me.InvoiceType = 1 Then
                    Return True
                End If
            End If

            If (items And InvCheckItem.InvoiceType2) <> 0 Then
                If Me.InvoiceType = 2 Then
                    Return True
                End If
            End If

            '  InvoiceSpecies
            If (items And InvCheckItem.InvoiceSpecies0) <> 0 Then
                If Me.InvoiceSpecies = 0 Then
                    Return True
                End If
            End If

            If (items And InvCheckItem.InvoiceSpecies1) <> 0 Then
                If Me.InvoiceSpecies = 1 Then
                    Return True
                End If
            End If

            Return False
        End If

    End Function

    ' 验证发票号为唯一
    Public Function CheckAccountCodeRepeat() As Boolean
        ' Returns True for an empty code; otherwise False when any other invoice of the same
        ' department has the same AccountCode, voided ones included, or when the query returns
        ' Nothing. Unlike invCode it compares the untrimmed code and is limited to one department.
        If String.IsNullOrEmpty(Me.AccountCode) Then
            Return True
        Else

            ' Every value goes through SB_FormatSQLString, and InvoiceID is compared as text so
            ' the current invoice does not match itself.
            Dim sql = String.Format("select top 1 1 from SvcInvoice where InvoiceID <> '' and InvoiceID <> '{0}' and AccountCode = '{1}' and DepartmentNo = '{2}'", G_objService.SB_FormatSQLString(Me.InvoiceID), G_objService.SB_FormatSQLString(Me.AccountCode), G_objService.SB_FormatSQLString(Me.DepartmentNo))
            Dim dt = G_objService.DB_ExecSelectSQLTable(sql, False)

            If IsNothing(dt) OrElse dt.Rows.Count > 0 Then
                yk = "发票号重复"
                Return False
            Else
                Return True
            End If

        End If
    End Function

    ' 获取收票信息
    Public Function GetBuyInvoicing() As List(Of AWFMSMain.Invoicing)
        ' Looks up invoicing data for this invoice's counterparty, AccountObjectNo.
        Return GetBuyInvoicing(Me.AccountObjectNo)
    End Function

    ' 获取收票信息
    Public Function GetBuyInvoicing(objectId As String) As List(Of AWFMSMain.Invoicing)
        ' An empty objectId returns this empty list; otherwise MTObject.GetInvoicing's list is
        ' returned as it comes.
        Dim lst As New List(Of AWFMSMain.Invoicing)
        If Not String.IsNullOrEmpty(objectId) Then
            Dim mt As New AWFMSMain.MTObject()
            mt.SetService(Me.G_objService)
            Return mt.GetInvoicing(objectId)
        End If
        Return lst
    End Function

    ''' <summary>
    ''' 发票总额由业务添加时执行函数(启用)
    ''' </summary>
    Function MakeBeforehand(lMyInvoiceID As Integer) As Boolean
        ' Recomputes the print state of the invoice recorded in SvcAccInvReal for this invoice's
        ' accounts. It counts that record's accounts whose InvoID is positive and differs from
        ' lMyInvoiceID: a count above 0 sets its PrintFlag to 2, otherwise PrintFlag, PrintDate
        ' and PrintPersonNo are reset. Only the first group is used when the accounts map to
        ' several SvcAccInvReal invoices, and every path that completes returns True.
        Dim strSQL As String = ""
        strSQL += vbCrLf & " select "
        strSQL += vbCrLf & " SvcAccInvReal.InvoiceId,count(SvcAccount.AccountID) as AccountID "
        strSQL += vbCrLf & " from  "
        strSQL += vbCrLf & "   SvcAccount  "
        strSQL += vbCrLf & "  inner join SvcAccInvReal on SvcAccount.AccountID=SvcAccInvReal.AccountId "
        strSQL += vbCrLf & " where SvcAccount.InvoID =" & lMyInvoiceID
        strSQL += vbCrLf & " group by SvcAccInvReal.InvoiceId"
        Dim dtb As DataTable = Me.G_objService.DB_ExecSelectSQLTable(strSQL, False)
        'lCountAcc 明细中费用条数 ，关联实收数据条数
        If dtb.Rows.Count > 0 Then
            Dim lCountAcc As Integer = Me.G_objService.SB_MyVal(dtb.Rows(0)("AccountID"))
            Dim lInvoiceId As Integer = Me.G_objService.SB_MyVal(dtb.Rows(0)("InvoiceId"))
            strSQL = ""
            strSQL += vbCrLf & " select"
            strSQL += vbCrLf & " SUM(CASE WHEN SvcAccount.InvoID>0 and SvcAccount.InvoID<>" & lMyInvoiceID & " THEN 1 ELSE 0 END)  AS  AccInvRealID"
            strSQL += vbCrLf & " from  "
            strSQL += vbCrLf & "   SvcAccInvReal  "
            strSQL += vbCrLf & "   INNER JOIN SvcAccount ON SvcAccInvReal.AccountId=SvcAccount.AccountID   "
            strSQL += vbCrLf & " where "
            ' The count covers every account of that SvcAccInvReal invoice still linked to
            ' another invoice than lMyInvoiceID. The flag is written to lInvoiceId, not to
            ' lMyInvoiceID.
            strSQL += vbCrLf & " SvcAccInvReal.InvoiceId =" & lInvoiceId
            dtb = Me.G_objService.DB_ExecSelectSQLTable(strSQL, False)
            If dtb.Rows.Count > 0 Then
                '此发票明细中费用被实收引用的总数量
                Dim lAccInvRealID As Integer = Me.G_objService.SB_MyVal(dtb.Rows(0)("AccInvRealID"))
                If lAccInvRealID > 0 Then
                    '赋值发票状态已打印已审批
                    Me.G_objService.DB_ExecUpdateSQL("update SvcInvoice set PrintFlag=2 where InvoiceId=" & lInvoiceId, False)
                Else
                    '赋值发票状态已打印未审批
                    Me.G_objService.DB_ExecUpdateSQL("update SvcInvoice set PrintFlag=0,PrintDate='',PrintPersonNo='' where InvoiceId=" & lInvoiceId, False)
                End If
            End If
        End If
        Return True
    End Function
    ''' <summary>
    ''' Sets or clears the business review of an invoice read straight from SvcInvoice rather than
    ''' into Me, so Me's fields are not changed. Only employee codes in the fixed list may act. It
    ''' needs a submitted invoice and refuses repeating the current state or a TransFlag of 1, then
    ''' writes flag, person and time with one UPDATE and logs the change.
    ''' </summary>
    Function BusinessInvSH(lInvoID As Integer, SHflag As Integer) As Boolean
        Dim strSQL As String = " select * from MTEmployee where EmployeeNo in('USR-A','USR-B','USR-C','USR-D','USR-E','USR-F','USR-G') and EmployeeNo ='" & Me.G_objService.LG_GetParaStr(101) & "'"

        Dim rs As AdoDB.Recordset = Me.G_objService.DB_ExecSelectSQL(strSQL, False)
        If rs.EOF Then
            yk = "无权操作，只有业务审核人可点此按钮！"
            Return False
        End If

        strSQL = "select * from SvcInvoice where InvoiceID=" & lInvoID
        Dim dtb As DataTable = Me.G_objService.DB_ExecSelectSQLTable(strSQL, False)
        If dtb Is Nothing Then
            yk = "未找到相关数据,无法完成相关操作！"
            Return False
        End If

        If Me.G_objService.SB_MyVal(dtb.Rows(0)("ApplyFlag")) = 0 Then
            yk = "未提交开票，不能进行审核操作！"
            Return False
        End If

        If Me.G_objService.SB_MyVal(dtb.Rows(0)("BusinessSHFlag")) = 1 And SHflag = 1 Then
            yk = "已审核，请勿重复操作！"
            Return False
        End If
        If Me.G_objService.SB_MyVal(dtb.Rows(0)("BusinessSHFlag")) = 0 And SHflag = 0 Then
            yk = "已取消审核，请勿重复操作！"
            Return False
        End If
        If Me.G_objService.SB_MyVal(dtb.Rows(0)("TransFlag")) = 1 Then
            yk = "发票已开票,不能进行审核操作！"
            Return False
        End If

        If SHflag = 1 Then
            Me.G_objService.DB_ExecUpdateSQL("update SvcInvoice set BusinessSHFlag=1,BusinessSHPersonNo='" & Me.G_objService.LG_GetParaStr(101) & "',BusinessSHTime='" & Now() & "' where InvoiceID=" & lInvoID, False)
        Else
            Me.G_objService.DB_ExecUpdateSQL("update SvcInvoice set BusinessSHFlag=0,BusinessSHPersonNo='',BusinessSHTime='" & CDate("1900-01-01") & "' where InvoiceID=" & lInvoID, False)
        End If

        Call SysAccLog.InvoiceLog(Me.G_objService, lInvoID, "将业务审核标志修改为" & IIf(SHflag = 0, "N", "Y"))

        Return True
    End Function


    ''' <summary>
    ''' Normalizes a caller's comma list into IDs for an IN clause: each token is trimmed and kept
    ''' only if it parses as Long, then re-emitted in canonical form. " 12, abc,,007 " becomes
    ''' "12,7"; Nothing, or a list with no valid token, gives an empty string. Negative numbers are
    ''' kept.
    ''' </summary>
    Private Shared Function ToIDList(strIDs As String) As String
        Dim lstIDs As New List(Of String)
        If strIDs IsNot Nothing Then
            For Each strItem As String In strIDs.Split(","c)
                Dim lID As Long
                If Long.TryParse(strItem.Trim(), lID) Then
                    lstIDs.Add(lID.ToString())
                End If
            Next
        End If
        Return String.Join(",", lstIDs)
    End Function

#Region "Enum"
    ''' <summary>
    ''' Bit flags for CheckInvItem: each member is a distinct power of two, so several can be
    ''' combined with Or, and the type is Long because the highest members exceed Integer's range.
    ''' None is -1.
    ''' </summary>
    Public Enum InvCheckItem As Long
        None = -1L
        ApplyFlag0 = 1L
        ApplyFlag1 = 2L
        ApplyFlag2 = 4L
        PrintFlag0 = 8L
        PrintFlag1 = 16L
        PrintFlag2 = 32L
        TransFlag0 = 64L
        TransFlag1 = 128L
        TransFlag2 = 256L
        DeleteFlag0 = 512L
        DeleteFlag1 = 1024L
        RedFlag0 = 2048L
        RedFlag1 = 4096L
        RedFlag2 = 8192L
        ReceiveFlag0 = 16384L
        ReceiveFlag1 = 32768L
        ReceiveFlag2 = 65536L
        ResetFlag0 = 131072L
        ResetFlag1 = 262144L
        AccOverFlag0 = 524288L
        AccOverFlag1 = 1048576L
        AccOverFlag2 = 2097152L
        InteriorInvoiceType0 = 4194304L
        InteriorInvoiceType1 = 8388608L
        InvoiceType0 = 16777216L
        InvoiceType1 = 33554432L
        InvoiceType2 = 67108864L
        InteriorInvoiceType2 = 134217728L
        ExportFlag0 = 268435456L
        ExportFlag1 = 536870912L
        ExportFlag2 = 1073741824L
        PayFlag0 = 2147483648L
        PayFlag1 = 4294967296L
        PayFlag2 = 8589934592L
        InvoiceSpecies0 = 17179869184L
        InvoiceSpecies1 = 34359738368L
    End Enum

#End Region
End Class
