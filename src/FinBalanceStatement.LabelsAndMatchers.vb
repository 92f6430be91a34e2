' Supplies month and currency labels for a balance statement, readers for its debit and credit
' amount columns, and matchers that test whether a DataRow belongs to the same account line as a
' reference row. BalanceScope carries the shared DataTables and dimension switches. Each matcher
' pairs a row index into orirec or PredictTable with a Scope, and its IsMatch always compares
' FinItemNo. Each of department, session, user, cost object, object and project is compared only
' when its Scope switch equals 1.
Imports Fennoza.AWSysBase
Imports AWFMSMainBase
Partial Public Class FinBalanceStatement
    Inherits SvcHBill

    ''' <summary>
    ''' Maps a month number to its label by exact Select Case match, so 1 gives "1月" and 12 gives
    ''' "12月". Values with no Case, such as 13 or -1, return the initial empty string, the same
    ''' result as 0.
    ''' </summary>
    Function GetFinpro(ByVal lnum As Integer) As String
        Dim sFin = ""

        Select Case lnum
            Case 0
                sFin = ""
            Case 1
                sFin = "1月"
            Case 2
                sFin = "2月"
            Case 3
                sFin = "3月"
            Case 4
                sFin = "4月"
            Case 5
                sFin = "5月"
            Case 6
                sFin = "6月"
            Case 7
                sFin = "7月"
            Case 8
                sFin = "8月"
            Case 9
                sFin = "9月"
            Case 10
                sFin = "10月"
            Case 11
                sFin = "11月"
            Case 12
                sFin = "12月"
        End Select
        Return (sFin)
    End Function

    ''' <summary>
    ''' Maps a currency number from 0 through 15 to a three-letter code. Any other value, such as 16
    ''' or -1, matches no Case and returns the initial "本位币", so 0 and out-of-range input give
    ''' different strings.
    ''' </summary>
    Function GetCurr(ByVal lnum As Integer) As String
        Dim sCurr = "本位币"
        Select Case lnum
            Case 0
                sCurr = "RMB"
            Case 1
                sCurr = "USD"
            Case 2
                sCurr = "HKD"
            Case 3
                sCurr = "EUR"
            Case 4
                sCurr = "JPY"
            Case 5
                sCurr = "GBP"
            Case 6
                sCurr = "AUD"
            Case 7
                sCurr = "SGD"
            Case 8
                sCurr = "TWD"
            Case 9
                sCurr = "CHF"
            Case 10
                sCurr = "SEK"
            Case 11
                sCurr = "DKK"
            Case 12
                sCurr = "CAD"
            Case 13
                sCurr = "ZAR"
            Case 14
                sCurr = "NZD"
            Case 15
                sCurr = "NOK"
        End Select
        Return (sCurr)
    End Function

End Class

Partial Public Class FinBalanceStatement
    Inherits SvcHBill

#Region "余额表"
    ''' <summary>
    ''' Each reader fetches one column of the given DataRow by name and hands the raw value to
    ''' G_objService.SB_MyVal. G_objService is read when the lambda runs, not when the field is
    ''' initialized. The DataRow indexer throws ArgumentException if the row's table lacks that
    ''' column.
    ''' </summary>
    Dim InitialDebitCur1 = Function(row As DataRow) G_objService.SB_MyVal(row("Initial_Debit_CUR"))
    Dim InitialCreditCur1 = Function(row As DataRow) G_objService.SB_MyVal(row("Initial_Credit_CUR"))
    Dim CurrentDebitCur1 = Function(row As DataRow) G_objService.SB_MyVal(row("Current_Debit_CUR"))
    Dim CurrentCreditCur1 = Function(row As DataRow) G_objService.SB_MyVal(row("Current_Credit_CUR"))
    Dim FinalDebitCur1 = Function(row As DataRow) G_objService.SB_MyVal(row("Final_Debit_CUR"))
    Dim FinalCreditCur1 = Function(row As DataRow) G_objService.SB_MyVal(row("Final_Credit_CUR"))

    ''' <summary>
    ''' Same pattern as the group above, reading the _BEN columns instead of the _CUR ones.
    ''' </summary>
    Dim InitialDebitBen1 = Function(row As DataRow) G_objService.SB_MyVal(row("Initial_Debit_BEN"))
    Dim InitialCreditBen1 = Function(row As DataRow) G_objService.SB_MyVal(row("Initial_Credit_BEN"))
    Dim CurrentDebitBen1 = Function(row As DataRow) G_objService.SB_MyVal(row("Current_Debit_BEN"))
    Dim CurrentCreditBen1 = Function(row As DataRow) G_objService.SB_MyVal(row("Current_Credit_BEN"))
    Dim FinalDebitBen1 = Function(row As DataRow) G_objService.SB_MyVal(row("Final_Debit_BEN"))
    Dim FinalCreditBen1 = Function(row As DataRow) G_objService.SB_MyVal(row("Final_Credit_BEN"))

    ''' <summary>
    ''' Groups 2, 3 and 4 read exactly the same columns as group 1, so for one row CurrentDebitCur1
    ''' and CurrentDebitCur2 return the same value; only the field name differs.
    ''' </summary>
    Dim InitialDebitCur2 = Function(row As DataRow) G_objService.SB_MyVal(row("Initial_Debit_CUR"))
    Dim InitialCreditCur2 = Function(row As DataRow) G_objService.SB_MyVal(row("Initial_Credit_CUR"))
    Dim CurrentDebitCur2 = Function(row As DataRow) G_objService.SB_MyVal(row("Current_Debit_CUR"))
    Dim CurrentCreditCur2 = Function(row As DataRow) G_objService.SB_MyVal(row("Current_Credit_CUR"))
    Dim FinalDebitCur2 = Function(row As DataRow) G_objService.SB_MyVal(row("Final_Debit_CUR"))
    Dim FinalCreditCur2 = Function(row As DataRow) G_objService.SB_MyVal(row("Final_Credit_CUR"))

    Dim InitialDebitBen2 = Function(row As DataRow) G_objService.SB_MyVal(row("Initial_Debit_BEN"))
    Dim InitialCreditBen2 = Function(row As DataRow) G_objService.SB_MyVal(row("Initial_Credit_BEN"))
    Dim CurrentDebitBen2 = Function(row As DataRow) G_objService.SB_MyVal(row("Current_Debit_BEN"))
    Dim CurrentCreditBen2 = Function(row As DataRow) G_objService.SB_MyVal(row("Current_Credit_BEN"))
    Dim FinalDebitBen2 = Function(row As DataRow) G_objService.SB_MyVal(row("Final_Debit_BEN"))
    Dim FinalCreditBen2 = Function(row As DataRow) G_objService.SB_MyVal(row("Final_Credit_BEN"))

    Dim InitialDebitCur3 = Function(row As DataRow) G_objService.SB_MyVal(row("Initial_Debit_CUR"))
    Dim InitialCreditCur3 = Function(row As DataRow) G_objService.SB_MyVal(row("Initial_Credit_CUR"))
    Dim CurrentDebitCur3 = Function(row As DataRow) G_objService.SB_MyVal(row("Current_Debit_CUR"))
    Dim CurrentCreditCur3 = Function(row As DataRow) G_objService.SB_MyVal(row("Current_Credit_CUR"))
    Dim FinalDebitCur3 = Function(row As DataRow) G_objService.SB_MyVal(row("Final_Debit_CUR"))
    Dim FinalCreditCur3 = Function(row As DataRow) G_objService.SB_MyVal(row("Final_Credit_CUR"))

    Dim InitialDebitBen3 = Function(row As DataRow) G_objService.SB_MyVal(row("Initial_Debit_BEN"))
    Dim InitialCreditBen3 = Function(row As DataRow) G_objService.SB_MyVal(row("Initial_Credit_BEN"))
    Dim CurrentDebitBen3 = Function(row As DataRow) G_objService.SB_MyVal(row("Current_Debit_BEN"))
    Dim CurrentCreditBen3 = Function(row As DataRow) G_objService.SB_MyVal(row("Current_Credit_BEN"))
    Dim FinalDebitBen3 = Function(row As DataRow) G_objService.SB_MyVal(row("Final_Debit_BEN"))
    Dim FinalCreditBen3 = Function(row As DataRow) G_objService.SB_MyVal(row("Final_Credit_BEN"))

    ''' <summary>
    ''' Like every other set, these lambdas keep no per-row state, so one instance serves any row
    ''' whose table has the named columns.
    ''' </summary>
    Dim InitialDebitCur4 = Function(row As DataRow) G_objService.SB_MyVal(row("Initial_Debit_CUR"))
    Dim InitialCreditCur4 = Function(row As DataRow) G_objService.SB_MyVal(row("Initial_Credit_CUR"))
    Dim CurrentDebitCur4 = Function(row As DataRow) G_objService.SB_MyVal(row("Current_Debit_CUR"))
    Dim CurrentCreditCur4 = Function(row As DataRow) G_objService.SB_MyVal(row("Current_Credit_CUR"))
    Dim FinalDebitCur4 = Function(row As DataRow) G_objService.SB_MyVal(row("Final_Debit_CUR"))
    Dim FinalCreditCur4 = Function(row As DataRow) G_objService.SB_MyVal(row("Final_Credit_CUR"))

    Dim InitialDebitBen4 = Function(row As DataRow) G_objService.SB_MyVal(row("Initial_Debit_BEN"))
    Dim InitialCreditBen4 = Function(row As DataRow) G_objService.SB_MyVal(row("Initial_Credit_BEN"))
    Dim CurrentDebitBen4 = Function(row As DataRow) G_objService.SB_MyVal(row("Current_Debit_BEN"))
    Dim CurrentCreditBen4 = Function(row As DataRow) G_objService.SB_MyVal(row("Current_Credit_BEN"))
    Dim FinalDebitBen4 = Function(row As DataRow) G_objService.SB_MyVal(row("Final_Debit_BEN"))
    Dim FinalCreditBen4 = Function(row As DataRow) G_objService.SB_MyVal(row("Final_Credit_BEN"))

#End Region
End Class

Partial Public Class FinBalanceStatement
    Inherits SvcHBill

#Region "辅助类"
    ''' <summary>
    ''' Holds the tables and switches the matchers read. orirec and PredictTable supply the
    ''' reference rows that the matchers compare candidate rows against.
    ''' </summary>
    Friend NotInheritable Class BalanceScope
        Public orirec As System.Data.DataTable
        ''' <summary>
        ''' In every IsMatch, a switch value of exactly 1 adds the comparison for that dimension.
        ''' Any other value, 0 or 2 alike, skips it, so any candidate value passes.
        ''' </summary>
        Public Depart As Integer
        Public Session As Integer
        Public VouUsers As Integer
        Public VouCostObjects As Integer
        Public VouObjects As Integer
        Public VouProjects As Integer
        Public PredictTable As System.Data.DataTable
        Public filterCurrday As System.Data.DataTable
        Public QpQuantity As Integer
        Public QueryTableSub As System.Data.DataTable
        Public QueryTable As System.Data.DataTable
        Public QueryTableValue As System.Data.DataTable

        ''' <summary>
        ''' Copies each field from Original. The DataTable fields are references, so the copy shares
        ''' the same tables as the original. Passing Nothing leaves Nothing tables and zero
        ''' switches, and since this is the only constructor, that is how a fresh scope is made.
        ''' </summary>
        Public Sub New(Original As BalanceScope)
            If Original Is Nothing Then Return
            Me.orirec = Original.orirec
            Me.Depart = Original.Depart
            Me.Session = Original.Session
            Me.VouUsers = Original.VouUsers
            Me.VouCostObjects = Original.VouCostObjects
            Me.VouObjects = Original.VouObjects
            Me.VouProjects = Original.VouProjects
            Me.PredictTable = Original.PredictTable
            Me.filterCurrday = Original.filterCurrday
            Me.QpQuantity = Original.QpQuantity
            Me.QueryTableSub = Original.QueryTableSub
            Me.QueryTable = Original.QueryTable
            Me.QueryTableValue = Original.QueryTableValue
        End Sub
    End Class

    ''' <summary>
    ''' Tests candidate rows against row RowIndex of Scope.orirec on item, currency and any enabled
    ''' dimension, with no BeginFlag condition.
    ''' </summary>
    Friend NotInheritable Class CurrencyMatch
        Public RowIndex As Integer
        Public Scope As BalanceScope

        ''' <summary>
        ''' Copies RowIndex only. Scope stays Nothing, so IsMatch throws NullReferenceException
        ''' until a Scope is assigned.
        ''' </summary>
        Public Sub New(other As CurrencyMatch)
            If other Is Nothing Then Return
            Me.RowIndex = other.RowIndex
        End Sub

        ''' <summary>
        ''' VB And does not short-circuit, so every clause runs and every named column must exist
        ''' even after FinItemNo has failed. The reference FinItemNo is trimmed without ToString, so
        ''' DBNull there throws on conversion, while other reference columns become an empty string.
        ''' Currency goes through Val, which returns a Double: "2" equals Integer 2, and "2.5" never
        ''' matches.
        ''' </summary>
        Friend Function IsMatch(r As System.Data.DataRow) As Boolean
            Return r.Field(Of String)("FinItemNo") = Trim(Scope.orirec.Rows(RowIndex).Item("FinItemNo")) And
                r.Field(Of Integer)("Currency") = Val(Scope.orirec.Rows(RowIndex).Item("Currency")) And
                If(Scope.Depart = 1, r.Field(Of String)("VouDepartment") = Trim(Scope.orirec.Rows(RowIndex).Item("VouDepartment").ToString), True) = True And
                If(Scope.Session = 1, r.Field(Of String)("VouSession") = Trim(Scope.orirec.Rows(RowIndex).Item("VouSession").ToString), True) = True And
                If(Scope.VouUsers = 1, r.Field(Of String)("VouUser") = Trim(Scope.orirec.Rows(RowIndex).Item("VouUser").ToString), True) = True And
                If(Scope.VouCostObjects = 1, r.Field(Of String)("VouCostObject") = Trim(Scope.orirec.Rows(RowIndex).Item("VouCostObject").ToString), True) = True And
                If(Scope.VouObjects = 1, r.Field(Of String)("VouObject") = Trim(Scope.orirec.Rows(RowIndex).Item("VouObject").ToString), True) = True And
                If(Scope.VouProjects = 1, r.Field(Of String)("VouProject") = Trim(Scope.orirec.Rows(RowIndex).Item("VouProject").ToString), True) = True
        End Function
    End Class

    ''' <summary>
    ''' Same test as CurrencyMatch with one added condition: the candidate's BeginFlag must equal 1.
    ''' </summary>
    Friend NotInheritable Class BeginCurrencyMatch
        Public RowIndex As Integer
        Public Scope As BalanceScope

        Public Sub New(other As BeginCurrencyMatch)
            If other Is Nothing Then Return
            Me.RowIndex = other.RowIndex
        End Sub

        ''' <summary>
        ''' Example: with Depart = 1 and the other switches 0, a candidate with the same item,
        ''' Currency 1 and BeginFlag 1 matches if its VouDepartment equals the trimmed reference
        ''' value, whatever its VouUser. BeginFlag 0 fails. Field(Of Integer) throws
        ''' InvalidCastException if BeginFlag or Currency is DBNull.
        ''' </summary>
        Friend Function IsMatch(r As System.Data.DataRow) As Boolean
            Return r.Field(Of String)("FinItemNo") = Trim(Scope.orirec.Rows(RowIndex).Item("FinItemNo")) And
                r.Field(Of Integer)("BeginFlag") = 1 And
                r.Field(Of Integer)("Currency") = Val(Scope.orirec.Rows(RowIndex).Item("Currency")) And
                If(Scope.Depart = 1, r.Field(Of String)("VouDepartment") = Trim(Scope.orirec.Rows(RowIndex).Item("VouDepartment").ToString), True) = True And
                If(Scope.Session = 1, r.Field(Of String)("VouSession") = Trim(Scope.orirec.Rows(RowIndex).Item("VouSession").ToString), True) = True And
                If(Scope.VouUsers = 1, r.Field(Of String)("VouUser") = Trim(Scope.orirec.Rows(RowIndex).Item("VouUser").ToString), True) = True And
                If(Scope.VouCostObjects = 1, r.Field(Of String)("VouCostObject") = Trim(Scope.orirec.Rows(RowIndex).Item("VouCostObject").ToString), True) = True And
                If(Scope.VouObjects = 1, r.Field(Of String)("VouObject") = Trim(Scope.orirec.Rows(RowIndex).Item("VouObject").ToString), True) = True And
                If(Scope.VouProjects = 1, r.Field(Of String)("VouProject") = Trim(Scope.orirec.Rows(RowIndex).Item("VouProject").ToString), True) = True
        End Function
    End Class

    ''' <summary>
    ''' Compares candidates with row PredictIndex of Scope.PredictTable rather than orirec and
    ''' requires BeginFlag = 1. Every reference value, FinItemNo included, goes through ToString
    ''' first, so a DBNull reference field becomes an empty string instead of throwing.
    ''' </summary>
    Friend NotInheritable Class PredictBeginMatch
        Public PredictIndex As Integer
        Public Scope As BalanceScope

        Public Sub New(other As PredictBeginMatch)
            If other Is Nothing Then Return
            Me.PredictIndex = other.PredictIndex
        End Sub

        ''' <summary>
        ''' Currency is compared as Val of its text. A reference "3" matches Currency 3, and an
        ''' empty or DBNull reference gives Val("") = 0, which matches Currency 0.
        ''' </summary>
        Friend Function IsMatch(ByVal r As System.Data.DataRow) As Boolean
            Return r.Field(Of String)("FinItemNo") = Trim(Scope.PredictTable.Rows(PredictIndex).Item("FinItemNo").ToString) And
                r.Field(Of Integer)("BeginFlag") = 1 And
                r.Field(Of Integer)("Currency") = Val(Scope.PredictTable.Rows(PredictIndex).Item("Currency").ToString) And
                If(Scope.Depart = 1, r.Field(Of String)("VouDepartment") = Trim(Scope.PredictTable.Rows(PredictIndex).Item("VouDepartment").ToString), True) = True And
                If(Scope.Session = 1, r.Field(Of String)("VouSession") = Trim(Scope.PredictTable.Rows(PredictIndex).Item("VouSession").ToString), True) = True And
                If(Scope.VouUsers = 1, r.Field(Of String)("VouUser") = Trim(Scope.PredictTable.Rows(PredictIndex).Item("VouUser").ToString), True) = True And
                If(Scope.VouCostObjects = 1, r.Field(Of String)("VouCostObject") = Trim(Scope.PredictTable.Rows(PredictIndex).Item("VouCostObject").ToString), True) = True And
                If(Scope.VouObjects = 1, r.Field(Of String)("VouObject") = Trim(Scope.PredictTable.Rows(PredictIndex).Item("VouObject").ToString), True) = True And
                If(Scope.VouProjects = 1, r.Field(Of String)("VouProject") = Trim(Scope.PredictTable.Rows(PredictIndex).Item("VouProject").ToString), True) = True
        End Function
    End Class

    ''' <summary>
    ''' Matches on FinItemNo and the enabled dimensions only, with no Currency or BeginFlag test.
    ''' Candidates in every currency and with any BeginFlag can therefore match the same
    ''' PredictTable row.
    ''' </summary>
    Friend NotInheritable Class PredictItemMatch
        Public PredictIndex As Integer
        Public Scope As BalanceScope
        ''' <summary>
        ''' Copies PredictIndex only, so Scope must be set before IsMatch is called.
        ''' </summary>
        Public Sub New(other As PredictItemMatch)
            If other Is Nothing Then Return
            Me.PredictIndex = other.PredictIndex
        End Sub
        ''' <summary>
        ''' With every switch 0, only FinItemNo decides. With VouProjects = 1, a DBNull candidate
        ''' VouProject reads as Nothing, which VB string equality treats as equal to an empty or
        ''' DBNull reference.
        ''' </summary>
        Friend Function IsMatch(ByVal r As System.Data.DataRow) As Boolean
            Return r.Field(Of String)("FinItemNo") = Trim(Scope.PredictTable.Rows(PredictIndex).Item("FinItemNo").ToString) And
                If(Scope.Depart = 1, r.Field(Of String)("VouDepartment") = Trim(Scope.PredictTable.Rows(PredictIndex).Item("VouDepartment").ToString), True) = True And
                If(Scope.Session = 1, r.Field(Of String)("VouSession") = Trim(Scope.PredictTable.Rows(PredictIndex).Item("VouSession").ToString), True) = True And
                If(Scope.VouUsers = 1, r.Field(Of String)("VouUser") = Trim(Scope.PredictTable.Rows(PredictIndex).Item("VouUser").ToString), True) = True And
                If(Scope.VouCostObjects = 1, r.Field(Of String)("VouCostObject") = Trim(Scope.PredictTable.Rows(PredictIndex).Item("VouCostObject").ToString), True) = True And
                If(Scope.VouObjects = 1, r.Field(Of String)("VouObject") = Trim(Scope.PredictTable.Rows(PredictIndex).Item("VouObject").ToString), True) = True And
                If(Scope.VouProjects = 1, r.Field(Of String)("VouProject") = Trim(Scope.PredictTable.Rows(PredictIndex).Item("VouProject").ToString), True) = True
        End Function
    End Class

    Partial Friend NotInheritable Class PredictRowScope
        ''' <summary>
        ''' Pairs a PredictTable row index with the BalanceScope that owns the table.
        ''' </summary>
        Public PredictIndex As Integer
        Public Scope As BalanceScope
        ''' <summary>
        ''' Copies PredictIndex only. Scope is left Nothing, and passing Nothing yields index 0.
        ''' </summary>
        Public Sub New(other As PredictRowScope)
            If other Is Nothing Then Return
            Me.PredictIndex = other.PredictIndex
        End Sub

    End Class
#End Region

End Class
