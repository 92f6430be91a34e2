' Builds blank report templates for a yearly business analysis. Each overload adds a label column
' "session", amount columns and a "totalmoney" column to the caller's DataTable. It then appends a
' fixed sequence of labelled rows whose value cells all start as empty strings. The three-argument
' overload repeats the two-argument row layout, adds one amount column per period, and appends
' rows for fees and taxes, allocated management and operating costs, pre-bonus profit, bonus and
' net profit. Several labels repeat, such as "增减%" and "较计划增减%", so only a row's position
' identifies it.
Imports System.Data.SqlClient
Imports AWSysLib
Imports AWMaterialLib
Imports AWFMSMainBase
Imports AWFinBaseLib
Imports AWHREmpLib
Imports AWFinImportLib
Imports AWFinBaseLib.BaseClass
Imports AWSecLib

Partial Public Class FinBusinessAnalysis
    Inherits SvcHBill


    ''' <summary>
    ''' Fills dt with a 3-column, 19-row template. Columns.Add throws if dt already has a column of
    ''' the same name, so dt must not already hold these columns, and calling this twice on one
    ''' table fails at the first add. Rows 0-6 cover sales, 7-13 gross-profit amount and 14-18
    ''' gross-margin rate.
    ''' </summary>
    Function getNewdt(ByVal dt As DataTable, ByVal year As String) As Boolean


        ' Columns added by name alone get the default String type, so every value cell holds text,
        ' not numbers.
        dt.Columns.Add("session")
        dt.Columns.Add("amoney")
        dt.Columns.Add("totalmoney")

        Dim rw As DataRow

        rw = dt.NewRow
        ' year is concatenated unchanged, so year "2023" gives the label "2023年销售金额".
        rw("session") = year & "年销售金额"
        rw("amoney") = ""
        rw("totalmoney") = ""
        dt.Rows.Add(rw)

        rw = dt.NewRow
        rw("session") = year & "年计划销售金额"
        rw("amoney") = ""
        rw("totalmoney") = ""
        dt.Rows.Add(rw)

        rw = dt.NewRow
        rw("session") = year & "年完成计划销售%"
        rw("amoney") = ""
        rw("totalmoney") = ""
        dt.Rows.Add(rw)

        rw = dt.NewRow
        ' Val reads leading digits and returns 0 when there are none, so "2023" yields "2022年销售金额"
        ' but an empty or non-numeric year yields "-1年销售金额" instead of failing.
        rw("session") = Val(year) - 1 & "年销售金额"
        rw("amoney") = ""
        rw("totalmoney") = ""
        dt.Rows.Add(rw)

        rw = dt.NewRow
        ' Change row for the sales block. The same label reappears at row 11 for gross profit, so
        ' code locating rows by label alone would hit this one first.
        rw("session") = "增减%"
        rw("amoney") = ""
        rw("totalmoney") = ""
        dt.Rows.Add(rw)


        rw = dt.NewRow
        ' The full-year plan and progress rows carry no year prefix, unlike the rows around them.
        rw("session") = "全年销售计划金额"
        rw("amoney") = ""
        rw("totalmoney") = ""
        dt.Rows.Add(rw)

        rw = dt.NewRow
        rw("session") = "完成全年销售计划进度"
        rw("amoney") = ""
        rw("totalmoney") = ""
        dt.Rows.Add(rw)

        rw = dt.NewRow
        rw("session") = year & "年毛利金额"
        rw("amoney") = ""
        rw("totalmoney") = ""
        dt.Rows.Add(rw)

        rw = dt.NewRow
        rw("session") = year & "年计划毛利金额"
        rw("amoney") = ""
        rw("totalmoney") = ""
        dt.Rows.Add(rw)

        rw = dt.NewRow
        rw("session") = year & "年完成计划毛利%"
        rw("amoney") = ""
        rw("totalmoney") = ""
        dt.Rows.Add(rw)

        rw = dt.NewRow
        ' Unlike the Val call above, CType throws InvalidCastException for an empty or non-numeric
        ' year. In that case dt is left with its columns and the first 10 rows already added.
        rw("session") = CType(year, Double) - 1 & "年毛利金额"
        rw("amoney") = ""
        rw("totalmoney") = ""
        dt.Rows.Add(rw)

        rw = dt.NewRow
        rw("session") = "增减%"
        rw("amoney") = ""
        rw("totalmoney") = ""
        dt.Rows.Add(rw)

        rw = dt.NewRow
        rw("session") = "全年毛利计划金额"
        rw("amoney") = ""
        rw("totalmoney") = ""
        dt.Rows.Add(rw)

        rw = dt.NewRow
        rw("session") = "完成全年毛利计划进度"
        rw("amoney") = ""
        rw("totalmoney") = ""
        dt.Rows.Add(rw)

        rw = dt.NewRow
        ' Gross-margin rate block: actual, plan, change versus plan, prior year, year-on-year
        ' change.
        rw("session") = year & "年毛利率"
        rw("amoney") = ""
        rw("totalmoney") = ""
        dt.Rows.Add(rw)

        rw = dt.NewRow
        rw("session") = year & "年计划毛利率"
        rw("amoney") = ""
        rw("totalmoney") = ""
        dt.Rows.Add(rw)

        rw = dt.NewRow
        rw("session") = "较计划增减%"
        rw("amoney") = ""
        rw("totalmoney") = ""
        dt.Rows.Add(rw)

        rw = dt.NewRow
        rw("session") = CType(year, Double) - 1 & "年毛利率"
        rw("amoney") = ""
        rw("totalmoney") = ""
        dt.Rows.Add(rw)

        rw = dt.NewRow
        ' This label ends with a space, so it differs from "同比增减%" in any exact string comparison.
        rw("session") = "同比增减% "
        rw("amoney") = ""
        rw("totalmoney") = ""
        dt.Rows.Add(rw)

        ' No path returns False; bad input surfaces as an exception instead.
        Return True
    End Function

    ''' <summary>
    ''' Builds a 43-row template with per-period columns. For count 3 the columns are session,
    ''' amoney0, amoney1, amoney2, totalmoney. For count 0 or less the loops never run, leaving only
    ''' session and totalmoney. Rows 0-18 match the other overload; 19-23 cover fees and taxes,
    ''' 24-28 management cost, 29-33 operating cost, 34-38 pre-bonus profit, 39-41 bonus, and 42 net
    ''' profit.
    ''' </summary>
    Function getNewdt(ByVal dt As DataTable, ByVal year As String, ByVal count As Integer) As Boolean


        dt.Columns.Add("session")
        Dim i As Integer
        For i = 0 To count - 1
            ' The trailing empty string adds nothing, so the names are plain "amoney" plus the
            ' index, e.g. "amoney0".
            dt.Columns.Add("amoney" & i & "")
        Next
        dt.Columns.Add("totalmoney")

        Dim rw As DataRow

        rw = dt.NewRow
        rw("session") = year & "年销售金额"
        For i = 0 To count - 1
            ' Each period cell is set to "" explicitly, so readers of a new row see empty text
            ' rather than DBNull. The same loop over i repeats for every row, with i reset each
            ' time.
            rw("amoney" & i & "") = ""
        Next
        rw("totalmoney") = ""
        dt.Rows.Add(rw)

        rw = dt.NewRow
        rw("session") = year & "年计划销售金额"
        For i = 0 To count - 1
            rw("amoney" & i & "") = ""
        Next
        rw("totalmoney") = ""
        dt.Rows.Add(rw)

        rw = dt.NewRow
        rw("session") = year & "年完成计划销售%"
        For i = 0 To count - 1
            rw("amoney" & i & "") = ""
        Next
        rw("totalmoney") = ""
        dt.Rows.Add(rw)

        rw = dt.NewRow
        ' As in the other overload, Val here tolerates a non-numeric year while the CType calls
        ' further down throw on it.
        rw("session") = Val(year) - 1 & "年销售金额"
        For i = 0 To count - 1
            rw("amoney" & i & "") = ""
        Next
        rw("totalmoney") = ""
        dt.Rows.Add(rw)

        rw = dt.NewRow
        rw("session") = "增减%"
        For i = 0 To count - 1
            rw("amoney" & i & "") = ""
        Next
        rw("totalmoney") = ""
        dt.Rows.Add(rw)


        rw = dt.NewRow
        rw("session") = "全年销售计划金额"
        For i = 0 To count - 1
            rw("amoney" & i & "") = ""
        Next
        rw("totalmoney") = ""
        dt.Rows.Add(rw)

        rw = dt.NewRow
        rw("session") = "完成全年销售计划进度"
        For i = 0 To count - 1
            rw("amoney" & i & "") = ""
        Next
        rw("totalmoney") = ""
        dt.Rows.Add(rw)

        rw = dt.NewRow
        rw("session") = year & "年毛利金额"
        For i = 0 To count - 1
            rw("amoney" & i & "") = ""
        Next
        rw("totalmoney") = ""
        dt.Rows.Add(rw)

        rw = dt.NewRow
        rw("session") = year & "年计划毛利金额"
        For i = 0 To count - 1
            rw("amoney" & i & "") = ""
        Next
        rw("totalmoney") = ""
        dt.Rows.Add(rw)

        rw = dt.NewRow
        rw("session") = year & "年完成计划毛利%"
        For i = 0 To count - 1
            rw("amoney" & i & "") = ""
        Next
        rw("totalmoney") = ""
        dt.Rows.Add(rw)

        rw = dt.NewRow
        ' A year that passed the Val call above but is not numeric fails here, after 10 rows have
        ' been added.
        rw("session") = CType(year, Double) - 1 & "年毛利金额"
        For i = 0 To count - 1
            rw("amoney" & i & "") = ""
        Next
        rw("totalmoney") = ""
        dt.Rows.Add(rw)

        rw = dt.NewRow
        rw("session") = "增减%"
        For i = 0 To count - 1
            rw("amoney" & i & "") = ""
        Next
        rw("totalmoney") = ""
        dt.Rows.Add(rw)

        rw = dt.NewRow
        rw("session") = "全年毛利计划金额"
        For i = 0 To count - 1
            rw("amoney" & i & "") = ""
        Next
        rw("totalmoney") = ""
        dt.Rows.Add(rw)

        rw = dt.NewRow
        rw("session") = "完成全年毛利计划进度"
        For i = 0 To count - 1
            rw("amoney" & i & "") = ""
        Next
        rw("totalmoney") = ""
        dt.Rows.Add(rw)

        rw = dt.NewRow
        rw("session") = year & "年毛利率"
        For i = 0 To count - 1
            rw("amoney" & i & "") = ""
        Next
        rw("totalmoney") = ""
        dt.Rows.Add(rw)

        rw = dt.NewRow
        rw("session") = year & "年计划毛利率"
        For i = 0 To count - 1
            rw("amoney" & i & "") = ""
        Next
        rw("totalmoney") = ""
        dt.Rows.Add(rw)

        rw = dt.NewRow
        rw("session") = "较计划增减%"
        For i = 0 To count - 1
            rw("amoney" & i & "") = ""
        Next
        rw("totalmoney") = ""
        dt.Rows.Add(rw)

        rw = dt.NewRow
        rw("session") = CType(year, Double) - 1 & "年毛利率"
        For i = 0 To count - 1
            rw("amoney" & i & "") = ""
        Next
        rw("totalmoney") = ""
        dt.Rows.Add(rw)

        rw = dt.NewRow
        rw("session") = "同比增减% "
        For i = 0 To count - 1
            rw("amoney" & i & "") = ""
        Next
        rw("totalmoney") = ""
        dt.Rows.Add(rw)


        rw = dt.NewRow
        ' The fees-and-taxes block has no full-year plan or progress rows. Its five rows are
        ' actual, plan, change versus plan, prior year and year-on-year change.
        rw("session") = year & "年费税金额"
        For i = 0 To count - 1
            rw("amoney" & i & "") = ""
        Next
        rw("totalmoney") = ""
        dt.Rows.Add(rw)

        rw = dt.NewRow
        rw("session") = year & "年计划费税金额"
        For i = 0 To count - 1
            rw("amoney" & i & "") = ""
        Next
        rw("totalmoney") = ""
        dt.Rows.Add(rw)


        rw = dt.NewRow
        rw("session") = "较计划增减%"
        For i = 0 To count - 1
            rw("amoney" & i & "") = ""
        Next
        rw("totalmoney") = ""
        dt.Rows.Add(rw)


        rw = dt.NewRow
        rw("session") = CType(year, Double) - 1 & "年费税金额"
        For i = 0 To count - 1
            rw("amoney" & i & "") = ""
        Next
        rw("totalmoney") = ""
        dt.Rows.Add(rw)

        rw = dt.NewRow
        rw("session") = "同比增减% "
        For i = 0 To count - 1
            rw("amoney" & i & "") = ""
        Next
        rw("totalmoney") = ""
        dt.Rows.Add(rw)

        rw = dt.NewRow
        ' Allocated management cost uses the same five-row pattern as fees and taxes, at rows
        ' 24-28.
        rw("session") = year & "年管理费用分摊金额"
        For i = 0 To count - 1
            rw("amoney" & i & "") = ""
        Next
        rw("totalmoney") = ""
        dt.Rows.Add(rw)

        rw = dt.NewRow
        rw("session") = year & "年计划管理费用分摊金额"
        For i = 0 To count - 1
            rw("amoney" & i & "") = ""
        Next
        rw("totalmoney") = ""
        dt.Rows.Add(rw)


        rw = dt.NewRow
        rw("session") = "较计划增减%"
        For i = 0 To count - 1
            rw("amoney" & i & "") = ""
        Next
        rw("totalmoney") = ""
        dt.Rows.Add(rw)


        rw = dt.NewRow
        rw("session") = CType(year, Double) - 1 & "年管理费用分摊金额"
        For i = 0 To count - 1
            rw("amoney" & i & "") = ""
        Next
        rw("totalmoney") = ""
        dt.Rows.Add(rw)

        rw = dt.NewRow
        rw("session") = "同比增减% "
        For i = 0 To count - 1
            rw("amoney" & i & "") = ""
        Next
        rw("totalmoney") = ""
        dt.Rows.Add(rw)

        rw = dt.NewRow
        ' Allocated operating cost follows the same five-row pattern, at rows 29-33.
        rw("session") = year & "年操作费用分摊金额"
        For i = 0 To count - 1
            rw("amoney" & i & "") = ""
        Next
        rw("totalmoney") = ""
        dt.Rows.Add(rw)

        rw = dt.NewRow
        rw("session") = year & "年计划操作费用分摊金额"
        For i = 0 To count - 1
            rw("amoney" & i & "") = ""
        Next
        rw("totalmoney") = ""
        dt.Rows.Add(rw)


        rw = dt.NewRow
        rw("session") = "较计划增减%"
        For i = 0 To count - 1
            rw("amoney" & i & "") = ""
        Next
        rw("totalmoney") = ""
        dt.Rows.Add(rw)


        rw = dt.NewRow
        rw("session") = CType(year, Double) - 1 & "年操作费用分摊金额"
        For i = 0 To count - 1
            rw("amoney" & i & "") = ""
        Next
        rw("totalmoney") = ""
        dt.Rows.Add(rw)

        rw = dt.NewRow
        rw("session") = "同比增减% "
        For i = 0 To count - 1
            rw("amoney" & i & "") = ""
        Next
        rw("totalmoney") = ""
        dt.Rows.Add(rw)

        rw = dt.NewRow
        ' Pre-bonus profit follows the same five-row pattern, at rows 34-38.
        rw("session") = year & "年发奖前利润金额"
        For i = 0 To count - 1
            rw("amoney" & i & "") = ""
        Next
        rw("totalmoney") = ""
        dt.Rows.Add(rw)

        rw = dt.NewRow
        rw("session") = year & "年计划发奖前利润金额"
        For i = 0 To count - 1
            rw("amoney" & i & "") = ""
        Next
        rw("totalmoney") = ""
        dt.Rows.Add(rw)


        rw = dt.NewRow
        rw("session") = "较计划增减%"
        For i = 0 To count - 1
            rw("amoney" & i & "") = ""
        Next
        rw("totalmoney") = ""
        dt.Rows.Add(rw)


        rw = dt.NewRow
        rw("session") = CType(year, Double) - 1 & "年发奖前利润金额"
        For i = 0 To count - 1
            rw("amoney" & i & "") = ""
        Next
        rw("totalmoney") = ""
        dt.Rows.Add(rw)

        rw = dt.NewRow
        rw("session") = "同比增减% "
        For i = 0 To count - 1
            rw("amoney" & i & "") = ""
        Next
        rw("totalmoney") = ""
        dt.Rows.Add(rw)

        rw = dt.NewRow
        ' The bonus block has no plan or versus-plan rows, only this year, prior year and
        ' year-on-year change (rows 39-41).
        rw("session") = year & "年奖金"
        For i = 0 To count - 1
            rw("amoney" & i & "") = ""
        Next
        rw("totalmoney") = ""
        dt.Rows.Add(rw)


        rw = dt.NewRow
        rw("session") = CType(year, Double) - 1 & "年奖金"
        For i = 0 To count - 1
            rw("amoney" & i & "") = ""
        Next
        rw("totalmoney") = ""
        dt.Rows.Add(rw)

        rw = dt.NewRow
        rw("session") = "同比增减% "
        For i = 0 To count - 1
            rw("amoney" & i & "") = ""
        Next
        rw("totalmoney") = ""
        dt.Rows.Add(rw)

        rw = dt.NewRow
        ' Net profit is a single row with no plan or comparison rows, and it is always the last
        ' row, at index 42.
        rw("session") = year & "年净利润金额"
        For i = 0 To count - 1
            rw("amoney" & i & "") = ""
        Next
        rw("totalmoney") = ""
        dt.Rows.Add(rw)

        ' As in the other overload, only True is ever returned.
        Return True
    End Function


End Class
