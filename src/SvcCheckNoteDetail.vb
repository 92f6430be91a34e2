' Changes the fee on one check-note detail line or deletes it, and then brings its bill and check
' note back in step. Each method loads the detail through the base class and loads its
' SvcCheckNote. It goes on only while that note is unsettled: modify needs CheckStatus of zero or
' less, and delete needs exactly zero. After the save or delete, it calls
' SvcAccount.MakeReCalculateCheckAmount for the detail's account, then SvcCheckNote.MakeCheckTotal
' for the note. A rejected request sets strErrorMsg and returns False. Exceptions are rethrown,
' and all database work goes through the shared G_objService.
Imports System.Data.SqlClient
Imports AWSysBase


Public Class SvcCheckNoteDetail
:Inherits AWFMSMainBase.SvcCheckNoteDetail
    Private strErrorMsg As String
    Public ReadOnly Property ErrorMessage() As String
        Get
            ' A failure that the base class reports is in MyBase.ErrorMessage.
            Return If(String.IsNullOrEmpty(strErrorMsg), MyBase.ErrorMessage, strErrorMsg)
        End Get
    End Property

    ''' <summary>
    ''' A non-positive ID returns False without setting a message. Otherwise the new amount must
    ''' share the bill's sign, and together with the account's other details it must stay within the
    ''' bill total.
    ''' </summary>
    Public Function MakeCheckNodeDetailModeify(ByVal lMyCheckNoteDetailID As Integer, ByVal cMyFeeAmount As Decimal) As Boolean
        MakeCheckNodeDetailModeify = False
        If lMyCheckNoteDetailID <= 0 Then
            Exit Function
        End If
        Try
            MyBase.LoadFromDB(lMyCheckNoteDetailID)
            Dim objCheckNote As New SvcCheckNote
            objCheckNote.SetService(G_objService)
            objCheckNote.LoadFromDB(MyBase.CheckNoteID)
            If objCheckNote.CheckStatus > 0 Then
                strErrorMsg = "当前对账单状态非初始，不能修改费用！"
                Exit Function
            End If
            Dim objAccount As New SvcAccount
            objAccount.SetService(G_objService)
            objAccount.LoadFromDB(MyBase.AccountID)

            Dim cSumFeeAmount As Decimal = 0
            Dim sSQL As String = ""
            ' This sums every other detail of the same account, on any note, and leaves out this
            ' detail so its old amount is not counted. With no other rows, isnull gives 0.
            sSQL = "select isnull(SUM(SvcCheckNoteDetail.FeeAmount),0) as Fee from SvcCheckNoteDetail where  SvcCheckNoteDetail.AccountID=" & MyBase.AccountID & " and SvcCheckNoteDetail.CheckNoteDetailID<>" & lMyCheckNoteDetailID
            Dim adoData As ADODB.Recordset
            adoData = G_objService.DB_ExecSelectSQL(sSQL, False)
            If adoData.EOF = False Then
                cSumFeeAmount = G_objService.SB_MyVal(adoData.Fields("Fee").Value)
            End If
            ' The sign rule follows the bill total, as the messages say. A bill of zero takes
            ' the negative branch, and a new amount of zero is always rejected.
            If objAccount.TotalFeeAmount > 0 Then
                If cMyFeeAmount > 0 Then
                    ' Example: with a bill of 100 and other details of 70, a new amount of 40
                    ' gives 110 and is rejected, while 30 gives exactly 100 and passes.
                    If cSumFeeAmount + cMyFeeAmount > objAccount.TotalFeeAmount Then
                        strErrorMsg = "对账单明细合计不能大于账单金额"
                        Exit Function
                    End If
                Else
                    strErrorMsg = "账单金额大于0,对账明细金额必须大于0"
                    Exit Function
                End If
            Else
                If cMyFeeAmount < 0 Then
                    ' This mirrors the positive case: with a bill of -100 and other details of
                    ' -70, a new amount of -40 gives -110 and is rejected.
                    If cSumFeeAmount + cMyFeeAmount < objAccount.TotalFeeAmount Then
                        strErrorMsg = "对账单明细合计不能大于账单金额"
                        Exit Function
                    End If
                Else
                    strErrorMsg = "账单金额小于0,对账明细金额必须小于0"
                    Exit Function
                End If
            End If
            ' A status above zero has already returned at the earlier check, so this test always
            ' passes here.
            If objCheckNote.CheckStatus <= 0 Then
                MyBase.FeeAmount = cMyFeeAmount
                MyBase.SaveToDB()
                objAccount.MakeReCalculateCheckAmount(MyBase.AccountID)
                objCheckNote.MakeCheckTotal(MyBase.CheckNoteID)
                MakeCheckNodeDetailModeify = True
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function MakeCheckNodeDetailDelete(ByVal lMyCheckNoteDetailID As Integer) As Boolean
        MakeCheckNodeDetailDelete = False
        If lMyCheckNoteDetailID <= 0 Then
            Exit Function
        End If
        Try
            MyBase.LoadFromDB(lMyCheckNoteDetailID)
            Dim objCheckNote As New SvcCheckNote
            objCheckNote.SetService(G_objService)
            ' The account and note IDs are kept in locals so that the steps after MyBase.Delete do
            ' not read them from the base object.
            Dim lMyAccountID As Integer = MyBase.AccountID
            Dim lMyCheckNoteID As Integer = MyBase.CheckNoteID
            objCheckNote.LoadFromDB(MyBase.CheckNoteID)
            ' Delete needs the status to be exactly 0, so a negative status blocks it here even
            ' though modify accepts one.
            If objCheckNote.CheckStatus = 0 Then
                MyBase.Delete(lMyCheckNoteDetailID)
                Dim objAccount As New SvcAccount
                objAccount.SetService(G_objService)
                objAccount.MakeReCalculateCheckAmount(lMyAccountID)
                objCheckNote.MakeCheckTotal(lMyCheckNoteID)
                ' The deleted line's bill gets CheckNoteID reset to -1.
                If lMyAccountID > 0 Then
                    Dim sSQL As String = "Update SvcAccount Set CheckNoteID=-1 Where AccountID=" & lMyAccountID
                    G_objService.DB_ExecUpdateSQL(sSQL, False)
                End If
                MakeCheckNodeDetailDelete = True
            Else
                strErrorMsg = "当前对账单非初始,不能修改"
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function

End Class
