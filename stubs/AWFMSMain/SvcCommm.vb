' Stand-in for the maker's AWFMSMain.SvcCommm: the helper that turns the rows of a DataTable
' into row objects.
Imports System.Reflection
Imports AWFMSMainBase
Imports AWSysBase

Namespace AWFMSMain

    Public Class SvcCommm

        ''' <summary>One T per row, its properties filled from the columns of the same name.</summary>
        Public Shared Function ConvertDataTableToList(Of T As New)(objSvc As SysServer, tab As DataTable) As List(Of T)
            Dim lst As New List(Of T)
            If tab Is Nothing Then Return lst
            For Each row As DataRow In tab.Rows
                Dim item As New T
                If TypeOf item Is StubTableRow Then
                    DirectCast(CObj(item), StubTableRow).FillFromRow(objSvc, row)
                Else
                    For Each p As PropertyInfo In GetType(T).GetProperties()
                        If p.CanWrite AndAlso tab.Columns.Contains(p.Name) AndAlso Not IsDBNull(row(p.Name)) Then
                            p.SetValue(item, Convert.ChangeType(row(p.Name), p.PropertyType))
                        End If
                    Next
                End If
                lst.Add(item)
            Next
            Return lst
        End Function

    End Class

End Namespace
