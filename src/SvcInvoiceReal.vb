' Loads real invoices from the SvcInvoice table for a comma list or an array of IDs, building one
' OR query, giving each object the service and marking it New1. The string overload drops empty
' segments, and an empty array returns an empty list without querying.
Imports System.Text

Public Class SvcInvoiceReal
    Inherits SvcInvoice

    Private strErrorMsg As String
    Public ReadOnly Property ErrorMessage() As String
        Get
            ' Messages of SvcInvoice and SvcInvoiceBase are in MyBase.ErrorMessage.
            Return If(String.IsNullOrEmpty(strErrorMsg), MyBase.ErrorMessage, strErrorMsg)
        End Get
    End Property

    Public Shared Function GetInvByIds(G_objService As AWSysBase.SysServer, ByVal ids As String) As List(Of SvcInvoiceReal)
        Dim arrId = ids.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
        Return GetInvByIds(G_objService, arrId)
    End Function

    Public Shared Function GetInvByIds(G_objService As AWSysBase.SysServer, ByVal ids() As String) As List(Of SvcInvoiceReal)
        Dim lst As New List(Of SvcInvoiceReal)
        If IsNothing(ids) OrElse ids.Length = 0 Then
            Return lst
        End If

        Dim sb As New StringBuilder()
        sb.Append(" select * from SvcInvoice where InvoiceID <> '' and ( ")
        For Each strId As String In ids
            sb.AppendFormat(" InvoiceID = '{0}' Or", G_objService.SB_FormatSQLString(strId))
        Next
        sb.Remove(sb.Length - 2, 2)
        ' CONVERT makes AccountCode text whatever its column type, and sorting by length first
        ' puts "9" before "10", where a plain text sort would put "10" first.
        sb.Append(" )  order by len(CONVERT(nvarchar(50),AccountCode)) , AccountCode")

        lst = AWFMSMain.SvcCommm.ConvertDataTableToList(Of SvcInvoiceReal)(G_objService, G_objService.DB_ExecSelectSQLTable(sb.ToString, False))

        lst.ForEach(Sub(item)
                        item.SetService(G_objService)
                        item.ObjStatus = AWSysBase.SysConst.SysObjStatusConstants.New1
                    End Sub)
        Return lst
    End Function

End Class
