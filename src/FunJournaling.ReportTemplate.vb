' Builds an empty report grid in a caller-supplied DataTable: a label column "session", one or
' more amount columns and a "totalmoney" column, then nineteen label rows in a fixed order. The
' rows form three blocks. The first covers sales against plan and the prior year, the second gross
' profit against plan and the prior year, and the third gross margin against plan and the prior
' year. Every amount cell is left as a placeholder for later filling. Both overloads build the
' same rows; the first adds a single "amoney" column and the second a numbered run of them. Both
' change the passed table in place and return True, so any failure surfaces as an exception rather
' than as False.
Imports Microsoft.VisualBasic
Imports System.Data
Imports Fennoza.AWSys
Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports Fennoza.AWFinMaint
Partial Public Class FunJournaling
    Inherits AWFMSMainBase.SvcHBill

    ''' <summary>
    ''' The table must not already have any of these columns, because Columns.Add throws
    ''' DuplicateNameException on a repeated name; the same table therefore cannot be passed twice.
    ''' The columns are added without a type, so they hold strings.
    ''' </summary>
    Public Function getNewdt(dt As DataTable, year As String) As Boolean
        dt.Columns.Add("session")
        dt.Columns.Add("amoney")
        dt.Columns.Add("totalmoney")

        Dim dr As DataRow
        dr = dt.NewRow
        dr("session") = year & "年销售金额"
        dr("amoney") = ""
        dr("totalmoney") = ""
        dt.Rows.Add(dr)

        dr = dt.NewRow
        dr("session") = year & "年计划销售金额"
        dr("amoney") = ""
        dr("totalmoney") = ""
        dt.Rows.Add(dr)

        dr = dt.NewRow
        dr("session") = year & "年完成计划销售%"
        dr("amoney") = ""
        dr("totalmoney") = ""
        dt.Rows.Add(dr)

        dr = dt.NewRow
        ' Val reads only the leading digits of year and yields 0 when there are none, so a
        ' non-numeric year labels this row with -1 instead of failing. Subtraction binds tighter
        ' than &, so year "15" gives "14年销售金额".
        dr("session") = Val(year) - 1 & "年销售金额"
        dr("amoney") = ""
        dr("totalmoney") = ""
        dt.Rows.Add(dr)

        dr = dt.NewRow
        ' This label appears again in the gross profit block, so the two change rows can be told
        ' apart only by position: index 4 here and index 11 there.
        dr("session") = "增减%"
        dr("amoney") = ""
        dr("totalmoney") = ""
        dt.Rows.Add(dr)

        dr = dt.NewRow
        dr("session") = "全年销售计划金额"
        dr("amoney") = ""
        dr("totalmoney") = ""
        dt.Rows.Add(dr)

        dr = dt.NewRow
        dr("session") = "完成全年销售计划进度"
        dr("amoney") = ""
        dr("totalmoney") = ""
        dt.Rows.Add(dr)


        ' The gross profit block starts at row index 7 and mirrors the seven sales rows in the
        ' same order.
        dr = dt.NewRow
        dr("session") = year & "年毛利金额"
        dr("amoney") = ""
        dr("totalmoney") = ""
        dt.Rows.Add(dr)

        dr = dt.NewRow
        dr("session") = year & "年计划毛利金额"
        dr("amoney") = ""
        dr("totalmoney") = ""
        dt.Rows.Add(dr)

        dr = dt.NewRow
        dr("session") = year & "年完成计划毛利%"
        dr("amoney") = ""
        dr("totalmoney") = ""
        dt.Rows.Add(dr)

        dr = dt.NewRow
        ' Unlike the sales row, this uses CDbl, which throws InvalidCastException when year is not
        ' numeric. In that case the build stops partway, and the table keeps its columns and the
        ' eight rows already added.
        dr("session") = (CDbl(year) - 1) & "年毛利金额"
        dr("amoney") = ""
        dr("totalmoney") = ""
        dt.Rows.Add(dr)

        dr = dt.NewRow
        dr("session") = "增减%"
        dr("amoney") = ""
        dr("totalmoney") = ""
        dt.Rows.Add(dr)

        dr = dt.NewRow
        dr("session") = "全年毛利计划金额"
        dr("amoney") = ""
        dr("totalmoney") = ""
        dt.Rows.Add(dr)

        dr = dt.NewRow
        dr("session") = "完成全年毛利计划进度"
        dr("amoney") = ""
        dr("totalmoney") = ""
        dt.Rows.Add(dr)

        ' The margin block, at indexes 14 to 18, has five rows and no full-year rows.
        dr = dt.NewRow
        dr("session") = year & "年毛利率"
        dr("amoney") = ""
        dr("totalmoney") = ""
        dt.Rows.Add(dr)

        dr = dt.NewRow
        dr("session") = year & "年计划毛利率"
        dr("amoney") = ""
        dr("totalmoney") = ""
        dt.Rows.Add(dr)

        dr = dt.NewRow
        dr("session") = "较计划增减%"
        dr("amoney") = ""
        dr("totalmoney") = ""
        dt.Rows.Add(dr)

        dr = dt.NewRow
        dr("session") = (CDbl(year) - 1) & "年毛利率"
        dr("amoney") = ""
        dr("totalmoney") = ""
        dt.Rows.Add(dr)

        dr = dt.NewRow
        ' The label ends with a space, so any exact match on it must include that space.
        dr("session") = "同比增减% "
        dr("amoney") = ""
        dr("totalmoney") = ""
        dt.Rows.Add(dr)

        Return True
    End Function

    ''' <summary>
    ''' Builds the same nineteen rows as the other overload, but the amount columns are numbered
    ''' amoney0 to amoney(count-1) and come before totalmoney. For count 3 the columns are session,
    ''' amoney0, amoney1, amoney2, totalmoney.
    ''' </summary>
    Public Function getNewdt(dt As DataTable, year As String, count As Integer) As Boolean
        dt.Columns.Add("session")
        ' With count 0 or below this loop does not run, and the table gets only session and
        ' totalmoney. Every row loop below uses the same bound, so each numbered column that
        ' exists receives a placeholder in every row.
        For i = 0 To count - 1
            dt.Columns.Add("amoney" & i & "")
        Next
        dt.Columns.Add("totalmoney")

        Dim dr As DataRow
        dr = dt.NewRow
        dr("session") = year & "年销售金额"
        For i = 0 To count - 1
            dr("amoney" & i & "") = ""
        Next

        dr("totalmoney") = ""
        dt.Rows.Add(dr)

        dr = dt.NewRow
        dr("session") = year & "年计划销售金额"
        For i = 0 To count - 1
            dr("amoney" & i & "") = ""
        Next
        dr("totalmoney") = ""
        dt.Rows.Add(dr)

        dr = dt.NewRow
        dr("session") = year & "年完成计划销售%"
        For i = 0 To count - 1
            dr("amoney" & i & "") = ""
        Next
        dr("totalmoney") = ""
        dt.Rows.Add(dr)

        dr = dt.NewRow
        ' As in the single-column overload, Val turns a non-numeric year into 0, so this label
        ' becomes -1 rather than raising an error.
        dr("session") = Val(year) - 1 & "年销售金额"
        For i = 0 To count - 1
            dr("amoney" & i & "") = ""
        Next
        dr("totalmoney") = ""
        dt.Rows.Add(dr)

        dr = dt.NewRow
        dr("session") = "增减%"
        For i = 0 To count - 1
            dr("amoney" & i & "") = ""
        Next
        dr("totalmoney") = ""
        dt.Rows.Add(dr)

        dr = dt.NewRow
        dr("session") = "全年销售计划金额"
        For i = 0 To count - 1
            dr("amoney" & i & "") = ""
        Next
        dr("totalmoney") = ""
        dt.Rows.Add(dr)

        dr = dt.NewRow
        dr("session") = "完成全年销售计划进度"
        For i = 0 To count - 1
            dr("amoney" & i & "") = ""
        Next
        dr("totalmoney") = ""
        dt.Rows.Add(dr)


        dr = dt.NewRow
        dr("session") = year & "年毛利金额"
        For i = 0 To count - 1
            dr("amoney" & i & "") = ""
        Next
        dr("totalmoney") = ""
        dt.Rows.Add(dr)

        dr = dt.NewRow
        dr("session") = year & "年计划毛利金额"
        For i = 0 To count - 1
            dr("amoney" & i & "") = ""
        Next
        dr("totalmoney") = ""
        dt.Rows.Add(dr)

        dr = dt.NewRow
        dr("session") = year & "年完成计划毛利%"
        For i = 0 To count - 1
            dr("amoney" & i & "") = ""
        Next
        dr("totalmoney") = ""
        dt.Rows.Add(dr)

        dr = dt.NewRow
        ' CDbl throws here on a non-numeric year, after eight rows have already been added to the
        ' table.
        dr("session") = (CDbl(year) - 1) & "年毛利金额"
        For i = 0 To count - 1
            dr("amoney" & i & "") = ""
        Next
        dr("totalmoney") = ""
        dt.Rows.Add(dr)

        dr = dt.NewRow
        dr("session") = "增减%"
        For i = 0 To count - 1
            dr("amoney" & i & "") = ""
        Next
        dr("totalmoney") = ""
        dt.Rows.Add(dr)

        dr = dt.NewRow
        dr("session") = "全年毛利计划金额"
        For i = 0 To count - 1
            dr("amoney" & i & "") = ""
        Next
        dr("totalmoney") = ""
        dt.Rows.Add(dr)

        dr = dt.NewRow
        dr("session") = "完成全年毛利计划进度"
        For i = 0 To count - 1
            dr("amoney" & i & "") = ""
        Next
        dr("totalmoney") = ""
        dt.Rows.Add(dr)

        dr = dt.NewRow
        dr("session") = year & "年毛利率"
        For i = 0 To count - 1
            dr("amoney" & i & "") = ""
        Next
        dr("totalmoney") = ""
        dt.Rows.Add(dr)

        dr = dt.NewRow
        dr("session") = year & "年计划毛利率"
        For i = 0 To count - 1
            dr("amoney" & i & "") = ""
        Next
        dr("totalmoney") = ""
        dt.Rows.Add(dr)

        dr = dt.NewRow
        dr("session") = "较计划增减%"
        For i = 0 To count - 1
            dr("amoney" & i & "") = ""
        Next
        dr("totalmoney") = ""
        dt.Rows.Add(dr)

        dr = dt.NewRow
        dr("session") = (CDbl(year) - 1) & "年毛利率"
        For i = 0 To count - 1
            dr("amoney" & i & "") = ""
        Next
        dr("totalmoney") = ""
        dt.Rows.Add(dr)

        dr = dt.NewRow
        dr("session") = "同比增减% "
        For i = 0 To count - 1
            dr("amoney" & i & "") = ""
        Next
        dr("totalmoney") = ""
        dt.Rows.Add(dr)

        ' The result is always True; callers cannot learn of a failure from it.
        Return True
    End Function
End Class
