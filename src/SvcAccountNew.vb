''' <summary>
''' Extends the base account class with shared loaders and a flag check for account records. The two
''' loaders share one pattern: they build a SELECT over SvcAccount that ORs together one equality
''' test per invoice id, turn the returned table into objects, give each object the caller's
''' SysServer and mark it ST_SAVED. The string overload of GetAccByInvReal splits its input on
''' commas and passes the pieces to the array overload. CheckAccItem creates a SvcAccountService on
''' its first call, keeps it in AccService and hands the test and this instance to it. ErrorMessage
''' returns strErrorMsg when it is set and the base class message otherwise.
''' </summary>
Public Class SvcAccountNew
    Inherits AWFMSMainBase.SvcAccount

    Private strErrorMsg As String

    ''' <summary>
    ''' Stays Nothing until the first CheckAccItem call creates it; later calls on the same instance
    ''' reuse it.
    ''' </summary>
    Private AccService As SvcAccountService = Nothing

    Public ReadOnly Property ErrorMessage() As String
        Get
            ' A failure that the base class reports is in MyBase.ErrorMessage.
            Return If(String.IsNullOrEmpty(strErrorMsg), MyBase.ErrorMessage, strErrorMsg)
        End Get
    End Property

    ''' <summary>
    ''' A null or empty id array returns an empty list and never reaches the database.
    ''' </summary>
    Public Shared Function GetAccByInvPre(G_objService As AWSysBase.SysServer, invoiceIds As String()) As List(Of SvcAccount)
        Dim res As New List(Of SvcAccount)
        If IsNothing(invoiceIds) OrElse invoiceIds.Length = 0 Then
            Return res
        End If
        Dim sb = New System.Text.StringBuilder
        ' The "<> ''" guard keeps rows with a blank InvPreID out even when a blank id is passed
        ' in.
        sb.Append("select * from SvcAccount where InvPreID <> '' and (")

        For Each invId In invoiceIds
            ' Each id is escaped with SB_FormatSQLString before it goes inside the quotes, and
            ' every term ends in " Or" ready for the next one.
            sb.AppendFormat(" InvPreID = '{0}' Or", G_objService.SB_FormatSQLString(invId))
        Next
        ' Drops the trailing "Or" of the last term, so the ids {"A","B"} give "... and ( InvPreID
        ' = 'A' Or InvPreID = 'B'  )".
        sb.Remove(sb.Length - 2, 2)
        sb.Append(" )")
        res = AWFMSMain.SvcCommm.ConvertDataTableToList(Of SvcAccount)(G_objService, G_objService.DB_ExecSelectSQLTable(sb.ToString, False))
        ' The loaded rows already exist in the database, so each one is bound to the caller's
        ' service and marked ST_SAVED.
        res.ForEach(Sub(item)
                        item.SetService(G_objService)
                        item.ObjStatus = AWSysBase.SysConst.SysObjStatusConstants.ST_SAVED
                    End Sub)
        Return res
    End Function

    Public Function CheckAccItem(ByVal items As AccCheckItem) As Boolean
        If AccService Is Nothing Then
            AccService = New SvcAccountService
        End If
        CheckAccItem = AccService.CheckAccItem(items, Me)
    End Function

    ''' <summary>
    ''' RemoveEmptyEntries turns "A,,B" into {"A","B"}; an input of only commas splits to an empty
    ''' array, which the array overload answers with an empty list.
    ''' </summary>
    Public Shared Function GetAccByInvReal(G_objService As AWSysBase.SysServer, invoiceIds As String) As List(Of SvcAccountNew)
        Dim res As New List(Of SvcAccountNew)

        If String.IsNullOrEmpty(invoiceIds) Then
            Return res
        End If

        Return GetAccByInvReal(G_objService, invoiceIds.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries))

    End Function

    ''' <summary>
    ''' Works like GetAccByInvPre but matches on InvoID and returns SvcAccountNew objects.
    ''' </summary>
    Public Shared Function GetAccByInvReal(G_objService As AWSysBase.SysServer, invoiceIds As String()) As List(Of SvcAccountNew)

        Dim res As New List(Of SvcAccountNew)
        If IsNothing(invoiceIds) OrElse invoiceIds.Length = 0 Then
            Return res
        End If
        Dim sb = New System.Text.StringBuilder
        sb.Append("select * from SvcAccount where InvoID <> '' and (")

        For Each invId In invoiceIds
            sb.AppendFormat(" InvoID = '{0}' Or", G_objService.SB_FormatSQLString(invId))
        Next
        sb.Remove(sb.Length - 2, 2)
        sb.Append(" )")
        res = AWFMSMain.SvcCommm.ConvertDataTableToList(Of SvcAccountNew)(G_objService, G_objService.DB_ExecSelectSQLTable(sb.ToString, False))
        res.ForEach(Sub(item)
                        item.SetService(G_objService)
                        item.ObjStatus = AWSysBase.SysConst.SysObjStatusConstants.ST_SAVED
                    End Sub)
        Return res

    End Function

    ''' <summary>
    ''' Every member except None is a single bit, so tests can be combined with Or; None is -1,
    ''' which as a Long has every bit set.
    ''' </summary>
    Public Enum AccCheckItem As Long
        None = -1
        ConfirmFlag0 = 1
        ConfirmFlag1 = 2
        CheckFlag0 = 4
        CheckFlag1 = 8
        PrintFlag0 = 16
        PrintFlag1 = 32
        FinOverFlag0 = 64
        FinOverFlag1 = 128
        FinCloseFlag0 = 256
        FinCloseFlag1 = 512
        OverFlag0 = 1024
        OverFlag1 = 2048
        OverFlag2 = 4096
        PayFlag0 = 8192
        PayFlag1 = 16384
        RedFlag0 = 32768
        RedFlag1 = 65536
        AccProFlag0 = 131072
        AccProFlag1 = 262144
        FatherIDNotExists = 524288
        FatherIDExists = 1048576
        AccProState0 = 2097152
        AccProState1 = 4194304
        AccVoucherIDNotExists = 8388608
        AccVoucherIDExists = 16777216
        StatementFlag0 = 33554432
        StatementFlag1 = 67108864
        SuperChangeFlag0 = 134217728
        SuperChangeFlag1 = 268435456
        ProfitShareFlag0 = 536870912
        ProfitShareFlag1 = 1073741824
        AccChkType0 = &H80000000L
        AccChkType1 = &H100000000L
        CheckAmountNotExists = &H200000000L
        CheckAmountExists = &H400000000L
        FeeConfirmCodeNotExists = &H800000000L
        FeeConfirmCodeExists = &H1000000000L
        AccOutVoucherIDNotExists = &H2000000000L
        AccOutVoucherIDExists = &H4000000000L
        AccumulatedIDNotExists = &H8000000000L
        AccumulatedIDExists = &H10000000000L
        ProfitShareExportFlag0 = &H20000000000L
        ProfitShareExportFlag1 = &H40000000000L
        PrintPreFlag0 = &H80000000000L
        PrintPreFlag1 = &H100000000000L
        SplitFlag0 = &H200000000000L
        SplitFlag1 = &H400000000000L
        ProfitSharedFeeFlag0 = &H800000000000L
        ProfitSharedFeeFlag1 = &H1000000000000L
        PayFlag2 = &H2000000000000L
        StatementFlag2 = &H4000000000000L
        AdjustFlag0 = &H8000000000000L
        AdjustFlag1 = &H10000000000000L

    End Enum

End Class
