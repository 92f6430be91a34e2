' Fills a report result table from a table of balance rows by attaching display names to each
' row's codes and labelling the subtotal rows. It first collects the distinct non-blank codes from
' the basic rows and loads only those master records, plus three constant lists. It then
' left-joins all of them onto each basic row. Finally it appends one result row per basic row,
' with looked-up names, subtotal captions and amounts rounded to two decimals.
Imports AWSysBase
Imports AWSysBase.Const_Method
Imports System.Data.SqlClient
Imports AWSysBase.Data
Imports AWFMSBase.Data
Imports System.IO.File
Imports AWSysBase.FileUtils
Imports AWFMSBase.Const_Values
Imports RptInfo = AWSysBase.Const_Values.RptInfo
Imports System.Web

Partial Public Class FunJournaling
    Inherits AWFMSMainBase.SvcHBill

#Region "报表统一查询处理"

    ''' <summary>
    ''' Appends to dataSource_Result and never clears it, so the caller must supply a table that
    ''' already has every column written below. dataSource_Basic must carry the code, type and
    ''' before/current/last amount columns that the query reads.
    ''' </summary>
    Private Sub _GETReport_MatchMT(ByVal dataSource_Result As DataTable, ByVal dataSource_Basic As DataTable)
        ' Either table being Nothing ends the method quietly, with no rows added and nothing
        ' logged.
        If dataSource_Result Is Nothing Then
            Exit Sub
        End If
        If dataSource_Basic Is Nothing Then
            Exit Sub
        End If

        ' Blank account codes are filtered out before the lookup, and the rest are trimmed. The
        ' join further down trims FinItemNo the same way, so a padded code in the basic table
        ' still matches its master record.
        Dim dtFinItem As DataTable = Me.GET_MTFinItem((From row As DataRow In dataSource_Basic.Rows Where row.Field(Of String)("FinItemNo") <> "" Select row.Field(Of String)("FinItemNo").Trim).Distinct.ToArray)
        '币种
        Dim dtCurrency As DataTable = Me.GET_Const(61)
        ' Like the currency list, these constant lists are matched on their integer ConstValue,
        ' and their Language1 text becomes the display name.
        Dim dtFinItemCDType As DataTable = Me.GET_Const(3000053)

        Dim dtFinItemProjectType As DataTable = Me.GET_Const(7100213)

        'VouDepartmentNo 部门 
        Dim dtDepartment As DataTable = Me.GET_MTDepartment((From row As DataRow In dataSource_Basic.Rows Where row.Field(Of String)("VouDepartmentNo") <> "" Select row.Field(Of String)("VouDepartmentNo")).Distinct.ToArray)
        'VouSessionNo 科室
        Dim dtSection As DataTable = Me.GET_MTSection((From row As DataRow In dataSource_Basic.Rows Where row.Field(Of String)("VouSessionNo") <> "" Select row.Field(Of String)("VouSessionNo")).Distinct.ToArray)
        'VouUserNo 职员
        Dim dtEmployee As DataTable = Me.GET_MTEmployee((From row As DataRow In dataSource_Basic.Rows Where row.Field(Of String)("VouUserNo") <> "" Select row.Field(Of String)("VouUserNo")).Distinct.ToArray)
        'VouCostCenterNo 利润中心
        Dim dtProfitCenter As DataTable = Me.GET_MTProfitCenter((From row As DataRow In dataSource_Basic.Rows Where row.Field(Of String)("VouCostCenterNo") <> "" Select row.Field(Of String)("VouCostCenterNo")).Distinct.ToArray)
        'VouObjectNo 往来单位编码
        Dim dtObject As DataTable = Me.GET_MTObject((From row As DataRow In dataSource_Basic.Rows Where row.Field(Of String)("VouObjectNo") <> "" Select row.Field(Of String)("VouObjectNo")).Distinct.ToArray)

        ' The query is deferred, so field-conversion errors in the join or projection only surface
        ' while the For Each runs. They land in this Catch, which also covers errors during row
        ' filling.
        Try
            ' Each Group Join acts as a left outer join, so every basic row yields exactly one
            ' output even when a lookup finds nothing. Only the first match is used, and a missing
            ' match gives an empty string. For example, a VouDepartmentNo absent from dtDepartment
            ' makes VouDepartmentNo_C "". Apart from FinItemNo, codes are compared exactly as
            ' stored, without trimming.
            Dim Query = From row As DataRow In dataSource_Basic.Rows
                        Group Join row_FinItem In dtFinItem.AsEnumerable()
                            On row.Field(Of String)("FinItemNo").Trim Equals row_FinItem.Field(Of String)("FinItemNo") Into MTFinItem = Group
                        Group Join row_CurrencyType As DataRow In dtCurrency.Rows
                            On row.Field(Of Integer)("CurrencyType") Equals row_CurrencyType.Field(Of Integer)("ConstValue") Into ConstCurrency = Group
                        Group Join row_FinItemCDType In dtFinItemCDType.AsEnumerable()
                            On row.Field(Of Integer)("FinItemCDType") Equals row_FinItemCDType.Field(Of Integer)("ConstValue") Into ConstFinItemCDType = Group
                        Group Join row_Department In dtDepartment.AsEnumerable()
                            On row.Field(Of String)("VouDepartmentNo") Equals row_Department.Field(Of String)("DepartmentNo") Into MTDepartment = Group
                        Group Join row_Section In dtSection.AsEnumerable()
                            On row.Field(Of String)("VouSessionNo") Equals row_Section.Field(Of String)("SectionNo") Into MTSection = Group
                        Group Join row_Employye In dtEmployee.AsEnumerable()
                            On row.Field(Of String)("VouUserNo") Equals row_Employye.Field(Of String)("EmployeeNo") Into MTEmployye = Group
                        Group Join row_ProfitCenter In dtProfitCenter.AsEnumerable()
                            On row.Field(Of String)("VouCostCenterNo") Equals row_ProfitCenter.Field(Of String)("ProfitCenterNo") Into MTProfitCenter = Group
                        Group Join row_Object In dtObject.AsEnumerable()
                            On row.Field(Of String)("VouObjectNo") Equals row_Object.Field(Of String)("ObjectNo") Into MTObject = Group
                        Group Join row_FinItemProjectType In dtFinItemProjectType.AsEnumerable()
                            On row.Field(Of Integer)("FinItemProjectType") Equals row_FinItemProjectType.Field(Of Integer)("ConstValue") Into ConstFinItemProjectType = Group
                        Select New With {.FinItemNo = row.Field(Of String)("FinItemNo"), .FinItemType = row.Field(Of Integer)("FinItemType"), .FinItemName_C = If(MTFinItem.Count > 0, MTFinItem(0).Field(Of String)("FinItemNameC"), ""), .FinItemLevel = If(MTFinItem.Count > 0, MTFinItem(0).Field(Of String)("FinItemLevel"), ""), .CurrencyType_C = If(ConstCurrency.Count > 0, ConstCurrency(0).Field(Of String)("Language1"), ""), .FeeAmount_Debit_Before = row.Field(Of Decimal)("FeeAmount_Debit_Before"),
                        .FeeAmount_Credit_Before = row.Field(Of Decimal)("FeeAmount_Credit_Before"), .VouDebitFee_Before = row.Field(Of Decimal)("VouDebitFee_Before"), .VouCreditFee_Before = row.Field(Of Decimal)("VouCreditFee_Before"), .FeeAmount_Debit_Current = row.Field(Of Decimal)("FeeAmount_Debit_Current"),
                        .FeeAmount_Credit_Current = row.Field(Of Decimal)("FeeAmount_Credit_Current"), .VouDebitFee_Current = row.Field(Of Decimal)("VouDebitFee_Current"), .VouCreditFee_Current = row.Field(Of Decimal)("VouCreditFee_Current"), .FeeAmount_Debit_Last = row.Field(Of Decimal)("FeeAmount_Debit_Last"),
                        .FeeAmount_Credit_Last = row.Field(Of Decimal)("FeeAmount_Credit_Last"), .VouDebitFee_Last = row.Field(Of Decimal)("VouDebitFee_Last"), .VouCreditFee_Last = row.Field(Of Decimal)("VouCreditFee_Last"),
                         .FinItemCDType_C = If(ConstFinItemCDType.Count > 0, ConstFinItemCDType(0).Field(Of String)("Language1"), ""),
                        .VouCostCenterNo_C = If(MTProfitCenter.Count > 0, MTProfitCenter(0).Field(Of String)("ProfitCenterNameC"), ""),
                        .VouObjectNo_C = If(MTObject.Count > 0, MTObject(0).Field(Of String)("ObjectNameC"), ""),
                        .VouDepartmentNo_C = If(MTDepartment.Count > 0, MTDepartment(0).Field(Of String)("DepartmentNameC"), ""),
                        .VouSessionNo_C = If(MTSection.Count > 0, MTSection(0).Field(Of String)("SectionNameC"), ""),
                        .VouUserNo_C = If(MTEmployye.Count > 0, MTEmployye(0).Field(Of String)("EmployeeNameC"), ""),
                    .FinItemProjectType_C = If(ConstFinItemProjectType.Count > 0, ConstFinItemProjectType(0).Field(Of String)("Language1"), "")
                        }
            ' Output order follows the order of the rows in dataSource_Basic.
            For Each m_row In Query
                Dim row_result As DataRow = dataSource_Result.NewRow
                ' The row is added to the table before its fields are set. If a later assignment
                ' throws, a partly filled row stays in the result.
                dataSource_Result.Rows.Add(row_result)
                ' The literals "FinItemTypeSubTotal" and "CurrencyTypeSubTotal" mark subtotal rows
                ' rather than real accounts. For these rows the account-code column gets a caption
                ' built from the currency name instead.
                Select Case m_row.FinItemNo
                    Case "FinItemTypeSubTotal"
                        ' The caption is the currency display name followed by the category word.
                        ' For example, if CurrencyType_C is "X", an ASSETS subtotal row shows
                        ' "X资产小计".
                        Select Case m_row.FinItemType
                            Case FinItemType.ASSETS
                                row_result("FinItemNo") = m_row.CurrencyType_C & "资产小计"
                            Case FinItemType.LIABILITIES
                                row_result("FinItemNo") = m_row.CurrencyType_C & "负债小计"
                            Case FinItemType.EQUITY
                                row_result("FinItemNo") = m_row.CurrencyType_C & "权益小计"
                            Case FinItemType.COST
                                row_result("FinItemNo") = m_row.CurrencyType_C & "成本小计"
                            Case FinItemType.LossANDGain
                                row_result("FinItemNo") = m_row.CurrencyType_C & "损益小计"
                            ' A subtotal row whose FinItemType is none of the five listed
                            ' categories gets an empty code cell.
                            Case Else
                                row_result("FinItemNo") = ""
                        End Select
                    ' The per-currency grand total is labelled with the currency name plus "合计".
                    Case "CurrencyTypeSubTotal"
                        row_result("FinItemNo") = m_row.CurrencyType_C & "合计"
                    Case Else
                        row_result("FinItemNo") = m_row.FinItemNo
                End Select
                row_result("FinItemName_C") = m_row.FinItemName_C
                row_result("FinItemLevel") = m_row.FinItemLevel
                row_result("CurrencyType_C") = m_row.CurrencyType_C
                ' Math.Round on Decimal with two digits uses round-half-to-even by default. So
                ' 1.005 becomes 1.00 and 1.015 becomes 1.02; the amounts are not always rounded
                ' half up.
                row_result("FeeAmount_Debit_Before") = Math.Round(m_row.FeeAmount_Debit_Before, 2)
                row_result("FeeAmount_Credit_Before") = Math.Round(m_row.FeeAmount_Credit_Before, 2)
                row_result("VouDebitFee_Before") = Math.Round(m_row.VouDebitFee_Before, 2)
                row_result("VouCreditFee_Before") = Math.Round(m_row.VouCreditFee_Before, 2)
                row_result("FeeAmount_Debit_Current") = Math.Round(m_row.FeeAmount_Debit_Current, 2)
                row_result("FeeAmount_Credit_Current") = Math.Round(m_row.FeeAmount_Credit_Current, 2)
                row_result("VouDebitFee_Current") = Math.Round(m_row.VouDebitFee_Current, 2)
                row_result("VouCreditFee_Current") = Math.Round(m_row.VouCreditFee_Current, 2)
                row_result("FeeAmount_Debit_Last") = Math.Round(m_row.FeeAmount_Debit_Last, 2)
                row_result("FeeAmount_Credit_Last") = Math.Round(m_row.FeeAmount_Credit_Last, 2)
                row_result("VouDebitFee_Last") = Math.Round(m_row.VouDebitFee_Last, 2)
                row_result("VouCreditFee_Last") = Math.Round(m_row.VouCreditFee_Last, 2)
                row_result("FinItemCDType_C") = m_row.FinItemCDType_C
                row_result("VouCostCenterNo_C") = m_row.VouCostCenterNo_C
                row_result("VouObjectNo_C") = m_row.VouObjectNo_C
                row_result("VouDepartmentNo_C") = m_row.VouDepartmentNo_C
                row_result("VouSessionNo_C") = m_row.VouSessionNo_C
                row_result("VouUserNo_C") = m_row.VouUserNo_C
                row_result("FinItemProjectType_C") = m_row.FinItemProjectType_C
            Next
        Catch ex As Exception
            ' The failure is only written to the service debug log under the method name. The
            ' exception is not rethrown, so the caller gets whatever rows were added before the
            ' error.
            Me.G_objService.Sys_WriteDebug("_GETReport_MatchMT", ex.Message)
        End Try
    End Sub

#End Region

End Class
