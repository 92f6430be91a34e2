' Stand-in for the maker's AWSysBase.SysServer, the database and session service that the
' application server hands to every class. Here it opens one SQLite file through Mono.Data.Sqlite
' and hands each statement through TSqlDialect, so the T-SQL that the library writes runs unchanged.
' Only the members that the library calls are here.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace AWSysBase

    Public Class SysServer

        Private Shared objConnection As SqliteConnection
        Private Shared strDatabaseFile As String = ""
        Private Shared ReadOnly dicLoginPara As New Dictionary(Of Integer, String)
        Private Shared bFunctions As Boolean

        ''' <summary>A service on the database the process opened last (see Open).</summary>
        Public Sub New()
        End Sub

        ''' <summary>Opens the database file for the whole process and returns a service on it.</summary>
        Public Sub New(strFile As String)
            Open(strFile)
        End Sub

        ''' <summary>Opens (or switches to) the SQLite file that every SysServer of the process uses.</summary>
        Public Shared Sub Open(strFile As String)
            If objConnection IsNot Nothing Then
                If strDatabaseFile = strFile Then Return
                objConnection.Close()
            End If
            strDatabaseFile = strFile
            If Not bFunctions Then
                SqliteFunction.RegisterFunction(GetType(FunFMSCheckNote))
                SqliteFunction.RegisterFunction(GetType(FunFMSGetEqualToCount))
            End If
            bFunctions = True
            objConnection = New SqliteConnection("Data Source=" & strFile & ";Version=3;DateTimeFormat=ISO8601")
            objConnection.Open()
            ExecNonQuery("PRAGMA foreign_keys=OFF")
        End Sub

        ''' <summary>Runs a script of statements (a schema) with no rewriting.</summary>
        Public Shared Sub ExecScript(strSQL As String)
            Using cmd As New SqliteCommand(strSQL, objConnection)
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>Sets a login parameter for the process (100 department no., 101 employee no.).</summary>
        Public Shared Sub LG_SetParaStr(lParaNo As Integer, strValue As String)
            dicLoginPara(lParaNo) = strValue
        End Sub

        Public Function LG_GetParaStr(lParaNo As Integer) As String
            Dim strValue As String = Nothing
            If dicLoginPara.TryGetValue(lParaNo, strValue) Then Return strValue
            Return ""
        End Function

        Public ReadOnly Property DB_IsConnect() As Boolean
            Get
                Return objConnection IsNot Nothing AndAlso objConnection.State = ConnectionState.Open
            End Get
        End Property

        Public Function DB_ExecSelectSQLTable(strSQL As String, Optional bFlag As Boolean = False) As DataTable
            Try
                Return QueryTable(TSqlDialect.Translate(strSQL), Nothing)
            Catch ex As Exception
                Sys_WriteDebug("DB_ExecSelectSQLTable", ex.Message & " : " & strSQL)
                Return Nothing
            End Try
        End Function

        Public Function DB_ExecSelectSQL(strSQL As String, Optional bFlag As Boolean = False) As ADODB.Recordset
            Dim tab As DataTable = DB_ExecSelectSQLTable(strSQL, bFlag)
            If tab Is Nothing Then Return Nothing
            Return New ADODB.Recordset(tab)
        End Function

        ''' <summary>Reads strSQL into the recordset handed in (cursor and lock kinds do not matter here).</summary>
        Public Function DB_GetRecordSet(ByRef rs As ADODB.Recordset, strSQL As String, lCursor As ADODB.CursorTypeEnum, lLock As ADODB.LockTypeEnum, lOptions As Integer) As Boolean
            Dim tab As DataTable = DB_ExecSelectSQLTable(strSQL)
            If tab Is Nothing Then Return False
            If rs Is Nothing Then rs = New ADODB.Recordset
            rs.Open(tab)
            Return True
        End Function

        Public Function DB_ExecUpdateSQL(strSQL As String, Optional bFlag As Boolean = False) As Boolean
            Try
                ExecNonQuery(TSqlDialect.Translate(strSQL))
                Return True
            Catch ex As Exception
                Sys_WriteDebug("DB_ExecUpdateSQL", ex.Message & " : " & strSQL)
                Return False
            End Try
        End Function

        ''' <summary>Runs an INSERT and returns the new identity key, or -1 when it fails.</summary>
        Public Function DB_GetInsertID(strSQL As String, Optional bFlag As Boolean = False) As Integer
            Try
                Return ExecInsert(TSqlDialect.Translate(strSQL), Nothing)
            Catch ex As Exception
                Sys_WriteDebug("DB_GetInsertID", ex.Message & " : " & strSQL)
                Return -1
            End Try
        End Function

        ''' <summary>The display name of value v of constant list lConstType (table SysConst); "" when unnamed.</summary>
        Public Function DB_ConstConvert(bFlag As Boolean, lConstType As Integer, v As Object) As String
            Dim tab As DataTable = QueryTable("select Language0 from SysConst where ConvertIdx=@p0 and ConstValue=@p1", {lConstType, SB_MyVal(v)})
            If tab.Rows.Count = 0 Then Return ""
            Return SB_MyTrim(tab.Rows(0)(0))
        End Function

        ''' <summary>The value of a system setting (table SysSystemValue); "" when unset.</summary>
        Public Function DB_GetSystemValue(lID As Integer) As String
            Dim tab As DataTable = QueryTable("select SystemValue from SysSystemValue where SystemID=@p0", {lID})
            If tab.Rows.Count = 0 Then Return ""
            Return SB_MyTrim(tab.Rows(0)(0))
        End Function

        ''' <summary>The server's time now, as the library puts it into SQL text (yyyy-MM-dd HH:mm:ss).</summary>
        Public Function SB_GetTimeNow() As String
            Return Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>strSQL with a further condition: none for a blank one, " And " before one that does not start with And or Or.</summary>
        Public Function SB_AddSQLString(strSQL As String, strAdd As String) As String
            If String.IsNullOrWhiteSpace(strAdd) Then Return strSQL
            If Regex.IsMatch(strAdd, "^\s*(and|or)\b", RegexOptions.IgnoreCase) Then Return strSQL & " " & strAdd
            Return strSQL & " And " & strAdd
        End Function

        Public Function DB_MyDate(v As Object) As Date
            If v Is Nothing OrElse IsDBNull(v) Then Return New Date(1900, 1, 1)
            If TypeOf v Is Date Then Return CDate(v)
            Dim strValue As String = CStr(v).Trim()
            If strValue = "" Then Return New Date(1900, 1, 1)
            Return Date.Parse(strValue, CultureInfo.InvariantCulture)
        End Function

        Public Function SB_MyVal(v As Object) As Double
            If v Is Nothing OrElse IsDBNull(v) Then Return 0
            If TypeOf v Is Boolean Then Return If(CBool(v), 1, 0)
            If TypeOf v Is String Then Return Val(CStr(v).Trim())
            If TypeOf v Is Date Then Return 0
            Return Convert.ToDouble(v, CultureInfo.InvariantCulture)
        End Function

        Public Function SB_MyTrim(v As Object) As String
            If v Is Nothing OrElse IsDBNull(v) Then Return ""
            Return CStr(v).Trim()
        End Function

        Public Function SB_FormatSQLString(s As String) As String
            If s Is Nothing Then Return ""
            Return s.Replace("'", "''")
        End Function

        ''' <summary>The number of items in a list separated by strSep ("" has none).</summary>
        Public Function SB_SeperateGetCount(strList As String, strSep As String) As Integer
            If String.IsNullOrEmpty(strList) Then Return 0
            Return strList.Split({strSep}, StringSplitOptions.None).Length
        End Function

        ''' <summary>Item lIndex (from 1) of a list separated by strSep; "" past the end.</summary>
        Public Function SB_SeperateGetItem(strList As String, lIndex As Integer, strSep As String) As String
            If String.IsNullOrEmpty(strList) Then Return ""
            Dim items As String() = strList.Split({strSep}, StringSplitOptions.None)
            If lIndex < 1 OrElse lIndex > items.Length Then Return ""
            Return items(lIndex - 1)
        End Function

        ''' <summary>
        ''' The next value of a numbered column among the rows that meet strWhere: strFirst when there
        ''' are none, else the greatest value with its trailing number raised by one, at the same width.
        ''' </summary>
        Public Function SB_GetNextIndex(strTable As String, strColumn As String, strWhere As String, strFirst As String) As String
            Dim tab As DataTable = DB_ExecSelectSQLTable("select max(" & strColumn & ") from " & strTable & If(strWhere.Trim() = "", "", " where " & strWhere))
            If tab Is Nothing Then Throw New InvalidOperationException("SB_GetNextIndex: " & strTable & "." & strColumn)
            Dim strMax As String = SB_MyTrim(tab.Rows(0)(0))
            If strMax = "" Then Return strFirst
            Dim m As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(strMax, "\d+$")
            If Not m.Success Then Return strMax & strFirst
            Dim strNext As String = (Long.Parse(m.Value) + 1).ToString().PadLeft(m.Value.Length, "0"c)
            Return strMax.Substring(0, m.Index) & strNext
        End Function

        ''' <summary>Debug trace: one line on standard error.</summary>
        Public Sub Sys_WriteDebug(strTag As Object, strMsg As Object)
            Console.Error.WriteLine("[debug] " & CStr(strTag) & ": " & CStr(strMsg))
        End Sub

        ' ---- used by the other stand-ins: statements with parameters @p0, @p1, ... ----

        Friend Shared Sub ExecNonQuery(strSQL As String, Optional values As Object() = Nothing)
            Using cmd As SqliteCommand = MakeCommand(strSQL, values)
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        Friend Shared Function ExecInsert(strSQL As String, values As Object()) As Integer
            ExecNonQuery(strSQL, values)
            Using cmd As New SqliteCommand("select last_insert_rowid()", objConnection)
                Return CInt(cmd.ExecuteScalar())
            End Using
        End Function

        Private Shared Function MakeCommand(strSQL As String, values As Object()) As SqliteCommand
            Dim cmd As New SqliteCommand(strSQL, objConnection)
            If values IsNot Nothing Then
                For i As Integer = 0 To values.Length - 1
                    Dim v As Object = values(i)
                    If TypeOf v Is Date Then v = CDate(v).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
                    cmd.Parameters.AddWithValue("@p" & i, If(v, DBNull.Value))
                Next
            End If
            Return cmd
        End Function

        ''' <summary>
        ''' Runs a SELECT and types the columns as SQL Server would hand them back: integers Int32,
        ''' amounts and other reals Decimal, datetime DateTime, text String. Unnamed result columns
        ''' are called Column1, Column2, ...; a repeated name gets a number.
        ''' </summary>
        Friend Shared Function QueryTable(strSQL As String, values As Object()) As DataTable
            Dim tab As New DataTable()
            Using cmd As SqliteCommand = MakeCommand(strSQL, values)
                Using rdr As SqliteDataReader = cmd.ExecuteReader()
                    Dim lCount As Integer = rdr.FieldCount
                    Dim rows As New List(Of Object())
                    While rdr.Read()
                        Dim raw(lCount - 1) As Object
                        For i As Integer = 0 To lCount - 1
                            raw(i) = RawValue(rdr, i)
                        Next
                        rows.Add(raw)
                    End While
                    Dim types(lCount - 1) As Type
                    For i As Integer = 0 To lCount - 1
                        types(i) = ColumnType(rdr.GetDataTypeName(i), rows, i)
                        tab.Columns.Add(ColumnName(tab, rdr.GetName(i)), types(i))
                    Next
                    For Each raw As Object() In rows
                        Dim vals(lCount - 1) As Object
                        For i As Integer = 0 To lCount - 1
                            vals(i) = ConvertValue(raw(i), types(i))
                        Next
                        tab.Rows.Add(vals)
                    Next
                End Using
            End Using
            tab.AcceptChanges()
            Return tab
        End Function

        Private Shared Function RawValue(rdr As SqliteDataReader, i As Integer) As Object
            If rdr.IsDBNull(i) Then Return DBNull.Value
            Try
                Return rdr.GetValue(i)
            Catch ex As FormatException
                Return rdr.GetString(i)
            End Try
        End Function

        Private Shared Function ColumnName(tab As DataTable, strName As String) As String
            If strName Is Nothing OrElse Not System.Text.RegularExpressions.Regex.IsMatch(strName, "^[\w#@$]+$") Then
                strName = "Column" & (tab.Columns.Count + 1)
            End If
            Dim strTry As String = strName
            Dim n As Integer = 1
            While tab.Columns.Contains(strTry)
                strTry = strName & n
                n += 1
            End While
            Return strTry
        End Function

        Private Shared Function ColumnType(strDeclared As String, rows As List(Of Object()), i As Integer) As Type
            Dim t As String = If(strDeclared, "").ToLowerInvariant()
            If t.Contains("char") OrElse t.Contains("text") Then Return GetType(String)
            If t.Contains("date") OrElse t.Contains("time") Then Return GetType(DateTime)
            If t.Contains("int") OrElse t = "bit" Then Return GetType(Integer)
            If t.Contains("float") OrElse t.Contains("real") OrElse t.Contains("dec") OrElse t.Contains("numeric") OrElse t.Contains("money") OrElse t.Contains("double") Then Return GetType(Decimal)
            ' An expression: typed by the values it returned.
            Dim result As Type = Nothing
            For Each raw As Object() In rows
                Dim v As Object = raw(i)
                If IsDBNull(v) Then Continue For
                Dim vt As Type
                If TypeOf v Is String Then
                    vt = GetType(String)
                ElseIf TypeOf v Is Date Then
                    vt = GetType(DateTime)
                ElseIf TypeOf v Is Double OrElse TypeOf v Is Single OrElse TypeOf v Is Decimal Then
                    vt = GetType(Decimal)
                ElseIf TypeOf v Is Long AndAlso (CLng(v) > Integer.MaxValue OrElse CLng(v) < Integer.MinValue) Then
                    vt = GetType(Long)
                Else
                    vt = GetType(Integer)
                End If
                If result Is Nothing OrElse result Is GetType(Integer) Then
                    result = vt
                ElseIf result IsNot vt AndAlso vt IsNot GetType(Integer) Then
                    result = GetType(String)
                End If
            Next
            Return If(result, GetType(Object))
        End Function

        Private Shared Function ConvertValue(v As Object, t As Type) As Object
            If IsDBNull(v) OrElse t Is GetType(Object) Then Return v
            If t Is GetType(String) Then
                If TypeOf v Is Date Then Return CDate(v).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
                If TypeOf v Is Double Then Return CDbl(v).ToString(CultureInfo.InvariantCulture)
                Return Convert.ToString(v, CultureInfo.InvariantCulture)
            End If
            If t Is GetType(DateTime) Then
                If TypeOf v Is Date Then Return v
                Dim strValue As String = Convert.ToString(v, CultureInfo.InvariantCulture).Trim()
                If strValue = "" Then Return DBNull.Value
                Return Date.Parse(strValue, CultureInfo.InvariantCulture)
            End If
            If TypeOf v Is String Then
                Dim strValue As String = CStr(v).Trim()
                If strValue = "" Then Return DBNull.Value
                Return Convert.ChangeType(Double.Parse(strValue, CultureInfo.InvariantCulture), t, CultureInfo.InvariantCulture)
            End If
            If TypeOf v Is Boolean Then v = If(CBool(v), 1, 0)
            Return Convert.ChangeType(v, t, CultureInfo.InvariantCulture)
        End Function

    End Class

End Namespace
