' Stand-in for System.Data.DataTableExtensions.AsDataView on a sorted row query: Mono's
' System.Data.DataSetExtensions throws PlatformNotSupportedException for it. This one gives a view
' of a copy of the rows, in the order of the query.
Imports System.Reflection
Imports System.Runtime.CompilerServices

Namespace System.Data

    Public Module RowQueryView

        <Extension>
        Public Function AsDataView(source As EnumerableRowCollection(Of DataRow)) As DataView
            Dim tabSource As DataTable = CType(GetType(EnumerableRowCollection).GetProperty("Table", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(source), DataTable)
            Dim tab As DataTable = tabSource.Clone()
            For Each row As DataRow In source
                tab.ImportRow(row)
            Next
            Return tab.DefaultView
        End Function

    End Module

End Namespace
