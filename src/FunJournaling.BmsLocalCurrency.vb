' Builds the local-currency version of a balance report from voucher data. Base rows are fetched
' for the before and current SQL conditions and grouped by FinItemType. Each group goes to a
' detail-line builder that writes into a schema copy of the base table. Optional per-type subtotal
' rows, a local-currency grand row and a "Total:" row are appended to that copy in that order, and
' the copy is then passed with the list table to _GETReport_MatchMT. Any failure is logged and the
' list table is returned without that merge.
#Region "Import Namespace"

Imports Fennoza.AWFMSMainBase
Imports Fennoza.AWSysScript
Imports Newtonsoft.Json

#End Region

Partial Public Class FunJournaling
    Inherits SvcHBill

#Region "_GETReport_BMS_NoForeignCurrency"

    ''' <summary>
    ''' The two SQL strings go only to GETReport_BMS_DataBasic, and the dimension flags and
    ''' lSubjectLeve go only to the detail-line builder. bIsSubtotal controls both the per-type
    ''' subtotals and the 本位币合计 row, while bIsTotal controls only the "Total:" row.
    ''' </summary>
    Private Function _GETReport_BMS_NoForeignCurrency(ByVal strAttSQL_Before As String, ByVal strAttSQL_Current As String, ByVal bIsVouCostCenterNo As Boolean, ByVal bIsVouObjectNo As Boolean, ByVal bIsVouDepartmentNo As Boolean, ByVal bIsVouSessionNo As Boolean, ByVal bIsVouUserNo As Boolean, ByVal bIsFinItemProjectType As Boolean, ByVal bIsSubtotal As Boolean, ByVal bIsTotal As Boolean, ByVal lSubjectLeve As Integer) As DataTable
        ' The list table built here is the value returned on every path, including each early exit
        ' below.
        Dim dtReport_BMS_List As DataTable = _GETReport_BMS_ShowDataStructure()
        Dim dtReport_BMS_DataBasic As DataTable = GETReport_BMS_DataBasic(strAttSQL_Before, strAttSQL_Current)
        Dim dtReport_BMS_DataBasic_detail As DataTable
        ' Nothing from the basic query is treated as a failure: it is logged and the list is
        ' returned as built.
        If dtReport_BMS_DataBasic Is Nothing Then
            G_objService.Sys_WriteDebug("GETReport_BMS_ForeignCurrency 函数", "调用 GETReport_BMS_DataBasic 函数失败")
            Return dtReport_BMS_List
        End If
        ' Clone copies columns and constraints but no rows, so the detail table starts empty with
        ' the base data's schema, and summary rows can fill the same column names.
        dtReport_BMS_DataBasic_detail = dtReport_BMS_DataBasic.Clone()
        ' With no base rows there is nothing to group or sum, so the list is returned without the
        ' merge step.
        If dtReport_BMS_DataBasic.Rows.Count = 0 Then
            Return dtReport_BMS_List
        End If
        'SubtotalS 按类型求小计    
        Try

            ' LINQ Group By yields groups in the order each FinItemType first appears in the base
            ' rows, which fixes the order of the type sections. Field(Of Integer) throws on a
            ' DBNull value, and the outer Catch turns that into an early return.
            For Each RowGroup In From row As DataRow In dtReport_BMS_DataBasic.Rows() Group By FinItemType = row.Field(Of Integer)("FinItemType") Into Group
                ' The builder gets the detail table, this group's rows as an array, the level, the
                ' dimension flags and an empty string. A False result aborts the whole report,
                ' even if earlier groups succeeded.
                If _GETRePort_DataDetailLine_NoForeignCurrency(dtReport_BMS_DataBasic_detail, RowGroup.Group.ToArray, lSubjectLeve, bIsVouCostCenterNo, bIsVouObjectNo, bIsVouDepartmentNo, bIsVouSessionNo, bIsVouUserNo, bIsFinItemProjectType, "") = False Then
                    G_objService.Sys_WriteDebug("_MakeDataDetailLine_ForeignCurrency", "调用失败")
                    Return dtReport_BMS_List
                End If

                'Subtotal 小计
                If bIsSubtotal = True Then
                    Try
                        ' Sums the six fee columns over this group only; a DBNull in any of them
                        ' makes Field(Of Decimal) throw into the Catch below.
                        With Aggregate DatarowTemp In RowGroup.Group
                            Into VouDebitFee_Before = Sum(DatarowTemp.Field(Of Decimal)("VouDebitFee_Before")),
                                VouCreditFee_Before = Sum(DatarowTemp.Field(Of Decimal)("VouCreditFee_Before")),
                                VouDebitFee_Current = Sum(DatarowTemp.Field(Of Decimal)("VouDebitFee_Current")),
                                VouCreditFee_Current = Sum(DatarowTemp.Field(Of Decimal)("VouCreditFee_Current")),
                                VouDebitFee_Last = Sum(DatarowTemp.Field(Of Decimal)("VouDebitFee_Last")),
                                VouCreditFee_Last = Sum(DatarowTemp.Field(Of Decimal)("VouCreditFee_Last"))
                            ' The row is added right after this group's detail lines, so each
                            ' subtotal follows its own type; its fields are filled after Rows.Add
                            ' by editing the row in place.
                            Dim RowSubTotal = dtReport_BMS_DataBasic_detail.NewRow
                            dtReport_BMS_DataBasic_detail.Rows.Add(RowSubTotal)
                            ' A group key outside the five listed EnumFinItemCDType cases still
                            ' gets a subtotal row, but with an empty FinItemNo.
                            Select Case RowGroup.FinItemType
                                Case EnumFinItemCDType.Asset
                                    RowSubTotal("FinItemNo") = "本位币资产小计"
                                Case EnumFinItemCDType.Debt
                                    RowSubTotal("FinItemNo") = "本位币负债小计"
                                Case EnumFinItemCDType.Equity
                                    RowSubTotal("FinItemNo") = "本位币权益小计"
                                Case EnumFinItemCDType.Cost
                                    RowSubTotal("FinItemNo") = "本位币成本小计"
                                Case EnumFinItemCDType.ProfitAndLoss
                                    RowSubTotal("FinItemNo") = "本位币损益小计"
                                Case Else
                                    RowSubTotal("FinItemNo") = ""
                            End Select


                            ' The row keeps the group's FinItemType, while the other type-like
                            ' columns get -1 and the voucher dimension columns get empty strings,
                            ' so it carries no dimension values.
                            RowSubTotal("FinItemType") = RowGroup.FinItemType
                            RowSubTotal("FinItemCDType") = -1
                            RowSubTotal("CurrencyType") = -1
                            RowSubTotal("VouDepartmentNo") = ""
                            RowSubTotal("VouSessionNo") = ""
                            RowSubTotal("VouUserNo") = ""
                            RowSubTotal("VouCostCenterNo") = ""
                            RowSubTotal("VouObjectNo") = ""
                            RowSubTotal("FinItemProjectType") = -1

                            ' FeeAmount columns are zero in every summary row; only the Vou*Fee
                            ' columns carry amounts.
                            RowSubTotal("FeeAmount_Debit_Before") = 0
                            RowSubTotal("FeeAmount_Credit_Before") = 0
                            ' Before and Last sums are netted to one side. Debit 500 and credit
                            ' 300 give debit 200, credit 0; debit 300 and credit 500 give debit 0,
                            ' credit 200; equal sums give 0 on both sides.
                            RowSubTotal("VouDebitFee_Before") = If(.VouDebitFee_Before > .VouCreditFee_Before, Math.Abs(.VouDebitFee_Before - .VouCreditFee_Before), 0)
                            RowSubTotal("VouCreditFee_Before") = If(.VouDebitFee_Before < .VouCreditFee_Before, Math.Abs(.VouDebitFee_Before - .VouCreditFee_Before), 0)

                            RowSubTotal("FeeAmount_Debit_Current") = 0
                            RowSubTotal("FeeAmount_Credit_Current") = 0
                            ' Current-period amounts are kept gross, with both sides exactly as
                            ' summed and not netted.
                            RowSubTotal("VouDebitFee_Current") = .VouDebitFee_Current
                            RowSubTotal("VouCreditFee_Current") = .VouCreditFee_Current

                            RowSubTotal("FeeAmount_Debit_Last") = 0
                            RowSubTotal("FeeAmount_Credit_Last") = 0
                            RowSubTotal("VouDebitFee_Last") = If(.VouDebitFee_Last > .VouCreditFee_Last, Math.Abs(.VouDebitFee_Last - .VouCreditFee_Last), 0)
                            RowSubTotal("VouCreditFee_Last") = If(.VouDebitFee_Last < .VouCreditFee_Last, Math.Abs(.VouDebitFee_Last - .VouCreditFee_Last), 0)
                        End With
                    Catch ex As Exception
                        ' An exception here logs and returns the list; subtotal and detail rows
                        ' already written to the detail table are dropped with it, because that
                        ' table is never merged.
                        G_objService.Sys_WriteDebug("GETReport_BMS_ForeignCurrency", ex.Message)
                        Return dtReport_BMS_List
                    End Try

                End If

            Next
        Catch ex As Exception
            G_objService.Sys_WriteDebug("GETReport_BMS_ForeignCurrency", ex.Message)
            Return dtReport_BMS_List
        End Try

        'Total 合计
        If bIsSubtotal = True Then
            Try
                ' The same six sums are taken over all base rows rather than one group. This row
                ' is added under the subtotal flag, after the last type's subtotal.
                With Aggregate DatarowTemp As DataRow In dtReport_BMS_DataBasic.Rows()
                    Into VouDebitFee_Before = Sum(DatarowTemp.Field(Of Decimal)("VouDebitFee_Before")),
                        VouCreditFee_Before = Sum(DatarowTemp.Field(Of Decimal)("VouCreditFee_Before")),
                        VouDebitFee_Current = Sum(DatarowTemp.Field(Of Decimal)("VouDebitFee_Current")),
                        VouCreditFee_Current = Sum(DatarowTemp.Field(Of Decimal)("VouCreditFee_Current")),
                        VouDebitFee_Last = Sum(DatarowTemp.Field(Of Decimal)("VouDebitFee_Last")),
                        VouCreditFee_Last = Sum(DatarowTemp.Field(Of Decimal)("VouCreditFee_Last"))
                    Dim RowSubTotal = dtReport_BMS_DataBasic_detail.NewRow
                    dtReport_BMS_DataBasic_detail.Rows.Add(RowSubTotal)
                    ' FinItemType is -1 here instead of a group key because the row spans every
                    ' type.
                    RowSubTotal("FinItemNo") = "本位币合计"
                    RowSubTotal("FinItemType") = -1
                    RowSubTotal("FinItemCDType") = -1
                    RowSubTotal("CurrencyType") = -1
                    RowSubTotal("VouDepartmentNo") = ""
                    RowSubTotal("VouSessionNo") = ""
                    RowSubTotal("VouUserNo") = ""
                    RowSubTotal("VouCostCenterNo") = ""
                    RowSubTotal("VouObjectNo") = ""
                    RowSubTotal("FinItemProjectType") = -1
                    RowSubTotal("FeeAmount_Debit_Before") = 0
                    RowSubTotal("FeeAmount_Credit_Before") = 0
                    RowSubTotal("VouDebitFee_Before") = If(.VouDebitFee_Before > .VouCreditFee_Before, Math.Abs(.VouDebitFee_Before - .VouCreditFee_Before), 0)
                    RowSubTotal("VouCreditFee_Before") = If(.VouDebitFee_Before < .VouCreditFee_Before, Math.Abs(.VouDebitFee_Before - .VouCreditFee_Before), 0)
                    RowSubTotal("FeeAmount_Debit_Current") = 0
                    RowSubTotal("FeeAmount_Credit_Current") = 0
                    RowSubTotal("VouDebitFee_Current") = .VouDebitFee_Current
                    RowSubTotal("VouCreditFee_Current") = .VouCreditFee_Current
                    RowSubTotal("FeeAmount_Debit_Last") = 0
                    RowSubTotal("FeeAmount_Credit_Last") = 0
                    RowSubTotal("VouDebitFee_Last") = If(.VouDebitFee_Last > .VouCreditFee_Last, Math.Abs(.VouDebitFee_Last - .VouCreditFee_Last), 0)
                    RowSubTotal("VouCreditFee_Last") = If(.VouDebitFee_Last < .VouCreditFee_Last, Math.Abs(.VouDebitFee_Last - .VouCreditFee_Last), 0)
                End With
            Catch ex As Exception
                G_objService.Sys_WriteDebug("生成含辅助末及科目余额表异常", ex.Message)
                Return dtReport_BMS_List
            End Try
        End If

        ' The Total row goes after the detail and subtotal rows in the detail table.
        If bIsTotal = True Then
            Try
                ' These are the same totals as the 本位币合计 row. With both flags set, the detail
                ' table ends with two rows of equal amounts that differ only in their labels.
                With Aggregate DatarowTemp As DataRow In dtReport_BMS_DataBasic.Rows()
                    Into VouDebitFee_Before = Sum(DatarowTemp.Field(Of Decimal)("VouDebitFee_Before")),
                        VouCreditFee_Before = Sum(DatarowTemp.Field(Of Decimal)("VouCreditFee_Before")),
                        VouDebitFee_Current = Sum(DatarowTemp.Field(Of Decimal)("VouDebitFee_Current")),
                        VouCreditFee_Current = Sum(DatarowTemp.Field(Of Decimal)("VouCreditFee_Current")),
                        VouDebitFee_Last = Sum(DatarowTemp.Field(Of Decimal)("VouDebitFee_Last")),
                        VouCreditFee_Last = Sum(DatarowTemp.Field(Of Decimal)("VouCreditFee_Last"))
                    Dim RowTotal = dtReport_BMS_DataBasic_detail.NewRow
                    dtReport_BMS_DataBasic_detail.Rows.Add(RowTotal)
                    RowTotal("FinItemNo") = "Total:"
                    RowTotal("FinItemType") = -1
                    RowTotal("FinItemCDType") = -1
                    RowTotal("CurrencyType") = -1
                    RowTotal("FeeAmount_Debit_Before") = 0
                    RowTotal("FeeAmount_Credit_Before") = 0
                    ' Comparing the difference with zero is the same netting used in the
                    ' subtotals: debit 120 and credit 200 give debit 0, credit 80.
                    RowTotal("VouDebitFee_Before") = If(.VouDebitFee_Before - .VouCreditFee_Before > 0, Math.Abs(.VouDebitFee_Before - .VouCreditFee_Before), 0)
                    RowTotal("VouCreditFee_Before") = If(.VouDebitFee_Before - .VouCreditFee_Before < 0, Math.Abs(.VouDebitFee_Before - .VouCreditFee_Before), 0)
                    RowTotal("FeeAmount_Debit_Current") = 0
                    RowTotal("FeeAmount_Credit_Current") = 0
                    RowTotal("VouDebitFee_Current") = .VouDebitFee_Current
                    RowTotal("VouCreditFee_Current") = .VouCreditFee_Current
                    RowTotal("FeeAmount_Debit_Last") = 0
                    RowTotal("FeeAmount_Credit_Last") = 0
                    RowTotal("VouDebitFee_Last") = If(.VouDebitFee_Last - .VouCreditFee_Last > 0, Math.Abs(.VouDebitFee_Last - .VouCreditFee_Last), 0)
                    RowTotal("VouCreditFee_Last") = If(.VouDebitFee_Last - .VouCreditFee_Last < 0, Math.Abs(.VouDebitFee_Last - .VouCreditFee_Last), 0)
                    ' The dimension columns are cleared after the amounts; order does not matter
                    ' here because the row is already in the table.
                    RowTotal("VouDepartmentNo") = ""
                    RowTotal("VouSessionNo") = ""
                    RowTotal("VouUserNo") = ""
                    RowTotal("VouCostCenterNo") = ""
                    RowTotal("VouObjectNo") = ""
                    RowTotal("FinItemProjectType") = -1
                End With
            Catch ex As Exception
                G_objService.Sys_WriteDebug("生成含辅助末及科目余额表异常", ex.Message)
                Return dtReport_BMS_List
            End Try
        End If
        ' This runs before _GETReport_MatchMT, which copies the detail, subtotal and Total rows
        ' into the list.
        dtReport_BMS_List.AcceptChanges()
        ' The list table is what the caller receives; the detail table exists only inside this
        ' call and is never returned itself.
        _GETReport_MatchMT(dtReport_BMS_List, dtReport_BMS_DataBasic_detail)
        Return dtReport_BMS_List
    End Function

#End Region


End Class
