' Stand-in for ADODB.Recordset (COM, not on this machine): a forward cursor over the DataTable
' that SysServer.DB_ExecSelectSQL reads.
Namespace ADODB

    Public Class Recordset

        Private tab As New DataTable
        Private lRow As Integer
        Private bOpen As Boolean

        Public Sub New()
        End Sub

        Public Sub New(tabData As DataTable)
            tab = tabData
            bOpen = True
        End Sub

        ''' <summary>Takes the rows that SysServer.DB_GetRecordSet read.</summary>
        Friend Sub Open(tabData As DataTable)
            tab = tabData
            lRow = 0
            bOpen = True
        End Sub

        ''' <summary>As in ADO: open from the read until Close.</summary>
        Public ReadOnly Property State As Integer
            Get
                Return If(bOpen, ObjectStateEnum.adStateOpen, ObjectStateEnum.adStateClosed)
            End Get
        End Property

        Public ReadOnly Property EOF As Boolean
            Get
                Return lRow >= tab.Rows.Count
            End Get
        End Property

        Public ReadOnly Property RecordCount As Integer
            Get
                Return tab.Rows.Count
            End Get
        End Property

        Public ReadOnly Property Fields(strName As Object) As Field
            Get
                If TypeOf strName Is String Then Return New Field(tab.Rows(lRow)(CStr(strName)))
                Return New Field(tab.Rows(lRow)(CInt(strName)))
            End Get
        End Property

        Public Sub MoveNext()
            lRow += 1
        End Sub

        ''' <summary>As in ADO, an error when there are no rows.</summary>
        Public Sub MoveFirst()
            If tab.Rows.Count = 0 Then Throw New InvalidOperationException("Either BOF or EOF is True, or the current record has been deleted.")
            lRow = 0
        End Sub

        ''' <summary>
        ''' The rows from the current one on as text: fields joined by strColDelim, each row followed
        ''' by strRowDelim (lNumRows -1: all). The cursor ends after the last row read.
        ''' </summary>
        Public Function GetString(lFormat As StringFormatEnum, lNumRows As Integer, strColDelim As String, strRowDelim As String) As String
            Dim sb As New System.Text.StringBuilder
            Dim n As Integer = 0
            While Not EOF AndAlso (lNumRows < 0 OrElse n < lNumRows)
                sb.Append(String.Join(strColDelim, tab.Rows(lRow).ItemArray.Select(Function(v) If(IsDBNull(v), "", Convert.ToString(v, Globalization.CultureInfo.InvariantCulture))))).Append(strRowDelim)
                lRow += 1
                n += 1
            End While
            Return sb.ToString()
        End Function

        ''' <summary>Nothing to release: the rows are in memory.</summary>
        Public Sub Close()
            bOpen = False
        End Sub

    End Class

    Public Enum CursorTypeEnum
        adOpenForwardOnly = 0
        adOpenKeyset = 1
        adOpenDynamic = 2
        adOpenStatic = 3
    End Enum

    Public Enum LockTypeEnum
        adLockReadOnly = 1
        adLockPessimistic = 2
        adLockOptimistic = 3
    End Enum

    Public Enum ObjectStateEnum
        adStateClosed = 0
        adStateOpen = 1
    End Enum

    Public Enum StringFormatEnum
        adClipString = 2
    End Enum

    Public Class Field

        Public ReadOnly Property Value As Object

        Public Sub New(v As Object)
            Value = v
        End Sub

    End Class

End Namespace
