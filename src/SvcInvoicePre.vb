' Loads pre-issued invoices from the SvcInvoice table by ID, checks whether a set of them may be
' combined into one real invoice, and packs offsetting results into a table for an Ajax reply. The
' string overload of GetInvByIds splits a comma list and passes it to the array overload, which
' builds an OR query and prepares each loaded object. CheckCreateInvPreToReal stores the reason
' for a refusal in strErrorMsg, and ErrorMessage returns that ahead of the base class message.
Imports System.Text
Imports Newtonsoft.Json

''' <summary>
''' 预开发票类
''' </summary>
Public Class SvcInvoicePre
    Inherits SvcInvoiceBase

    Private strErrorMsg As String
    Public ReadOnly Property ErrorMessage() As String
        Get
            ' Messages of SvcInvoice and SvcInvoiceBase are in MyBase.ErrorMessage.
            Return If(String.IsNullOrEmpty(strErrorMsg), MyBase.ErrorMessage, strErrorMsg)
        End Get
    End Property

    ''' <summary>
    ''' Empty segments from doubled or trailing commas are dropped, so "A,,B," yields two IDs; ids
    ''' must not be Nothing, since Split is called on it directly.
    ''' </summary>
    Public Shared Function GetInvByIds(G_objService As AWSysBase.SysServer, ByVal ids As String) As List(Of SvcInvoicePre)
        Dim arrId = ids.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
        Return GetInvByIds(G_objService, arrId)
    End Function

    Public Shared Function GetInvByIds(G_objService As AWSysBase.SysServer, ByVal ids() As String) As List(Of SvcInvoicePre)
        Dim lst As New List(Of SvcInvoicePre)
        ' Returning early here skips the database, and it also keeps the two-character trim below
        ' from cutting into the fixed query text.
        If IsNothing(ids) OrElse ids.Length = 0 Then
            Return lst
        End If

        Dim sb As New StringBuilder()
        sb.Append(" select * from SvcInvoice where InvoiceID <> '' and ( ")
        For Each strId As String In ids
            ' Each ID passes through SB_FormatSQLString before it is quoted into the condition,
            ' and each term ends in "Or".
            sb.AppendFormat(" InvoiceID = '{0}' Or", G_objService.SB_FormatSQLString(strId))
        Next
        ' Drops the dangling "Or", so for IDs A and B the clause reads InvoiceID = 'A' Or
        ' InvoiceID = 'B' ) once the parenthesis is appended.
        sb.Remove(sb.Length - 2, 2)
        sb.Append(" )")

        lst = AWFMSMain.SvcCommm.ConvertDataTableToList(Of SvcInvoicePre)(G_objService, G_objService.DB_ExecSelectSQLTable(sb.ToString, False))

        ' Each object is given the service and has ObjStatus set to New1 before the list is
        ' returned.
        lst.ForEach(Sub(item)
                        item.SetService(G_objService)
                        item.ObjStatus = AWSysBase.SysConst.SysObjStatusConstants.New1
                    End Sub)
        Return lst
    End Function


    ''' <summary>
    '''  创建实体发票实体
    '''   检查预开发票是否有未提交的申请
    ''' </summary>
    Public Function CheckCreateInvPreToReal(invList As List(Of SvcInvoicePre)) As Boolean
        ' Non-batch form, so all the mixing rules below apply.
        Return CheckCreateInvPreToReal(False, invList)
    End Function

    ''' <summary>
    '''  检查创建实体发票
    ''' </summary>
    Public Function CheckCreateInvPreToReal(batch As Boolean, invList As List(Of SvcInvoicePre)) As Boolean

        ' strErrorMsg is only written on failure, so a True result leaves any earlier message in
        ' place.
        If IsNothing(invList) OrElse invList.Count = 0 Then
            strErrorMsg = "未指定发票"
            Return False
        End If

        ''检查预开票是否有未提交的
        If invList.Where(Function(item) item.CheckInvItem(SvcInvoice.InvCheckItem.ApplyFlag0)).Count > 0 Then
            strErrorMsg = "存在未提交的预开票不能生成实体票"
            Return False
        End If

        ' One invoice cannot conflict with itself, so the mixing rules are skipped; in batch mode
        ' they are skipped for any count.
        If invList.Count = 1 Then
            Return True
        End If
        ''如果有发票类型混合？ 
        If batch = False Then
            ''检查是否不同的费用对象开到一起
            Dim lstAccountNo = invList.GroupBy(Function(objInv) LCase(objInv.AccountObjectNo), Function(objNo, i) New With {objNo, .total = i.Count()})
            ' Keys are lower-cased AccountObjectNo values, so "A01" and "a01" count as one billing
            ' object, while two distinct keys fail.
            If lstAccountNo.Count > 1 Then
                strErrorMsg = "不同费用对象的发票不允许开到一起"
                Return False
            End If

            ''检查是否有不允许开到一起的发票类型
            Dim preInvCounts = Aggregate objInv In invList _
                       Into total = Count(),
                       InvoiceType0 = Count(objInv.CheckInvItem(SvcInvoice.InvCheckItem.InvoiceType0)),
                       InvoiceType1 = Count(objInv.CheckInvItem(SvcInvoice.InvCheckItem.InvoiceType1)),
                       InvoiceType2 = Count(objInv.CheckInvItem(SvcInvoice.InvCheckItem.InvoiceType2)),
                       InvoiceSpecies0 = Count(objInv.CheckInvItem(SvcInvoice.InvCheckItem.InvoiceSpecies0)),
                       InvoiceSpecies1 = Count(objInv.CheckInvItem(SvcInvoice.InvCheckItem.InvoiceSpecies1))
            ' Each count tallies invoices whose CheckInvItem returned True, and the tests stop at
            ' the first hit: type 2 with type 0 or 1, then type 0 with 1, then species 0 with 1;
            ' for example, two type-0 invoices plus one type-2 invoice fail on the first test.
            If preInvCounts.InvoiceType2 > 0 AndAlso (preInvCounts.InvoiceType0 > 0 OrElse preInvCounts.InvoiceType1 > 0) Then
                strErrorMsg = "国内发票不允许与国外发票开到一起"
                Return False
            ElseIf preInvCounts.InvoiceType0 > 0 AndAlso preInvCounts.InvoiceType1 > 0 Then
                strErrorMsg = "专票与普票不允许开到一起"
                Return False
            ElseIf preInvCounts.InvoiceSpecies0 > 0 AndAlso preInvCounts.InvoiceSpecies1 > 0 Then
                strErrorMsg = "纸票与电票不允许开到一起"
                Return False
            ElseIf preInvCounts.InvoiceType0 > 0 OrElse preInvCounts.InvoiceType1 > 0 Then
                ''国内发票，检查币制，不同币制不允许开到一起
                Dim lstCurrency = invList.GroupBy(Function(objInv) objInv.CurrencyType, Function(currency, i) New With {currency, .total = i.Count()})
                ' Reached only if the earlier tests passed; domestic sets with two CurrencyType
                ' values fail here, while a set of only type-2 invoices skips this check.
                If lstCurrency.Count > 1 Then
                    strErrorMsg = "国内发票，不同币制不允许开到一起"
                    Return False
                End If
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Builds an eight-column String table and writes it as JSON into the msginfo parameter of
    ''' oRet. Each dictionary key gives a ResultType 1 row holding its own ErrorMessage, set to 0
    ''' when its value is Nothing; otherwise two ResultType 2 rows follow for the offsetting and new
    ''' invoices. Without a dictionary, a single ResultType -1 row carries errmsg.
    ''' </summary>
    Private Sub CreateRetMsgOfRedHedg(oRet As Fennoza.SysScript.SysBaseAjax, invDic As IDictionary(Of SvcInvoice, IEnumerable(Of SvcInvoice)), errmsg As String)
        Dim tb As New DataTable
        With tb.Columns
            .AddRange(New DataColumn() {
                New DataColumn() With {.ColumnName = "ResultType", .DataType = GetType(String), .DefaultValue = String.Empty},
                New DataColumn() With {.ColumnName = "InvoiceId", .DataType = GetType(String), .DefaultValue = String.Empty},
                New DataColumn() With {.ColumnName = "InvoiceCodeShow", .DataType = GetType(String), .DefaultValue = String.Empty},
                New DataColumn() With {.ColumnName = "InvoiceType", .DataType = GetType(String), .DefaultValue = String.Empty},
                New DataColumn() With {.ColumnName = "CreditDebitType", .DataType = GetType(String), .DefaultValue = String.Empty},
                New DataColumn() With {.ColumnName = "InvoiceTypeName", .DataType = GetType(String), .DefaultValue = String.Empty},
                New DataColumn() With {.ColumnName = "ObjectName", .DataType = GetType(String), .DefaultValue = String.Empty},
                New DataColumn() With {.ColumnName = "msg", .DataType = GetType(String), .DefaultValue = String.Empty}
            })
        End With
        If Not IsNothing(invDic) Then
            For Each kv As KeyValuePair(Of SvcInvoice, IEnumerable(Of SvcInvoice)) In invDic
                Dim objInv As SvcInvoice = kv.Key
                Dim itemVal = kv.Value

                Dim dr As DataRow = tb.NewRow
                ' The row is added before it is filled; the columns are String-typed, so the
                ' numeric ResultType is stored as text.
                tb.Rows.Add(dr)
                dr("ResultType") = 1
                dr("InvoiceId") = objInv.InvoiceID
                dr("InvoiceCodeShow") = objInv.InvoiceCode
                dr("InvoiceType") = objInv.InvoiceType
                dr("CreditDebitType") = objInv.CreditDebitType
                dr("ObjectName") = objInv.ObjectName
                dr("msg") = objInv.ErrorMessage

                If IsNothing(itemVal) Then
                    dr("ResultType") = 0
                Else
                    Dim lst = itemVal.ToList()
                    ''记录对冲发票
                    dr = tb.NewRow
                    tb.Rows.Add(dr)
                    ' The value must hold at least two invoices: index 0 is reported as the
                    ' offsetting invoice and index 1 as the new one.
                    objInv = lst(0)
                    dr("ResultType") = 2
                    dr("InvoiceId") = objInv.InvoiceID
                    dr("InvoiceCodeShow") = objInv.InvoiceCode
                    dr("InvoiceType") = objInv.InvoiceType
                    dr("CreditDebitType") = objInv.CreditDebitType
                    dr("ObjectName") = objInv.ObjectName
                    dr("msg") = "对冲发票"
                    ''记录新发票
                    dr = tb.NewRow
                    tb.Rows.Add(dr)
                    objInv = lst(1)
                    dr("ResultType") = 2
                    dr("InvoiceId") = objInv.InvoiceID
                    dr("InvoiceCodeShow") = objInv.InvoiceCode
                    dr("InvoiceType") = objInv.InvoiceType
                    dr("CreditDebitType") = objInv.CreditDebitType
                    ' Only the new invoice's row gets InvoiceTypeName, converted from InvoiceType
                    ' by DB_ConstConvert with constant code 7000028.
                    dr("InvoiceTypeName") = Me.G_objService.DB_ConstConvert(False, 7000028, objInv.InvoiceType)
                    dr("ObjectName") = objInv.ObjectName
                    dr("msg") = "新发票"

                End If
            Next
        Else
            Dim dr As DataRow = tb.NewRow
            tb.Rows.Add(dr)
            dr("ResultType") = -1
            dr("msg") = errmsg
        End If

        oRet.AddRetPara("msginfo", JsonConvert.SerializeObject(tb))
    End Sub

End Class
