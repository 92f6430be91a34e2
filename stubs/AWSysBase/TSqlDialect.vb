' Part of the SysServer stand-in: rewrites the T-SQL (SQL Server) that the library writes into
' SQLite's dialect. A rule is here only because some job's SQL needs it.
Imports System.Text.RegularExpressions

Namespace AWSysBase

    Friend Module TSqlDialect

        Private Const RX As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline

        Public Function Translate(strSQL As String) As String
            Dim s As String = strSQL
            ' isnull(a,b) -> ifnull(a,b)
            s = Regex.Replace(s, "\bisnull\s*\(", "ifnull(", RX)
            ' delete X where -> delete from X where
            s = Regex.Replace(s, "\bdelete\s+(?!from\b)([\w\.\[\]]+)", "delete from $1", RX)
            s = TopToLimit(s)
            Return s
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
            Dim lDepth As Integer = 0
            Dim bQuote As Boolean = False
            For i As Integer = lStart To s.Length - 1
                Dim c As Char = s(i)
                If c = "'"c Then
                    bQuote = Not bQuote
                ElseIf Not bQuote Then
                    If c = "("c Then
                        lDepth += 1
                    ElseIf c = ")"c Then
                        If lDepth = 0 Then Return i
                        lDepth -= 1
                    ElseIf c = ";"c AndAlso lDepth = 0 Then
                        Return i
                    End If
                End If
            Next
            Return s.Length
        End Function

    End Module

End Namespace
