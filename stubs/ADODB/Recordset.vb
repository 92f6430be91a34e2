' Stand-in for ADODB.Recordset (COM, not on this machine): a forward cursor over the DataTable
' that SysServer.DB_ExecSelectSQL reads.
Namespace ADODB

    Public Class Recordset

        Private ReadOnly tab As DataTable
        Private lRow As Integer

        Public Sub New(tabData As DataTable)
            tab = tabData
        End Sub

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

        Public Sub MoveFirst()
            lRow = 0
        End Sub

        ''' <summary>Nothing to release: the rows are in memory.</summary>
        Public Sub Close()
        End Sub

    End Class

    Public Class Field

        Public ReadOnly Property Value As Object

        Public Sub New(v As Object)
            Value = v
        End Sub

    End Class

End Namespace
