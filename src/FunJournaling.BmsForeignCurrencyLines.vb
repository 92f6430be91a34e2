' Turns account data rows into foreign-currency report rows, grouped by account code level and
' currency. The level-aware method cuts each code to a prefix whose length depends on the subject
' level. Groups whose codes run longer than that prefix get a summed parent row and are then split
' again one level deeper. Groups whose codes fit are written in full. Both methods append to the
' one ResultData table in call order, so a parent row always comes before its child rows, and the
' first False stops the whole pass.
Imports AWSysBase
Imports AWFMSMainBase
Imports AWFMSMainBase.Model
Imports Newtonsoft.Json
Imports Fennoza.AWSysScript
Imports AWSysPrevlige

Partial Public Class FunJournaling
    Inherits SvcHBill

    ''' <summary>
    ''' Recursive on lSubjectLeve. Each call only sees the rows of the parent group that led to it,
    ''' so deeper levels never mix codes from different parents.
    ''' </summary>
    Private Function _GETRePort_DataDetailLine_ForeignCurrency(ByVal ResultData As DataTable,
                                            ByVal dataSource As DataRow(),
                                            ByVal lSubjectLeve As Integer,
                                            ByVal bIsVouCostCenterNo As Boolean,
                                            ByVal bIsVouObjectNo As Boolean,
                                            ByVal bIsVouDepartmentNo As Boolean,
                                            ByVal bIsVouSessionNo As Boolean,
                                            ByVal bIsVouUserNo As Boolean,
                                            ByVal bIsFinItemProjectType As Boolean,
                                            ByVal strFinItemPrefix As String) As Boolean
        ' A null table fails at once. An empty source counts as success with nothing added, so a
        ' recursion that reaches an empty group does not end the pass.
        If ResultData Is Nothing Then
            Return False
        End If
        ' This check runs outside the Try, so a null array raises an exception to the caller
        ' instead of returning False.
        If dataSource.Length = 0 Then
            Return True
        End If
        Dim iMaxResultLen As Integer = 0
        ' Each level adds two characters to the four of level 1. Any other level value, including
        ' 0, negatives and 5 or more, leaves the length at 0.
        Select Case lSubjectLeve
            Case 1
                iMaxResultLen = 4
            Case 2
                iMaxResultLen = 6
            Case 3
                iMaxResultLen = 8
            Case 4
                iMaxResultLen = 10
        End Select
        ' A length of 0 skips prefix grouping and writes every row in full (the Else branch).
        If iMaxResultLen > 0 Then
            Try
                ' Rows group by their code cut to the level's length; MaxLen is the longest code.
                Dim Query_1 = From row In dataSource
                    Group By FinItemNo = Left(row.Field(Of String)("FinItemNo"), iMaxResultLen),
                        CurrencyType = row.Field(Of Integer)("CurrencyType")
                    Into Group, MaxLen = Max(row.Field(Of String)("FinItemNo").Length)

                ' Example: a code of length 8 entered at level 1 is summed under its 4-character
                ' parent at level 1 (8 > 4), under its 6-character parent at level 2 (8 > 6), and
                ' written in full at level 3 (8 is not > 8). The recursion ends by level 5 at the
                ' latest, since that level maps to 0.
                For Each r In Query_1
                    ' The test uses the group's longest code, so one long code sends the whole
                    ' group down this path. Example at level 1 with codes 1001 and 100101: MaxLen
                    ' 6 > 4, so a summary row 1001 is written. At level 2, Left gives 1001 and
                    ' 100101, and each is written in full. The 4-character code therefore appears
                    ' both in the summary and as its own detail row.
                    If r.MaxLen > iMaxResultLen Then '如果是大于等于三级(含三级)的，则第三极分类取明细，小于三级部分的，直接实施汇总
                        ' Passes False with the cut prefix, so the detail method folds the whole
                        ' group into one row per currency, type and CD type, with the dimensions
                        ' left blank.
                        If Not _GETRePort_FullDetailLine_ForeignCurrency(ResultData, r.Group.ToArray, bIsVouCostCenterNo, bIsVouObjectNo, bIsVouDepartmentNo, bIsVouSessionNo, bIsVouUserNo, bIsFinItemProjectType, strFinItemPrefix, False, r.FinItemNo) Then
                            Return False
                        End If
                        ' Runs after the summary call, so the children land below their parent row
                        ' in ResultData.
                        If Not _GETRePort_DataDetailLine_ForeignCurrency(ResultData, r.Group.ToArray, lSubjectLeve + 1, bIsVouCostCenterNo, bIsVouObjectNo, bIsVouDepartmentNo, bIsVouSessionNo, bIsVouUserNo, bIsFinItemProjectType, strFinItemPrefix) Then
                            Return False
                        End If
                    Else
                        ' The empty code is ignored here, because a True flag makes the detail
                        ' method key on each row's own FinItemNo.
                        If Not _GETRePort_FullDetailLine_ForeignCurrency(ResultData, r.Group.ToArray, bIsVouCostCenterNo, bIsVouObjectNo, bIsVouDepartmentNo, bIsVouSessionNo, bIsVouUserNo, bIsFinItemProjectType, strFinItemPrefix, True, "") Then
                            Return False
                        End If
                    End If
                Next
            Catch ex As Exception
                ' Rows already appended to ResultData by earlier iterations stay in the table
                ' after this False.
                G_objService.Sys_WriteDebug("_GETRePort_DataDetailLine", ex.Message)
                Return False
            End Try
        Else
            ' Used when the level has no prefix length, so no summary rows are produced.
            If Not _GETRePort_FullDetailLine_ForeignCurrency(ResultData, dataSource, bIsVouCostCenterNo, bIsVouObjectNo, bIsVouDepartmentNo, bIsVouSessionNo, bIsVouUserNo, bIsFinItemProjectType, strFinItemPrefix, True, "") Then
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Adds one ResultData row per distinct account, currency, type and dimension combination (the
    ''' dimensions asked). A summary (bIsSubLeve False) puts the rows under strFinItemNo with blank
    ''' dimensions. Null string dimensions group together as Nothing.
    ''' </summary>
    Private Function _GETRePort_FullDetailLine_ForeignCurrency(ByVal ResultData As DataTable,
                                            ByVal dataSource As DataRow(),
                                            ByVal bIsVouCostCenterNo As Boolean,
                                            ByVal bIsVouObjectNo As Boolean,
                                            ByVal bIsVouDepartmentNo As Boolean,
                                            ByVal bIsVouSessionNo As Boolean,
                                            ByVal bIsVouUserNo As Boolean,
                                            ByVal bIsFinItemProjectType As Boolean,
                                            ByVal strFinItemPrefix As String,
                                            ByVal bIsSubLeve As Boolean,
                                            ByVal strFinItemNo As String) As Boolean
        If ResultData Is Nothing Then
            Return False
        End If
        If dataSource.Length = 0 Then
            Return True
        End If
        Try
            ' In a summary the FinItemNo key is the same constant for every row, and each
            ' dimension key is an empty string. FinItemProjectType only depends on its own flag,
            ' so it still splits summary groups. Field(Of Integer) or Field(Of Decimal) on a null
            ' cell throws, and the Catch below turns that into False.
            Dim Query_1 = From row In dataSource
                Group By FinItemNo = If(bIsSubLeve, row.Field(Of String)("FinItemNo"), strFinItemNo),
                    CurrencyType = row.Field(Of Integer)("CurrencyType"),
                    FinItemType = row.Field(Of Integer)("FinItemType"),
                    FinItemCDType = row.Field(Of Integer)("FinItemCDType"),
                    VouCostCenterNo = If(bIsSubLeve AndAlso bIsVouCostCenterNo, row.Field(Of String)("VouCostCenterNo"), ""),
                    VouObjectNo = If(bIsSubLeve AndAlso bIsVouObjectNo, row.Field(Of String)("VouObjectNo"), ""),
                    VouDepartmentNo = If(bIsSubLeve AndAlso bIsVouDepartmentNo, row.Field(Of String)("VouDepartmentNo"), ""),
                    VouSessionNo = If(bIsSubLeve AndAlso bIsVouSessionNo, row.Field(Of String)("VouSessionNo"), ""),
                    VouUserNo = If(bIsSubLeve AndAlso bIsVouUserNo, row.Field(Of String)("VouUserNo"), ""),
                    FinItemProjectType = If(bIsFinItemProjectType, row.Field(Of Integer)("FinItemProjectType"), 0)
                    Into Group,
                        FeeAmount_Debit_Before = Sum(row.Field(Of Decimal)("FeeAmount_Debit_Before")),
                        FeeAmount_Credit_Before = Sum(row.Field(Of Decimal)("FeeAmount_Credit_Before")),
                        VouDebitFee_Before = Sum(row.Field(Of Decimal)("VouDebitFee_Before")),
                        VouCreditFee_Before = Sum(row.Field(Of Decimal)("VouCreditFee_Before")),
                        FeeAmount_Debit_Current = Sum(row.Field(Of Decimal)("FeeAmount_Debit_Current")),
                        FeeAmount_Credit_Current = Sum(row.Field(Of Decimal)("FeeAmount_Credit_Current")),
                        VouDebitFee_Current = Sum(row.Field(Of Decimal)("VouDebitFee_Current")),
                        VouCreditFee_Current = Sum(row.Field(Of Decimal)("VouCreditFee_Current")),
                        FeeAmount_Debit_Last = Sum(row.Field(Of Decimal)("FeeAmount_Debit_Last")),
                        FeeAmount_Credit_Last = Sum(row.Field(Of Decimal)("FeeAmount_Credit_Last")),
                        VouDebitFee_Last = Sum(row.Field(Of Decimal)("VouDebitFee_Last")),
                        VouCreditFee_Last = Sum(row.Field(Of Decimal)("VouCreditFee_Last"))

            For Each r In Query_1
                Dim dRow As DataRow = ResultData.NewRow
                ' The row joins the table before its columns are set, so an exception partway
                ' through leaves a partly filled row behind.
                ResultData.Rows.Add(dRow)
                ' Every code, summary or detail, gets the same prefix in front of it.
                dRow("FinItemNo") = String.Format("{0}{1}", strFinItemPrefix, r.FinItemNo)
                dRow("FinItemType") = r.FinItemType
                dRow("FinItemCDType") = r.FinItemCDType
                dRow("CurrencyType") = r.CurrencyType
                dRow("VouDepartmentNo") = r.VouDepartmentNo
                dRow("VouSessionNo") = r.VouSessionNo
                dRow("VouUserNo") = r.VouUserNo
                dRow("VouCostCenterNo") = r.VouCostCenterNo
                dRow("VouObjectNo") = r.VouObjectNo
                dRow("FinItemProjectType") = r.FinItemProjectType
                ' Before and Last balances are netted to one side. Debit 500 and credit 300 give
                ' debit 200 and credit 0, and equal sides give 0 on both.
                dRow("FeeAmount_Debit_Before") = If(r.FeeAmount_Debit_Before > r.FeeAmount_Credit_Before, Math.Abs(r.FeeAmount_Debit_Before - r.FeeAmount_Credit_Before), 0)
                dRow("FeeAmount_Credit_Before") = If(r.FeeAmount_Debit_Before < r.FeeAmount_Credit_Before, Math.Abs(r.FeeAmount_Debit_Before - r.FeeAmount_Credit_Before), 0)
                dRow("VouDebitFee_Before") = If(r.VouDebitFee_Before > r.VouCreditFee_Before, Math.Abs(r.VouDebitFee_Before - r.VouCreditFee_Before), 0)
                dRow("VouCreditFee_Before") = If(r.VouDebitFee_Before < r.VouCreditFee_Before, Math.Abs(r.VouDebitFee_Before - r.VouCreditFee_Before), 0)
                ' Current-period amounts keep both gross sides without netting.
                dRow("FeeAmount_Debit_Current") = r.FeeAmount_Debit_Current
                dRow("FeeAmount_Credit_Current") = r.FeeAmount_Credit_Current
                dRow("VouDebitFee_Current") = r.VouDebitFee_Current
                dRow("VouCreditFee_Current") = r.VouCreditFee_Current
                dRow("FeeAmount_Debit_Last") = If(r.FeeAmount_Debit_Last > r.FeeAmount_Credit_Last, Math.Abs(r.FeeAmount_Debit_Last - r.FeeAmount_Credit_Last), 0)
                dRow("FeeAmount_Credit_Last") = If(r.FeeAmount_Debit_Last < r.FeeAmount_Credit_Last, Math.Abs(r.FeeAmount_Debit_Last - r.FeeAmount_Credit_Last), 0)
                dRow("VouDebitFee_Last") = If(r.VouDebitFee_Last > r.VouCreditFee_Last, Math.Abs(r.VouDebitFee_Last - r.VouCreditFee_Last), 0)
                dRow("VouCreditFee_Last") = If(r.VouDebitFee_Last < r.VouCreditFee_Last, Math.Abs(r.VouDebitFee_Last - r.VouCreditFee_Last), 0)
            Next
        Catch ex As Exception
            ' Any exception inside the query or the loop ends up here. The query runs lazily in
            ' the For Each, so field errors also surface at that point.
            Me.G_objService.Sys_WriteDebug("编辑明细行异常 _MakeDataDetailLine_ForeignCurrency NoSubLeve Query_1", ex.Message)
            Return False
        End Try
        Return True
    End Function

End Class
