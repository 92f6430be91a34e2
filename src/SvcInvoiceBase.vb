' Manages pre-invoices and the fee accounts linked to them, and turns them into actual invoices
' and reversing invoice pairs. Accounts are tied to a pre-invoice through SvcAccInvReal rows, or
' through SvcOrderFee.InvoiceID when InnerType is 170. They are tied to an actual invoice through
' SvcAccount.InvoID. After any change to those links the code calls RecalculateVerfiyInvoice and
' then, unless InvoiceType is 2, VerfiyInvoiceAccToInvoiceFee; the actual-invoice paths use
' RecalculateInvoice and InvoiceAccToInvoiceFeeNew in the same order. Many methods call LoadFromDB
' on Me and then copy or save Me, so the instance's fields are shared state that each call
' overwrites. Comma-separated ID strings go through ToIDList before they are placed into SQL text.
Imports ADODB
Imports AWFMSBase
Imports AWFMSMainBase
Imports AWSysBase
Imports AWSysBase.SysConst
Partial Public Class SvcInvoiceBase
    Inherits SvcInvoice
#Region "发票明细添加费用账单"
    ''' <summary>
    ''' 更新发票后的主题计费模式
    ''' </summary>
    ''' <param name="lMyInvoiceID"></param>
    ''' <param name="lMyAccountID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AddAccItemToVerfiyInvoice(ByVal lMyInvoiceID As Integer, ByVal lMyAccountID As Integer) As Boolean
        '检查结算单号
        Dim objExpense As AWFMSMainBase.SvcAccount
        objExpense = New AWFMSMainBase.SvcAccount
        objExpense.SetService(G_objService)
        ' Loads this instance from the invoice row, so every status check below reads the stored
        ' state of lMyInvoiceID. Nothing is written to the database until the InnerType 170 link
        ' step, so any failure before that leaves no trace apart from ErrorMessage.
        If LoadFromDB(lMyInvoiceID) = False Then
            ErrorMessage = "发票数据加载失败！"
            Return False
        Else
            ' Each of these gates rejects only when its flag is exactly 1. MakeProInvo can set
            ' PrintFlag to 2 when a pre-invoice is only partly converted, and that state passes
            ' this check.
            If ApplyFlag = 1 Then
                ErrorMessage = "发票已提交申请,当前阶段不能添加明细！"
                Return False
            End If
            If PrintFlag = 1 Then
                ErrorMessage = "发票已打印,当前阶段不能添加明细！"
                Return False
            End If
            If DeleteFlag = 1 Then
                ErrorMessage = "发票已作废,当前阶段不能添加明细！"
                Return False
            End If
            If ReceiveFlag = 1 Then
                ErrorMessage = "发票已签收,当前阶段不能添加明细！"
                Return False
            End If
            If TransFlag = 1 Then
                ErrorMessage = "发票已传输,当前阶段不能添加明细！"
                Return False
            End If
            If FirstSHFlag = 1 Then
                ErrorMessage = "发票已审核,当前阶段不能添加明细！"
                Return False
            End If
            Dim objAccount As SvcAccount
            ' The account is loaded into its own SvcAccount object so that its direction,
            ' currency, confirmation and InvoID can be compared with the invoice already held in
            ' Me.
            objAccount = New SvcAccount
            objAccount.SetService(G_objService)
            If objAccount.LoadFromDB(lMyAccountID) = False Then
                ErrorMessage = "费用数据加载失败！"
                Return False
            End If
            ' Unconfirmed accounts (ConfirmFlag 0) are refused. This is the same rule
            ' ChkFeeToInvoBase reports for a whole selection before a pre-invoice is built.
            If objAccount.ConfirmFlag = 0 Then
                ErrorMessage = "未确认费用，不能新增费用明细"
                Return False
            End If
            ' Direction must match only for InvoiceType 0 or 1. For other types, such as 2,
            ' accounts of both directions can sit on one invoice, and RecalculateVerfiyInvoice
            ' nets them by subtracting the rows whose direction differs from the invoice's.
            If InvoiceType = 0 Or InvoiceType = 1 Then
                If CreditDebitType <> objAccount.CreditDebitType Then
                    ErrorMessage = "国内发票收付方向需和发票收付方向一致！"
                    Return False
                End If
            End If
            ' Currency must match for every invoice type. RecalculateVerfiyInvoice adds the raw
            ' amounts together, so mixing currencies would merge unlike values.
            If CurrencyType <> objAccount.CurrencyType Then
                ErrorMessage = "同一张发票只能添加相同的币种的费用！"
                Return False
            End If
            ' A positive InvoID means the account is already attached to an actual invoice. The
            ' conversion methods in this class write the new invoice's ID into SvcAccount.InvoID.
            If objAccount.InvoID > 0 Then
                ErrorMessage = "当前费用已经开票发票中,不能够重复添加！"
                Return False
            End If
            '验证是否已经添加了同样的收据
            Dim strInvID As String = "select InvoiceID from svcorderfee where accountid=" & lMyAccountID
            Dim RST As ADODB.Recordset
            ' Reads the order-fee row of this account; the result is used only in the InnerType
            ' 170 branch below.
            RST = G_objService.DB_ExecSelectSQL(strInvID)
            ' Only for InnerType 170, and only when an order-fee row exists. If EOF is true in the
            ' 170 case, no link is written at all, yet the method still goes on to recalculate.
            If RST.EOF = False And InnerType = 170 Then
                ' A positive InvoiceID on the order-fee row means the fee is already on another
                ' receipt; Val turns a null or empty value into 0, which passes.
                If Val(RST.Fields("InvoiceID").Value) > 0 Then
                    ErrorMessage = "当前费用已经添加到收据中,不能够重复添加！"
                    Return False
                End If
                ' Writes this invoice into every SvcOrderFee row of the account. For InnerType 170
                ' this column is the link that RecalculateVerfiyInvoice and
                ' VerfiyInvoiceAccToInvoiceFee later join on.
                strInvID = "Update svcorderfee set InvoiceID=" & lMyInvoiceID & " where accountID =" & lMyAccountID
                If G_objService.DB_ExecUpdateSQL(strInvID) = False Then
                    ErrorMessage = "收据添加费用失败！"
                    Return False
                End If
            End If
            ' Every other InnerType links through a new SvcAccInvReal row, and the recalculation
            ' and detail queries join on that table instead.
            If InnerType <> 170 Then
                Dim objfeeobj As SvcAccInvReal
                objfeeobj = New SvcAccInvReal
                objfeeobj.SetService(G_objService)
                objfeeobj.ObjStatus = SysObjStatusConstants.S0_New
                objfeeobj.AccountId = lMyAccountID
                objfeeobj.InvoiceId = lMyInvoiceID
                objfeeobj.SaveToDB()
            End If
            ''更新发票信息
            If RecalculateVerfiyInvoice(lMyInvoiceID) = False Then
                ' Links written above stay in place when recalculation fails; only ErrorMessage,
                ' set inside RecalculateVerfiyInvoice, reports the failure.
                Return False
            Else
                '更新发票明细
                If Me.InvoiceType <> 2 Then
                    ' Detail lines are rebuilt only after the totals are recalculated. InvoiceType
                    ' 2 invoices keep no generated SvcInvoiceFee lines from this path.
                    If VerfiyInvoiceAccToInvoiceFee(lMyInvoiceID) = False Then
                        Return False
                    End If
                End If
                ' Success means the link exists, the header totals were saved and, when
                ' applicable, the detail lines were regenerated.
                Return True
            End If
        End If
    End Function
#End Region
#Region "费用确认生成预票"
    ''' <summary>
    ''' Checks a set of order-fee IDs before a pre-invoice is made from them. Instead of stopping at
    ''' the first problem, it appends every failed rule to ErrorMessage with &lt;BR&gt; separators,
    ''' so the caller can show all reasons at once. ExchRate is checked only for zero. Returns True
    ''' only when no rule added text.
    ''' </summary>
    Public Function ChkFeeToInvoBase(ByVal strFeeIDs As String, ByVal lAccountType As Integer, ByVal lCurrtype As Integer, ByVal ExchRate As Decimal) As Boolean
        Dim strSQLQuery As String
        Dim RST As ADODB.Recordset
        ' Only an empty string is caught here. A string of commas or blanks, such as " , ", passes
        ' this test, but ToIDList then throws ArgumentException because an empty item cannot be
        ' parsed.
        If strFeeIDs.Length <= 0 Then
            ErrorMessage = "无有效费用，不能开票"
            Return False
        End If
        ' After ToIDList, " 5, 6" becomes "5,6", and any item that is not an integer throws. Only
        ' digits, minus signs and commas reach the IN clauses below.
        strFeeIDs = ToIDList(strFeeIDs)
        strSQLQuery = ""
        ' Cleared here because the final Length test decides the result; a message left over from
        ' an earlier call would otherwise make this check fail.
        Me.ErrorMessage = ""
        If ExchRate = 0 Then Me.ErrorMessage = Me.ErrorMessage & "汇率不能为0<BR>"
        '检查是否都已经确认费用
        strSQLQuery = "select  SvcAccount.ConfirmFlag from SvcOrderFee "
        ' Every check uses an inner join with AccountID>-1 in the join condition, so order fees
        ' without a matching account are ignored by all of the rules.
        strSQLQuery = strSQLQuery & " inner join SvcAccount on SvcOrderFee.AccountID =SvcAccount.AccountID"
        strSQLQuery = strSQLQuery & " And SvcOrderFee.AccountID>-1 "
        strSQLQuery = strSQLQuery & " and SvcAccount.ConfirmFlag=0 "
        strSQLQuery = strSQLQuery & " And  SvcOrderFee.OrderFeeID in (" & strFeeIDs & ")"
        RST = G_objService.DB_ExecSelectSQL(strSQLQuery)
        ' Any returned row is an account with ConfirmFlag 0 among the selected fees.
        If RST.RecordCount > 0 Then
            Me.ErrorMessage = Me.ErrorMessage & "费用未确认<BR>"
        End If
        '检查币制是否一致
        strSQLQuery = "select SvcAccount.CurrencyType from SvcOrderFee "
        strSQLQuery = strSQLQuery & " inner join SvcAccount on SvcOrderFee.AccountID =SvcAccount.AccountID"
        strSQLQuery = strSQLQuery & " And SvcOrderFee.AccountID>-1 "
        strSQLQuery = strSQLQuery & " And  SvcOrderFee.OrderFeeID in (" & strFeeIDs & ")"
        ' Grouping by currency returns one row per distinct currency. Fees in currencies 0 and 1
        ' give two rows and trigger the message.
        strSQLQuery = strSQLQuery & " Group By SvcAccount.CurrencyType "
        RST = G_objService.DB_ExecSelectSQL(strSQLQuery)
        If RST.RecordCount > 1 Then
            Me.ErrorMessage = Me.ErrorMessage & "费用币制不一致<BR>"
        End If
        '检查费用对象是否一致
        strSQLQuery = "select SvcAccount.FeeObjectNo from SvcOrderFee "
        strSQLQuery = strSQLQuery & " inner join SvcAccount on SvcOrderFee.AccountID =SvcAccount.AccountID"
        strSQLQuery = strSQLQuery & " And SvcOrderFee.AccountID>-1 "
        strSQLQuery = strSQLQuery & " And  SvcOrderFee.OrderFeeID in (" & strFeeIDs & ")"
        ' Same grouping technique for FeeObjectNo: more than one distinct fee object among the
        ' selection is reported.
        strSQLQuery = strSQLQuery & " Group By SvcAccount.FeeObjectNo "
        RST = G_objService.DB_ExecSelectSQL(strSQLQuery)
        If RST.RecordCount > 1 Then
            Me.ErrorMessage = Me.ErrorMessage & "费用对象未统一<BR>"
        End If
        strSQLQuery = "select SvcAccount.InnerFeeType from SvcOrderFee "
        strSQLQuery = strSQLQuery & " inner join SvcAccount on SvcOrderFee.AccountID =SvcAccount.AccountID"
        ' Any selected account with a non-zero InnerFeeType is reported.
        strSQLQuery = strSQLQuery & " And SvcOrderFee.AccountID>-1 And SvcAccount.InnerFeeType<>0 "
        strSQLQuery = strSQLQuery & " And  SvcOrderFee.OrderFeeID in (" & strFeeIDs & ")"
        RST = G_objService.DB_ExecSelectSQL(strSQLQuery)
        If RST.RecordCount > 0 Then
            Me.ErrorMessage = Me.ErrorMessage & "费用不是外部结算类型<BR>"
            '检查费用性质是否一致，不一致不能合并开票
        End If
        ''入预票的不能直接转
        strSQLQuery = "select SvcAccInvReal.InvoiceId from SvcOrderFee "
        strSQLQuery = strSQLQuery & " inner join SvcAccount on SvcOrderFee.AccountID =SvcAccount.AccountID"
        ' Fees already linked to a pre-invoice with a positive ID are reported. The message sends
        ' the user to that pre-invoice instead of creating a second link.
        strSQLQuery = strSQLQuery & " inner join SvcAccInvReal on SvcAccInvReal.AccountId=SvcAccount.AccountID"
        strSQLQuery = strSQLQuery & " And SvcOrderFee.AccountID>-1  and SvcAccInvReal.InvoiceId>0"
        strSQLQuery = strSQLQuery & " And  SvcOrderFee.OrderFeeID in (" & strFeeIDs & ")"
        RST = G_objService.DB_ExecSelectSQL(strSQLQuery)
        If RST.RecordCount > 0 Then
            Me.ErrorMessage = Me.ErrorMessage & "费用入预票，请进入预票后根据对账单号查找！<BR>"
        End If
        ' The header line is placed in front only when at least one rule fired, so an empty
        ' ErrorMessage exactly means success.
        If Me.ErrorMessage.Length > 0 Then
            Me.ErrorMessage = "请检查所选费用！<BR>" & Me.ErrorMessage
            Return False
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' Builds pre-invoices from the selected order fees, copying header data from the template
    ''' invocie. It makes one invoice per distinct (currency, tax rate type) group of still-unlinked
    ''' accounts. Returns the new invoice IDs joined by commas and, through InvocieCode, their codes
    ''' in the same order. On failure paths the Boolean False is returned from a String function, so
    ''' callers receive the text "False".
    ''' </summary>
    Public Function MakeVerfiyInvoBase(ByVal G_objService As SysServer, ByVal strFeeIDs As String, ByVal invocie As SvcInvoice, ByRef InvocieCode As String) As String

        '同一张账单里面，只能是一个付款对象和一个收款对象
        '注意！！！！可能会产生多发票

        '1、解析所选账单(付款方收款方)
        Dim strMainID As String = ""
        ' The service passed in is installed on this instance, and the same parameter is used for
        ' every query and new object below.
        SetService(G_objService)
        strFeeIDs = ToIDList(strFeeIDs)
        Dim strMyInvoceCode As String = ""
        Dim sql As String = ""
        ''把需要的字段都提出来
        sql = "   select  SvcAccount.CurrencyType,isnull(SvcAccount.TaxRateType,1000) TaxRateType,"
        sql = sql & vbCrLf & " sum(isnull( (case when svcaccount.CreditDebitType =1 then SvcAccount.TotalFeeAmount else -SvcAccount.TotalFeeAmount end),0)) TotalFeeAmount, "
        sql = sql & vbCrLf & "  (case when sum(case when innertype =200 then 1 else 0 end)>0 then 1 else 0 end) WMS ,"
        sql = sql & vbCrLf & " (case when sum(case when innertype =100 then 1 else 0 end)>0 then 1 else 0 end) TMS ,"
        sql = sql & vbCrLf & " (case when sum(case when innertype =0 then 1 else 0 end)>0 then 1 else 0 end) FMS "
        sql = sql & vbCrLf & "  from SvcOrderFee"
        sql = sql & vbCrLf & " inner join SvcAccount on SvcOrderFee.AccountID=SvcAccount.AccountID  "
        sql = sql & vbCrLf & "  left join SvcAccInvReal on SvcAccInvReal.AccountId=SvcAccount.AccountID"
        ' The left join plus IS NULL keeps only accounts that have no SvcAccInvReal row yet, so
        ' fees already on a pre-invoice are skipped rather than linked twice.
        sql = sql & vbCrLf & "  where SvcAccInvReal.AccountId Is null "
        sql = sql & vbCrLf & " and SvcOrderFee.orderfeeID in(" & strFeeIDs & ")"
        sql = sql & vbCrLf & "group by SvcAccount.CurrencyType,isnull(SvcAccount.TaxRateType,1000)"
        Dim table As System.Data.DataTable
        table = G_objService.DB_ExecSelectSQLTable(sql)
        ' STUFF over FOR XML PATH('') concatenates the distinct check-note flow codes of all
        ' selected fees as ",A,B", and STUFF removes the first character, giving "A,B". The query
        ' returns a single row, and that row is shared by every invoice created below.
        sql = " select STUFF( (SELECT distinct ',' +  SvcCheckNote.CheckNoteFlowCode   FROM SvcAccount"
        sql = sql & vbCrLf & " inner join SvcOrderFee on SvcAccount.AccountID=SvcOrderFee.AccountID"
        sql = sql & vbCrLf & " inner join SvcCheckNoteDetail on SvcCheckNoteDetail.AccountID=SvcAccount.AccountID"
        sql = sql & vbCrLf & " inner join SvcCheckNote on SvcCheckNote.CheckNoteID=SvcCheckNoteDetail.CheckNoteID    "
        sql = sql & vbCrLf & " WHERE SvcOrderFee.orderfeeID in(" & strFeeIDs & ")"
        sql = sql & vbCrLf & " FOR XML path('')),1,1,'') as CheckNoteCode"
        Dim table1 As System.Data.DataTable
        table1 = G_objService.DB_ExecSelectSQLTable(sql)
        ' Each grouped row becomes a separate pre-invoice, so a selection spanning two currencies
        ' or two tax rate types yields two invoices and two IDs in the result.
        If table IsNot Nothing And table.Rows.Count > 0 Then
            For i = 0 To table.Rows.Count - 1

                Dim objMainfee As New SvcInvoice
                objMainfee.SetService(G_objService)
                objMainfee.ClearData(False)
                objMainfee.ObjStatus = SysObjStatusConstants.S0_New
                ' The tax rate comes from the group key, so it is 1000 for accounts stored without
                ' a tax rate type; the next check relies on that value.
                objMainfee.TaxRate = table.Rows(i)("TaxRateType").ToString()
                ' Pre-invoice codes come from YFlowNo; the actual-invoice paths further down use
                ' FlowNo instead.
                objMainfee.InvoiceCode = objMainfee.YFlowNo()
                objMainfee.InnerType = 2
                objMainfee.InvoiceType = invocie.InvoiceType
                ' A group at tax code 1000 takes InvoiceType 0; the template stays as it is.
                If objMainfee.TaxRate = 1000 Then
                    objMainfee.InvoiceType = 0
                End If
                ' Header fields are copied from the template invocie; only the tax rate, currency
                ' and service flags vary from group to group.
                objMainfee.AccountObjectNo = invocie.AccountObjectNo
                objMainfee.OverObject = invocie.OverObject
                objMainfee.USDExchangeRate = invocie.USDExchangeRate
                objMainfee.InvoiceNote = invocie.InvoiceNote
                objMainfee.ObjectName = objMainfee.GetMTObjectName(invocie.OverObject)
                objMainfee.CurrencyType = table.Rows(i)("CurrencyType").ToString()
                ' The values read with parameter keys 100 and 101 are stored as department number
                ' and person number on every record this class creates.
                objMainfee.DepartmentNo = G_objService.LG_GetParaStr(100)
                objMainfee.MakingPersonNo = G_objService.LG_GetParaStr(101)
                objMainfee.MakingDate = Now
                objMainfee.LatestDate = Now
                objMainfee.LatestPersonNo = G_objService.LG_GetParaStr(101)
                objMainfee.KPDepartmentNo = invocie.KPDepartmentNo
                objMainfee.Cumulativesum = invocie.Cumulativesum
                objMainfee.TaxCode = invocie.TaxCode
                objMainfee.TaxAddress = invocie.TaxAddress
                objMainfee.RMBBankCode = invocie.RMBBankCode
                objMainfee.RMBBankName = invocie.RMBBankName
                ' Direction is fixed to 1 whatever the sign of the group's net amount.
                objMainfee.CreditDebitType = 1
                objMainfee.ChkNoteFlowCode = G_objService.SB_MyTrim(table1.Rows(0)("CheckNoteCode"))
                objMainfee.InteriorInvoiceType = 0
                objMainfee.InvoiceSpecies = invocie.InvoiceSpecies
                objMainfee.ISTMSFlag = table.Rows(i)("TMS").ToString()
                objMainfee.ISWMSFlag = table.Rows(i)("WMS").ToString()
                objMainfee.ISFMSFlag = table.Rows(i)("FMS").ToString()
                objMainfee.ApplyDate = Now
                ' Created already submitted (ApplyFlag 1). AddAccItemToVerfiyInvoice therefore
                ' refuses to add more accounts to these invoices, and the conversion methods
                ' accept them because they require a non-zero ApplyFlag.
                objMainfee.ApplyFlag = 1
                objMainfee.ApplyPersonNo = G_objService.LG_GetParaStr(101)
                ' Accounts are linked only when the header saved. If the save fails, the loop
                ' still appends objMainfee.InvoiceID and its code to the result strings below.
                If objMainfee.SaveToDB = True Then
                    ''写记录到结算单
                    sql = ""
                    sql = sql & vbCrLf & " select  SvcAccount.accountID from svcorderfee "
                    sql = sql & vbCrLf & " inner join SvcAccount on SvcOrderFee.AccountID=SvcAccount.AccountID  "
                    sql = sql & vbCrLf & "  left join SvcAccInvReal on SvcAccInvReal.AccountId=SvcAccount.AccountID"
                    sql = sql & vbCrLf & "  where SvcAccInvReal.AccountId Is null "
                    sql = sql & vbCrLf & " and SvcOrderFee.orderfeeID in(" & strFeeIDs & ")"
                    ' Selects the still-unlinked accounts of the current group. This matches on
                    ' currency and on isnull(TaxRateType,0), whereas the grouping query mapped
                    ' null to 1000.
                    sql = sql & vbCrLf & " and SvcAccount.CurrencyType=" & table.Rows(i)("CurrencyType").ToString() & " and isnull(SvcAccount.TaxRateType,0)='" & table.Rows(i)("TaxRateType").ToString() & "'"
                    Dim table2 As System.Data.DataTable
                    table2 = G_objService.DB_ExecSelectSQLTable(sql)
                    If table2.Rows.Count > 0 Then
                        For a = 0 To table2.Rows.Count - 1
                            ' Each matched account gets a link row to the new invoice, and its
                            ' ProInvoceID is set to the same ID. The link row also takes it out of
                            ' the IS NULL filter, so a later group or rerun will not pick it
                            ' again.
                            Dim acc As New SvcAccInvReal
                            acc.SetService(G_objService)
                            acc.ObjStatus = SysObjStatusConstants.S0_New
                            acc.AccountId = table2.Rows(a)("accountID").ToString()
                            acc.InvoiceId = objMainfee.InvoiceID
                            acc.SaveToDB()
                            G_objService.DB_ExecUpdateSQL(" update  SvcAccount set ProInvoceID ='" & objMainfee.InvoiceID & "' where accountID='" & table2.Rows(a)("accountID").ToString() & "'")
                        Next
                    End If
                    ' Totals and then detail lines are computed from the links just written, in
                    ' the same order as in AddAccItemToVerfiyInvoice. A failure returns at once,
                    ' and invoices already created for earlier groups remain.
                    If RecalculateVerfiyInvoice(objMainfee.InvoiceID) = False Then
                        Return False
                    Else
                        If objMainfee.InvoiceType <> 2 Then
                            If VerfiyInvoiceAccToInvoiceFee(objMainfee.InvoiceID) = False Then
                                Return False
                            End If
                        End If
                    End If
                End If
                ' Both lists collect a trailing comma after each entry; the code after the loop
                ' removes the last one.
                strMainID = strMainID & objMainfee.InvoiceID & ","
                strMyInvoceCode = strMyInvoceCode & objMainfee.InvoiceCode & ","
            Next
        Else
            ' No grouped row means that every selected fee is already linked to a pre-invoice or
            ' that no selected fee has an account.
            ErrorMessage = "未找到可转预票的费用，请查询所选是否正确，或者寻求管理员的帮助！"
            Return False
        End If

        ' Left$ drops the trailing comma: "15,16," becomes "15,16", and the codes are trimmed the
        ' same way.
        InvocieCode = Left$(strMyInvoceCode, Len(strMyInvoceCode) - 1)
        Return Left$(strMainID, Len(strMainID) - 1)
    End Function
#End Region
#Region "更新预票明细"
    '由于有这个阶段的发票数据与费用是1对多的情况，直接处理费用数据的Feetype。情况贬值
    Public Function VerfiyInvoiceAccToInvoiceFee(ByVal lMyInvoiceID As Integer, Optional ByVal strFeeName As String = "") As Boolean
        SetService(G_objService)
        ' Me must hold this invoice, because Cumulativesum and InnerType below shape the query.
        ' The load result is not checked here.
        LoadFromDB(lMyInvoiceID)
        ' Existing lines are deleted before rebuilding, so the result is always a fresh set. Lines
        ' edited by hand are lost, and if a later save fails the invoice is left with only the
        ' lines saved so far.
        Dim sql As String = "Delete from SvcInvoiceFee where InvoiceID=" & lMyInvoiceID
        G_objService.DB_ExecUpdateSQL(sql)
        Dim strSQLQuery As String = ""
        strSQLQuery = strSQLQuery & "    select SvcAccount.CreditDebitType,SvcAccount.TaxRateType,"
        strSQLQuery = strSQLQuery & "  sum(isnull(SvcAccount.TotalFeeAmount,0)) TotalFeeAmount,isnull(SvcAccount.TaxRateType,0)TaxAmount  ,"
        ' Cumulativesum 0 keeps separate lines per unit price and derives Unit as amount divided
        ' by price. Accounts of 300 and 500 at price 100 merge into one line with Unit 8.
        ' TotalAmount multiplies each amount by its exchange rate, treating null or 0 as 1, and
        ' rounds to 2 decimals: 100 at 7.1 plus 50 at 0 gives 760.
        If Me.Cumulativesum = 0 Then
            strSQLQuery = strSQLQuery & "     SvcAccount.UnitPrice,(sum(isnull(SvcAccount.TotalFeeAmount,0))/SvcAccount.UnitPrice) Unit ,"
            strSQLQuery = strSQLQuery & " isnull(MTFeeType.OPSubjectCode,'') FeeTypeNameC,ROUND(sum(isnull(( case when isnull(SvcAccount.ExchangeRate,1) =0 then 1 else isnull(SvcAccount.ExchangeRate,1) end) *SvcAccount.TotalFeeAmount,0)),2) TotalAmount"
            strSQLQuery = strSQLQuery & " from SvcAccount"
            strSQLQuery = strSQLQuery & " inner join SvcOrderFee on SvcOrderFee.AccountID =  SvcAccount.AccountID"
            strSQLQuery = strSQLQuery & " inner join  SvcAccInvReal on SvcAccInvReal.AccountId=SvcAccount.AccountID"
            strSQLQuery = strSQLQuery & " left join MTFeeType on MTFeeType.FeeTypeNo =SvcAccount.FeeTypeNo "
            strSQLQuery = strSQLQuery & " where  SvcAccount.TotalFeeAmount<>0 and SvcAccInvReal.InvoiceId= " & lMyInvoiceID
            strSQLQuery = strSQLQuery & "  group by SvcAccount.CreditDebitType,SvcAccount.TaxRateType,isnull(MTFeeType.OPSubjectCode,''),SvcAccount.UnitPrice "
        ElseIf Me.Cumulativesum = 1 Then
            ' Cumulativesum 1 sums the units and derives the price as total amount divided by
            ' total units. 3 units for 300 plus 2 units for 200 gives Unit 5 and UnitPrice 100.
            strSQLQuery = strSQLQuery & "    sum(SvcAccount.Unit) Unit,(sum(isnull(SvcAccount.TotalFeeAmount,0))/ sum(SvcAccount.Unit))  UnitPrice,"
            strSQLQuery = strSQLQuery & " isnull(MTFeeType.OPSubjectCode,'') FeeTypeNameC,ROUND(sum(isnull(( case when isnull(SvcAccount.ExchangeRate,1) =0 then 1 else isnull(SvcAccount.ExchangeRate,1) end) *SvcAccount.TotalFeeAmount,0)),2) TotalAmount"
            strSQLQuery = strSQLQuery & " from SvcAccount"
            strSQLQuery = strSQLQuery & " inner join SvcOrderFee on SvcOrderFee.AccountID =  SvcAccount.AccountID"
            strSQLQuery = strSQLQuery & " inner join  SvcAccInvReal on SvcAccInvReal.AccountId=SvcAccount.AccountID"
            strSQLQuery = strSQLQuery & " left join MTFeeType on MTFeeType.FeeTypeNo =SvcAccount.FeeTypeNo "
            strSQLQuery = strSQLQuery & " where SvcAccount.TotalFeeAmount<>0 and  SvcAccInvReal.InvoiceId= " & lMyInvoiceID
            strSQLQuery = strSQLQuery & "  group by SvcAccount.CreditDebitType,SvcAccount.TaxRateType,isnull(MTFeeType.OPSubjectCode,'') "
        Else
            ' Any other Cumulativesum value prints one unit whose price is the whole unconverted
            ' amount of the group.
            strSQLQuery = strSQLQuery & "  1  Unit,sum(isnull(SvcAccount.TotalFeeAmount,0))  UnitPrice,"
            strSQLQuery = strSQLQuery & " isnull(MTFeeType.OPSubjectCode,'') FeeTypeNameC,ROUND(sum(isnull(( case when isnull(SvcAccount.ExchangeRate,1) =0 then 1 else isnull(SvcAccount.ExchangeRate,1) end) *SvcAccount.TotalFeeAmount,0)),2) TotalAmount"
            strSQLQuery = strSQLQuery & " from SvcAccount"
            strSQLQuery = strSQLQuery & " inner join SvcOrderFee on SvcOrderFee.AccountID =  SvcAccount.AccountID"
            strSQLQuery = strSQLQuery & " inner join  SvcAccInvReal on SvcAccInvReal.AccountId=SvcAccount.AccountID"
            strSQLQuery = strSQLQuery & " left join MTFeeType on MTFeeType.FeeTypeNo =SvcAccount.FeeTypeNo "
            strSQLQuery = strSQLQuery & " where SvcAccount.TotalFeeAmount<>0 and  SvcAccInvReal.InvoiceId= " & lMyInvoiceID
            strSQLQuery = strSQLQuery & "  group by SvcAccount.CreditDebitType,SvcAccount.TaxRateType,isnull(MTFeeType.OPSubjectCode,'')"

        End If
        ' InnerType 170 replaces the query built above. It finds accounts through
        ' SvcOrderFee.InvoiceID, which AddAccItemToVerfiyInvoice writes for that type, and always
        ' groups per unit price like Cumulativesum 0.
        If Me.InnerType = 170 Then
            strSQLQuery = "    select SvcAccount.CreditDebitType,SvcAccount.TaxRateType,"
            strSQLQuery = strSQLQuery & "  sum(isnull(SvcAccount.TotalFeeAmount,0)) TotalFeeAmount,isnull(SvcAccount.TaxRateType,0)TaxAmount  ,"
            strSQLQuery = strSQLQuery & "     SvcAccount.UnitPrice,(sum(isnull(SvcAccount.TotalFeeAmount,0))/SvcAccount.UnitPrice) Unit ,"
            strSQLQuery = strSQLQuery & " isnull(MTFeeType.OPSubjectCode,'') FeeTypeNameC,ROUND(sum(isnull(( case when isnull(SvcAccount.ExchangeRate,1) =0 then 1 else isnull(SvcAccount.ExchangeRate,1) end) *SvcAccount.TotalFeeAmount,0)),2) TotalAmount"
            strSQLQuery = strSQLQuery & " from SvcAccount"
            strSQLQuery = strSQLQuery & " inner join SvcOrderFee on SvcOrderFee.AccountID =  SvcAccount.AccountID"
            strSQLQuery = strSQLQuery & " left join MTFeeType on MTFeeType.FeeTypeNo =SvcAccount.FeeTypeNo "
            strSQLQuery = strSQLQuery & " where  SvcAccount.TotalFeeAmount<>0 and SvcOrderFee.InvoiceID= " & lMyInvoiceID
            strSQLQuery = strSQLQuery & "  group by SvcAccount.CreditDebitType,SvcAccount.TaxRateType,isnull(MTFeeType.OPSubjectCode,''),SvcAccount.UnitPrice "
        End If
        Dim table As System.Data.DataTable
        table = G_objService.DB_ExecSelectSQLTable(strSQLQuery)
        ' Each grouped row becomes one new SvcInvoiceFee. FeeAmount and PrintAmount both take the
        ' exchange-converted TotalAmount, not the raw TotalFeeAmount.
        For Each rOW As DataRow In table.Rows
            Dim bojb As New SvcInvoiceFee
            bojb.SetService(G_objService)
            bojb.ObjStatus = SysObjStatusConstants.S0_New
            bojb.ClearData(False)
            bojb.CreditDebitType = rOW("CreditDebitType")
            bojb.FeeAmount = rOW("TotalAmount")
            bojb.TaxAmount = rOW("TaxAmount")
            bojb.InvoiceID = lMyInvoiceID
            bojb.PrintAmount = rOW("TotalAmount")
            bojb.UnitPrice = rOW("UnitPrice")
            bojb.Unit = rOW("Unit")
            ' TaxAmount is assigned twice; the value that is saved comes from the raw TaxRateType
            ' column, not from the isnull form read a few lines earlier.
            bojb.TaxAmount = rOW("TaxRateType")
            bojb.BLCode = ""
            bojb.FeeNote = ""
            bojb.LatestDate = Now
            bojb.LatestPersonNo = G_objService.LG_GetParaStr(101)
            bojb.MakingDate = Now
            bojb.MakingPersonNo = G_objService.LG_GetParaStr(101)
            ' A non-empty strFeeName is printed on every line. Otherwise each line shows the fee
            ' type's OPSubjectCode, or an empty string when the fee type has none.
            If strFeeName <> "" Then
                bojb.PrintFeeName = strFeeName
            Else
                bojb.PrintFeeName = rOW("FeeTypeNameC")
            End If
            ' Stops at the first failed save; lines saved before it stay, and the old lines are
            ' already gone.
            If bojb.SaveToDB() = False Then
                ErrorMessage = "合并数据保存失败,请尝试重新操作！"
                Return False
            End If
        Next
        Return True
    End Function
    ''' <summary>
    ''' Recomputes the pre-invoice header totals from all accounts currently linked to it and saves
    ''' Me. Rows whose direction equals the invoice's CreditDebitType are added and all others
    ''' subtracted. The totals are rebuilt from zero, so calling it repeatedly gives the same
    ''' result.
    ''' </summary>
    Public Function RecalculateVerfiyInvoice(ByVal lMyInvoiceID As Integer, Optional ByVal lChangeDirectFlag As Integer = 0) As Boolean
        If LoadFromDB(lMyInvoiceID) = False Then
            ErrorMessage = "发票数据加载失败！"
            Return False
        Else
            '读取单证数据
            Dim sql As String = ""
            ' InnerType 170 invoices find their accounts through svcorderfee.InvoiceID; all others
            ' use the SvcAccInvReal link table.
            If InnerType = 170 Then
                sql = "select SvcAccount.* from SvcAccount inner join svcorderfee on svcorderfee.accountid=svcaccount.accountID where  InvoiceID=" & lMyInvoiceID
            Else
                sql = "select SvcAccount.* from SvcAccount inner join SvcAccInvReal on SvcAccInvReal.AccountId =SvcAccount.AccountID where SvcAccInvReal.InvoiceId=" & lMyInvoiceID
            End If
            Dim pTable As System.Data.DataTable
            pTable = G_objService.DB_ExecSelectSQLTable(sql)
            '收款
            Dim query = From row As DataRow In pTable Where row.Field(Of Integer)("CreditDebitType") = CreditDebitType
            Dim rowstmp = From row As DataRow In query Select row
            ' Reset before summing so that stale values loaded from the row play no part in the
            ' new totals.
            TotalFeeAmount = 0.0
            TotalTaxAmount = 0.0
            OverFeeAmount = 0.0
            ' For InvoiceType 2, tax is summed in the account currency. For other types, tax is
            ' multiplied by the exchange rate like OverFeeAmount, while TotalFeeAmount stays
            ' unconverted in both branches.
            If InvoiceType = 2 Then
                If rowstmp.Count > 0 Then
                    rowstmp.ToList().ForEach(Sub(x)
                                                 TotalFeeAmount = TotalFeeAmount + x.Field(Of Decimal)("TotalFeeAmount")
                                                 TotalTaxAmount = TotalTaxAmount + x.Field(Of Decimal)("TaxAmount")
                                                 ' OverFeeAmount is the converted amount, using a
                                                 ' rate of 1 when the rate is not positive, and it is
                                                 ' rounded after each row. Invoice direction 1 with
                                                 ' row 100 at rate 7 in direction 1 and row 30 at
                                                 ' rate 7 in direction 0 gives Total 70 and
                                                 ' OverFeeAmount 700 - 210 = 490.
                                                 OverFeeAmount = Math.Round(OverFeeAmount + x.Field(Of Decimal)("TotalFeeAmount") * IIf(x.Field(Of Decimal)("ExchangeRate") > 0, _
                                                 x.Field(Of Decimal)("ExchangeRate"), 1), 2)
                                             End Sub)
                End If
                '付款
                Dim query1 = From row As DataRow In pTable Where Not row.Field(Of Integer)("CreditDebitType") = CreditDebitType
                Dim row2 = From row As DataRow In query1 Select row
                If row2.Count > 0 Then
                    row2.ToList().ForEach(Sub(x)
                                              ' Opposite-direction rows reduce the same three
                                              ' totals, so a pure payable set on a receivable
                                              ' invoice produces negative totals.
                                              TotalFeeAmount -= x.Field(Of Decimal)("TotalFeeAmount")
                                              TotalTaxAmount -= x.Field(Of Decimal)("TaxAmount")
                                              OverFeeAmount = Math.Round(OverFeeAmount - x.Field(Of Decimal)("TotalFeeAmount") * IIf(x.Field(Of Decimal)("ExchangeRate") > 0, _
                                              x.Field(Of Decimal)("ExchangeRate"), 1), 2)
                                          End Sub)
                End If
            Else
                If rowstmp.Count > 0 Then

                    rowstmp.ToList().ForEach(Sub(x)
                                                 TotalFeeAmount = TotalFeeAmount + x.Field(Of Decimal)("TotalFeeAmount")
                                                 ' Converted tax: a tax of 6 at rate 7 adds 42, and a
                                                 ' rate of 0 or below counts as 1.
                                                 TotalTaxAmount += x.Field(Of Decimal)("TaxAmount") * IIf(x.Field(Of Decimal)("ExchangeRate") > 0, _
                                                 x.Field(Of Decimal)("ExchangeRate"), 1)
                                                 OverFeeAmount = Math.Round(OverFeeAmount + x.Field(Of Decimal)("TotalFeeAmount") * IIf(x.Field(Of Decimal)("ExchangeRate") > 0, _
                                                 x.Field(Of Decimal)("ExchangeRate"), 1), 2)
                                             End Sub)
                End If
                '付款
                Dim query1 = From row As DataRow In pTable Where Not row.Field(Of Integer)("CreditDebitType") = CreditDebitType
                Dim row2 = From row As DataRow In query1 Select row
                If row2.Count > 0 Then
                    row2.ToList().ForEach(Sub(x)
                                              TotalFeeAmount -= x.Field(Of Decimal)("TotalFeeAmount")
                                              TotalTaxAmount -= x.Field(Of Decimal)("TaxAmount") * IIf(x.Field(Of Decimal)("ExchangeRate") > 0, _
                                              x.Field(Of Decimal)("ExchangeRate"), 1)
                                              OverFeeAmount = Math.Round(OverFeeAmount - x.Field(Of Decimal)("TotalFeeAmount") * IIf(x.Field(Of Decimal)("ExchangeRate") > 0, _
                                              x.Field(Of Decimal)("ExchangeRate"), 1), 2)
                                          End Sub)
                End If
            End If
            ' Me still holds the invoice loaded at the start with only the three totals changed,
            ' so the save updates that record in place.
            If Me.SaveToDB() = False Then
                ErrorMessage = "计算保存出错！"
                Return False
            End If
        End If
        Return True

    End Function
#End Region
#Region "费用节点生成预票"
    ''' <summary>
    ''' 根据费用ID和预票主键ID确定生成预票,支持合并账单
    ''' </summary>
    ''' <param name="strFeeIDs"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function MakVerfiyInvoice(ByVal strFeeIDs As String, ByVal lMyInvoID As Integer, ByVal lDBType As Integer) As Boolean
        ' Adds every account behind the selected order fees to pre-invoice lMyInvoID, one
        ' AddAccItemToVerfiyInvoice call each. Individual failures are not collected: the method
        ' returns True, and ErrorMessage holds only the last rejection.
        Dim sql As String
        strFeeIDs = ToIDList(strFeeIDs)
        sql = "select  SvcAccount.accountID  from SvcOrderFee "
        sql = sql & " inner join SvcAccount on SvcOrderFee.AccountID =SvcAccount.AccountID "
        ' The IN filter sits in the join condition; order fees without an account produce no row.
        sql = sql & " And  SvcOrderFee.OrderFeeID in (" & strFeeIDs & ")"
        Dim pTable As System.Data.DataTable
        pTable = G_objService.DB_ExecSelectSQLTable(sql)
        For i As Integer = 0 To pTable.Rows.Count - 1
            Dim acountID As Integer = CInt(Val(pTable.Rows(i)("accountID").ToString))
            ' Each call reloads the invoice, recalculates its totals and rebuilds its lines, so N
            ' accounts cause N full recalculations.
            AddAccItemToVerfiyInvoice(lMyInvoID, acountID)
        Next
        Return True
    End Function
#End Region
#Region "费用ID拆分功能"
    ''' <summary>
    ''' 拆分费用
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SplitAcc(ByVal accId As String, amountList As List(Of Decimal)) As Boolean
        ' Splits one account into several accounts whose amounts are the entries of amountList.
        ' Every entry except the last creates a new account; the last overwrites the original.
        ' Units are shared out by amount, and each piece inherits the original's check-note and
        ' pre-invoice links. The method does not compare the sum of amountList with the original
        ' total, so the caller must make them agree.
        Dim iAccId As Integer = -1
        If String.IsNullOrEmpty(accId) Then
            ErrorMessage = "未指定费用"
            Return False
        End If
        If IsNothing(amountList) OrElse amountList.Count = 0 Then
            ErrorMessage = "未指定拆分方式"
            Return False
        End If
        ' A single amount would only rewrite the original, so at least two pieces are required.
        If amountList.Count = 1 Then
            ErrorMessage = "只有一条拆分记录，猜测未拆分"
            Return False
        End If

        Dim finfee = New FinFee
        finfee.SetService(G_objService)
        ' FinFee.LoadFromDB receives the string accId; iAccId then keeps the numeric ID of the
        ' original for the link-copy helpers.
        If Not finfee.LoadFromDB(accId) Then
            ErrorMessage = "未指定费用"
            Return False
        End If
        iAccId = finfee.Obj_Acc.AccountID
        ' Accounts with any amount already written off are not split.
        If finfee.Obj_Acc.OverFeeAmount > 0 Then
            ErrorMessage = "操作错误，已经销账不允许拆分"
            Return False
        End If
        '校验要拆分的费用是否已经销账，顺便确定要做几次拆分
        Dim totalamount As Decimal
        Dim totalunit As Decimal
        totalamount = CType(finfee.Obj_Acc.TotalFeeAmount, Decimal)
        totalunit = CType(finfee.Obj_Acc.Unit, Decimal)

        Dim index = 0
        Dim splitTotalunit As Decimal = 0
        ' All pieces reuse the same FinFee object. Non-final pieces save it as new records with
        ' values taken from the previous state, and the last pass reloads the original so it is
        ' updated rather than copied.
        For index = 0 To amountList.Count - 1
            Dim thisUnit As Decimal = -1
            If index = amountList.Count - 1 Then
                finfee.SetService(G_objService)
                ' Reloading discards the changes made to the object by earlier iterations, so the
                ' final save applies to the original account's stored record.
                finfee.LoadFromDB(accId)
                ' The last piece gets the units left over, so the units always add up to the
                ' original despite rounding: with unit 1 split into thirds, the pieces get 0.3333,
                ' 0.3333 and 0.3334.
                thisUnit = totalunit - splitTotalunit
                finfee.Obj_Acc.TotalFeeAmount = amountList(index)
                finfee.Obj_Acc.Unit = thisUnit
                finfee.Obj_Acc.ProfitID = accId
                ' TotalTaxAmount is the amount divided by TaxRateType/1000, and TaxAmount is the
                ' difference. With TaxRateType 1060 and amount 1060, TotalTaxAmount is 1000 and
                ' TaxAmount is 60.
                finfee.Obj_Acc.TotalTaxAmount = Convert.ToDecimal(finfee.Obj_Acc.TotalFeeAmount / (finfee.Obj_Acc.TaxRateType / 1000))
                finfee.Obj_Acc.TaxAmount = finfee.Obj_Acc.TotalFeeAmount - finfee.Obj_Acc.TotalTaxAmount
                finfee.SaveToDBNew()
            Else
                ' ObjStatus S0_New makes this save write a new account from the current field
                ' values. The Obj_Acc.AccountID read afterwards is then passed to the helpers as
                ' the piece's account.
                finfee.ObjStatus = SysObjStatusConstants.S0_New
                ' The unit is proportional to the amount and rounded to 4 places: amount 300 of a
                ' 1000 total with 10 units gives 3.0000, and the last piece then gets 7.
                thisUnit = CType(Format(amountList(index) / totalamount * totalunit, "0.0000"), Decimal)
                splitTotalunit += thisUnit
                finfee.Obj_Acc.TotalFeeAmount = amountList(index)
                finfee.Obj_Acc.Unit = thisUnit
                finfee.Obj_Acc.ProfitID = accId
                finfee.Obj_Acc.TotalTaxAmount = Convert.ToDecimal(finfee.Obj_Acc.TotalFeeAmount / (finfee.Obj_Acc.TaxRateType / 1000))
                finfee.Obj_Acc.TaxAmount = finfee.Obj_Acc.TotalFeeAmount - finfee.Obj_Acc.TotalTaxAmount
                finfee.SaveToDB()
            End If
            '处理对账单、预票
            '收款
            If makechekNoteID(iAccId, finfee.Obj_Acc.AccountID, 0) = False Then
                Return False
            End If
            If makechekNoteID(iAccId, finfee.Obj_Acc.AccountID, 1) = False Then
                Return False
            End If
            makeInvPreID(iAccId, finfee.Obj_Acc.AccountID)
        Next
        Return True
    End Function
    ''' <summary>
    ''' 给拆分数据增加对账单
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function makechekNoteID(ByVal lMyaccID As Integer, ByVal lmyNewaccID As Integer, ByVal ltype As Integer) As Boolean
        ' Adds the account lmyNewaccID to the first check note of type ltype that contains
        ' lMyaccID. If the two IDs are equal, or no such check note exists, it writes nothing and
        ' returns True; it returns False only when the query returns Nothing.
        If lMyaccID = lmyNewaccID Then
            Return True
        End If
        Dim strSql As String = ""
        strSql = strSql & vbCrLf & "    select  SvcCheckNote.CheckNoteID from SvcCheckNoteDetail"
        strSql = strSql & vbCrLf & "  inner join SvcCheckNote on SvcCheckNote.CheckNoteID=SvcCheckNoteDetail.CheckNoteID"
        strSql = strSql & vbCrLf & "  where   AccountID='" & lMyaccID & "'"
        If ltype = 0 Then
            strSql = strSql & vbCrLf & "  and CheckNoteType=0 "
        Else
            strSql = strSql & vbCrLf & "  and CheckNoteType=1 "
        End If
        Dim pTable As System.Data.DataTable
        pTable = G_objService.DB_ExecSelectSQLTable(strSql)
        If Not pTable Is Nothing Then
            If pTable.Rows.Count > 0 Then
                Dim p As SvcCheckNoteDetail = New SvcCheckNoteDetail
                p.SetService(G_objService)
                ' Only the first matching check note is used; Val maps an empty value to 0.
                p.CheckNoteID = CInt(Val(pTable.Rows(0)("CheckNoteID").ToString))
                p.AccountID = lmyNewaccID
                p.MakingDate = Now
                p.MakingPersonNo = G_objService.LG_GetParaStr(101)
                p.SaveToDB()
            End If
        Else
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' 给拆分数据增加预票
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function makeInvPreID(ByVal lMyaccID As Integer, ByVal lmyNewaccID As Integer) As Boolean
        ' Links lmyNewaccID to the first pre-invoice that lMyaccID is linked to, so that split
        ' pieces stay on the same pre-invoice. Equal IDs or no link mean nothing is written;
        ' callers ignore the result.
        If lMyaccID = lmyNewaccID Then
            Return True
        End If
        Dim strSql As String = ""
        strSql = strSql & vbCrLf & "    select  SvcAccInvReal.InvoiceId from SvcAccInvReal"
        strSql = strSql & vbCrLf & "  where   AccountID='" & lMyaccID & "'"
        Dim pTable As System.Data.DataTable
        pTable = G_objService.DB_ExecSelectSQLTable(strSql)
        If Not pTable Is Nothing Then
            If pTable.Rows.Count > 0 Then
                Dim p As SvcAccInvReal = New SvcAccInvReal
                p.SetService(G_objService)
                p.InvoiceId = CInt(Val(pTable.Rows(0)("InvoiceId").ToString))
                p.AccountId = lmyNewaccID
                p.MakingDate = Now
                p.MakingPersonNo = G_objService.LG_GetParaStr(101)
                p.SaveToDB()
            End If
        Else
            Return False
        End If
        Return True
    End Function
#End Region
#Region "根据对账单查询发票"
    ''' <summary>
    ''' Looks up the invoice already made from the given check notes. Returns True with lInvoiceID
    ''' -1 when none is found, so the caller may create one. Returns False with lInvoiceID set when
    ''' exactly one is found. Returns False with lInvoiceID -1 and an ErrorMessage on a query
    ''' failure or when several invoices match. The CreditDebitType parameter hides the property of
    ''' the same name inside this method.
    ''' </summary>
    Public Function ChangecheckInvo(ByVal strChecknoteID As String, ByVal CreditDebitType As Integer, ByRef lInvoiceID As Integer) As Boolean
        Dim strSQLQuery As String
        Dim blnFIRST As Boolean = True
        lInvoiceID = -1
        strChecknoteID = ToIDList(strChecknoteID)
        strSQLQuery = ""
        ' For direction 0 the query reads SvcAccount.InvoID but matches only accounts whose InvoID
        ' equals -2, so any ID found is that value. For other directions it reads the distinct
        ' pre-invoice IDs through SvcAccInvReal.
        If CreditDebitType = 0 Then
            strSQLQuery = strSQLQuery & "select  distinct  SvcAccount.InvoID InvoID"
        Else
            strSQLQuery = strSQLQuery & "select  distinct SvcAccInvReal.InvoiceId InvoID"
        End If
        strSQLQuery = strSQLQuery & vbCrLf & " from  SvcCheckNote "
        strSQLQuery = strSQLQuery & vbCrLf & " inner join SvcCheckNoteDetail on SvcCheckNote.CheckNoteID=SvcCheckNoteDetail.CheckNoteID"
        If CreditDebitType = 0 Then
            strSQLQuery = strSQLQuery & "  inner join SvcAccount on SvcAccount.AccountID=SvcCheckNoteDetail.AccountID "
            strSQLQuery = strSQLQuery & "  And  SvcAccount.InvoID =-2"
        Else
            strSQLQuery = strSQLQuery & vbCrLf & " inner join  SvcAccInvReal on SvcAccInvReal.AccountId=SvcCheckNoteDetail.AccountID"
        End If
        strSQLQuery = strSQLQuery & vbCrLf & "  where SvcCheckNote.CheckNoteID in(" & strChecknoteID & ")"
        '查询已经是预票的账单
        Dim table As System.Data.DataTable = G_objService.DB_ExecSelectSQLTable(strSQLQuery)
        If table Is Nothing Then
            ErrorMessage = "发票查询错误，请联系管理员！"
            blnFIRST = False
            Return blnFIRST
        Else

            ' DISTINCT leaves one row per invoice, so more than one row means the check notes span
            ' several invoices and no single target can be chosen.
            If table.Rows.Count > 1 Then
                ErrorMessage = "所选对账单已经存在多个发票，不可跳转，请自行找寻相关发票！"
                blnFIRST = False
                Return blnFIRST
            Else
                If table.Rows.Count = 0 Then
                    blnFIRST = True
                    Return blnFIRST
                Else
                    ' Exactly one invoice: its ID goes out through lInvoiceID, and False tells the
                    ' caller not to create a new one.
                    lInvoiceID = Val(table.Rows(0)("InvoID").ToString())
                    blnFIRST = False
                    Return blnFIRST
                End If
            End If
        End If
        Return blnFIRST

    End Function
#End Region
#Region "转为实票处理税方法V1"
    ''' <summary>
    ''' Converts one or more submitted pre-invoices into one new actual invoice. With ltype 0 it
    ''' takes every unconverted account linked to the listed pre-invoices; otherwise only the
    ''' accounts whose IDs are in strFeeIDs. The pre-invoice at position 1 of the list is the
    ''' template for header fields. The accounts then point at the new invoice through InvoID, and
    ''' MakeProInvo updates the pre-invoices' PrintFlag.
    ''' </summary>
    Public Function makeActualInv(ByVal strMyinvocieID As String, ByVal ltype As Integer, ByVal strFeeIDs As String) As Boolean
        Dim lInvoiceID As Integer = -1
        ' The template ID is taken from the raw string before ToIDList normalises it, using the
        ' item SB_SeperateGetItem returns for position 1.
        lInvoiceID = G_objService.SB_SeperateGetItem(strMyinvocieID, 1, ",")
        SetService(G_objService)
        Try
            strMyinvocieID = ToIDList(strMyinvocieID)
            If ltype <> 0 Then
                ' strFeeIDs is matched against SvcAccInvReal.AccountID below, so it must hold
                ' account IDs; it is only normalised when ltype is not 0.
                strFeeIDs = ToIDList(strFeeIDs)
            End If

            Dim sql As String
            '得到发票抬头，币制，税率，(转出账单)
            sql = "select  ObjectName,ApplyFlag,TaxRate  from  SvcInvoice where invoiceID  in(" & strMyinvocieID & ") group by ObjectName,ApplyFlag,TaxRate"
            Dim table As System.Data.DataTable
            table = G_objService.DB_ExecSelectSQLTable(sql)
            ' Grouping by header name, ApplyFlag and TaxRate returns one row only when all listed
            ' pre-invoices agree on all three. If no invoice matches, Rows(0) throws, and the
            ' Catch at the end turns that into the generic error message.
            If table.Rows.Count <> 1 Or table.Rows(0)("ApplyFlag") = 0 Then
                ErrorMessage = "预票未提交或存在多个发票抬头或者多个税率的发票,不能直转实票处理！"
                Return False
            End If
            ' Sums the exchange-converted amounts of the linked accounts not yet on an actual
            ' invoice (InvoID<=0), with a rate of 0 counted as 1. It sets the WMS, TMS and FMS
            ' flags as in MakeVerfiyInvoBase. HAVING without GROUP BY returns no row when the raw
            ' net sum is 0, for example when every account is already converted, which leads to
            ' the "already issued" message.
            sql = "select  sum(isnull(SvcAccount.TotalFeeAmount*(case when SvcAccount.ExchangeRate=0 then 1 else SvcAccount.ExchangeRate end),0)) TotalFeeAmount,"
            sql = sql & vbCrLf & "  (case when sum(case when innertype =200 then 1 else 0 end)>0 then 1 else 0 end) WMS ,"
            sql = sql & vbCrLf & " (case when sum(case when innertype =100 then 1 else 0 end)>0 then 1 else 0 end) TMS ,"
            sql = sql & vbCrLf & " (case when sum(case when innertype =0 then 1 else 0 end)>0 then 1 else 0 end) FMS "
            sql = sql & vbCrLf & " from SvcAccount inner join SvcAccInvReal on SvcAccount.AccountID=SvcAccInvReal.AccountID  "
            sql = sql & vbCrLf & " where SvcAccount.InvoID<=0"
            If ltype = 0 Then
                sql = sql & " and  SvcAccInvReal.InvoiceId in(" & strMyinvocieID & ")"
            Else
                sql = sql & " and SvcAccInvReal.AccountID  in(" & strFeeIDs & ")"
            End If
            sql = sql & " having sum(isnull(SvcAccount.TotalFeeAmount,0))<> 0"
            Dim table1 As System.Data.DataTable
            table1 = G_objService.DB_ExecSelectSQLTable(sql)
            If Not table1 Is Nothing Then
                If table1.Rows.Count > 0 Then
                    ' A converted total above 100001 stops the conversion. OpenTicket handles that
                    ' case by splitting the accounts across several invoices instead.
                    If G_objService.SB_MyVal(table1.Rows(0)("TotalFeeAmount").ToString) > 100001 Then
                        ErrorMessage = " 无法生成实票，所操作的金额乘以汇率已经大于100000，无法通过税务局校验，请谨慎操作！"
                        Return False
                    End If
                    ' Me becomes the template pre-invoice, and every Me.* value copied below comes
                    ' from it.
                    LoadFromDB(lInvoiceID)
                    Dim objInvoice As SvcInvoice = New SvcInvoice
                    objInvoice.SetService(G_objService)
                    objInvoice.ClearData(False)
                    objInvoice.ObjStatus = SysObjStatusConstants.S0_New
                    objInvoice.InvoiceCode = objInvoice.FlowNo
                    objInvoice.InnerType = 2

                    ' Reads the tax code, EMail3 and bank fields of the company (MTObject) that
                    ' owns the current department. If the department has no such company, the
                    ' conversion stops.
                    sql = " select "
                    sql = sql & " MTObject.TaxCode as TaxCodel,MTObject.EMail3 as EMail3l,MTObject.RMBBankCode as RMBBankCodel,MTObject.RMBBankName as RMBBankNamel "
                    sql = sql & " from  MTDepartment "
                    sql = sql & " inner join MTObject on MTDepartment.CompanyNo=MTObject.ObjectNo"
                    sql = sql & " where  MTDepartment.DepartmentNo='" & G_objService.LG_GetParaStr(100) & "'"
                    Dim table2 As System.Data.DataTable
                    table2 = G_objService.DB_ExecSelectSQLTable(sql)
                    If table2.Rows.Count > 0 Then
                        ' A non-zero currency first looks for billing information stored for that
                        ' currency on the same company and falls back to the company's own fields.
                        ' Both branches fill the USD* fields of the new invoice.
                        If Me.CurrencyType <> 0 Then '如果是非人民币的账单
                            '查询单子的开票抬头人民币、抬头泰币，定位开票方法无法找到匹配
                            sql = " select  "
                            sql = sql & " SvcBillingInfo.TaxCode,SvcBillingInfo.TaxAddress,SvcBillingInfo.RMBBankCode,SvcBillingInfo.RMBBankName  "
                            sql = sql & " ,MTObject.TaxCode as TaxCodel,MTObject.EMail3 as EMail3l,MTObject.RMBBankCode as RMBBankCodel,MTObject.RMBBankName as RMBBankNamel "
                            sql = sql & " from  MTDepartment "
                            sql = sql & " inner join MTObject on MTDepartment.CompanyNo=MTObject.ObjectNo"
                            sql = sql & " left join SvcBillingInfo on MTObject.ObjectNo=SvcBillingInfo.ObjectNo "
                            ' The condition on SvcBillingInfo.CurrencyType in the WHERE clause
                            ' drops rows without billing information, so an empty result means no
                            ' entry exists for this currency.
                            sql = sql & " where  SvcBillingInfo.CurrencyType=" & Me.CurrencyType & " and MTDepartment.DepartmentNo='" & G_objService.LG_GetParaStr(100) & "'"
                            Dim table1c As System.Data.DataTable
                            table1c = G_objService.DB_ExecSelectSQLTable(sql)
                            If table1c.Rows.Count > 0 Then
                                objInvoice.USDTaxCode = table1c.Rows(0)("TaxCode")
                                objInvoice.USDEMail3 = table1c.Rows(0)("TaxAddress")
                                objInvoice.USDBankName = table1c.Rows(0)("RMBBankName")
                                objInvoice.USDBankCode = table1c.Rows(0)("RMBBankCode")
                            Else
                                objInvoice.USDTaxCode = table2.Rows(0)("TaxCodel")
                                objInvoice.USDEMail3 = table2.Rows(0)("EMail3l")
                                objInvoice.USDBankName = table2.Rows(0)("RMBBankNamel")
                                objInvoice.USDBankCode = table2.Rows(0)("RMBBankCodel")
                            End If
                        Else
                            objInvoice.USDTaxCode = table2.Rows(0)("TaxCodel")
                            objInvoice.USDEMail3 = table2.Rows(0)("EMail3l")
                            objInvoice.USDBankName = table2.Rows(0)("RMBBankNamel")
                            objInvoice.USDBankCode = table2.Rows(0)("RMBBankCodel")
                        End If
                    Else
                        ErrorMessage = "转为实票失败,当前账号分公司下没有对应的购方开票信息！"
                        Return False
                    End If

                    objInvoice.CreditDebitType = Me.CreditDebitType
                    objInvoice.TaxRate = Me.TaxRate
                    objInvoice.ChkNoteFlowCode = Me.ChkNoteFlowCode
                    objInvoice.InvoiceType = Me.InvoiceType
                    objInvoice.AccountObjectNo = Me.AccountObjectNo
                    objInvoice.OverObject = Me.OverObject
                    objInvoice.USDExchangeRate = Me.USDExchangeRate
                    objInvoice.InvoiceNote = Me.InvoiceNote
                    objInvoice.ObjectName = objInvoice.GetMTObjectName(objInvoice.OverObject)
                    objInvoice.CurrencyType = Me.CurrencyType
                    objInvoice.DepartmentNo = G_objService.LG_GetParaStr(100)
                    objInvoice.MakingPersonNo = G_objService.LG_GetParaStr(101)
                    objInvoice.TaxCode = Me.TaxCode
                    objInvoice.TaxAddress = Me.TaxAddress
                    objInvoice.RMBBankCode = Me.RMBBankCode
                    objInvoice.RMBBankName = Me.RMBBankName
                    objInvoice.MakingDate = Now
                    objInvoice.LatestDate = Now
                    objInvoice.LatestPersonNo = G_objService.LG_GetParaStr(101)
                    objInvoice.KPDepartmentNo = Me.KPDepartmentNo
                    objInvoice.InvoiceSpecies = Me.InvoiceSpecies
                    objInvoice.Cumulativesum = Me.Cumulativesum
                    ' Apply status, date and person are carried over from the template, so the
                    ' actual invoice starts out submitted like its pre-invoice.
                    objInvoice.ApplyFlag = Me.ApplyFlag
                    objInvoice.ApplyDate = Me.ApplyDate
                    objInvoice.ApplyPersonNo = Me.ApplyPersonNo
                    objInvoice.InvoiceIssuedPsnName = "张三"
                    objInvoice.InvoiceCheckedPsnName = "李四"
                    objInvoice.InvoiceCashPsnName = "张三"
                    ' InteriorInvoiceType 1 marks the actual invoice. MakeProInvo and
                    ' MakeVerfiyInvoBase use 0 for pre-invoices, and MakeProInvo looks only at
                    ' those.
                    objInvoice.InteriorInvoiceType = 1
                    objInvoice.ISTMSFlag = table1.Rows(0)("TMS").ToString()
                    objInvoice.ISWMSFlag = table1.Rows(0)("WMS").ToString()
                    objInvoice.ISFMSFlag = table1.Rows(0)("FMS").ToString()
                    objInvoice.SaveToDB()
                    '这个要有明细，对于金额的明细会被加起来，暂时是针对服务费的发票
                    Dim strsql1 As String = " update svcaccount set InvoID=" & objInvoice.InvoiceID & " from SvcAccount inner join SvcAccInvReal on SvcAccount.AccountID=SvcAccInvReal.AccountID   where SvcAccount.InvoID<=0"
                    If ltype = 0 Then
                        strsql1 = strsql1 & " and  SvcAccInvReal.InvoiceId in(" & strMyinvocieID & ")"
                    Else
                        strsql1 = strsql1 & " and SvcAccInvReal.AccountID  in(" & strFeeIDs & ")"
                    End If
                    G_objService.DB_ExecUpdateSQL(strsql1)
                    ' Totals and then detail lines of the new invoice are computed by
                    ' RecalculateInvoice and InvoiceAccToInvoiceFeeNew. The template's InvoiceType
                    ' decides whether lines are built.
                    If RecalculateInvoice(objInvoice.InvoiceID) = False Then
                        Return False
                    Else
                        If Me.InvoiceType <> 2 Then
                            If InvoiceAccToInvoiceFeeNew(objInvoice.InvoiceID) = False Then
                                Return False
                            End If
                        End If
                    End If
                    ' Updates PrintFlag on the source pre-invoices, marking each as fully (1) or
                    ' partly (2) converted.
                    MakeProInvo(strMyinvocieID)
                Else
                    ErrorMessage = "该发票已经发起过实票！"
                    Return False
                End If
            Else
                ErrorMessage = "该发票已经发起过实票！"
                Return False
            End If
        Catch ex As Exception
            ' Any exception ends in the generic message. Records already saved, such as the new
            ' invoice or the InvoID update, are not rolled back here.
            ErrorMessage = "方法执行错误，请联系系统管理员！"
            Return False

        End Try
        Return True
    End Function
#End Region
#Region "预票实票转换删除发票"
    ''' <summary>
    ''' Deletes a pre-invoice together with its account links and detail lines, and clears
    ''' ProInvoceID on its accounts. Transmitted, reviewed, refused, submitted or reversed invoices
    ''' are refused. So are invoices where any linked account is written off or already on an actual
    ''' invoice.
    ''' </summary>
    Public Function DeleteInv(ByVal lMyInvoiceID As Integer) As Boolean
        If LoadFromDB(lMyInvoiceID) = False Then
            ErrorMessage = "发票信息加载失败！"
            Return False
        End If
        If Me.TransFlag >= 1 Then
            ErrorMessage = "发票已传输,不可操作！"
            Return False
        End If

        If Me.FirstSHFlag = 1 Then
            ErrorMessage = "发票已审核,不可直接删除处理！"
            Return False
        End If
        If Me.RefFlag >= 1 Then
            ErrorMessage = "发票已拒绝,不可操作！"
            Return False
        End If
        If Me.ApplyFlag = 1 Then
            ErrorMessage = "发票已提交,不能直接删除处理！"
            Return False
        End If
        If Me.RedFlag = 1 Then
            ErrorMessage = "发票已红冲，不可直接删除！"
            Return False
        End If
        Dim strSQLQuery As String
        ' Any linked account with OverFlag>=1 or a positive InvoID blocks the deletion, so a
        ' pre-invoice that is partly converted cannot be removed here.
        strSQLQuery = "select  SvcAccInvReal.AccountID from SvcAccount inner join SvcAccInvReal on SvcAccount.AccountID=SvcAccInvReal.AccountID where (OverFlag>=1 or InvoID>0 ) And SvcAccInvReal.InvoiceId =" & lMyInvoiceID
        Dim pTable As System.Data.DataTable
        pTable = G_objService.DB_ExecSelectSQLTable(strSQLQuery)
        If Not pTable Is Nothing Then
            If pTable.Rows.Count > 0 Then
                ErrorMessage = "所选中单子包含已销账或已经转实票的费用，不允许删除，如数据问题，请联系管理员进行处理！"
                Return False
            End If
        End If
        Dim sql As String = ""
        ' ProInvoceID is cleared first, while the link rows still exist, because this update finds
        ' the accounts through SvcAccInvReal. Running it after the delete below would match
        ' nothing.
        sql = "update SvcAccount set ProInvoceID=''from svcaccount  inner join SvcAccInvReal on SvcAccInvReal.AccountId=SvcAccount.AccountID where SvcAccInvReal.InvoiceID =" & lMyInvoiceID
        G_objService.DB_ExecUpdateSQL(sql)
        sql = "Delete from  SvcAccInvReal where InvoiceID =" & lMyInvoiceID
        Dim table As System.Data.DataTable = G_objService.DB_ExecSelectSQLTable(sql)
        ' Detail lines go before the header row, so no lines are left pointing at a missing
        ' invoice between the two statements.
        sql = "Delete from  SvcInvoiceFee where InvoiceID=" & lMyInvoiceID
        G_objService.DB_ExecUpdateSQL(sql)
        sql = " Delete from  SvcInvoice   where InvoiceID=" & lMyInvoiceID
        G_objService.DB_ExecUpdateSQL(sql)
        Return True
    End Function
#End Region
#Region "生成实票状态更新预票标识"
    ''' <summary>
    ''' For each listed pre-invoice (InteriorInvoiceType 0), compares the number of linked accounts
    ''' with the number that already have a positive InvoID. It sets PrintFlag 1 when all are
    ''' converted and 2 when only some are, and leaves the invoice unchanged when none are. Example:
    ''' 5 linked accounts, 3 converted, gives PrintFlag 2.
    ''' </summary>
    Public Sub MakeProInvo(ByVal strProInvID As String)
        Dim strSQL As String = ""
        strProInvID = ToIDList(strProInvID)
        ' Count is the number of link rows per pre-invoice and InvCount the number of those
        ' accounts already on an actual invoice.
        strSQL = strSQL & vbCrLf & "       select  SvcInvoice.InvoiceID,count(SvcInvoice.InvoiceID) Count,sum(case when SvcAccount.InvoID>0 then 1 else 0 end) InvCount,sum(case when SvcAccount.InvoID>0 then 0 else 1 end)ProCount from SvcInvoice"
        strSQL = strSQL & vbCrLf & "  inner join SvcAccInvReal on SvcAccInvReal.InvoiceId=SvcInvoice.InvoiceID"
        strSQL = strSQL & vbCrLf & "  inner join SvcAccount on SvcAccount.AccountID=SvcAccInvReal.AccountId"
        strSQL = strSQL & vbCrLf & "          where InteriorInvoiceType = 0"
        strSQL = strSQL & vbCrLf & "   and  SvcAccInvReal.InvoiceId in(" & strProInvID & ")"
        strSQL = strSQL & vbCrLf & "    group by SvcInvoice.InvoiceID"
        Dim table As System.Data.DataTable = G_objService.DB_ExecSelectSQLTable(strSQL)
        If table.Rows.Count > 0 Then
            For i = 0 To table.Rows.Count - 1
                ' An InvCount of 0 skips the row, so a pre-invoice with no converted accounts
                ' keeps its current PrintFlag.
                If Val(table.Rows(i)("InvCount").ToString()) > 0 Then
                    If Val(table.Rows(i)("InvCount").ToString()) = Val(table.Rows(i)("Count").ToString()) Then
                        G_objService.DB_ExecUpdateSQL("UPdate SvcInvoice set PrintFlag=1,PrintDate='" & Now & "',PrintPersonNo='" & G_objService.LG_GetParaStr(101) & "' where InvoiceID=" & Val(table.Rows(i)("InvoiceID").ToString()))
                    Else
                        G_objService.DB_ExecUpdateSQL("UPdate SvcInvoice set PrintFlag=2,PrintDate='" & Now & "',PrintPersonNo='" & G_objService.LG_GetParaStr(101) & "' where InvoiceID=" & Val(table.Rows(i)("InvoiceID").ToString()))

                    End If
                End If
            Next
        End If
    End Sub
#End Region
#Region "转为实票处理税方法V2"
    ''' <summary>
    ''' Converts submitted pre-invoices into actual invoices like makeActualInv with ltype 0. When
    ''' the converted total exceeds 100001, it groups the accounts in row order into batches that
    ''' each stay under that limit and creates one actual invoice per batch. A single account above
    ''' the limit stops the whole conversion; SplitAccount can break such an account into pieces
    ''' first.
    ''' </summary>
    Public Function OpenTicket(ByVal strMyinvocieID As String) As Boolean
        Dim lInvoiceID As Integer = -1
        lInvoiceID = G_objService.SB_SeperateGetItem(strMyinvocieID, 1, ",")
        SetService(G_objService)
        Try
            strMyinvocieID = ToIDList(strMyinvocieID)
            Dim sql As String
            '得到发票抬头，币制，税率，(转出账单)
            sql = "select  ObjectName,ApplyFlag,TaxRate  from  SvcInvoice where invoiceID  in(" & strMyinvocieID & ") group by ObjectName,ApplyFlag,TaxRate"
            Dim table As System.Data.DataTable
            table = G_objService.DB_ExecSelectSQLTable(sql)
            ' Same agreement rule as makeActualInv: one header name, one tax rate, and submitted.
            If table.Rows.Count <> 1 Or table.Rows(0)("ApplyFlag") = 0 Then
                ErrorMessage = "预票未提交或存在多个发票抬头或者多个税率的发票,不能直转实票处理！"
                Return False
            End If
            Dim Amount As Decimal = 0
            Dim index As Integer = 0
            '查询所选发票下的费用总金额
            sql = "select  sum(isnull(SvcAccount.TotalFeeAmount*(case when SvcAccount.ExchangeRate=0 then 1 else SvcAccount.ExchangeRate end),0)) TotalFeeAmount,"
            sql = sql & vbCrLf & "  (case when sum(case when innertype =200 then 1 else 0 end)>0 then 1 else 0 end) WMS ,"
            sql = sql & vbCrLf & " (case when sum(case when innertype =100 then 1 else 0 end)>0 then 1 else 0 end) TMS ,"
            sql = sql & vbCrLf & " (case when sum(case when innertype =0 then 1 else 0 end)>0 then 1 else 0 end) FMS "
            sql = sql & vbCrLf & " from SvcAccount inner join SvcAccInvReal on SvcAccount.AccountID=SvcAccInvReal.AccountID  "
            sql = sql & vbCrLf & " where SvcAccount.InvoID<=0"
            sql = sql & vbCrLf & " and  SvcAccInvReal.InvoiceId in(" & strMyinvocieID & ")"
            sql = sql & vbCrLf & " having sum(isnull(SvcAccount.TotalFeeAmount,0))<> 0"
            Dim table1 As System.Data.DataTable
            table1 = G_objService.DB_ExecSelectSQLTable(sql)
            If Not table1 Is Nothing Then
                If table1.Rows.Count > 0 Then
                    If G_objService.SB_MyVal(table1.Rows(0)("TotalFeeAmount").ToString) > 100001 Then
                        '查询所选发票下的每一个对账单
                        sql = "select  sum(isnull(SvcAccount.TotalFeeAmount*(case when SvcAccount.ExchangeRate=0 then 1 else SvcAccount.ExchangeRate end),0)) TotalFeeAmount,"
                        sql = sql & vbCrLf & "  (case when sum(case when innertype =200 then 1 else 0 end)>0 then 1 else 0 end) WMS ,"
                        sql = sql & vbCrLf & " (case when sum(case when innertype =100 then 1 else 0 end)>0 then 1 else 0 end) TMS ,"
                        sql = sql & vbCrLf & " (case when sum(case when innertype =0 then 1 else 0 end)>0 then 1 else 0 end) FMS "
                        sql = sql & vbCrLf & " ,SvcAccInvReal.AccountId from SvcAccount inner join SvcAccInvReal on SvcAccount.AccountID=SvcAccInvReal.AccountID  "
                        sql = sql & vbCrLf & " where SvcAccount.InvoID<=0"
                        sql = sql & vbCrLf & " and  SvcAccInvReal.InvoiceId in(" & strMyinvocieID & ")"
                        sql = sql & vbCrLf & "  group by SvcAccInvReal.AccountId "
                        sql = sql & vbCrLf & " having sum(isnull(SvcAccount.TotalFeeAmount,0))<> 0"
                        Dim table2 As System.Data.DataTable = G_objService.DB_ExecSelectSQLTable(sql)
                        If Not table2 Is Nothing Then
                            index = 0
                            For index = 0 To table2.Rows.Count - 1
                                ' Checked for every account before any invoice is created, so this
                                ' rejection leaves no partial result.
                                If table2.Rows(index)("TotalFeeAmount") > 100001 Then
                                    ErrorMessage = "无法生成实票，所操作的中存在单笔金额乘以汇率已经大于100000，无法通过税务局校验，请谨慎操作！"
                                    Return False
                                End If
                            Next
                            Dim strMyAccountID As String
                            index = 0
                            ' Greedy batching: the running Amount gains each account, and once it
                            ' exceeds 100001 the accounts collected before this one are issued,
                            ' and this account starts the next batch. With 60000, 50000 and 30000,
                            ' adding the second makes 110000, so an invoice is made for the first,
                            ' and the second and third (80000) form the final batch.
                            For index = 0 To table2.Rows.Count - 1
                                Amount = Amount + table2.Rows(index)("TotalFeeAmount")
                                If Amount > 100001 Then
                                    LoadFromDB(lInvoiceID)
                                    Dim objInvoice As SvcInvoice = New SvcInvoice
                                    Dim strKPobjHead As String = ""
                                    Dim strKPobjAddress As String = ""
                                    Dim strKPobjBank As String = ""
                                    Dim strKPobjAccount As String = ""
                                    objInvoice.SetService(G_objService)
                                    objInvoice.ClearData(False)
                                    objInvoice.ObjStatus = SysObjStatusConstants.S0_New
                                    objInvoice.InvoiceCode = objInvoice.FlowNo
                                    objInvoice.InnerType = 2

                                    sql = " select "
                                    sql = sql & " MTObject.TaxCode as TaxCodel,MTObject.EMail3 as EMail3l,MTObject.RMBBankCode as RMBBankCodel,MTObject.RMBBankName as RMBBankNamel "
                                    sql = sql & " from  MTDepartment "
                                    sql = sql & " inner join MTObject on MTDepartment.CompanyNo=MTObject.ObjectNo"
                                    sql = sql & " where  MTDepartment.DepartmentNo='" & G_objService.LG_GetParaStr(100) & "'"
                                    Dim table1c As System.Data.DataTable
                                    table1c = G_objService.DB_ExecSelectSQLTable(sql)
                                    If table1c.Rows.Count > 0 Then
                                        If Me.CurrencyType <> 0 Then '如果是非人民币的账单
                                            '查询单子的开票抬头人民币、抬头泰币，定位开票方法无法找到匹配
                                            sql = " select  "
                                            sql = sql & " SvcBillingInfo.TaxCode,SvcBillingInfo.TaxAddress,SvcBillingInfo.RMBBankCode,SvcBillingInfo.RMBBankName  "
                                            sql = sql & " ,MTObject.TaxCode as TaxCodel,MTObject.EMail3 as EMail3l,MTObject.RMBBankCode as RMBBankCodel,MTObject.RMBBankName as RMBBankNamel "
                                            sql = sql & " from  MTDepartment "
                                            sql = sql & " inner join MTObject on MTDepartment.CompanyNo=MTObject.ObjectNo"
                                            sql = sql & " left join SvcBillingInfo on MTObject.ObjectNo=SvcBillingInfo.ObjectNo "
                                            sql = sql & " where  SvcBillingInfo.CurrencyType=" & Me.CurrencyType & " and MTDepartment.DepartmentNo='" & G_objService.LG_GetParaStr(100) & "'"
                                            Dim table1r As System.Data.DataTable
                                            table1r = G_objService.DB_ExecSelectSQLTable(sql)
                                            If table1r.Rows.Count > 0 Then
                                                objInvoice.USDTaxCode = table1r.Rows(0)("TaxCode")
                                                objInvoice.USDEMail3 = table1r.Rows(0)("TaxAddress")
                                                objInvoice.USDBankName = table1r.Rows(0)("RMBBankName")
                                                objInvoice.USDBankCode = table1r.Rows(0)("RMBBankCode")
                                            Else
                                                objInvoice.USDTaxCode = table1c.Rows(0)("TaxCodel")
                                                objInvoice.USDEMail3 = table1c.Rows(0)("EMail3l")
                                                objInvoice.USDBankName = table1c.Rows(0)("RMBBankNamel")
                                                objInvoice.USDBankCode = table1c.Rows(0)("RMBBankCodel")
                                            End If
                                        Else
                                            objInvoice.USDTaxCode = table1c.Rows(0)("TaxCodel")
                                            objInvoice.USDEMail3 = table1c.Rows(0)("EMail3l")
                                            objInvoice.USDBankName = table1c.Rows(0)("RMBBankNamel")
                                            objInvoice.USDBankCode = table1c.Rows(0)("RMBBankCodel")

                                        End If
                                    Else
                                        ErrorMessage = "转为实票失败,当前账号分公司下没有对应的购方开票信息！"
                                        Return False
                                    End If

                                    '获取开票人信息
                                    '获取复核人信息
                                    '获取收款人信息
                                    objInvoice.CreditDebitType = Me.CreditDebitType
                                    objInvoice.TaxRate = Me.TaxRate
                                    objInvoice.ChkNoteFlowCode = Me.ChkNoteFlowCode
                                    objInvoice.InvoiceType = Me.InvoiceType
                                    objInvoice.AccountObjectNo = Me.AccountObjectNo
                                    objInvoice.OverObject = Me.OverObject
                                    objInvoice.USDExchangeRate = Me.USDExchangeRate
                                    objInvoice.InvoiceNote = Me.InvoiceNote
                                    objInvoice.ObjectName = objInvoice.GetMTObjectName(objInvoice.OverObject)
                                    objInvoice.CurrencyType = Me.CurrencyType
                                    objInvoice.DepartmentNo = G_objService.LG_GetParaStr(100)
                                    objInvoice.MakingPersonNo = G_objService.LG_GetParaStr(101)
                                    objInvoice.TaxCode = Me.TaxCode
                                    objInvoice.TaxAddress = Me.TaxAddress
                                    objInvoice.RMBBankCode = Me.RMBBankCode
                                    objInvoice.RMBBankName = Me.RMBBankName
                                    objInvoice.MakingDate = Now
                                    objInvoice.LatestDate = Now
                                    objInvoice.LatestPersonNo = G_objService.LG_GetParaStr(101)
                                    objInvoice.KPDepartmentNo = Me.KPDepartmentNo
                                    objInvoice.InvoiceSpecies = Me.InvoiceSpecies
                                    objInvoice.Cumulativesum = Me.Cumulativesum
                                    objInvoice.ApplyFlag = Me.ApplyFlag
                                    objInvoice.ApplyDate = Me.ApplyDate
                                    objInvoice.ApplyPersonNo = Me.ApplyPersonNo
                                    objInvoice.InvoiceIssuedPsnName = "张三"
                                    objInvoice.InvoiceCheckedPsnName = "李四"
                                    objInvoice.InvoiceCashPsnName = "张三"
                                    objInvoice.InteriorInvoiceType = 1
                                    ' The service flags for every batch come from the first
                                    ' account's row, not from the accounts in the batch.
                                    objInvoice.ISTMSFlag = table2.Rows(0)("TMS").ToString()
                                    objInvoice.ISWMSFlag = table2.Rows(0)("WMS").ToString()
                                    objInvoice.ISFMSFlag = table2.Rows(0)("FMS").ToString()
                                    objInvoice.SaveToDB()
                                    '这个要有明细
                                    Dim intstr = InStr(strMyAccountID, ",")
                                    strMyAccountID = Right(strMyAccountID, Len(strMyAccountID) - intstr)
                                    ' Only the accounts of the current batch that are still
                                    ' unconverted get the new InvoID.
                                    Dim strsql1 As String = " update svcaccount set InvoID=" & objInvoice.InvoiceID & " from SvcAccount inner join SvcAccInvReal on SvcAccount.AccountID=SvcAccInvReal.AccountID And  SvcAccount.InvoID<=0   where"
                                    strsql1 = strsql1 & "   SvcAccInvReal.AccountID  in(" & strMyAccountID & ")"
                                    G_objService.DB_ExecUpdateSQL(strsql1)
                                    If RecalculateInvoice(objInvoice.InvoiceID) = False Then
                                        Return False
                                    Else
                                        If Me.InvoiceType <> 2 Then
                                            If InvoiceAccToInvoiceFeeNew(objInvoice.InvoiceID) = False Then
                                                Return False
                                            End If
                                        End If
                                    End If
                                End If
                                ' Below the limit the current account joins the pending batch.
                                ' Above it, the batch was just issued, and the next block restarts
                                ' the total and the list with this account alone.
                                If Amount < 100001 Then
                                    strMyAccountID = strMyAccountID & "," & G_objService.SB_MyTrim(table2.Rows(index)("AccountId").ToString())
                                End If
                                If Amount > 100001 Then
                                    ''当大于限值的时候，重置总金额
                                    Amount = 0
                                    Amount = Amount + table2.Rows(index)("TotalFeeAmount")
                                    strMyAccountID = ""
                                    strMyAccountID = strMyAccountID & "," & G_objService.SB_MyTrim(table2.Rows(index)("AccountId").ToString())
                                End If
                            Next
                            ' When a For loop ends, VB leaves the counter at its limit plus one,
                            ' so index equals Rows.Count here and this block issues the last
                            ' pending batch after a complete pass.
                            If index = table2.Rows.Count Then
                                LoadFromDB(lInvoiceID)
                                Dim objInvoice As SvcInvoice = New SvcInvoice
                                objInvoice.SetService(G_objService)
                                objInvoice.ClearData(False)
                                objInvoice.ObjStatus = SysObjStatusConstants.S0_New
                                objInvoice.InvoiceCode = objInvoice.FlowNo
                                objInvoice.InnerType = 2

                                sql = " select "
                                sql = sql & " MTObject.TaxCode as TaxCodel,MTObject.EMail3 as EMail3l,MTObject.RMBBankCode as RMBBankCodel,MTObject.RMBBankName as RMBBankNamel "
                                sql = sql & " from  MTDepartment "
                                sql = sql & " inner join MTObject on MTDepartment.CompanyNo=MTObject.ObjectNo"
                                sql = sql & " where  MTDepartment.DepartmentNo='" & G_objService.LG_GetParaStr(100) & "'"
                                Dim tableDept As System.Data.DataTable
                                tableDept = G_objService.DB_ExecSelectSQLTable(sql)
                                If tableDept.Rows.Count > 0 Then
                                    If Me.CurrencyType <> 0 Then '如果是非人民币的账单
                                        '查询单子的开票抬头人民币、抬头泰币，定位开票方法无法找到匹配
                                        sql = " select  "
                                        sql = sql & " SvcBillingInfo.TaxCode,SvcBillingInfo.TaxAddress,SvcBillingInfo.RMBBankCode,SvcBillingInfo.RMBBankName  "
                                        sql = sql & " ,MTObject.TaxCode as TaxCodel,MTObject.EMail3 as EMail3l,MTObject.RMBBankCode as RMBBankCodel,MTObject.RMBBankName as RMBBankNamel "
                                        sql = sql & " from  MTDepartment "
                                        sql = sql & " inner join MTObject on MTDepartment.CompanyNo=MTObject.ObjectNo"
                                        sql = sql & " left join SvcBillingInfo on MTObject.ObjectNo=SvcBillingInfo.ObjectNo "
                                        sql = sql & " where  SvcBillingInfo.CurrencyType=" & Me.CurrencyType & " and MTDepartment.DepartmentNo='" & G_objService.LG_GetParaStr(100) & "'"
                                        Dim table1tmp As System.Data.DataTable
                                        table1tmp = G_objService.DB_ExecSelectSQLTable(sql)
                                        If table1tmp.Rows.Count > 0 Then
                                            objInvoice.USDTaxCode = table1tmp.Rows(0)("TaxCode")
                                            objInvoice.USDEMail3 = table1tmp.Rows(0)("TaxAddress")
                                            objInvoice.USDBankName = table1tmp.Rows(0)("RMBBankName")
                                            objInvoice.USDBankCode = table1tmp.Rows(0)("RMBBankCode")
                                        Else
                                            objInvoice.USDTaxCode = tableDept.Rows(0)("TaxCodel")
                                            objInvoice.USDEMail3 = tableDept.Rows(0)("EMail3l")
                                            objInvoice.USDBankName = tableDept.Rows(0)("RMBBankNamel")
                                            objInvoice.USDBankCode = tableDept.Rows(0)("RMBBankCodel")
                                        End If
                                    Else
                                        objInvoice.USDTaxCode = tableDept.Rows(0)("TaxCodel")
                                        objInvoice.USDEMail3 = tableDept.Rows(0)("EMail3l")
                                        objInvoice.USDBankName = tableDept.Rows(0)("RMBBankNamel")
                                        objInvoice.USDBankCode = tableDept.Rows(0)("RMBBankCodel")

                                    End If
                                Else
                                    ErrorMessage = "转为实票失败,当前账号分公司下没有对应的购方开票信息！"
                                    Return False
                                End If

                                '获取开票人信息
                                '获取复核人信息
                                '获取收款人信息
                                objInvoice.CreditDebitType = Me.CreditDebitType
                                objInvoice.TaxRate = Me.TaxRate
                                objInvoice.ChkNoteFlowCode = Me.ChkNoteFlowCode
                                objInvoice.InvoiceType = Me.InvoiceType
                                objInvoice.AccountObjectNo = Me.AccountObjectNo
                                objInvoice.OverObject = Me.OverObject
                                objInvoice.USDExchangeRate = Me.USDExchangeRate
                                objInvoice.InvoiceNote = Me.InvoiceNote
                                objInvoice.ObjectName = objInvoice.GetMTObjectName(objInvoice.OverObject)
                                objInvoice.CurrencyType = Me.CurrencyType
                                objInvoice.DepartmentNo = G_objService.LG_GetParaStr(100)
                                objInvoice.MakingPersonNo = G_objService.LG_GetParaStr(101)
                                objInvoice.TaxCode = Me.TaxCode
                                objInvoice.TaxAddress = Me.TaxAddress
                                objInvoice.RMBBankCode = Me.RMBBankCode
                                objInvoice.RMBBankName = Me.RMBBankName
                                objInvoice.MakingDate = Now
                                objInvoice.LatestDate = Now
                                objInvoice.LatestPersonNo = G_objService.LG_GetParaStr(101)
                                objInvoice.KPDepartmentNo = Me.KPDepartmentNo
                                objInvoice.InvoiceSpecies = Me.InvoiceSpecies
                                objInvoice.Cumulativesum = Me.Cumulativesum
                                objInvoice.ApplyFlag = Me.ApplyFlag
                                objInvoice.ApplyDate = Me.ApplyDate
                                objInvoice.ApplyPersonNo = Me.ApplyPersonNo
                                objInvoice.InvoiceIssuedPsnName = "张三"
                                objInvoice.InvoiceCheckedPsnName = "李四"
                                objInvoice.InvoiceCashPsnName = "张三"
                                objInvoice.InteriorInvoiceType = 1
                                objInvoice.ISTMSFlag = table2.Rows(0)("TMS").ToString()
                                objInvoice.ISWMSFlag = table2.Rows(0)("WMS").ToString()
                                objInvoice.ISFMSFlag = table2.Rows(0)("FMS").ToString()
                                objInvoice.SaveToDB()
                                Dim intstr = InStr(strMyAccountID, ",")
                                strMyAccountID = Right(strMyAccountID, Len(strMyAccountID) - intstr)
                                Dim strsql1 As String = " update svcaccount set InvoID=" & objInvoice.InvoiceID & " from SvcAccount inner join SvcAccInvReal on SvcAccount.AccountID=SvcAccInvReal.AccountID And  SvcAccount.InvoID<=0  where"
                                strsql1 = strsql1 & "   SvcAccInvReal.AccountID  in(" & strMyAccountID & ")"
                                G_objService.DB_ExecUpdateSQL(strsql1)
                                If RecalculateInvoice(objInvoice.InvoiceID) = False Then
                                    Return False
                                Else
                                    If Me.InvoiceType <> 2 Then
                                        If InvoiceAccToInvoiceFeeNew(objInvoice.InvoiceID) = False Then
                                            Return False
                                        End If
                                    End If
                                End If
                                ' Marks the source pre-invoice as fully converted by setting
                                ' PrintFlag 1 directly instead of calling MakeProInvo, using the
                                ' normalised ID text in the WHERE clause.
                                G_objService.DB_ExecUpdateSQL("UPdate SvcInvoice set PrintFlag=1,PrintDate='" & Now & "',PrintPersonNo='" & G_objService.LG_GetParaStr(101) & "' where InvoiceID=" & strMyinvocieID)
                            End If
                        Else
                            ErrorMessage = "预票明细加载错误，请联系系统管理员！"
                            Return False
                        End If
                    Else
                        ' The total is within the limit, so a single actual invoice takes every
                        ' unconverted account of the listed pre-invoices, as in makeActualInv with
                        ' ltype 0.
                        LoadFromDB(lInvoiceID)
                        Dim objInvoice As SvcInvoice = New SvcInvoice
                        objInvoice.SetService(G_objService)
                        objInvoice.ClearData(False)
                        objInvoice.ObjStatus = SysObjStatusConstants.S0_New
                        objInvoice.InvoiceCode = objInvoice.FlowNo
                        objInvoice.InnerType = 2

                        sql = " select "
                        sql = sql & " MTObject.TaxCode as TaxCodel,MTObject.EMail3 as EMail3l,MTObject.RMBBankCode as RMBBankCodel,MTObject.RMBBankName as RMBBankNamel "
                        sql = sql & " from  MTDepartment "
                        sql = sql & " inner join MTObject on MTDepartment.CompanyNo=MTObject.ObjectNo"
                        sql = sql & " where  MTDepartment.DepartmentNo='" & G_objService.LG_GetParaStr(100) & "'"
                        Dim table2 As System.Data.DataTable
                        table2 = G_objService.DB_ExecSelectSQLTable(sql)
                        If table2.Rows.Count > 0 Then
                            If Me.CurrencyType <> 0 Then '如果是非人民币的账单
                                '查询单子的开票抬头人民币、抬头泰币，定位开票方法无法找到匹配
                                sql = " select  "
                                sql = sql & " SvcBillingInfo.TaxCode,SvcBillingInfo.TaxAddress,SvcBillingInfo.RMBBankCode,SvcBillingInfo.RMBBankName  "
                                sql = sql & " ,MTObject.TaxCode as TaxCodel,MTObject.EMail3 as EMail3l,MTObject.RMBBankCode as RMBBankCodel,MTObject.RMBBankName as RMBBankNamel "
                                sql = sql & " from  MTDepartment "
                                sql = sql & " inner join MTObject on MTDepartment.CompanyNo=MTObject.ObjectNo"
                                sql = sql & " left join SvcBillingInfo on MTObject.ObjectNo=SvcBillingInfo.ObjectNo "
                                sql = sql & " where  SvcBillingInfo.CurrencyType=" & Me.CurrencyType & " and MTDepartment.DepartmentNo='" & G_objService.LG_GetParaStr(100) & "'"
                                Dim table1a As System.Data.DataTable
                                table1a = G_objService.DB_ExecSelectSQLTable(sql)
                                If table1a.Rows.Count > 0 Then
                                    objInvoice.USDTaxCode = table1a.Rows(0)("TaxCode")
                                    objInvoice.USDEMail3 = table1a.Rows(0)("TaxAddress")
                                    objInvoice.USDBankName = table1a.Rows(0)("RMBBankName")
                                    objInvoice.USDBankCode = table1a.Rows(0)("RMBBankCode")
                                Else
                                    objInvoice.USDTaxCode = table2.Rows(0)("TaxCodel")
                                    objInvoice.USDEMail3 = table2.Rows(0)("EMail3l")
                                    objInvoice.USDBankName = table2.Rows(0)("RMBBankNamel")
                                    objInvoice.USDBankCode = table2.Rows(0)("RMBBankCodel")
                                End If
                            Else
                                objInvoice.USDTaxCode = table2.Rows(0)("TaxCodel")
                                objInvoice.USDEMail3 = table2.Rows(0)("EMail3l")
                                objInvoice.USDBankName = table2.Rows(0)("RMBBankNamel")
                                objInvoice.USDBankCode = table2.Rows(0)("RMBBankCodel")

                            End If
                        Else
                            ErrorMessage = "转为实票失败,当前账号分公司下没有对应的购方开票信息！"
                            Return False
                        End If

                        '获取开票人信息
                        '获取复核人信息
                        '获取收款人信息
                        objInvoice.CreditDebitType = Me.CreditDebitType
                        objInvoice.TaxRate = Me.TaxRate
                        objInvoice.ChkNoteFlowCode = Me.ChkNoteFlowCode
                        objInvoice.InvoiceType = Me.InvoiceType
                        objInvoice.AccountObjectNo = Me.AccountObjectNo
                        objInvoice.OverObject = Me.OverObject
                        objInvoice.USDExchangeRate = Me.USDExchangeRate
                        objInvoice.InvoiceNote = Me.InvoiceNote
                        objInvoice.ObjectName = objInvoice.GetMTObjectName(objInvoice.OverObject)
                        objInvoice.CurrencyType = Me.CurrencyType
                        objInvoice.DepartmentNo = G_objService.LG_GetParaStr(100)
                        objInvoice.MakingPersonNo = G_objService.LG_GetParaStr(101)
                        objInvoice.TaxCode = Me.TaxCode
                        objInvoice.TaxAddress = Me.TaxAddress
                        objInvoice.RMBBankCode = Me.RMBBankCode
                        objInvoice.RMBBankName = Me.RMBBankName
                        objInvoice.MakingDate = Now
                        objInvoice.LatestDate = Now
                        objInvoice.LatestPersonNo = G_objService.LG_GetParaStr(101)
                        objInvoice.KPDepartmentNo = Me.KPDepartmentNo
                        objInvoice.InvoiceSpecies = Me.InvoiceSpecies
                        objInvoice.Cumulativesum = Me.Cumulativesum
                        objInvoice.ApplyFlag = Me.ApplyFlag
                        objInvoice.ApplyDate = Me.ApplyDate
                        objInvoice.ApplyPersonNo = Me.ApplyPersonNo
                        objInvoice.InvoiceIssuedPsnName = "张三"
                        objInvoice.InvoiceCheckedPsnName = "李四"
                        objInvoice.InvoiceCashPsnName = "张三"
                        objInvoice.InteriorInvoiceType = 1
                        ' Here the flags come from the total query, so they cover all of the
                        ' accounts being converted.
                        objInvoice.ISTMSFlag = table1.Rows(0)("TMS").ToString()
                        objInvoice.ISWMSFlag = table1.Rows(0)("WMS").ToString()
                        objInvoice.ISFMSFlag = table1.Rows(0)("FMS").ToString()
                        objInvoice.SaveToDB()
                        '这个要有明细，对于金额的明细会被加起来，暂时是针对服务费的发票
                        Dim strsql1 As String = " update svcaccount set InvoID=" & objInvoice.InvoiceID & " from SvcAccount inner join SvcAccInvReal on SvcAccount.AccountID=SvcAccInvReal.AccountID   where SvcAccount.InvoID<=0"
                        strsql1 = strsql1 & " and  SvcAccInvReal.InvoiceId in(" & strMyinvocieID & ")"
                        G_objService.DB_ExecUpdateSQL(strsql1)
                        If RecalculateInvoice(objInvoice.InvoiceID) = False Then
                            Return False
                        Else
                            If Me.InvoiceType <> 2 Then
                                If InvoiceAccToInvoiceFeeNew(objInvoice.InvoiceID) = False Then
                                    Return False
                                End If
                            End If
                        End If
                        ' Updates the pre-invoices' PrintFlag from the fraction of their accounts
                        ' now converted.
                        MakeProInvo(strMyinvocieID)
                    End If
                Else
                    ErrorMessage = "该发票已经发起过实票！"
                    Return False
                End If
            Else
                ErrorMessage = "该发票已经发起过实票！"
                Return False
            End If
        Catch ex As Exception
            ErrorMessage = "方法执行错误，请联系系统管理员！"
            Return False
        End Try
        Return True
    End Function
#End Region
    Public Function OpenTicket_New(ByVal strMyinvocieID As String) As Boolean
        Dim lInvoiceID As Integer = -1
        lInvoiceID = G_objService.SB_SeperateGetItem(strMyinvocieID, 1, ",")
        SetService(G_objService)
        Try
            strMyinvocieID = ToIDList(strMyinvocieID)
            Dim sql As String
            '得到发票抬头，币制，税率，(转出账单)
            sql = "select  ObjectName,ApplyFlag,TaxRate  from  SvcInvoice where invoiceID  in(" & strMyinvocieID & ") group by ObjectName,ApplyFlag,TaxRate"
            Dim table As System.Data.DataTable
            table = G_objService.DB_ExecSelectSQLTable(sql)
            If table.Rows.Count <> 1 Or table.Rows(0)("ApplyFlag") = 0 Then
                ErrorMessage = "预票未提交或存在多个发票抬头或者多个税率的发票,不能直转实票处理！"
                Return False
            End If
            Dim index As Integer = 0
            '查询所选发票下的费用总金额
            sql = "select  sum(isnull(SvcAccount.TotalFeeAmount*(case when SvcAccount.ExchangeRate=0 then 1 else SvcAccount.ExchangeRate end),0)) TotalFeeAmount,"
            sql = sql & vbCrLf & "  (case when sum(case when innertype =200 then 1 else 0 end)>0 then 1 else 0 end) WMS ,"
            sql = sql & vbCrLf & " (case when sum(case when innertype =100 then 1 else 0 end)>0 then 1 else 0 end) TMS ,"
            sql = sql & vbCrLf & " (case when sum(case when innertype =0 then 1 else 0 end)>0 then 1 else 0 end) FMS "
            sql = sql & vbCrLf & " from SvcAccount inner join SvcAccInvReal on SvcAccount.AccountID=SvcAccInvReal.AccountID  "
            sql = sql & vbCrLf & " where SvcAccount.InvoID<=0"
            sql = sql & vbCrLf & " and  SvcAccInvReal.InvoiceId in(" & strMyinvocieID & ")"
            sql = sql & vbCrLf & " having sum(isnull(SvcAccount.TotalFeeAmount,0))<> 0"
            Dim table1 As System.Data.DataTable
            table1 = G_objService.DB_ExecSelectSQLTable(sql)
            If Not table1 Is Nothing Then
                If table1.Rows.Count > 0 Then
                    If G_objService.SB_MyVal(table1.Rows(0)("TotalFeeAmount").ToString) > 100001 Then

                    End If
                End If
            End If

        Catch ex As Exception

        End Try
        Return False
    End Function
#Region "根据费用ID拆分费用"
    ''' <summary>
    ''' Breaks an account above 100000 into new accounts of exactly 100000 each and reduces the
    ''' original to the remainder. Units are shared out in proportion, and each piece is linked to
    ''' the same check notes and pre-invoice as the original. For 250000 there are three passes: two
    ''' new accounts of 100000 and the original left at 50000.
    ''' </summary>
    Public Function SplitAccount(ByVal accId As Integer) As Boolean
        Dim iAccId As Integer = -1
        If String.IsNullOrEmpty(accId) Then
            ErrorMessage = "未指定费用"
            Return False
        End If
        Dim finfee = New FinFee
        finfee.SetService(G_objService)

        If finfee.LoadFromDB(accId) = False Then
            ErrorMessage = "未指定费用"
            Return False
        End If
        iAccId = finfee.Obj_Acc.AccountID
        ' Accounts with any amount already written off are refused.
        If finfee.Obj_Acc.OverFeeAmount > 0 Then
            ErrorMessage = "操作错误，已经销账不允许拆分"
            Return False
        End If
        '校验要拆分的费用是否已经销账
        If finfee.Obj_Acc.OverFeeAmount > 0 Then
            ErrorMessage = "操作错误，已经销账不允许拆分！"
            Return False
        End If
        ' Only amounts above 100000 are split; 100000 itself is refused.
        If finfee.Obj_Acc.TotalFeeAmount <= 100000 Then
            ErrorMessage = "拆开的费用低于等于十万，不允许自动拆分！"
            Return False
        End If
        Dim totalamount As Decimal = finfee.Obj_Acc.TotalFeeAmount
        Dim totalunit As Decimal = finfee.Obj_Acc.Unit
        ' total is the number of passes, including the final pass on the original. remainder is
        ' what is left for the original. An exact multiple such as 200000 gives total 3 and
        ' remainder 0, so the original keeps amount 0 and the leftover units.
        Dim total = Convert.ToInt32(Fix(finfee.Obj_Acc.TotalFeeAmount / 100000) + 1)
        Dim totalTemp = Convert.ToInt32(Fix(finfee.Obj_Acc.TotalFeeAmount / 100000))
        Dim index = 0
        Dim splitTotalunit As Decimal = 0
        Dim remainder As Decimal = Val(finfee.Obj_Acc.TotalFeeAmount) - 100000 * totalTemp
        For index = 0 To total - 1
            Dim thisUnit As Decimal = -1
            If index = total - 1 Then
                finfee.SetService(G_objService)
                ' Reloading restores the original account's stored values before it is overwritten
                ' with the remainder, undoing the object's changes from the earlier passes.
                finfee.LoadFromDB(accId)
                ' The leftover units make the sum match the original exactly: 5 units over 250000
                ' gives 2.00 and 2.00 to the new pieces and 1 to the original.
                thisUnit = totalunit - splitTotalunit
                finfee.Obj_Acc.TotalFeeAmount = remainder
                finfee.Obj_Acc.Unit = thisUnit
                finfee.Obj_Acc.ProfitID = accId
                finfee.Obj_Acc.TotalTaxAmount = Convert.ToDecimal(finfee.Obj_Acc.TotalFeeAmount / (finfee.Obj_Acc.TaxRateType / 1000))
                finfee.Obj_Acc.TaxAmount = finfee.Obj_Acc.TotalFeeAmount - finfee.Obj_Acc.TotalTaxAmount
                finfee.SaveToDBNew()
            Else
                ' Each non-final pass saves the shared object as a new account of 100000. Its unit
                ' is rounded to 2 decimals here, where SplitAcc uses 4.
                finfee.ObjStatus = SysObjStatusConstants.S0_New
                thisUnit = CType(Format(100000 / totalamount * totalunit, "0.00"), Decimal)
                splitTotalunit += thisUnit
                finfee.Obj_Acc.TotalFeeAmount = 100000
                finfee.Obj_Acc.Unit = thisUnit
                finfee.Obj_Acc.ProfitID = accId
                ' Same tax derivation as SplitAcc: 100000 with TaxRateType 1060 gives
                ' TotalTaxAmount 94339.62... and TaxAmount the difference.
                finfee.Obj_Acc.TotalTaxAmount = Convert.ToDecimal(finfee.Obj_Acc.TotalFeeAmount / (finfee.Obj_Acc.TaxRateType / 1000))
                finfee.Obj_Acc.TaxAmount = finfee.Obj_Acc.TotalFeeAmount - finfee.Obj_Acc.TotalTaxAmount
                finfee.SaveToDB()
            End If
            '处理对账单、预票
            '收款
            If makechekNoteID(iAccId, finfee.Obj_Acc.AccountID, 0) = False Then
                Return False
            End If
            If makechekNoteID(iAccId, finfee.Obj_Acc.AccountID, 1) = False Then
                Return False
            End If
            makeInvPreID(iAccId, finfee.Obj_Acc.AccountID)
        Next
        Return True
    End Function
#End Region
#Region "根据费用ID逐笔生成实票"
    ''' <summary>
    ''' Creates one actual invoice per account listed in accId, using pre-invoice `invoice` as the
    ''' template. Each account's converted amount must be within 100001. After each account the
    ''' template pre-invoice's PrintFlag is refreshed, so it moves to 2 and reaches 1 once every
    ''' linked account is converted.
    ''' </summary>
    Public Function DetailAccount(ByVal accId As String, ByVal invoice As Integer) As Boolean
        accId = ToIDList(accId)
        Dim strsql As String = "select  ObjectName,ApplyFlag,TaxRate  from  SvcInvoice where invoiceID  in(" & invoice & ") group by ObjectName,ApplyFlag,TaxRate"
        Dim table As System.Data.DataTable
        table = G_objService.DB_ExecSelectSQLTable(strsql)
        ' Same agreement and submission rule as the other conversion paths, applied to the single
        ' template invoice.
        If table.Rows.Count <> 1 Or table.Rows(0)("ApplyFlag") = 0 Then
            ErrorMessage = "预票未提交或存在多个发票抬头或者多个税率的发票,不能直转实票处理！"
            Return False
        End If
        Dim sql As String = "select  SvcAccInvReal.AccountId,sum(isnull(SvcAccount.TotalFeeAmount*(case when SvcAccount.ExchangeRate=0 then 1 else SvcAccount.ExchangeRate end),0)) TotalFeeAmount,"
        sql = sql & vbCrLf & "  (case when sum(case when innertype =200 then 1 else 0 end)>0 then 1 else 0 end) WMS ,"
        sql = sql & vbCrLf & " (case when sum(case when innertype =100 then 1 else 0 end)>0 then 1 else 0 end) TMS ,"
        sql = sql & vbCrLf & " (case when sum(case when innertype =0 then 1 else 0 end)>0 then 1 else 0 end) FMS "
        sql = sql & vbCrLf & " from SvcAccount inner join SvcAccInvReal on SvcAccount.AccountID=SvcAccInvReal.AccountID  "
        ' One row per listed account that is still unconverted, with its exchange-converted
        ' amount. HAVING drops accounts whose raw amount is 0.
        sql = sql & vbCrLf & " where SvcAccount.InvoID<=0" & " and SvcAccInvReal.AccountId in (" & accId & ")"
        sql = sql & vbCrLf & "  group by SvcAccInvReal.AccountId "
        sql = sql & vbCrLf & " having sum(isnull(SvcAccount.TotalFeeAmount,0))<> 0"
        Dim table1 As System.Data.DataTable
        table1 = G_objService.DB_ExecSelectSQLTable(sql)
        If Not table1 Is Nothing Then
            If table1.Rows.Count > 0 Then
                Dim z As Integer = 0
                For z = 0 To table1.Rows.Count - 1
                    ' Checked inside the loop, so accounts processed before an oversized one keep
                    ' the invoices already created for them.
                    If G_objService.SB_MyVal(table1.Rows(z)("TotalFeeAmount").ToString) > 100001 Then
                        ErrorMessage = " 无法生成实票，所操作存在单笔金额乘以汇率已经大于100000，无法通过税务局校验，请谨慎操作！"
                        Return False
                    End If
                    ' The template is reloaded on every pass so that each new invoice copies the
                    ' template's stored values.
                    LoadFromDB(invoice)
                    Dim objInvoice As SvcInvoice = New SvcInvoice
                    objInvoice.SetService(G_objService)
                    objInvoice.ClearData(False)
                    objInvoice.ObjStatus = SysObjStatusConstants.S0_New
                    objInvoice.InvoiceCode = objInvoice.FlowNo
                    objInvoice.InnerType = 2
                    sql = " select "
                    sql = sql & " MTObject.TaxCode as TaxCodel,MTObject.EMail3 as EMail3l,MTObject.RMBBankCode as RMBBankCodel,MTObject.RMBBankName as RMBBankNamel "
                    sql = sql & " from  MTDepartment "
                    sql = sql & " inner join MTObject on MTDepartment.CompanyNo=MTObject.ObjectNo"
                    sql = sql & " where  MTDepartment.DepartmentNo='" & G_objService.LG_GetParaStr(100) & "'"
                    Dim tableTmp As System.Data.DataTable
                    tableTmp = G_objService.DB_ExecSelectSQLTable(sql)
                    If tableTmp.Rows.Count > 0 Then
                        If Me.CurrencyType <> 0 Then '如果是非人民币的账单
                            '查询单子的开票抬头人民币、抬头泰币，定位开票方法无法找到匹配
                            sql = " select  "
                            sql = sql & " SvcBillingInfo.TaxCode,SvcBillingInfo.TaxAddress,SvcBillingInfo.RMBBankCode,SvcBillingInfo.RMBBankName  "
                            sql = sql & " ,MTObject.TaxCode as TaxCodel,MTObject.EMail3 as EMail3l,MTObject.RMBBankCode as RMBBankCodel,MTObject.RMBBankName as RMBBankNamel "
                            sql = sql & " from  MTDepartment "
                            sql = sql & " inner join MTObject on MTDepartment.CompanyNo=MTObject.ObjectNo"
                            sql = sql & " left join SvcBillingInfo on MTObject.ObjectNo=SvcBillingInfo.ObjectNo "
                            sql = sql & " where  SvcBillingInfo.CurrencyType=" & Me.CurrencyType & " and MTDepartment.DepartmentNo='" & G_objService.LG_GetParaStr(100) & "'"
                            Dim table1r As System.Data.DataTable
                            table1r = G_objService.DB_ExecSelectSQLTable(sql)
                            If table1r.Rows.Count > 0 Then
                                objInvoice.USDTaxCode = table1r.Rows(0)("TaxCode")
                                objInvoice.USDEMail3 = table1r.Rows(0)("TaxAddress")
                                objInvoice.USDBankName = table1r.Rows(0)("RMBBankName")
                                objInvoice.USDBankCode = table1r.Rows(0)("RMBBankCode")
                            Else
                                objInvoice.USDTaxCode = tableTmp.Rows(0)("TaxCodel")
                                objInvoice.USDEMail3 = tableTmp.Rows(0)("EMail3l")
                                objInvoice.USDBankName = tableTmp.Rows(0)("RMBBankNamel")
                                objInvoice.USDBankCode = tableTmp.Rows(0)("RMBBankCodel")
                            End If
                        Else
                            objInvoice.USDTaxCode = tableTmp.Rows(0)("TaxCodel")
                            objInvoice.USDEMail3 = tableTmp.Rows(0)("EMail3l")
                            objInvoice.USDBankName = tableTmp.Rows(0)("RMBBankNamel")
                            objInvoice.USDBankCode = tableTmp.Rows(0)("RMBBankCodel")

                        End If
                    Else
                        ErrorMessage = "转为实票失败,当前账号分公司下没有对应的购方开票信息！"
                        Return False
                    End If
                    '获取开票人信息
                    '获取复核人信息
                    '获取收款人信息
                    objInvoice.CreditDebitType = Me.CreditDebitType
                    objInvoice.TaxRate = Me.TaxRate
                    objInvoice.ChkNoteFlowCode = Me.ChkNoteFlowCode
                    objInvoice.InvoiceType = Me.InvoiceType
                    objInvoice.AccountObjectNo = Me.AccountObjectNo
                    objInvoice.OverObject = Me.OverObject
                    objInvoice.USDExchangeRate = Me.USDExchangeRate
                    objInvoice.InvoiceNote = Me.InvoiceNote
                    objInvoice.ObjectName = objInvoice.GetMTObjectName(objInvoice.OverObject)
                    objInvoice.CurrencyType = Me.CurrencyType
                    objInvoice.DepartmentNo = G_objService.LG_GetParaStr(100)
                    objInvoice.MakingPersonNo = G_objService.LG_GetParaStr(101)
                    objInvoice.TaxCode = Me.TaxCode
                    objInvoice.TaxAddress = Me.TaxAddress
                    objInvoice.RMBBankCode = Me.RMBBankCode
                    objInvoice.RMBBankName = Me.RMBBankName
                    objInvoice.MakingDate = Now
                    objInvoice.LatestDate = Now
                    objInvoice.LatestPersonNo = G_objService.LG_GetParaStr(101)
                    objInvoice.KPDepartmentNo = Me.KPDepartmentNo
                    objInvoice.InvoiceSpecies = Me.InvoiceSpecies
                    objInvoice.Cumulativesum = Me.Cumulativesum
                    objInvoice.ApplyFlag = Me.ApplyFlag
                    objInvoice.ApplyDate = Me.ApplyDate
                    objInvoice.ApplyPersonNo = Me.ApplyPersonNo
                    objInvoice.InvoiceIssuedPsnName = "张三"
                    objInvoice.InvoiceCheckedPsnName = "李四"
                    objInvoice.InvoiceCashPsnName = "张三"
                    objInvoice.InteriorInvoiceType = 1
                    ' The service flags of every per-account invoice come from the first account
                    ' row.
                    objInvoice.ISTMSFlag = table1.Rows(0)("TMS").ToString()
                    objInvoice.ISWMSFlag = table1.Rows(0)("WMS").ToString()
                    objInvoice.ISFMSFlag = table1.Rows(0)("FMS").ToString()
                    objInvoice.SaveToDB()

                    '这个要有明细，对于金额的明细会被加起来，暂时是针对服务费的发票
                    Dim strsql1 As String = " update svcaccount set InvoID=" & objInvoice.InvoiceID & " from SvcAccount inner join SvcAccInvReal on SvcAccount.AccountID=SvcAccInvReal.AccountID   where SvcAccount.InvoID<=0"
                    ' Moves just this one account onto the new invoice, so each actual invoice
                    ' holds exactly one account.
                    strsql1 = strsql1 & " and SvcAccInvReal.AccountID =" & G_objService.SB_MyVal(table1.Rows(z)("AccountId"))
                    G_objService.DB_ExecUpdateSQL(strsql1)
                    If RecalculateInvoice(objInvoice.InvoiceID) = False Then
                        Return False
                    Else
                        If Me.InvoiceType <> 2 Then
                            If InvoiceAccToInvoiceFeeNew(objInvoice.InvoiceID) = False Then
                                Return False
                            End If
                        End If
                    End If
                    ' Recomputes the template's PrintFlag after each account, so a failure part
                    ' way through leaves it at 2.
                    MakeProInvo(invoice)
                Next
            Else
                ErrorMessage = "该发票已经发起过实票！"
                Return False
            End If
        Else
            ErrorMessage = "该发票已经发起过实票！"
            Return False
        End If
        Return True
    End Function
#End Region
#Region "生成调整单"
    ''' <summary>
    ''' 生成调整单 主要针对预票
    ''' </summary>
    ''' <param name="lMyInvoiceID"></param>
    ''' <param name="lTransFlag"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function MakeReverseInvol(ByVal lMyInvoiceID As Integer, Optional ByVal lTransFlag As Integer = 2) As Integer
        ' Reverses an invoice that has been reviewed. It saves two new records from Me: a copy
        ' with code suffix _BF and a negated copy with suffix _HC. It then resets the original to
        ' unreviewed and resubmitted with code suffix _XS, and sets PrintFlag 0 on its accounts.
        ' Returns -1 on success, or when the _HC copy could not be saved, and 0 when the final
        ' update fails. The Return False paths also give 0, because False converts to 0 for an
        ' Integer result.
        Dim lInvoiceID As Integer = -1
        Dim Red_lInvoiceID As Integer = -1
        Dim lInvoiceID_pt As String = "_BF"
        Dim lInvoiceID_red As String = "_HC"
        If LoadFromDB(lMyInvoiceID) = False Then
            ErrorMessage = "发票信息加载失败！"
            Return False
        Else
            Dim ener_date = Me.InvoiceDate.ToString("yyyy-MM")
            ' 1900-01-01 is the empty-date value this class writes when it clears a date, so an
            ' invoice with that date has never been issued.
            If Me.InvoiceDate = "1900-01-01" Then
                ErrorMessage = "无开票日期。不可操作！"
                Return False
            End If
            Dim todayDate = Date.Now.ToString("yyyy-MM")
            ' TransFlag 2 is the default lTransFlag written into both copies below, so an invoice
            ' that carries it is refused a second time.
            If Me.TransFlag = 2 Then
                ErrorMessage = "发票已经红冲，不可操作！"
                Return False
            End If
            If Me.DeleteFlag = 1 Then
                ErrorMessage = "发票已经作废，不可红冲！"
                Return False
            End If
            If Me.FirstSHFlag = 0 Then
                ErrorMessage = "发票未审核，不可红冲！"
                Return False
            End If
            ' Captured before Me is changed, because the _HC copy and the final update of the
            ' original both need the original account code and name.
            Dim strOldAccountCode As String = Me.AccountCode
            Dim strOldAccountCodeName As String = Me.AccountCodeName
            ' With ObjStatus S0_New the save writes a new invoice from Me's current values instead
            ' of updating lMyInvoiceID, and Me.InvoiceID afterwards is read as the copy's ID.
            Me.ObjStatus = SysObjStatusConstants.S0_New
            Dim strInvoiceCode = Me.InvoiceCode
            Me.InvoiceCode = strInvoiceCode & lInvoiceID_pt
            Me.LatestPersonNo = G_objService.LG_GetParaStr(101)
            Me.AccountCode = Me.AccountCode
            Me.TransDate = Me.TransDate 'DeleteDate
            Me.LatestDate = Now
            Me.TotalFeeAmount = Me.TotalFeeAmount
            Me.OverFeeAmount = Me.OverFeeAmount
            Me.TotalTaxAmount = Me.TotalTaxAmount
            Me.ConNote = ""
            Me.ChkNoteFlowCode = Me.ChkNoteFlowCode
            Me.OldAccountCode = strOldAccountCode
            Me.OldAccountCodeName = strOldAccountCodeName
            Me.OldInvoID = lMyInvoiceID
            Me.TransFlag = lTransFlag
            Me.FirstSHFlag = 1
            Me.FirstSHPersonNo = G_objService.LG_GetParaStr(101)
            Me.FirstSHTime = Now
            Me.BusinessSHFlag = Me.BusinessSHFlag
            Me.BusinessSHPersonNo = Me.BusinessSHPersonNo
            Me.BusinessSHTime = Me.BusinessSHTime
            Me.RedDate = Now
            Me.RedFlag = 1
            Me.RedPersonNo = G_objService.LG_GetParaStr(101)
            Me.SubRedNote = Me.SubRedNote

            ' Red_lInvoiceID holds the _BF copy's ID; it receives the positive detail lines below.
            If Me.SaveToDB() Then
                Red_lInvoiceID = Me.InvoiceID
            End If
            ' The second copy starts from the first copy's values, which equal the original's, so
            ' the multiplications below negate the original totals: 1200 becomes -1200.
            Me.ObjStatus = SysObjStatusConstants.S0_New
            Me.InvoiceCode = strInvoiceCode & lInvoiceID_red
            Me.LatestPersonNo = G_objService.LG_GetParaStr(101)
            Me.LatestDate = Now
            ' InvoiceSpecies 2 receives today's date as its issue date; other species get the
            ' empty date and wait to be issued.
            If Me.InvoiceSpecies = 2 Then
                Me.InvoiceDate = Now
            Else
                Me.InvoiceDate = "1900-01-01"
            End If
            Me.TotalFeeAmount = Me.TotalFeeAmount * -1
            Me.OverFeeAmount = Me.OverFeeAmount * -1
            Me.TotalTaxAmount = Me.TotalTaxAmount * -1
            Me.ConNote = ""
            Me.ChkNoteFlowCode = Me.ChkNoteFlowCode
            Me.OldAccountCode = strOldAccountCode
            Me.OldAccountCodeName = strOldAccountCodeName
            Me.OldInvoID = lMyInvoiceID
            Me.TransFlag = lTransFlag
            Me.FirstSHFlag = 1
            Me.FirstSHPersonNo = G_objService.LG_GetParaStr(101)
            Me.FirstSHTime = Now
            Me.BusinessSHFlag = 0
            Me.BusinessSHPersonNo = ""
            Me.BusinessSHTime = "1900-01-01"
            Me.InvoiceNote = ""
            Me.RedDate = Now
            Me.RedFlag = 1
            Me.RedPersonNo = G_objService.LG_GetParaStr(101)
            Me.AccountCode = ""
            Me.SubRedNote = Me.SubRedNote

            If Me.SaveToDB() Then
                lInvoiceID = Me.InvoiceID
            End If

            '将原单取消审核，等待重新提交
            If lInvoiceID > 0 Then
                Dim obj1 As SvcInvoiceFee = New SvcInvoiceFee
                Dim strsql As String = "select InvoiceFeeID from SvcInvoiceFee where InvoiceID=" & lMyInvoiceID

                Dim table As System.Data.DataTable = G_objService.DB_ExecSelectSQLTable(strsql)
                If Not table Is Nothing Then
                    If table.Rows.Count > 0 Then
                        obj1.SetService(G_objService)

                        For Each Row As DataRow In table.Rows
                            Dim id As Integer = G_objService.SB_MyVal(Row("InvoiceFeeID"))
                            If obj1.LoadFromDB(id) Then
                                obj1.ObjStatus = SysObjStatusConstants.S0_New
                                obj1.InvoiceID = lInvoiceID
                                obj1.FeeAmount = obj1.FeeAmount * -1
                                obj1.Unit = obj1.Unit * -1
                                obj1.UnitTypeName = obj1.UnitTypeName
                                obj1.UnitPrice = obj1.UnitPrice
                                obj1.PrintAmount = obj1.PrintAmount * -1
                                obj1.TaxAmount = obj1.TaxAmount
                                obj1.MakingDate = Now
                                obj1.MakingPersonNo = G_objService.LG_GetParaStr(101)
                                obj1.SaveToDB()
                                obj1.ObjStatus = SysObjStatusConstants.S0_New
                                obj1.InvoiceID = Red_lInvoiceID
                                obj1.Unit = obj1.Unit * -1
                                obj1.UnitTypeName = obj1.UnitTypeName
                                obj1.FeeAmount = obj1.FeeAmount * -1
                                obj1.UnitPrice = obj1.UnitPrice
                                obj1.PrintAmount = obj1.PrintAmount * -1
                                obj1.TaxAmount = obj1.TaxAmount
                                obj1.MakingDate = Now
                                obj1.MakingPersonNo = G_objService.LG_GetParaStr(101)
                                obj1.SaveToDB()
                            End If
                        Next
                    End If

                End If
                Dim sql As String = ""
                sql = ""

                ' Resets the original: review flags and dates cleared, ApplyFlag 1, account code
                ' and issue date cleared, TransFlag 0, and code suffixed _XS. Single quotes are
                ' doubled in the values that go into the SQL text.
                sql = sql & vbCrLf & "update"
                sql = sql & vbCrLf & "  SvcInvoice"
                sql = sql & vbCrLf & "set"
                sql = sql & vbCrLf & "  FirstSHFlag=0,"
                sql = sql & vbCrLf & "  FirstSHPersonNo='',"
                sql = sql & vbCrLf & "  FirstSHTime='" & CDate("1900-01-01") & "',"
                sql = sql & vbCrLf & "  BusinessSHFlag=0,"
                sql = sql & vbCrLf & "  BusinessSHPersonNo='',"
                sql = sql & vbCrLf & "  BusinessSHTime='" & CDate("1900-01-01") & "',"
                sql = sql & vbCrLf & "  ApplyFlag=1,"
                sql = sql & vbCrLf & "  AccountCode='',"
                sql = sql & vbCrLf & "  InvoiceDate='" & CDate("1900-01-01") & "',"
                sql = sql & vbCrLf & "  InvoiceCode='" & Replace(strInvoiceCode, "'", "''") & "_XS',"
                sql = sql & vbCrLf & "  TransFlag=0,"
                sql = sql & vbCrLf & "  OldAccountCode='" & Replace(strOldAccountCode, "'", "''") & "',"
                sql = sql & vbCrLf & "  OldAccountCodeName='" & Replace(strOldAccountCodeName, "'", "''") & "'"
                sql = sql & vbCrLf & "where"
                sql = sql & vbCrLf & "  InvoiceID=" & lMyInvoiceID

                If G_objService.DB_ExecUpdateSQL(sql) Then
                    ' Accounts on the original invoice have their print status cleared once the
                    ' original is reset.
                    sql = "update SvcAccount set PrintFlag=0,PrintPersonNo='',PrintDate='" & CDate("1900-01-01") & "' where InvoID=" & lMyInvoiceID
                    G_objService.DB_ExecUpdateSQL(sql)
                    Return -1
                Else
                    Return 0
                End If
            Else
                ' Reached when the _HC copy did not save. The original is left untouched, and the
                ' result is the same -1 as on success.
                Return -1
            End If
        End If
    End Function
#End Region
#Region "生成预测调整单"
    ''' <summary>
    ''' 生成预测调整单 主要是针对实票 付款方没人回传红冲金额，只能针对实票进行手工调整
    ''' </summary>
    ''' <param name="lMyInvoiceID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function PredictReverseInvol(ByVal lMyInvoiceID As Integer, Optional ByVal lTransFlag As Integer = 2) As Integer
        ' Reverses an actual invoice of a non-zero direction. It calls ChangeDeleteFlag on the
        ' original, then saves a _BF copy and a negated _HC copy from Me, with double-negated
        ' detail lines as in MakeReverseInvol. Unlike MakeReverseInvol it does not reset the
        ' original, and the _HC copy is left with FirstSHFlag 0. Returns -1 after the gates pass;
        ' the Return False paths give 0.
        Dim lInvoiceID As Integer = -1
        Dim Red_lInvoiceID As Integer = -1
        Dim lInvoiceID_pt As String = "_BF"
        Dim lInvoiceID_red As String = "_HC"
        If LoadFromDB(lMyInvoiceID) = False Then
            ErrorMessage = "发票信息加载失败！"
            Return False
        Else
            Dim ener_date = Me.InvoiceDate.ToString("yyyy-MM")
            If Me.InvoiceDate = "1900-01-01" Then
                ErrorMessage = "无开票日期。不可操作！"
                Return False
            End If
            Dim todayDate = Date.Now.ToString("yyyy-MM")
            ' Direction 0 invoices are refused here; MakeReverseInvol has no such check.
            If Me.CreditDebitType = 0 Then
                ErrorMessage = "应付发票不允许红冲！"
                Return False
            End If
            If Me.TransFlag = 2 Then
                ErrorMessage = "发票已经红冲，不可操作！"
                Return False
            End If
            If Me.DeleteFlag = 1 Then
                ErrorMessage = "发票已经作废，不可红冲！"
                Return False
            End If
            If Me.FirstSHFlag = 0 Then
                ErrorMessage = "发票未审核，不可红冲！"
                Return False
            End If
            Dim objInvoice As SvcInvoice
            objInvoice = New SvcInvoice
            objInvoice.SetService(G_objService)
            ' A separate SvcInvoice object performs the flag change on the original, so Me keeps
            ' the loaded values that the copies are built from. Its error message is passed
            ' through on failure.
            If objInvoice.ChangeDeleteFlag(lMyInvoiceID, 1, 1) = False Then
                ErrorMessage = objInvoice.ErrorMessage
                Return False
            End If
            Me.ObjStatus = SysObjStatusConstants.S0_New
            Dim strInvoiceCode = Me.InvoiceCode
            Me.InvoiceCode = strInvoiceCode & lInvoiceID_pt
            Me.LatestPersonNo = G_objService.LG_GetParaStr(101)
            Me.AccountCode = Me.AccountCode
            Me.InvoiceDate = Me.InvoiceDate
            Me.TransDate = Me.TransDate 'DeleteDate
            Me.LatestDate = Now
            Me.TotalFeeAmount = Me.TotalFeeAmount
            Me.OverFeeAmount = Me.OverFeeAmount
            Me.TotalTaxAmount = Me.TotalTaxAmount
            Me.ConNote = ""
            Me.ChkNoteFlowCode = Me.ChkNoteFlowCode
            ' The _BF copy keeps the original account code, and OldAccountCode records it as well.
            Me.OldAccountCode = Me.AccountCode
            Me.OldAccountCodeName = Me.AccountCodeName
            Me.OldInvoID = lMyInvoiceID
            Me.TransFlag = lTransFlag
            Me.FirstSHFlag = 1
            Me.FirstSHPersonNo = G_objService.LG_GetParaStr(101)
            Me.FirstSHTime = Now
            Me.RedDate = Now
            Me.RedFlag = 1
            Me.RedPersonNo = G_objService.LG_GetParaStr(101)
            If Me.SaveToDB() Then
                Red_lInvoiceID = Me.InvoiceID
            End If
            Me.ObjStatus = SysObjStatusConstants.S0_New
            Me.InvoiceCode = strInvoiceCode & lInvoiceID_red
            Me.LatestPersonNo = G_objService.LG_GetParaStr(101)
            Me.LatestDate = Now
            Me.TotalFeeAmount = Me.TotalFeeAmount * -1
            Me.OverFeeAmount = Me.OverFeeAmount * -1
            Me.TotalTaxAmount = Me.TotalTaxAmount * -1
            Me.ConNote = ""
            Me.ChkNoteFlowCode = Me.ChkNoteFlowCode
            ' Read before AccountCode is cleared on the next line, so the _HC copy still records
            ' the original code in OldAccountCode.
            Me.OldAccountCode = Me.AccountCode
            Me.OldAccountCodeName = Me.AccountCodeName
            Me.AccountCode = ""
            Me.OldInvoID = lMyInvoiceID
            Me.TransFlag = lTransFlag
            Me.FirstSHFlag = 0
            Me.FirstSHPersonNo = G_objService.LG_GetParaStr(101)
            Me.FirstSHTime = Now
            Me.InvoiceNote = ""
            Me.RedDate = Now
            Me.RedFlag = 1
            Me.RedPersonNo = G_objService.LG_GetParaStr(101)
            If Me.SaveToDB() Then
                lInvoiceID = Me.InvoiceID
            End If
            If lInvoiceID > 0 Then
                Dim obj1 As SvcInvoiceFee = New SvcInvoiceFee
                ' Only InvoiceFeeID is used from each row; each line is then loaded in full
                ' through SvcInvoiceFee.
                Dim strsql As String = "select * from SvcInvoiceFee where InvoiceID=" & lMyInvoiceID

                Dim table As System.Data.DataTable = G_objService.DB_ExecSelectSQLTable(strsql)
                If Not table Is Nothing Then
                    If table.Rows.Count > 0 Then
                        obj1.SetService(G_objService)

                        For Each Row As DataRow In table.Rows
                            Dim id As Integer = G_objService.SB_MyVal(Row("InvoiceFeeID"))
                            If obj1.LoadFromDB(id) Then
                                obj1.ObjStatus = SysObjStatusConstants.S0_New
                                obj1.InvoiceID = lInvoiceID
                                obj1.FeeAmount = obj1.FeeAmount * -1
                                obj1.Unit = obj1.Unit * -1
                                obj1.UnitTypeName = obj1.UnitTypeName
                                obj1.UnitPrice = obj1.UnitPrice
                                obj1.PrintAmount = obj1.PrintAmount * -1
                                obj1.TaxAmount = obj1.TaxAmount
                                obj1.MakingDate = Now
                                obj1.MakingPersonNo = G_objService.LG_GetParaStr(101)
                                obj1.SaveToDB()
                                obj1.ObjStatus = SysObjStatusConstants.S0_New
                                obj1.InvoiceID = Red_lInvoiceID
                                obj1.Unit = obj1.Unit * -1
                                obj1.UnitTypeName = obj1.UnitTypeName
                                obj1.FeeAmount = obj1.FeeAmount * -1
                                obj1.UnitPrice = obj1.UnitPrice
                                obj1.PrintAmount = obj1.PrintAmount * -1
                                obj1.TaxAmount = obj1.TaxAmount
                                obj1.MakingDate = Now

                                obj1.MakingPersonNo = G_objService.LG_GetParaStr(101)
                                obj1.SaveToDB()
                            End If
                        Next
                    End If

                End If
            End If
            Return -1
        End If
    End Function
#End Region
#Region "生成对账单实票的预测调整"
    ''' <summary>
    ''' 生成对账单实票的预测调整
    ''' </summary>
    ''' <param name="lMyInvoiceID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function StatementReverseInvol(ByVal lMyInvoiceID As Integer, Optional ByVal lTransFlag As Integer = 2) As Integer
        ' Reverses an actual invoice that was made from a pre-invoice. It finds the accounts on
        ' the invoice and the pre-invoice they came from, and marks the original through
        ' ChangeDeleteFlag. It either deletes that pre-invoice or unlinks these accounts from it
        ' and recomputes it, then writes reviewed _BF and _HC copies and copies the detail lines.
        ' Returns True once the copies are attempted; Return False gives 0 for the Integer result.
        Dim lInvoiceID As Integer = -1
        Dim Red_lInvoiceID As Integer = -1
        Dim lInvoiceID_pt As String = "_BF"
        Dim lInvoiceID_red As String = "_HC"
        If LoadFromDB(lMyInvoiceID) = False Then
            ErrorMessage = "发票信息加载失败！"
            Return False
        Else
            Dim ener_date = Me.InvoiceDate.ToString("yyyy-MM")
            If Me.InvoiceDate = "1900-01-01" Then
                ErrorMessage = "无开票日期。不可操作！"
                Return False
            End If
            Dim todayDate = Date.Now.ToString("yyyy-MM")

            If Me.TransFlag = 2 Then
                ErrorMessage = "发票已经红冲，不可操作！"
                Return False
            End If
            If Me.DeleteFlag = 1 Then
                ErrorMessage = "发票已经作废，不可红冲！"
                Return False
            End If
            If Me.FirstSHFlag = 0 Then
                ErrorMessage = "发票未审核，不可红冲！"
                Return False
            End If
            Dim objInvoice As SvcInvoice
            objInvoice = New SvcInvoice
            objInvoice.SetService(G_objService)
            '思路：把关联单子查询出来，然后删除账单，删除所谓的预票(根据对账单号+空票)，删除发票，最后生成预票
            Dim sqlstr As String = "select * from SvcInvoice where InvoiceID=" & lMyInvoiceID
            Dim table As System.Data.DataTable = G_objService.DB_ExecSelectSQLTable(sqlstr)
            sqlstr = "select AccountID from SvcAccount where InvoID=" & lMyInvoiceID
            Dim strAccID As String = ""
            Dim table1 As System.Data.DataTable = G_objService.DB_ExecSelectSQLTable(sqlstr)
            If table1.Rows.Count > 0 Then
                Dim index As Integer = 0
                For index = 0 To table1.Rows.Count - 1
                    ' Builds the account list without a leading comma, e.g. 11,12,13, for the IN
                    ' clauses below.
                    If index = 0 Then
                        strAccID = table1.Rows(index)("AccountID")
                    Else
                        strAccID = strAccID & "," & table1.Rows(index)("AccountID")
                    End If
                Next
                sqlstr = "select * from SvcAccInvReal where AccountId in (" & strAccID & ")"
                table1 = G_objService.DB_ExecSelectSQLTable(sqlstr)
                If table1.Rows.Count > 0 Then
                    ' The pre-invoice is taken from the first link row; if the accounts are linked
                    ' to several pre-invoices, only that one is handled.
                    Dim lPreInvoiceID As Integer = table1.Rows(0)("InvoiceId")
                    Try
                        ' The delete-flag change runs before any pre-invoice cleanup; if it fails,
                        ' nothing else has changed.
                        If objInvoice.ChangeDeleteFlag(lMyInvoiceID, 1, 1) = False Then
                            ErrorMessage = objInvoice.ErrorMessage
                            Return False
                        End If
                    Catch ex As Exception
                        G_objService.Sys_WriteDebug("第四个Debug", ex.Message)
                        ErrorMessage = ex.Message
                        Return False
                    End Try
                    Try
                        sqlstr = "select COUNT(AccInvRealID) as AccInvReal from SvcAccInvReal  where InvoiceId=" & lPreInvoiceID
                        table1 = G_objService.DB_ExecSelectSQLTable(sqlstr)
                        If table1.Rows.Count > 0 Then
                            Dim oldcount As Integer = table1.Rows(0)("AccInvReal")
                            sqlstr = "select count(AccountID) as Account from  SvcAccount where InvoID=" & lMyInvoiceID
                            table1 = G_objService.DB_ExecSelectSQLTable(sqlstr)
                            If table1.Rows.Count > 0 Then
                                Dim newcount As Integer = table1.Rows(0)("Account")
                                ' Only the counts are compared. If the pre-invoice has as many
                                ' links as the invoice has accounts, it is deleted whole.
                                ' Otherwise only these accounts are unlinked and the rest
                                ' recomputed: with 5 links and 3 accounts, 2 remain.
                                If newcount = oldcount Then
                                    ' DeleteInv applies its own gates and its result is not
                                    ' checked, so the pre-invoice may remain.
                                    DeleteInv(lPreInvoiceID)
                                Else
                                    sqlstr = "delete from SvcAccInvReal where AccountId in (" & strAccID & ")"
                                    G_objService.DB_ExecUpdateSQL(sqlstr)
                                    ' Totals and then lines of the remaining pre-invoice are
                                    ' rebuilt after the unlinking, in the same order as elsewhere.
                                    If RecalculateVerfiyInvoice(lPreInvoiceID) = False Then
                                        Return False
                                    End If
                                    If VerfiyInvoiceAccToInvoiceFee(lPreInvoiceID) = False Then
                                        Return False
                                    End If
                                End If
                            Else
                                ErrorMessage = "未查询到实票明细费用，请联系管理员！"
                                Return False
                            End If
                        Else
                            ErrorMessage = "未查询到预票明细费用，请联系管理员！"
                            Return False
                        End If
                    Catch ex As Exception
                        ErrorMessage = ex.Message
                        Return False
                    End Try
                Else
                    ErrorMessage = "查询预票失败，请联系管理员！"
                    Return False
                End If

            Else
                ErrorMessage = "查询费用失败，请联系管理员！"
                Return False
            End If
            Try
                Me.ObjStatus = SysObjStatusConstants.S0_New
                ' The code is trimmed twice, by SB_MyTrim and then String.Trim, before the _BF and
                ' _HC suffixes are added.
                Dim strInvoiceCode = G_objService.SB_MyTrim(table.Rows(0)("InvoiceCode")).Trim()
                Me.InvoiceCode = strInvoiceCode & lInvoiceID_pt
                Me.LatestPersonNo = G_objService.LG_GetParaStr(101)
                Me.AccountCode = table.Rows(0)("AccountCode")
                ' Both copies get the empty issue date here, unlike MakeReverseInvol, which keeps
                ' the original's date on the _BF copy.
                Me.InvoiceDate = CDate("1900-01-01")
                Me.TransDate = table.Rows(0)("TransDate")
                Me.LatestDate = Now
                Me.TotalFeeAmount = table.Rows(0)("TotalFeeAmount")
                Me.OverFeeAmount = table.Rows(0)("OverFeeAmount")
                Me.TotalTaxAmount = table.Rows(0)("TotalTaxAmount")
                Me.ConNote = ""
                Me.ChkNoteFlowCode = table.Rows(0)("ChkNoteFlowCode")
                Me.OldAccountCode = table.Rows(0)("AccountCode")
                Me.OldAccountCodeName = table.Rows(0)("AccountCodeName")
                Me.OldInvoID = lMyInvoiceID
                Me.TransFlag = lTransFlag
                Me.FirstSHFlag = 1
                Me.FirstSHPersonNo = G_objService.LG_GetParaStr(101)
                Me.FirstSHTime = Now
                Me.InteriorInvoiceType = 1
                Me.RedDate = Now
                Me.RedFlag = 1
                Me.RedPersonNo = G_objService.LG_GetParaStr(101)
                Me.SubRedFlag = table.Rows(0)("SubRedFlag")
                Me.SubRedDate = table.Rows(0)("SubRedDate")
                Me.SubRedNote = table.Rows(0)("SubRedNote")
                Me.SubRedPersonNo = table.Rows(0)("SubRedPersonNo")
                Me.SubRedType = table.Rows(0)("SubRedType")
                Me.InvoiceIssuedPsnName = table.Rows(0)("InvoiceIssuedPsnName")
                Me.InvoiceCheckedPsnName = table.Rows(0)("InvoiceCheckedPsnName")
                Me.InvoiceCashPsnName = table.Rows(0)("InvoiceCashPsnName")
                ' The _BF copy's ID is kept for the positive lines; both copies are marked
                ' reviewed and InteriorInvoiceType 1.
                If Me.SaveToDB() Then
                    Red_lInvoiceID = Me.InvoiceID
                End If
                Me.ObjStatus = SysObjStatusConstants.S0_New
                Me.InvoiceCode = strInvoiceCode & lInvoiceID_red
                Me.LatestPersonNo = G_objService.LG_GetParaStr(101)
                Me.AccountCode = ""
                Me.LatestDate = Now
                Me.InvoiceDate = CDate("1900-01-01")
                Me.TotalFeeAmount = table.Rows(0)("TotalFeeAmount") * -1
                Me.OverFeeAmount = table.Rows(0)("OverFeeAmount") * -1
                Me.TotalTaxAmount = table.Rows(0)("TotalTaxAmount") * -1
                Me.ConNote = ""
                Me.ChkNoteFlowCode = table.Rows(0)("ChkNoteFlowCode")
                Me.OldAccountCode = table.Rows(0)("AccountCode")
                Me.OldAccountCodeName = table.Rows(0)("AccountCodeName")
                Me.OldInvoID = lMyInvoiceID
                Me.TransFlag = lTransFlag
                Me.FirstSHFlag = 1
                Me.FirstSHPersonNo = G_objService.LG_GetParaStr(101)
                Me.FirstSHTime = Now
                Me.InvoiceNote = ""
                Me.InteriorInvoiceType = 1
                Me.RedDate = Now
                Me.RedFlag = 1
                Me.RedPersonNo = G_objService.LG_GetParaStr(101)
                Me.SubRedFlag = table.Rows(0)("SubRedFlag")
                Me.SubRedDate = table.Rows(0)("SubRedDate")
                Me.SubRedNote = table.Rows(0)("SubRedNote")
                Me.SubRedPersonNo = table.Rows(0)("SubRedPersonNo")
                Me.SubRedType = table.Rows(0)("SubRedType")
                Me.InvoiceIssuedPsnName = table.Rows(0)("InvoiceIssuedPsnName")
                Me.InvoiceCheckedPsnName = table.Rows(0)("InvoiceCheckedPsnName")
                Me.InvoiceCashPsnName = table.Rows(0)("InvoiceCashPsnName")
                If Me.SaveToDB() Then
                    lInvoiceID = Me.InvoiceID
                End If
            Catch ex As Exception
                ErrorMessage = ex.Message
                Return False
            End Try
            ' Lines are copied with the same double negation as in MakeReverseInvol: negated onto
            ' _HC, then restored onto _BF.
            If lInvoiceID > 0 Then
                Dim obj1 As SvcInvoiceFee = New SvcInvoiceFee
                Dim strsql As String = "select InvoiceFeeID from SvcInvoiceFee where InvoiceID=" & lMyInvoiceID

                Dim table3 As System.Data.DataTable = G_objService.DB_ExecSelectSQLTable(strsql)
                If Not table3 Is Nothing Then
                    If table3.Rows.Count > 0 Then
                        Try
                            obj1.SetService(G_objService)

                            For Each Row As DataRow In table3.Rows
                                Dim id As Integer = G_objService.SB_MyVal(Row("InvoiceFeeID"))
                                If obj1.LoadFromDB(id) Then
                                    obj1.ObjStatus = SysObjStatusConstants.S0_New
                                    obj1.InvoiceID = lInvoiceID
                                    obj1.FeeAmount = obj1.FeeAmount * -1
                                    obj1.Unit = obj1.Unit * -1
                                    obj1.UnitTypeName = obj1.UnitTypeName
                                    obj1.UnitPrice = obj1.UnitPrice
                                    obj1.PrintAmount = obj1.PrintAmount * -1
                                    obj1.TaxAmount = obj1.TaxAmount
                                    obj1.MakingDate = Now
                                    obj1.MakingPersonNo = G_objService.LG_GetParaStr(101)
                                    obj1.SaveToDB()
                                    obj1.ObjStatus = SysObjStatusConstants.S0_New
                                    obj1.InvoiceID = Red_lInvoiceID
                                    obj1.Unit = obj1.Unit * -1
                                    obj1.UnitTypeName = obj1.UnitTypeName
                                    obj1.FeeAmount = obj1.FeeAmount * -1
                                    obj1.UnitPrice = obj1.UnitPrice
                                    obj1.PrintAmount = obj1.PrintAmount * -1
                                    obj1.TaxAmount = obj1.TaxAmount
                                    obj1.MakingDate = Now
                                    obj1.MakingPersonNo = G_objService.LG_GetParaStr(101)
                                    obj1.SaveToDB()
                                End If
                            Next
                        Catch ex As Exception
                            ' A failure while copying lines sets ErrorMessage, but the method
                            ' still returns True.
                            ErrorMessage = ex.Message

                        End Try

                    End If
                End If

            End If
            Return True
        End If
    End Function
#End Region
    ''' <summary>
    ''' Normalises a comma-separated ID list before it is placed into SQL. Each item is trimmed,
    ''' parsed as a Long and written back in invariant form, so " 7, 08 ,9" becomes "7,8,9". Any
    ''' item that fails to parse, including an empty one as in "7,,9", throws ArgumentException, so
    ''' callers never concatenate raw text.
    ''' </summary>
    Private Function ToIDList(ByVal strIDs As String) As String
        Dim lstIDs As New List(Of String)
        For Each strItem As String In Split(strIDs, ",")
            Dim lID As Long
            If Not Long.TryParse(strItem.Trim(), lID) Then
                Throw New ArgumentException("ID列表格式错误")
            End If
            lstIDs.Add(lID.ToString(System.Globalization.CultureInfo.InvariantCulture))
        Next
        Return String.Join(",", lstIDs)
    End Function
End Class
