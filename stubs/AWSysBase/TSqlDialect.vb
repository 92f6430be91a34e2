' Part of the SysServer stand-in: rewrites the T-SQL (SQL Server) that the library writes into
' SQLite's dialect. A rule is here only because some job's SQL needs it.
Imports System.Text.RegularExpressions

Namespace AWSysBase

    Friend Module TSqlDialect

        Private Const RX As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline
        Private ReadOnly StatementWord As New Regex("\G(update|insert|delete)\b", RegexOptions.IgnoreCase)

        ''' <summary>Each statement of the batch translated; statements split by line breaks alone get a ';'.</summary>
        Public Function Translate(strSQL As String) As String
            Return String.Join(";" & vbLf, SplitBatch(strSQL).Select(AddressOf TranslateOne))
        End Function

        ''' <summary>
        ''' The statements of a T-SQL batch: a new one starts where update, insert or delete opens a
        ''' line outside brackets and quotes after text of its own; a statement over several lines stays one.
        ''' </summary>
        Private Function SplitBatch(s As String) As List(Of String)
            Dim parts As New List(Of String)
            Dim lStart As Integer = 0
            For Each p As KeyValuePair(Of Integer, Integer) In Unquoted(s, 0)
                Dim i As Integer = p.Key
                If p.Value <> 0 OrElse Not StatementWord.Match(s, i).Success Then Continue For
                Dim strBefore As String = s.Substring(lStart, i - lStart)
                If Regex.IsMatch(strBefore, "\n[ \t]*$") AndAlso strBefore.Trim() <> "" Then
                    parts.Add(strBefore.TrimEnd().TrimEnd(";"c))
                    lStart = i
                End If
            Next
            parts.Add(s.Substring(lStart))
            Return parts
        End Function

        Private Function TranslateOne(strSQL As String) As String
            Dim s As String = strSQL
            ' isnull(a,b) -> ifnull(a,b)
            s = Regex.Replace(s, "\bisnull\s*\(", "ifnull(", RX)
            ' delete X where -> delete from X where
            s = Regex.Replace(s, "\bdelete\s+(?!from\b)([\w\.\[\]]+)", "delete from $1", RX)
            ' dbo.[NAME](...) -> NAME(...), a function registered with SQLite (DbFunctions)
            s = Regex.Replace(s, "\bdbo\.\[?(\w+)\]?\s*\(", "$1(", RX)
            ' STUFF((SELECT [distinct] ',' + x FROM ... FOR XML PATH('')),1,1,'') -> the values of x joined with ',' (or the separator given)
            s = Regex.Replace(s, "\bSTUFF\s*\(\s*\(\s*SELECT\s+(distinct\s+)?'(.)'\s*\+\s*(.+?)\s+FROM\s+(.+?)\s+FOR\s+XML\s+path\s*\(\s*''\s*\)\s*\)\s*,\s*1\s*,\s*1\s*,\s*''\s*\)",
                              "(select group_concat(v, '$2') from (select $1$3 as v from $4))", RX)
            ' ifnull(x, N) = 'M' -> ifnull(x, N) = M: a number in quotes compared with a numeric expression
            s = Regex.Replace(s, "\bifnull\(([^()']*),\s*(-?\d+)\s*\)\s*(=|<>)\s*'\s*(-?\d+(\.\d+)?)\s*'", "ifnull($1,$2) $3 $4", RX)
            ' trim(a) + trim(b), trim(a) + 'text': string concatenation -> ||
            s = Regex.Replace(s, "((?:\b[lr]trim\s*\([^()]*\))|'[^']*')\s*\+\s*(?=\b[lr]trim\s*\(|')", "$1 || ", RX)
            ' 'yyyy-mm-dd hh:mi:ss.000' -> 'yyyy-mm-dd hh:mi:ss', as the dates are stored
            s = Regex.Replace(s, "'(\d{4}-\d{2}-\d{2} \d{2}:\d{2}:\d{2})\.000'", "'$1'", RX)
            ' len(x) -> length(x)
            s = Regex.Replace(s, "\blen\s*\(", "length(", RX)
            s = OldOuterJoins(s)
            s = ConvertCalls(s)
            s = DatePartCalls(s)
            s = LeftRightCalls(s)
            ' getdate() -> the local time now
            s = Regex.Replace(s, "\bgetdate\s*\(\s*\)", "datetime('now','localtime')", RX)
            s = TopToLimit(s)
            s = UpdateFrom(s)
            Return s
        End Function

        ''' <summary>
        ''' update T set ... from A, B, T where ...: SQLite's UPDATE ... FROM names the target only
        ''' after UPDATE, so T leaves the FROM list (and a FROM of T alone goes). from A inner join T on C [where W] (or T join A)
        ''' becomes from A where (C) [and (W)]; a SET column qualified with T loses the qualifier.
        ''' </summary>
        Private Function UpdateFrom(s As String) As String
            Dim m As Match = Regex.Match(s, "^\s*update\s+([\w\.]+)\s+set\s", RX)
            If Not m.Success Then Return s
            Dim strTarget As String = m.Groups(1).Value
            Dim lFrom As Integer = TopLevelWord(s, "from", m.Index + m.Length)
            If lFrom < 0 Then Return s
            Dim lWhere As Integer = TopLevelWord(s, "where", lFrom + 4)
            Dim lEnd As Integer = If(lWhere < 0, s.Length, lWhere)
            Dim strHead As String = Regex.Replace(s.Substring(0, lFrom), "(\bset\s+|,\s*)" & Regex.Escape(strTarget) & "\.(\w+)\s*=", "$1$2 =", RX)
            Dim strFrom As String = s.Substring(lFrom + 4, lEnd - lFrom - 4)
            Dim j As Match = Regex.Match(strFrom, "^\s*([\w\.]+)\s+inner\s+join\s+([\w\.]+)\s+on\s+(.*)$", RX)
            If j.Success AndAlso (String.Equals(j.Groups(1).Value, strTarget, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(j.Groups(2).Value, strTarget, StringComparison.OrdinalIgnoreCase)) Then
                Dim strOther As String = If(String.Equals(j.Groups(1).Value, strTarget, StringComparison.OrdinalIgnoreCase), j.Groups(2).Value, j.Groups(1).Value)
                Return strHead & "from " & strOther & " where (" & j.Groups(3).Value & ")" & If(lWhere < 0, "", " and (" & s.Substring(lWhere + 5) & ")")
            End If
            Dim tables As List(Of String) = strFrom.Split(","c).Select(Function(x) x.Trim()).ToList()
            If Not tables.Any(Function(x) String.Equals(x, strTarget, StringComparison.OrdinalIgnoreCase)) Then Return s
            tables.RemoveAll(Function(x) String.Equals(x, strTarget, StringComparison.OrdinalIgnoreCase))
            Return strHead & If(tables.Count = 0, "", "from " & String.Join(",", tables)) & " " & s.Substring(lEnd)
        End Function

        ''' <summary>
        ''' Each call to a function that strNames names (a regex alternation) rewritten: rewrite takes
        ''' the match, its name in group 1, and the call's arguments, and gives the call's replacement,
        ''' or Nothing to leave the rest of the text as it stands.
        ''' </summary>
        Private Function RewriteCalls(s As String, strNames As String, rewrite As Func(Of Match, List(Of String), String)) As String
            Dim rxCall As New Regex("\b(" & strNames & ")\s*\(", RX)
            Dim m As Match = rxCall.Match(s)
            While m.Success
                Dim lArgs As Integer = m.Index + m.Length
                Dim lEnd As Integer = QueryEnd(s, lArgs)
                If lEnd >= s.Length Then Exit While
                Dim strNew As String = rewrite(m, SplitTopLevel(s, lArgs, lEnd))
                If strNew Is Nothing Then Exit While
                s = s.Substring(0, m.Index) & strNew & s.Substring(lEnd + 1)
                m = rxCall.Match(s)
            End While
            Return s
        End Function

        ''' <summary>The text from lStart to lEnd split at the commas that stand outside brackets and quotes.</summary>
        Private Function SplitTopLevel(s As String, lStart As Integer, lEnd As Integer) As List(Of String)
            Dim parts As New List(Of String)
            Dim lPart As Integer = lStart
            For Each p As KeyValuePair(Of Integer, Integer) In Unquoted(s, lStart)
                If p.Key >= lEnd Then Exit For
                If p.Value = 0 AndAlso s(p.Key) = ","c Then
                    parts.Add(s.Substring(lPart, p.Key - lPart))
                    lPart = p.Key + 1
                End If
            Next
            parts.Add(s.Substring(lPart, lEnd - lPart))
            Return parts
        End Function

        ''' <summary>
        ''' convert(type, x [, style]) -> cast: text types of length N keep the first N characters,
        ''' as SQL Server cuts them; decimal(p, s) rounds to s places; int casts to integer.
        ''' </summary>
        Private Function ConvertCalls(s As String) As String
            Return RewriteCalls(s, "convert",
                Function(m, args)
                    Dim t As Match = Regex.Match(args(0).Trim(), "^(\w+)\s*(\(\s*(\d+)\s*(,\s*(\d+)\s*)?\))?$", RX)
                    Dim strExpr As String = args(1)
                    Dim strType As String = t.Groups(1).Value.ToLowerInvariant()
                    If strType.EndsWith("char") AndAlso args.Count > 2 AndAlso Not t.Groups(3).Success Then
                        ' a date style without a length: 23 yyyy-mm-dd, 120 yyyy-mm-dd hh:mi:ss, 112 yyyymmdd
                        Dim strStyle As String = args(2).Trim()
                        Return If(strStyle = "112", "replace(substr(" & strExpr & ",1,10),'-','')", "substr(" & strExpr & ",1," & If(strStyle = "120", "19", "10") & ")")
                    ElseIf strType.EndsWith("char") Then
                        Return If(t.Groups(3).Success, "substr(cast(" & strExpr & " as text),1," & t.Groups(3).Value & ")", "cast(" & strExpr & " as text)")
                    ElseIf strType = "decimal" OrElse strType = "numeric" Then
                        Return "round(cast(" & strExpr & " as real)," & If(t.Groups(5).Success, t.Groups(5).Value, "0") & ")"
                    ElseIf strType.EndsWith("int") Then
                        Return "cast(" & strExpr & " as integer)"
                    End If
                    Return "cast(" & strExpr & " as " & strType & ")"
                End Function)
        End Function

        ''' <summary>year(x), month(x), day(x) -> the part as an integer (strftime).</summary>
        Private Function DatePartCalls(s As String) As String
            Return RewriteCalls(s, "year|month|day",
                Function(m, args)
                    Dim strFormat As String = If(m.Groups(1).Value.ToLowerInvariant() = "year", "%Y", If(m.Groups(1).Value.ToLowerInvariant() = "month", "%m", "%d"))
                    Return "cast(strftime('" & strFormat & "'," & args(0) & ") as integer)"
                End Function)
        End Function

        ''' <summary>left(x, n) -> substr(x, 1, n); right(x, n) -> substr(x, -n).</summary>
        Private Function LeftRightCalls(s As String) As String
            Return RewriteCalls(s, "left|right",
                Function(m, args)
                    If args.Count <> 2 Then Return Nothing
                    Return If(m.Groups(1).Value.ToLowerInvariant() = "left",
                        "substr(" & args(0) & ",1," & args(1) & ")", "substr(" & args(0) & ",-(" & args(1) & "))")
                End Function)
        End Function

        ''' <summary>
        ''' Old outer joins: from A, B, C alias where A.x *= C.y -> from A, B left join C alias on A.x = C.y
        ''' (the condition leaves the WHERE as 1=1).
        ''' </summary>
        Private Function OldOuterJoins(s As String) As String
            Dim joins As MatchCollection = Regex.Matches(s, "([\w\.]+)\s*\*=\s*(\w+)\.(\w+)", RX)
            If joins.Count = 0 Then Return s
            Dim lFrom As Integer = TopLevelWord(s, "from", 0)
            Dim lWhere As Integer = If(lFrom < 0, -1, TopLevelWord(s, "where", lFrom + 4))
            If lWhere < 0 Then Return s
            Dim items As List(Of String) = SplitTopLevel(s, lFrom + 4, lWhere).Select(Function(x) x.Trim()).ToList()
            Dim outer As New List(Of KeyValuePair(Of String, String))
            For Each m As Match In joins
                Dim strAlias As String = m.Groups(2).Value
                Dim strItem As String = items.FirstOrDefault(Function(x) String.Equals(Regex.Match(x, "(\w+)\s*$").Groups(1).Value, strAlias, StringComparison.OrdinalIgnoreCase))
                If strItem Is Nothing Then Return s
                items.Remove(strItem)
                Dim strOn As String = m.Groups(1).Value & " = " & strAlias & "." & m.Groups(3).Value
                Dim lIndex As Integer = outer.FindIndex(Function(x) String.Equals(Regex.Match(x.Key, "(\w+)\s*$").Groups(1).Value, strAlias, StringComparison.OrdinalIgnoreCase))
                If lIndex < 0 Then outer.Add(New KeyValuePair(Of String, String)(strItem, strOn)) Else outer(lIndex) = New KeyValuePair(Of String, String)(outer(lIndex).Key, outer(lIndex).Value & " and " & strOn)
            Next
            Dim strWhere As String = Regex.Replace(s.Substring(lWhere), "([\w\.]+)\s*\*=\s*(\w+)\.(\w+)", "1=1", RX)
            Return s.Substring(0, lFrom) & "from " & String.Join(", ", items) & String.Concat(outer.Select(Function(x) " left join " & x.Key & " on " & x.Value)) & " " & strWhere
        End Function

        ''' <summary>Where a keyword stands outside brackets and quotes, from lStart on; -1 when it does not.</summary>
        Private Function TopLevelWord(s As String, strWord As String, lStart As Integer) As Integer
            For Each p As KeyValuePair(Of Integer, Integer) In Unquoted(s, lStart)
                Dim i As Integer = p.Key
                If p.Value = 0 AndAlso String.Compare(s, i, strWord, 0, strWord.Length, StringComparison.OrdinalIgnoreCase) = 0 AndAlso
                    (i = 0 OrElse Not Char.IsLetterOrDigit(s(i - 1))) AndAlso (i + strWord.Length >= s.Length OrElse Not Char.IsLetterOrDigit(s(i + strWord.Length))) Then
                    Return i
                End If
            Next
            Return -1
        End Function

        ''' <summary>select top N ... -> select ... limit N, at the end of the same (sub)query.</summary>
        Private Function TopToLimit(s As String) As String
            Dim m As Match = Regex.Match(s, "\bselect\s+(distinct\s+)?top\s*\(?\s*(\d+)\s*\)?\s", RX)
            While m.Success
                Dim lEnd As Integer = QueryEnd(s, m.Index + m.Length)
                Dim strHead As String = "select " & m.Groups(1).Value
                s = s.Substring(0, m.Index) & strHead & s.Substring(m.Index + m.Length, lEnd - m.Index - m.Length).TrimEnd() &
                    " limit " & m.Groups(2).Value & " " & s.Substring(lEnd)
                m = Regex.Match(s, "\bselect\s+(distinct\s+)?top\s*\(?\s*(\d+)\s*\)?\s", RX)
            End While
            Return s
        End Function

        ''' <summary>Where the query that starts before lStart ends: its closing bracket, a ';' or the end.</summary>
        Private Function QueryEnd(s As String, lStart As Integer) As Integer
            For Each p As KeyValuePair(Of Integer, Integer) In Unquoted(s, lStart)
                If p.Value < 0 OrElse (p.Value = 0 AndAlso s(p.Key) = ";"c) Then Return p.Key
            Next
            Return s.Length
        End Function

        ''' <summary>
        ''' Each character from lStart on that stands outside quotes, with its bracket depth counted
        ''' from lStart (a bracket has the depth outside it; -1 closes one opened before lStart).
        ''' </summary>
        Private Iterator Function Unquoted(s As String, lStart As Integer) As IEnumerable(Of KeyValuePair(Of Integer, Integer))
            Dim lDepth As Integer = 0
            Dim bQuote As Boolean = False
            For i As Integer = lStart To s.Length - 1
                If s(i) = "'"c Then
                    bQuote = Not bQuote
                ElseIf Not bQuote Then
                    If s(i) = ")"c Then lDepth -= 1
                    Yield New KeyValuePair(Of Integer, Integer)(i, lDepth)
                    If s(i) = "("c Then lDepth += 1
                End If
            Next
        End Function

    End Module

End Namespace
