Imports System.Globalization
Imports System.IO

''' <summary>
''' The one shared helper: a fresh SQLite file made from src/schema.sql, the culture and the login
''' that the host sets, and a service on it.
''' </summary>
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Module TestDb

    Public Function NewService() As SysServer
        Dim c As CultureInfo = CType(CultureInfo.InvariantCulture.Clone(), CultureInfo)
        c.DateTimeFormat.ShortDatePattern = "yyyy-MM-dd"
        c.DateTimeFormat.LongTimePattern = "HH:mm:ss"
        Threading.Thread.CurrentThread.CurrentCulture = c
        Dim strFile As String = Path.Combine(Path.GetTempPath(), "finmain-test-" & Guid.NewGuid().ToString("N") & ".db")
        SysServer.Open(strFile)
        SysServer.ExecScript(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "schema.sql")))
        SysServer.LG_SetParaStr(100, "01")
        SysServer.LG_SetParaStr(101, "0001")
        Return New SysServer()
    End Function

    ''' <summary>Runs SQL that sets up a test's rows.</summary>
    Public Sub Exec(svc As SysServer, strSQL As String)
        Assert.True(svc.DB_ExecUpdateSQL(strSQL), strSQL)
    End Sub

    ''' <summary>The first row of a query.</summary>
    Public Function Row(svc As SysServer, strSQL As String) As DataRow
        Return svc.DB_ExecSelectSQLTable(strSQL).Rows(0)
    End Function

    ''' <summary>The first value of a query.</summary>
    Public Function Scalar(svc As SysServer, strSQL As String) As Object
        Return svc.DB_ExecSelectSQLTable(strSQL).Rows(0)(0)
    End Function

    ''' <summary>A table's rows, the columns asked joined by spaces, the rows by ';'.</summary>
    Public Function Lines(tab As DataTable, ParamArray cols() As String) As String
        Return String.Join(";", tab.Rows.Cast(Of DataRow).Select(Function(r) String.Join(" ", cols.Select(Function(c) r(c).ToString()))))
    End Function

End Module
