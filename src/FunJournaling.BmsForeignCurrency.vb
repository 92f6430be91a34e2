Imports System.Collections.Generic

Imports AWSysBase
Imports AWFMSMainBase
Imports Fennoza.AWSysScript

Partial Public Class FunJournaling
    Inherits SvcHBill

    ''' <summary>
    ''' 获取余额表(含外币)
    ''' </summary>
    Private Function _GETReport_BMS_ForeignCurrency(ByVal strAttSQL_Before As String, ByVal strAttSQL_Current As String, ByVal bIsVouCostCenterNo As Boolean, ByVal bIsVouObjectNo As Boolean, ByVal bIsVouDepartmentNo As Boolean, ByVal bIsVouSessionNo As Boolean, ByVal bIsVouUserNo As Boolean, ByVal bIsFinItemProjectType As Boolean, ByVal bIsSubtotal As Boolean, ByVal bIsTotal As Boolean, ByVal lSubjectLeve As Integer) As DataTable
        ' Reused for two kinds of row: the per-currency rows inside each category in part one, and
        ' the per-currency rows across all categories in part two. Each loop pass points it at a
        ' freshly created row, so no row already in the table is overwritten.
        Dim drFinItemDimendsionTypeNo As DataRow
        ' Holds the category subtotal row. One is created for each FinItemType group, and only
        ' when bIsSubtotal is set.
        Dim drFinItemType As DataRow
        ' Holds the single base-currency total row that part two appends after all currency
        ' subtotals.
        Dim drSubTotal As DataRow
        ' Holds the grand total row of part three. It is created only when bIsTotal is set,
        ' whatever bIsSubtotal is, so a report can end with a Total line and have no subtotals.
        Dim drTotal As DataRow

        ' dtNew is the table returned on every path. Each early return before part three gives its
        ' column layout with no rows.
        Dim dtNew As DataTable = _GETReport_BMS_ShowDataStructure()
        ' The two SQL fragments go straight into this call and are read nowhere else in this
        ' method. The returned table must carry the integer FinItemType and CurrencyType columns
        ' and the twelve Decimal amount columns that every grouping and sum below reads by name.
        Dim dtReportData As DataTable = GETReport_BMS_DataBasic(strAttSQL_Before, strAttSQL_Current)
        ' The Nothing check must come before the Clone below, because that Clone sits outside any
        ' Try block and would throw on a missing table.
        If dtReportData Is Nothing Then
            '调用函数失败
            Me.G_objService.Sys_WriteDebug("GETReport_BMS_ForeignCurrency 函数", "调用 GETReport_BMS_DataBasic 函数失败")
            ' A Nothing result is logged and yields the empty structure, the same as when no data
            ' is found.
            Return dtNew
        End If
        ' The working table shares dtReportData's schema. NewRow on it therefore yields rows with
        ' the same column names that the summary rows below fill in by name.
        Dim dtTempReportData As DataTable
        ' Clone copies the columns but no rows. Detail and subtotal lines are collected here,
        ' apart from the source rows that every later aggregate reads.
        dtTempReportData = dtReportData.Clone

        ' With no source rows, no Total line is produced even when bIsTotal is set; the caller
        ' gets the bare column layout.
        If dtReportData.Rows.Count = 0 Then       '如果查询不到数据，直接返回
            ' Once past this check, every Aggregate and Group By below runs over at least one
            ' source row.
            Return dtNew
        End If

        '一：公共部分数据
        Try
            '按科目性质分组
            For Each observerFinItemType In (From row As DataRow In dtReportData.Rows
                                             Group By FinItemType = row.Field(Of Integer)("FinItemType") Into Group)

                '添加明细行
                If Not _GETRePort_DataDetailLine_ForeignCurrency(dtTempReportData, observerFinItemType.Group.ToArray, lSubjectLeve, bIsVouCostCenterNo, bIsVouObjectNo, bIsVouDepartmentNo, bIsVouSessionNo, bIsVouUserNo, bIsFinItemProjectType, "") Then
                    ' A failure in the detail-line helper aborts the whole report, not just this
                    ' category.
                    Me.G_objService.Sys_WriteDebug("_MakeDataDetailLine_ForeignCurrency", "调用失败")
                    '调用失败
                    Return dtNew
                End If

                ' Without bIsSubtotal, only detail lines are added for each category, and part two
                ' below is skipped as well.
                If bIsSubtotal Then
                    '-----------动态生成科目性质内币种数据―――――――――――
                    For Each observerFinItemTypeSub In (From row In observerFinItemType.Group
                                                        Group By CurrencyType = row.Field(Of Integer)("CurrencyType")
                                                        Into FeeAmount_Debit_Before = Sum(row.Field(Of Decimal)("FeeAmount_Debit_Before")),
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
                                                             VouCreditFee_Last = Sum(row.Field(Of Decimal)("VouCreditFee_Last")))
                        '添加币种小计行

                        drFinItemDimendsionTypeNo = dtTempReportData.NewRow()
                        ' The row is added before its fields are filled. The assignments below
                        ' still reach the table because Rows.Add keeps this same row object.
                        dtTempReportData.Rows.Add(drFinItemDimendsionTypeNo)
                        ' The literal FinItemNo, the -1 codes and the blank dimension columns
                        ' separate this per-currency category subtotal from the detail lines,
                        ' which belong to single accounts.
                        drFinItemDimendsionTypeNo("FinItemNo") = "FinItemTypeSubTotal"
                        ' The category key comes from the outer group. Group By keeps
                        ' first-appearance order, so categories, and the currencies inside each
                        ' category, come out in the order their first source row appears, not
                        ' sorted by code.
                        drFinItemDimendsionTypeNo("FinItemType") = observerFinItemType.FinItemType
                        ' -1 in FinItemCDType, and in FinItemProjectType below, is the value every
                        ' summary row in this method uses for these two columns.
                        drFinItemDimendsionTypeNo("FinItemCDType") = -1
                        ' CurrencyType comes from the inner group key, so each currency present in
                        ' this category gets one such row. A currency with no rows in the category
                        ' gets no row here.
                        drFinItemDimendsionTypeNo("CurrencyType") = observerFinItemTypeSub.CurrencyType
                        ' The dimension columns get empty strings rather than being left unset, so
                        ' every summary row carries the same blank values in these five columns.
                        drFinItemDimendsionTypeNo("VouDepartmentNo") = ""
                        drFinItemDimendsionTypeNo("VouSessionNo") = ""
                        drFinItemDimendsionTypeNo("VouUserNo") = ""
                        drFinItemDimendsionTypeNo("VouCostCenterNo") = ""
                        drFinItemDimendsionTypeNo("VouObjectNo") = ""
                        drFinItemDimendsionTypeNo("FinItemProjectType") = -1


                        ' Balance columns are netted: the larger side keeps the difference and the
                        ' other side gets 0. For example, debit 500 and credit 200 give debit 300
                        ' and credit 0, and equal sums give 0 on both sides. The Before and Last
                        ' columns follow this rule on every subtotal and total row.
                        drFinItemDimendsionTypeNo("FeeAmount_Debit_Before") = If(observerFinItemTypeSub.FeeAmount_Debit_Before > observerFinItemTypeSub.FeeAmount_Credit_Before, Math.Abs(observerFinItemTypeSub.FeeAmount_Debit_Before - observerFinItemTypeSub.FeeAmount_Credit_Before), 0)
                        ' This branch runs only when credit exceeds debit, so Math.Abs returns
                        ' credit minus debit. For example, debit 200 and credit 500 give debit 0
                        ' and credit 300.
                        drFinItemDimendsionTypeNo("FeeAmount_Credit_Before") = If(observerFinItemTypeSub.FeeAmount_Debit_Before < observerFinItemTypeSub.FeeAmount_Credit_Before, Math.Abs(observerFinItemTypeSub.FeeAmount_Debit_Before - observerFinItemTypeSub.FeeAmount_Credit_Before), 0)
                        ' The Vou pair is netted on its own, with no reference to the FeeAmount
                        ' pair. One row can therefore show a FeeAmount debit balance and a Vou
                        ' credit balance at the same time.
                        drFinItemDimendsionTypeNo("VouDebitFee_Before") = If(observerFinItemTypeSub.VouDebitFee_Before > observerFinItemTypeSub.VouCreditFee_Before, Math.Abs(observerFinItemTypeSub.VouDebitFee_Before - observerFinItemTypeSub.VouCreditFee_Before), 0)
                        ' Netting only compares the two sums. A currency whose Vou side nets to
                        ' zero still gets its row, with 0 on both sides.
                        drFinItemDimendsionTypeNo("VouCreditFee_Before") = If(observerFinItemTypeSub.VouDebitFee_Before < observerFinItemTypeSub.VouCreditFee_Before, Math.Abs(observerFinItemTypeSub.VouDebitFee_Before - observerFinItemTypeSub.VouCreditFee_Before), 0)

                        ' Current-period columns are not netted; both gross sums are kept as they
                        ' are.
                        drFinItemDimendsionTypeNo("FeeAmount_Debit_Current") = observerFinItemTypeSub.FeeAmount_Debit_Current
                        ' Both sides of the period turnover appear. For example, debit 700 and
                        ' credit 650 stay 700 and 650.
                        drFinItemDimendsionTypeNo("FeeAmount_Credit_Current") = observerFinItemTypeSub.FeeAmount_Credit_Current
                        drFinItemDimendsionTypeNo("VouDebitFee_Current") = observerFinItemTypeSub.VouDebitFee_Current
                        ' Because Current stays gross, adding the Current columns of a category's
                        ' per-currency rows gives back the category's raw turnover. The netted
                        ' Before and Last columns do not add up this way.
                        drFinItemDimendsionTypeNo("VouCreditFee_Current") = observerFinItemTypeSub.VouCreditFee_Current

                        ' A negative sum moves to the other side, because only the two sums are
                        ' compared. For example, debit -100 and credit 0 give debit 0 and credit
                        ' 100.
                        drFinItemDimendsionTypeNo("FeeAmount_Debit_Last") = If(observerFinItemTypeSub.FeeAmount_Debit_Last > observerFinItemTypeSub.FeeAmount_Credit_Last, Math.Abs(observerFinItemTypeSub.FeeAmount_Debit_Last - observerFinItemTypeSub.FeeAmount_Credit_Last), 0)
                        drFinItemDimendsionTypeNo("FeeAmount_Credit_Last") = If(observerFinItemTypeSub.FeeAmount_Debit_Last < observerFinItemTypeSub.FeeAmount_Credit_Last, Math.Abs(observerFinItemTypeSub.FeeAmount_Debit_Last - observerFinItemTypeSub.FeeAmount_Credit_Last), 0)
                        drFinItemDimendsionTypeNo("VouDebitFee_Last") = If(observerFinItemTypeSub.VouDebitFee_Last > observerFinItemTypeSub.VouCreditFee_Last, Math.Abs(observerFinItemTypeSub.VouDebitFee_Last - observerFinItemTypeSub.VouCreditFee_Last), 0)
                        drFinItemDimendsionTypeNo("VouCreditFee_Last") = If(observerFinItemTypeSub.VouDebitFee_Last < observerFinItemTypeSub.VouCreditFee_Last, Math.Abs(observerFinItemTypeSub.VouDebitFee_Last - observerFinItemTypeSub.VouCreditFee_Last), 0)

                    Next

                    '-----------动态生成科目性质内币种数据―――――――――――

                    '-----------生成科目性质小计行-----------------
                    Dim drsFinItemTypeSub As IEnumerable(Of DataRow) = observerFinItemType.Group

                    ' Only the Vou columns are summed here. This row spans every currency of the
                    ' category, so its FeeAmount columns are set to 0 below instead of being added
                    ' across currencies.
                    Dim subBMSDataDetailLine_ForeignCurrencyFinItemType = Aggregate row In drsFinItemTypeSub
                        Into VouDebitFee_Before = Sum(row.Field(Of Decimal)("VouDebitFee_Before")),
                             VouCreditFee_Before = Sum(row.Field(Of Decimal)("VouCreditFee_Before")),
                             VouDebitFee_Current = Sum(row.Field(Of Decimal)("VouDebitFee_Current")),
                             VouCreditFee_Current = Sum(row.Field(Of Decimal)("VouCreditFee_Current")),
                             VouDebitFee_Last = Sum(row.Field(Of Decimal)("VouDebitFee_Last")),
                             VouCreditFee_Last = Sum(row.Field(Of Decimal)("VouCreditFee_Last"))

                    ' The category subtotal is built in the same outer loop pass, so it is
                    ' appended after this category's per-currency rows and before any row of the
                    ' next category.
                    drFinItemType = dtTempReportData.NewRow()
                    dtTempReportData.Rows.Add(drFinItemType)

                    ' FinItemType 0 to 4 select the asset, liability, equity, cost and
                    ' profit-and-loss labels. Any other value leaves FinItemNo empty, while the
                    ' row is still added with its sums.
                    Select Case observerFinItemType.FinItemType
                        Case 0
                            drFinItemType("FinItemNo") = "本位币资产小计"
                        Case 1
                            drFinItemType("FinItemNo") = "本位币负债小计"
                        Case 2
                            drFinItemType("FinItemNo") = "本位币权益小计"
                        Case 3
                            drFinItemType("FinItemNo") = "本位币成本小计"
                        Case 4
                            drFinItemType("FinItemNo") = "本位币损益小计"
                        Case Else
                            drFinItemType("FinItemNo") = ""
                    End Select

                    ' FinItemType keeps the real category code on this row, even when the label
                    ' above is blank because the code is outside 0 to 4.
                    drFinItemType("FinItemType") = observerFinItemType.FinItemType
                    drFinItemType("FinItemCDType") = -1
                    ' CurrencyType -1 because this row covers every currency within the category.
                    drFinItemType("CurrencyType") = -1

                    ' These blank dimension values follow the same convention as the per-currency
                    ' rows above.
                    drFinItemType("VouDepartmentNo") = ""
                    drFinItemType("VouSessionNo") = ""
                    drFinItemType("VouUserNo") = ""
                    drFinItemType("VouCostCenterNo") = ""
                    drFinItemType("VouObjectNo") = ""
                    drFinItemType("FinItemProjectType") = -1

                    ' FeeAmount stays 0 on this row because it mixes all currencies of the
                    ' category; only the Vou columns carry amounts.
                    drFinItemType("FeeAmount_Debit_Before") = 0
                    drFinItemType("FeeAmount_Credit_Before") = 0
                    ' The Vou sums are netted across all currencies of the category. For example,
                    ' Vou debit 800 and Vou credit 300 give debit 500 and credit 0.
                    drFinItemType("VouDebitFee_Before") = If(subBMSDataDetailLine_ForeignCurrencyFinItemType.VouDebitFee_Before > subBMSDataDetailLine_ForeignCurrencyFinItemType.VouCreditFee_Before, Math.Abs(subBMSDataDetailLine_ForeignCurrencyFinItemType.VouDebitFee_Before - subBMSDataDetailLine_ForeignCurrencyFinItemType.VouCreditFee_Before), 0)
                    ' Equal Vou Before sums across the category give 0 on both sides, and the row
                    ' is still added.
                    drFinItemType("VouCreditFee_Before") = If(subBMSDataDetailLine_ForeignCurrencyFinItemType.VouDebitFee_Before < subBMSDataDetailLine_ForeignCurrencyFinItemType.VouCreditFee_Before, Math.Abs(subBMSDataDetailLine_ForeignCurrencyFinItemType.VouDebitFee_Before - subBMSDataDetailLine_ForeignCurrencyFinItemType.VouCreditFee_Before), 0)

                    ' As on the per-currency rows, the current-period Vou sums stay gross on this
                    ' row.
                    drFinItemType("FeeAmount_Debit_Current") = 0
                    drFinItemType("FeeAmount_Credit_Current") = 0
                    drFinItemType("VouDebitFee_Current") = subBMSDataDetailLine_ForeignCurrencyFinItemType.VouDebitFee_Current
                    drFinItemType("VouCreditFee_Current") = subBMSDataDetailLine_ForeignCurrencyFinItemType.VouCreditFee_Current

                    drFinItemType("FeeAmount_Debit_Last") = 0
                    drFinItemType("FeeAmount_Credit_Last") = 0
                    ' The last-period Vou columns are netted by the same comparison as the Before
                    ' columns.
                    drFinItemType("VouDebitFee_Last") = If(subBMSDataDetailLine_ForeignCurrencyFinItemType.VouDebitFee_Last > subBMSDataDetailLine_ForeignCurrencyFinItemType.VouCreditFee_Last, Math.Abs(subBMSDataDetailLine_ForeignCurrencyFinItemType.VouDebitFee_Last - subBMSDataDetailLine_ForeignCurrencyFinItemType.VouCreditFee_Last), 0)
                    drFinItemType("VouCreditFee_Last") = If(subBMSDataDetailLine_ForeignCurrencyFinItemType.VouDebitFee_Last < subBMSDataDetailLine_ForeignCurrencyFinItemType.VouCreditFee_Last, Math.Abs(subBMSDataDetailLine_ForeignCurrencyFinItemType.VouDebitFee_Last - subBMSDataDetailLine_ForeignCurrencyFinItemType.VouCreditFee_Last), 0)

                    '-----------生成科目性质小计行-----------------
                End If
            Next
        Catch ex As Exception
            ' Any exception here returns the bare structure and drops everything already built in
            ' dtTempReportData. This includes a DBNull in a grouped or summed column, since
            ' Field(Of Integer) and Field(Of Decimal) throw on DBNull.
            Me.G_objService.Sys_WriteDebug("GETReport_BMS_ForeignCurrency", ex.Message)
            ' The Return inside this Catch ends the method, so parts two and three never run after
            ' a failure in part one.
            Return dtNew
        End Try


        '2.生成小计
        If bIsSubtotal Then
            ' Currency subtotals and the base-currency total read dtReportData, not
            ' dtTempReportData, so the detail and subtotal rows added in part one are not counted
            ' a second time.
            Try
                '生成币种小计
                For Each observerCurrencyType In (From row As DataRow In dtReportData.Rows
                                                  Group By CurrencyType = row.Field(Of Integer)("CurrencyType")
                                                  Into FeeAmount_Debit_Before = Sum(row.Field(Of Decimal)("FeeAmount_Debit_Before")),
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
                                                       VouCreditFee_Last = Sum(row.Field(Of Decimal)("VouCreditFee_Last")))
                    '生成币种小计行
                    drFinItemDimendsionTypeNo = dtTempReportData.NewRow()
                    ' These rows follow every row added in part one, so all category blocks come
                    ' before the currency subtotals in dtTempReportData.
                    dtTempReportData.Rows.Add(drFinItemDimendsionTypeNo)
                    ' FinItemType -1 because this subtotal spans all categories for one currency.
                    drFinItemDimendsionTypeNo("FinItemNo") = "CurrencyTypeSubTotal"
                    drFinItemDimendsionTypeNo("FinItemType") = -1
                    drFinItemDimendsionTypeNo("FinItemCDType") = -1
                    ' Group By on CurrencyType keeps first-appearance order here too, giving one
                    ' row per currency found anywhere in the source.
                    drFinItemDimendsionTypeNo("CurrencyType") = observerCurrencyType.CurrencyType

                    ' These are the same blank dimension values used on the category rows of part
                    ' one.
                    drFinItemDimendsionTypeNo("VouDepartmentNo") = ""
                    drFinItemDimendsionTypeNo("VouSessionNo") = ""
                    drFinItemDimendsionTypeNo("VouUserNo") = ""
                    drFinItemDimendsionTypeNo("VouCostCenterNo") = ""
                    drFinItemDimendsionTypeNo("VouObjectNo") = ""
                    drFinItemDimendsionTypeNo("FinItemProjectType") = -1

                    ' Netting runs per currency over every category. For example, if currency 1
                    ' has FeeAmount debit 100 in category 0 and FeeAmount credit 400 in category
                    ' 1, the sums are 100 and 400, and this row shows debit 0 and credit 300.
                    drFinItemDimendsionTypeNo("FeeAmount_Debit_Before") = If(observerCurrencyType.FeeAmount_Debit_Before > observerCurrencyType.FeeAmount_Credit_Before, Math.Abs(observerCurrencyType.FeeAmount_Debit_Before - observerCurrencyType.FeeAmount_Credit_Before), 0)
                    drFinItemDimendsionTypeNo("FeeAmount_Credit_Before") = If(observerCurrencyType.FeeAmount_Debit_Before < observerCurrencyType.FeeAmount_Credit_Before, Math.Abs(observerCurrencyType.FeeAmount_Debit_Before - observerCurrencyType.FeeAmount_Credit_Before), 0)
                    ' Vou Before is likewise netted per currency over every category that uses it.
                    drFinItemDimendsionTypeNo("VouDebitFee_Before") = If(observerCurrencyType.VouDebitFee_Before > observerCurrencyType.VouCreditFee_Before, Math.Abs(observerCurrencyType.VouDebitFee_Before - observerCurrencyType.VouCreditFee_Before), 0)
                    drFinItemDimendsionTypeNo("VouCreditFee_Before") = If(observerCurrencyType.VouDebitFee_Before < observerCurrencyType.VouCreditFee_Before, Math.Abs(observerCurrencyType.VouDebitFee_Before - observerCurrencyType.VouCreditFee_Before), 0)

                    ' Current turnover for this currency is summed gross across all categories.
                    drFinItemDimendsionTypeNo("FeeAmount_Debit_Current") = observerCurrencyType.FeeAmount_Debit_Current
                    drFinItemDimendsionTypeNo("FeeAmount_Credit_Current") = observerCurrencyType.FeeAmount_Credit_Current
                    drFinItemDimendsionTypeNo("VouDebitFee_Current") = observerCurrencyType.VouDebitFee_Current
                    drFinItemDimendsionTypeNo("VouCreditFee_Current") = observerCurrencyType.VouCreditFee_Current

                    ' The Last pair is netted on its own, so a currency can show a debit balance
                    ' for Before and a credit balance for Last.
                    drFinItemDimendsionTypeNo("FeeAmount_Debit_Last") = If(observerCurrencyType.FeeAmount_Debit_Last > observerCurrencyType.FeeAmount_Credit_Last, Math.Abs(observerCurrencyType.FeeAmount_Debit_Last - observerCurrencyType.FeeAmount_Credit_Last), 0)
                    drFinItemDimendsionTypeNo("FeeAmount_Credit_Last") = If(observerCurrencyType.FeeAmount_Debit_Last < observerCurrencyType.FeeAmount_Credit_Last, Math.Abs(observerCurrencyType.FeeAmount_Debit_Last - observerCurrencyType.FeeAmount_Credit_Last), 0)
                    drFinItemDimendsionTypeNo("VouDebitFee_Last") = If(observerCurrencyType.VouDebitFee_Last > observerCurrencyType.VouCreditFee_Last, Math.Abs(observerCurrencyType.VouDebitFee_Last - observerCurrencyType.VouCreditFee_Last), 0)
                    drFinItemDimendsionTypeNo("VouCreditFee_Last") = If(observerCurrencyType.VouDebitFee_Last < observerCurrencyType.VouCreditFee_Last, Math.Abs(observerCurrencyType.VouDebitFee_Last - observerCurrencyType.VouCreditFee_Last), 0)
                Next

                '生成本位币合计
                Dim subBMSDataDetailLine_ForeignCurrencyCurrencyTypeTotal = Aggregate row As DataRow In dtReportData.Rows
                    Into VouDebitFee_Before = Sum(row.Field(Of Decimal)("VouDebitFee_Before")),
                         VouCreditFee_Before = Sum(row.Field(Of Decimal)("VouCreditFee_Before")),
                         VouDebitFee_Current = Sum(row.Field(Of Decimal)("VouDebitFee_Current")),
                         VouCreditFee_Current = Sum(row.Field(Of Decimal)("VouCreditFee_Current")),
                         VouDebitFee_Last = Sum(row.Field(Of Decimal)("VouDebitFee_Last")),
                         VouCreditFee_Last = Sum(row.Field(Of Decimal)("VouCreditFee_Last"))
                drSubTotal = dtTempReportData.NewRow()
                ' This row is appended right after the last currency subtotal, so it sits between
                ' the currency block and any Total row.
                dtTempReportData.Rows.Add(drSubTotal)
                ' These sums cover all source rows, but only in the Vou columns. The FeeAmount
                ' columns stay 0 for the same reason as on the category subtotal.
                drSubTotal("FinItemNo") = "本位币合计"
                ' FinItemType -1 because the sums run over every category.
                drSubTotal("FinItemType") = -1
                drSubTotal("FinItemCDType") = -1
                ' CurrencyType -1 because the sums run over every source row, whatever its
                ' currency.
                drSubTotal("CurrencyType") = -1

                drSubTotal("VouDepartmentNo") = ""
                drSubTotal("VouSessionNo") = ""
                drSubTotal("VouUserNo") = ""
                drSubTotal("VouCostCenterNo") = ""
                drSubTotal("VouObjectNo") = ""
                drSubTotal("FinItemProjectType") = -1

                ' The FeeAmount columns stay 0 on this row for all three periods, as on the
                ' category subtotals.
                drSubTotal("FeeAmount_Debit_Before") = 0
                drSubTotal("FeeAmount_Credit_Before") = 0
                ' The Vou sums of the whole source are netted. For example, Vou debit 1000 and Vou
                ' credit 1000 give 0 on both sides.
                drSubTotal("VouDebitFee_Before") = If(subBMSDataDetailLine_ForeignCurrencyCurrencyTypeTotal.VouDebitFee_Before > subBMSDataDetailLine_ForeignCurrencyCurrencyTypeTotal.VouCreditFee_Before, Math.Abs(subBMSDataDetailLine_ForeignCurrencyCurrencyTypeTotal.VouDebitFee_Before - subBMSDataDetailLine_ForeignCurrencyCurrencyTypeTotal.VouCreditFee_Before), 0)
                drSubTotal("VouCreditFee_Before") = If(subBMSDataDetailLine_ForeignCurrencyCurrencyTypeTotal.VouDebitFee_Before < subBMSDataDetailLine_ForeignCurrencyCurrencyTypeTotal.VouCreditFee_Before, Math.Abs(subBMSDataDetailLine_ForeignCurrencyCurrencyTypeTotal.VouDebitFee_Before - subBMSDataDetailLine_ForeignCurrencyCurrencyTypeTotal.VouCreditFee_Before), 0)

                drSubTotal("FeeAmount_Debit_Current") = 0
                drSubTotal("FeeAmount_Credit_Current") = 0
                drSubTotal("VouDebitFee_Current") = subBMSDataDetailLine_ForeignCurrencyCurrencyTypeTotal.VouDebitFee_Current
                ' The current-period Vou sums over the whole source are kept gross.
                drSubTotal("VouCreditFee_Current") = subBMSDataDetailLine_ForeignCurrencyCurrencyTypeTotal.VouCreditFee_Current

                drSubTotal("FeeAmount_Debit_Last") = 0
                drSubTotal("FeeAmount_Credit_Last") = 0
                ' The last-period Vou sums over the whole source are netted like Before.
                drSubTotal("VouDebitFee_Last") = If(subBMSDataDetailLine_ForeignCurrencyCurrencyTypeTotal.VouDebitFee_Last > subBMSDataDetailLine_ForeignCurrencyCurrencyTypeTotal.VouCreditFee_Last, Math.Abs(subBMSDataDetailLine_ForeignCurrencyCurrencyTypeTotal.VouDebitFee_Last - subBMSDataDetailLine_ForeignCurrencyCurrencyTypeTotal.VouCreditFee_Last), 0)
                drSubTotal("VouCreditFee_Last") = If(subBMSDataDetailLine_ForeignCurrencyCurrencyTypeTotal.VouDebitFee_Last < subBMSDataDetailLine_ForeignCurrencyCurrencyTypeTotal.VouCreditFee_Last, Math.Abs(subBMSDataDetailLine_ForeignCurrencyCurrencyTypeTotal.VouDebitFee_Last - subBMSDataDetailLine_ForeignCurrencyCurrencyTypeTotal.VouCreditFee_Last), 0)
            Catch ex As Exception
                ' A failure in part two returns the bare structure, discarding every row built in
                ' part one as well.
                Me.G_objService.Sys_WriteDebug("生成含辅助末及科目余额表异常", ex.Message)
                ' Part two and part three log under the same tag.
                Return dtNew
            End Try

        End If

        '3.生成合计
        If bIsTotal Then
            ' This Try is separate from part two's, so part three runs whether or not subtotals
            ' were requested.
            Try
                ' Unlike the base-currency rows, the grand total sums the FeeAmount columns of
                ' every currency together, as well as the Vou columns.
                Dim subBMSDataDetailLine_ForeignCurrencyTotal = Aggregate row As DataRow In dtReportData.Rows
                    Into FeeAmount_Debit_Before = Sum(row.Field(Of Decimal)("FeeAmount_Debit_Before")),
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

                ' The Total row goes after the detail and subtotal rows in dtTempReportData.
                drTotal = dtTempReportData.NewRow() '实例一行，但是不在DataTable中
                ' The Total row is added last, so it is always the final row of dtTempReportData.
                dtTempReportData.Rows.Add(drTotal) '  写入一行
                drTotal("FinItemNo") = "Total:"
                ' FinItemType, FinItemCDType and CurrencyType are all -1, the same combination as
                ' on the base-currency total. Only the FinItemNo text tells these two rows apart.
                drTotal("FinItemType") = -1
                drTotal("FinItemCDType") = -1
                drTotal("CurrencyType") = -1
                '公共数据
                drTotal("FeeAmount_Debit_Before") = If(subBMSDataDetailLine_ForeignCurrencyTotal.FeeAmount_Debit_Before - subBMSDataDetailLine_ForeignCurrencyTotal.FeeAmount_Credit_Before > 0, Math.Abs(subBMSDataDetailLine_ForeignCurrencyTotal.FeeAmount_Debit_Before - subBMSDataDetailLine_ForeignCurrencyTotal.FeeAmount_Credit_Before), 0)
                ' Here the sign of the difference is tested instead of comparing the two sums, and
                ' the outcome is the same. For example, debit 300 and credit 450 give -150, so
                ' credit is 150 and debit is 0.
                drTotal("FeeAmount_Credit_Before") = If(subBMSDataDetailLine_ForeignCurrencyTotal.FeeAmount_Debit_Before - subBMSDataDetailLine_ForeignCurrencyTotal.FeeAmount_Credit_Before < 0, Math.Abs(subBMSDataDetailLine_ForeignCurrencyTotal.FeeAmount_Debit_Before - subBMSDataDetailLine_ForeignCurrencyTotal.FeeAmount_Credit_Before), 0)
                ' The Vou Before pair nets the same sums of all source rows as the base-currency
                ' total does. When both rows are built, their Vou Before values therefore match.
                drTotal("VouDebitFee_Before") = If(subBMSDataDetailLine_ForeignCurrencyTotal.VouDebitFee_Before - subBMSDataDetailLine_ForeignCurrencyTotal.VouCreditFee_Before > 0, Math.Abs(subBMSDataDetailLine_ForeignCurrencyTotal.VouDebitFee_Before - subBMSDataDetailLine_ForeignCurrencyTotal.VouCreditFee_Before), 0)
                drTotal("VouCreditFee_Before") = If(subBMSDataDetailLine_ForeignCurrencyTotal.VouDebitFee_Before - subBMSDataDetailLine_ForeignCurrencyTotal.VouCreditFee_Before < 0, Math.Abs(subBMSDataDetailLine_ForeignCurrencyTotal.VouDebitFee_Before - subBMSDataDetailLine_ForeignCurrencyTotal.VouCreditFee_Before), 0)

                ' The current-period columns stay gross here, as on every other summary row in
                ' this method.
                drTotal("FeeAmount_Debit_Current") = subBMSDataDetailLine_ForeignCurrencyTotal.FeeAmount_Debit_Current
                drTotal("FeeAmount_Credit_Current") = subBMSDataDetailLine_ForeignCurrencyTotal.FeeAmount_Credit_Current
                ' The current Vou sums equal those on the base-currency total row, since both are
                ' gross sums of all source rows.
                drTotal("VouDebitFee_Current") = subBMSDataDetailLine_ForeignCurrencyTotal.VouDebitFee_Current
                drTotal("VouCreditFee_Current") = subBMSDataDetailLine_ForeignCurrencyTotal.VouCreditFee_Current

                ' The last-period columns use the same sign test as Before, pair by pair.
                drTotal("FeeAmount_Debit_Last") = If(subBMSDataDetailLine_ForeignCurrencyTotal.FeeAmount_Debit_Last - subBMSDataDetailLine_ForeignCurrencyTotal.FeeAmount_Credit_Last > 0, Math.Abs(subBMSDataDetailLine_ForeignCurrencyTotal.FeeAmount_Debit_Last - subBMSDataDetailLine_ForeignCurrencyTotal.FeeAmount_Credit_Last), 0)
                drTotal("FeeAmount_Credit_Last") = If(subBMSDataDetailLine_ForeignCurrencyTotal.FeeAmount_Debit_Last - subBMSDataDetailLine_ForeignCurrencyTotal.FeeAmount_Credit_Last < 0, Math.Abs(subBMSDataDetailLine_ForeignCurrencyTotal.FeeAmount_Debit_Last - subBMSDataDetailLine_ForeignCurrencyTotal.FeeAmount_Credit_Last), 0)
                drTotal("VouDebitFee_Last") = If(subBMSDataDetailLine_ForeignCurrencyTotal.VouDebitFee_Last - subBMSDataDetailLine_ForeignCurrencyTotal.VouCreditFee_Last > 0, Math.Abs(subBMSDataDetailLine_ForeignCurrencyTotal.VouDebitFee_Last - subBMSDataDetailLine_ForeignCurrencyTotal.VouCreditFee_Last), 0)
                drTotal("VouCreditFee_Last") = If(subBMSDataDetailLine_ForeignCurrencyTotal.VouDebitFee_Last - subBMSDataDetailLine_ForeignCurrencyTotal.VouCreditFee_Last < 0, Math.Abs(subBMSDataDetailLine_ForeignCurrencyTotal.VouDebitFee_Last - subBMSDataDetailLine_ForeignCurrencyTotal.VouCreditFee_Last), 0)

                ' The blank dimension columns are filled after the amounts on this row. The order
                ' has no effect, because the row is already in the table and each assignment is
                ' independent.
                drTotal("VouDepartmentNo") = ""
                drTotal("VouSessionNo") = ""
                drTotal("VouUserNo") = ""
                drTotal("VouCostCenterNo") = ""
                drTotal("VouObjectNo") = ""
                drTotal("FinItemProjectType") = -1
            Catch ex As Exception
                ' A failure here returns dtNew as it stands, without the call that follows part
                ' three.
                Me.G_objService.Sys_WriteDebug("生成含辅助末及科目余额表异常", ex.Message)
                Return dtNew
            End Try
        End If

        ' Detail, subtotal and Total rows exist only in dtTempReportData; the call below copies
        ' them, with their names, into dtNew.
        dtNew.AcceptChanges()
        '1.匹配项目类型
        _GETReport_MatchMT(dtNew, dtTempReportData)
        ' dtTempReportData itself is not returned. Callers see only what the matching call above
        ' placed in dtNew.
        Return dtNew
    End Function

End Class
