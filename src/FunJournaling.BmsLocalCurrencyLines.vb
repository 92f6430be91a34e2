' Builds the local-currency detail lines of a ledger report by walking account codes level by
' level. The recursive level method groups source rows by code prefix. For each prefix that still
' has longer codes, it first writes one collapsed summary row and then descends a level; otherwise
' it hands the rows to the line writer for fully detailed rows. All rows go into the shared
' ResultData table, parent before children, depth first. A separate helper looks up a session's
' name in the profit-center table.
Imports AWFMSMainBase
Partial Public Class FunJournaling
    Inherits SvcHBill

#Region "获取报表数据"

    '获取报表数据 明细账
    Private Function _GETRePort_DataDetailLine_NoForeignCurrency(ResultData As DataTable, _
                                                         dataSource As DataRow(), _
                                                         lSubjectLeve As Integer, _
                                                         bIsVouCostCenterNo As Boolean, _
                                                         bIsVouObjectNo As Boolean, _
                                                         bIsVouDepartmentNo As Boolean, _
                                                         bIsVouSessionNo As Boolean, _
                                                         bIsVouUserNo As Boolean, _
                                                         bIsFinItemProjectType As Boolean, _
                                                         strFinItemPrefix As String) As Boolean
        ' A missing target table is a failure, while an empty source counts as success with
        ' nothing written.
        If ResultData Is Nothing Then
            Return False
        End If
        If dataSource.Length = 0 Then Return True
        Dim intSubjectLeveLen As Integer = 0
        ' Levels 1 to 4 cut codes to 4, 6, 8 and 10 characters; any other level leaves the length
        ' at 0 and takes the else branch.
        Select Case lSubjectLeve
            Case 1
                intSubjectLeveLen = 4
            Case 2
                intSubjectLeveLen = 6
            Case 3
                intSubjectLeveLen = 8
            Case 4
                intSubjectLeveLen = 10
        End Select
        If intSubjectLeveLen > 0 Then
            Try
                ' Rows group by their code cut to the level's length; MaxLen is the longest
                ' code.
                Dim query_1 = From row In dataSource _
                              Group By FinItemNo = Left(row.Field(Of String)("FinItemNo"), intSubjectLeveLen) _
                              Into MaxLen = Max(row.Field(Of String)("FinItemNo").Length), _
                                   Group

                ' Left returns the whole code when it is shorter than the cut, so such a code
                ' forms a group whose MaxLen does not exceed the cut.
                For Each x In query_1
                    ' Example at level 1: codes 1001 and 100101 share prefix 1001, and MaxLen 6
                    ' exceeds 4. A summary row for 1001 is written and the group is split again at
                    ' 6 characters. A group holding only 2202 takes the detail branch.
                    If x.MaxLen > intSubjectLeveLen Then
                        ' The summary row is written before the recursive call, so it precedes its
                        ' sub-accounts in ResultData.
                        If _GETRePort_FullDetailLine_NoForeignCurrency(ResultData, x.Group.ToArray, bIsVouCostCenterNo, bIsVouObjectNo, bIsVouDepartmentNo, bIsVouSessionNo, bIsVouUserNo, bIsFinItemProjectType, strFinItemPrefix, False, x.FinItemNo) = False Then
                            Return False
                        End If
                        ' Recursion stops once a group's codes are no longer than the cut, or at
                        ' level 5, where the cut is 0.
                        If _GETRePort_DataDetailLine_NoForeignCurrency(ResultData, x.Group.ToArray, lSubjectLeve + 1, bIsVouCostCenterNo, bIsVouObjectNo, bIsVouDepartmentNo, bIsVouSessionNo, bIsVouUserNo, bIsFinItemProjectType, strFinItemPrefix) = False Then
                            Return False
                        End If
                    Else
                        ' True makes the writer group rows by their own full codes and the enabled
                        ' analysis dimensions.
                        If _GETRePort_FullDetailLine_NoForeignCurrency(ResultData, x.Group.ToArray, bIsVouCostCenterNo, bIsVouObjectNo, bIsVouDepartmentNo, bIsVouSessionNo, bIsVouUserNo, bIsFinItemProjectType, strFinItemPrefix, True, "") = False Then
                            Return False
                        End If
                    End If
                Next
            Catch ex As Exception
                ' Errors from the nested calls also land here, since they run inside this Try;
                ' rows already added stay in ResultData.
                G_objService.Sys_WriteDebug("_GETRePort_DataDetailLine", ex.Message)
                Return False
            End Try
        Else
            ' Reached for levels outside 1 to 4, writing detail rows for all source rows with no
            ' summary rows.
            Return _GETRePort_FullDetailLine_NoForeignCurrency(ResultData, dataSource, bIsVouCostCenterNo, bIsVouObjectNo, bIsVouDepartmentNo, bIsVouSessionNo, bIsVouUserNo, bIsFinItemProjectType, strFinItemPrefix, True, "")
        End If

        Return True
    End Function

    ''' <summary>
    ''' Writes one ResultData row per group of source rows. With bIsSubLeve False, every row is
    ''' grouped under strFinItemNo with the dimension columns blanked. This gives one summary row
    ''' per item type, debit/credit type and, if enabled, project type. With True, each row keeps
    ''' its own code and the enabled dimension codes.
    ''' </summary>
    Private Function _GETRePort_FullDetailLine_NoForeignCurrency(ResultData As DataTable, _
                                                         dataSource As DataRow(), _
                                                         bIsVouCostCenterNo As Boolean, _
                                                         bIsVouObjectNo As Boolean, _
                                                         bIsVouDepartmentNo As Boolean, _
                                                         bIsVouSessionNo As Boolean, _
                                                         bIsVouUserNo As Boolean, _
                                                         bIsFinItemProjectType As Boolean, _
                                                         strFinItemPrefix As String, _
                                                         bIsSubLeve As Boolean, _
                                                         strFinItemNo As String) As Boolean
        '系统币种
        '001 科目汇总表 编辑所有明细行，记账凭证 所有已经记账的凭证 按照系统币别 编辑所有明细行
        If ResultData Is Nothing Then
            Return False
        End If
        If dataSource.Length = 0 Then Return True
        Try
            ' Field(Of Decimal) and Field(Of Integer) throw on DBNull, which ends in the catch and
            ' a False return.
            Dim query_1 = From row In dataSource _
                          Group By FinItemNo = If(bIsSubLeve = True, row.Field(Of String)("FinItemNo"), strFinItemNo), _
                                   FinItemType = row.Field(Of Integer)("FinItemType"), _
                                   FinItemCDType = row.Field(Of Integer)("FinItemCDType"), _
                                   VouCostCenterNo = If(bIsSubLeve = True AndAlso bIsVouCostCenterNo = True, row.Field(Of String)("VouCostCenterNo"), ""), _
                                   VouObjectNo = If(bIsSubLeve = True AndAlso bIsVouObjectNo = True, row.Field(Of String)("VouObjectNo"), ""), _
                                   VouDepartmentNo = If(bIsSubLeve = True AndAlso bIsVouDepartmentNo = True, row.Field(Of String)("VouDepartmentNo"), ""), _
                                   VouSessionNo = If(bIsSubLeve = True AndAlso bIsVouSessionNo = True, row.Field(Of String)("VouSessionNo"), ""), _
                                   VouUserNo = If(bIsSubLeve = True AndAlso bIsVouUserNo = True, row.Field(Of String)("VouUserNo"), ""), _
                                   FinItemProjectType = If(bIsFinItemProjectType = True, row.Field(Of Integer)("FinItemProjectType"), 0) _
                          Into Group, _
                               VouDebitFee_Before = Sum(row.Field(Of Decimal)("VouDebitFee_Before")), _
                               VouCreditFee_Before = Sum(row.Field(Of Decimal)("VouCreditFee_Before")), _
                               VouDebitFee_Current = Sum(row.Field(Of Decimal)("VouDebitFee_Current")), _
                               VouCreditFee_Current = Sum(row.Field(Of Decimal)("VouCreditFee_Current")), _
                               VouDebitFee_Last = Sum(row.Field(Of Decimal)("VouDebitFee_Last")), _
                               VouCreditFee_Last = Sum(row.Field(Of Decimal)("VouCreditFee_Last"))

            For Each x In query_1
                ' The row joins the table before its columns are filled.
                Dim row As DataRow = ResultData.NewRow
                ResultData.Rows.Add(row)

                ' strFinItemPrefix is prepended to every code written, summary codes included.
                row("FinItemNo") = String.Format("{0}{1}", strFinItemPrefix, x.FinItemNo)
                row("FinItemType") = x.FinItemType
                row("FinItemCDType") = x.FinItemCDType
                ' CurrencyType -1 goes with the system-currency lines this writer produces, and
                ' the FeeAmount columns are set to 0 for all three periods.
                row("CurrencyType") = -1
                row("VouDepartmentNo") = x.VouDepartmentNo
                row("VouSessionNo") = x.VouSessionNo
                row("VouUserNo") = x.VouUserNo
                row("VouCostCenterNo") = x.VouCostCenterNo
                row("VouObjectNo") = x.VouObjectNo
                row("FinItemProjectType") = x.FinItemProjectType

                row("FeeAmount_Debit_Before") = 0
                row("FeeAmount_Credit_Before") = 0
                ' The opening balance is netted to one side. Debit 500 and credit 200 give debit
                ' 300 and credit 0; equal sums give 0 on both sides.
                row("VouDebitFee_Before") = If(x.VouDebitFee_Before > x.VouCreditFee_Before, Math.Abs(x.VouDebitFee_Before - x.VouCreditFee_Before), 0D)
                row("VouCreditFee_Before") = If(x.VouDebitFee_Before < x.VouCreditFee_Before, Math.Abs(x.VouDebitFee_Before - x.VouCreditFee_Before), 0D)

                row("FeeAmount_Debit_Current") = 0
                row("FeeAmount_Credit_Current") = 0
                ' Current-period movements stay gross, so both sides can be non-zero.
                row("VouDebitFee_Current") = x.VouDebitFee_Current
                row("VouCreditFee_Current") = x.VouCreditFee_Current

                row("FeeAmount_Debit_Last") = 0
                row("FeeAmount_Credit_Last") = 0
                ' The closing balance is netted the same way as the opening one.
                row("VouDebitFee_Last") = If(x.VouDebitFee_Last > x.VouCreditFee_Last, Math.Abs(x.VouDebitFee_Last - x.VouCreditFee_Last), 0D)
                row("VouCreditFee_Last") = If(x.VouDebitFee_Last < x.VouCreditFee_Last, Math.Abs(x.VouDebitFee_Last - x.VouCreditFee_Last), 0D)
            Next
        Catch ex As Exception
            G_objService.Sys_WriteDebug("编辑明细行异常 _MakeDataDetailLine_ForeignCurrency NoSubLeve Query_1", ex.Message)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Returns the trimmed ProfitCenterNameC of the profit center whose number equals SessionNo. It
    ''' returns an empty string for an empty number or no match.
    ''' </summary>
    Public Function GetSessionName(ByVal SessionNo As String) As String
        Dim strSQL As String
        Dim arrRes As DataTable
        If SessionNo <> "" Then
            ' Single quotes are doubled so the number stays inside the SQL string literal.
            strSQL = "select ProfitCenterNameC from MTProfitCenter where ProfitCenterNo='" & SessionNo.Replace("'", "''") & "'"
            arrRes = G_objService.DB_ExecSelectSQLTable(strSQL, False)
            ' When several rows match, the first returned row is used.
            If arrRes.Rows.Count > 0 Then
                Return Trim(arrRes.Rows(0).Item("ProfitCenterNameC").ToString)
            End If
        End If
        Return ""
    End Function
#End Region

End Class
