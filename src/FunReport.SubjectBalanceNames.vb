Imports System.Data.SqlClient
Imports AWSysBase
Imports AWFMSMainBase
Imports AWSysPrevlige
Imports System.Web.HttpRequest
Imports System.Web
Imports Newtonsoft.Json
Imports QueryCondition

Partial Public Class FunReport
    Inherits FunReportBase

#Region "_RunSQLVoucher"

#Region "_GETReport_MatchMT"
    ''' <summary>
    ''' Copies each row of dataSource_Basic into dataSource_Result and turns it into a display row.
    ''' Code columns become looked-up names, subtotal and total marker rows get readable labels, and
    ''' the twelve amount columns become formatted strings. The amount rule reads the row's
    ''' DebitCreditFlag after relabelling, so for each row the label step must run before the
    ''' formatting step. The assignments below address dataSource_Result columns by name, so that
    ''' table needs the same columns as the source.
    ''' </summary>
    Private Sub _GETReport_BMS_MatchMT_SubjectBalance(ByVal dataSource_Result As DataTable, ByVal dataSource_Basic As DataTable)
        ' A null table returns with nothing changed, and dataSource_Basic is not cleared.
        If dataSource_Result Is Nothing Then
            Exit Sub
        End If
        If dataSource_Basic Is Nothing Then
            Exit Sub
        End If

        '获取各MT数据
        Dim MTFinItems As DataTable = GET_MTFinItem((From row As DataRow In dataSource_Basic.Rows Where G_objService.SB_MyTrim(row("FinItemNo")) <> "" Select G_objService.SB_MyTrim(row("FinItemNo"))).Distinct.ToArray)
        ' The two constant tables are fetched whole, unlike the other lookups, which take only the
        ' codes found in the source. Currency is matched on the numeric value SB_MyVal gives, not
        ' on trimmed text.
        Dim Const_Currency As DataTable = GET_Const(61) '币种
        ' Project type is matched the same numeric way against VouProject, and its Language1 text
        ' becomes the project name.
        Dim Const_FinItemProjectType As DataTable = GET_Const(7100213) '项目类型
        ' Each lookup is fetched once, for the distinct non-blank codes only. Blank codes never
        ' match and end up with an empty name.
        Dim MTDepartments As DataTable = GET_MTDepartment((From row As DataRow In dataSource_Basic.Rows Where G_objService.SB_MyTrim(row("VouDepartment")) <> "" Select G_objService.SB_MyTrim(row("VouDepartment"))).Distinct.ToArray) '部门
        ' Source and lookup columns have different names. In the join below, VouSession pairs with
        ' SectionNo, VouDepartment with DepartmentNo, VouUser with EmployeeNo, VouCostObject with
        ' ProfitCenterNo and VouObject with ObjectNo.
        Dim MTSections As DataTable = GET_MTSection((From row As DataRow In dataSource_Basic.Rows Where G_objService.SB_MyTrim(row("VouSession")) <> "" Select G_objService.SB_MyTrim(row("VouSession"))).Distinct.ToArray) '科组
        ' Employee names replace VouUser codes. A user code that GET_MTEmployee does not return
        ' leaves VouUser blank in the result rather than keeping the original code, and the other
        ' lookups behave the same way.
        Dim MTEmployyes As DataTable = GET_MTEmployee((From row As DataRow In dataSource_Basic.Rows Where G_objService.SB_MyTrim(row("VouUser")) <> "" Select G_objService.SB_MyTrim(row("VouUser"))).Distinct.ToArray) '员工
        Dim MTProfitCenters As DataTable = GET_MTProfitCenter((From row As DataRow In dataSource_Basic.Rows Where G_objService.SB_MyTrim(row("VouCostObject")) <> "" Select G_objService.SB_MyTrim(row("VouCostObject"))).Distinct.ToArray) '成本中心
        Dim MTObjects As DataTable = GET_MTObject((From row As DataRow In dataSource_Basic.Rows Where G_objService.SB_MyTrim(row("VouObject")) <> "" Select G_objService.SB_MyTrim(row("VouObject"))).Distinct.ToArray) '客体
        '整合各MT数据
        Try
            ' Group Join keeps every source row even when a lookup has no match. In that case the
            ' name becomes "". When several lookup rows match, only the first is used.
            Dim Inv_JoinMT = From _row1 As DataRow In dataSource_Basic.Rows _
                             Group Join row_FinItem In MTFinItems On G_objService.SB_MyTrim(_row1("FinItemNo")) Equals G_objService.SB_MyTrim(row_FinItem("FinItemNo")) Into MTFinItem = Group _
                             Group Join row_CurrencyType As DataRow In Const_Currency.Rows On G_objService.SB_MyVal(_row1("Currency")) Equals G_objService.SB_MyVal(row_CurrencyType("ConstValue")) Into ConstCurrency = Group _
                             Group Join row_Department In MTDepartments On G_objService.SB_MyTrim(_row1("VouDepartment")) Equals G_objService.SB_MyTrim(row_Department("DepartmentNo")) Into MTDepartment = Group _
                             Group Join row_Section In MTSections On G_objService.SB_MyTrim(_row1("VouSession")) Equals G_objService.SB_MyTrim(row_Section("SectionNo")) Into MTSection = Group _
                             Group Join row_Employye In MTEmployyes On G_objService.SB_MyTrim(_row1("VouUser")) Equals G_objService.SB_MyTrim(row_Employye("EmployeeNo")) Into MTEmployye = Group _
                             Group Join row_ProfitCenter In MTProfitCenters On G_objService.SB_MyTrim(_row1("VouCostObject")) Equals G_objService.SB_MyTrim(row_ProfitCenter("ProfitCenterNo")) Into MTProfitCenter = Group _
                             Group Join row_Object In MTObjects On G_objService.SB_MyTrim(_row1("VouObject")) Equals G_objService.SB_MyTrim(row_Object("ObjectNo")) Into MTObject = Group _
                             Group Join row_FinItemProjectType In Const_FinItemProjectType On G_objService.SB_MyVal(_row1("VouProject")) Equals G_objService.SB_MyVal(row_FinItemProjectType("ConstValue")) Into ConstFinItemProjectType = Group _
                             Select row = _row1, FinItemNo = G_objService.SB_MyTrim(_row1("FinItemNo")), DebitCreditFlag = G_objService.SB_MyVal(_row1("DebitCreditFlag")), FinItemCDType = (If(MTFinItem.Count > 0, G_objService.SB_MyVal(MTFinItem(0)("FinItemCDType")), "")), FinItemName = (If(MTFinItem.Count > 0, G_objService.SB_MyTrim(MTFinItem(0)("FinItemNewNameC")), "")), FinItemLevel = (If(MTFinItem.Count > 0, G_objService.SB_MyTrim(MTFinItem(0)("FinItemLevel")), "")), CurrencyName = (If(ConstCurrency.Count > 0, G_objService.SB_MyTrim(ConstCurrency(0)("Language1")), "")), VouDepartment = (If(MTDepartment.Count > 0, G_objService.SB_MyTrim(MTDepartment(0)("DepartmentNameC")), "")), VouSession = (If(MTSection.Count > 0, G_objService.SB_MyTrim(MTSection(0)("SectionNameC")), "")), VouUser = (If(MTEmployye.Count > 0, G_objService.SB_MyTrim(MTEmployye(0)("EmployeeNameC")), "")), VouCostObject = (If(MTProfitCenter.Count > 0, G_objService.SB_MyTrim(MTProfitCenter(0)("ProfitCenterNameC")), "")), VouObject = (If(MTObject.Count > 0, G_objService.SB_MyTrim(MTObject(0)("ObjectNameC")), "")), VouProject = (If(ConstFinItemProjectType.Count > 0, G_objService.SB_MyTrim(ConstFinItemProjectType(0)("Language1")), ""))
            ' Enumerating Inv_JoinMT runs the whole join here. It yields one item per source row,
            ' in source order, and each item carries the source DataRow and its resolved names.
            For Each _row In Inv_JoinMT
                ' ImportRow copies the source row's values into the columns dataSource_Result
                ' shares with it and appends the copy at the end. That is why the next line can
                ' take the last row as the copy just made.
                dataSource_Result.ImportRow(_row.row)
                '可选项影响赋值-Start
                Dim _newRow As DataRow = dataSource_Result.Rows(dataSource_Result.Rows.Count - 1)
                ' Only these marker values are relabelled. Ordinary account rows keep their own
                ' FinItemNo.
                Select Case _row.FinItemNo
                    ' The subtotal category comes from _row.DebitCreditFlag, the source value
                    ' captured in the join. Overwriting the flag on _newRow with -1 below
                    ' therefore does not change which label is chosen.
                    Case "SubTotal_Currency"
                        ' Categories 0 to 4 are asset, liability, equity, cost and
                        ' profit-and-loss. Any other value blanks the label.
                        Select Case _row.DebitCreditFlag
                            '0-资产
                            Case 0
                                ' When no currency name was found the label is just the category
                                ' subtotal, with no currency prefix.
                                _newRow("FinItemNo") = _row.CurrencyName + "资产小计"
                            ' Example: a row whose currency constant has Language1 text X and
                            ' whose source flag is 1 gets FinItemNo X负债小计.
                            Case 1
                                _newRow("FinItemNo") = _row.CurrencyName + "负债小计"
                            Case 2
                                _newRow("FinItemNo") = _row.CurrencyName + "权益小计"
                            Case 3
                                _newRow("FinItemNo") = _row.CurrencyName + "成本小计"
                            Case 4
                                _newRow("FinItemNo") = _row.CurrencyName + "损益小计"
                            Case Else
                                ' An unknown category still becomes a subtotal row. The label is
                                ' blanked, but the flag is still set to -1, so its amounts are
                                ' formatted without netting.
                                _newRow("FinItemNo") = ""
                        End Select
                        ' -1 marks the row as a subtotal so the amount step below only formats it.
                        _newRow("DebitCreditFlag") = -1
                    ' Local-currency subtotals use the fixed 本位币 prefix instead of CurrencyName,
                    ' so the row's currency code plays no part in their label.
                    Case "SubTotal_Local"
                        Select Case _row.DebitCreditFlag
                            Case 0
                                _newRow("FinItemNo") = "本位币资产小计"
                            Case 1
                                _newRow("FinItemNo") = "本位币负债小计"
                            Case 2
                                _newRow("FinItemNo") = "本位币权益小计"
                            Case 3
                                _newRow("FinItemNo") = "本位币成本小计"
                            Case 4
                                _newRow("FinItemNo") = "本位币损益小计"
                            Case Else
                                _newRow("FinItemNo") = ""
                        End Select
                        _newRow("DebitCreditFlag") = -1
                    ' Total rows keep their DebitCreditFlag from the source, so their amounts
                    ' follow whichever branch that flag selects.
                    Case "Total_Currency"
                        ' With no currency match the label is just 合计, because CurrencyName is
                        ' then empty.
                        _newRow("FinItemNo") = _row.CurrencyName + "合计"
                    Case "Total_Local"
                        _newRow("FinItemNo") = "本位币合计"
                End Select
                ' These columns now hold display names, not codes. The join read the codes from
                ' the source row, so overwriting them here does not affect the lookup.
                _newRow("FinItemLevel") = _row.FinItemLevel
                ' &= appends the account name to whatever FinItemName the copied row already
                ' holds. _GETReport_BMS_SubjectBalance_Line_Full, for instance, writes only an
                ' indent prefix there, so the name ends up after the indent.
                _newRow("FinItemName") &= (_row.FinItemName)
                ' Currency receives the name text, replacing the numeric code the copied row held.
                ' FinItemLevel likewise takes the account's level from the lookup, or "" when the
                ' account is not found.
                _newRow("Currency") = _row.CurrencyName
                _newRow("VouDepartment") = _row.VouDepartment
                _newRow("VouSession") = _row.VouSession
                _newRow("VouUser") = _row.VouUser
                _newRow("VouCostObject") = _row.VouCostObject
                _newRow("VouObject") = _row.VouObject
                _newRow("VouProject") = _row.VouProject
                ' The flag is read from _newRow, so marker subtotals land in Case -1, while totals
                ' and ordinary rows use their source flag. A flag other than -1, 0 or 1 leaves the
                ' twelve amounts exactly as copied, unformatted.
                Select Case CInt(G_objService.SB_MyVal(_newRow("DebitCreditFlag")))
                    Case -1
                        '小计、合计数字格式化
                        _newRow("Original_Debit_Begin") = String.Format("{0:N}", G_objService.SB_MyVal(_newRow("Original_Debit_Begin")))
                        ' {0:N} formats with two decimals under the current culture, so 1234.5
                        ' becomes 1,234.50 where the culture groups with commas and uses a point
                        ' for decimals. The values are re-read from _newRow, which still holds the
                        ' copied numbers at this point.
                        _newRow("Original_Debit_Current") = String.Format("{0:N}", G_objService.SB_MyVal(_newRow("Original_Debit_Current")))
                        _newRow("Original_Debit_End") = String.Format("{0:N}", G_objService.SB_MyVal(_newRow("Original_Debit_End")))
                        _newRow("Original_Credit_Begin") = String.Format("{0:N}", G_objService.SB_MyVal(_newRow("Original_Credit_Begin")))
                        _newRow("Original_Credit_Current") = String.Format("{0:N}", G_objService.SB_MyVal(_newRow("Original_Credit_Current")))
                        _newRow("Original_Credit_End") = String.Format("{0:N}", G_objService.SB_MyVal(_newRow("Original_Credit_End")))
                        _newRow("Local_Debit_Begin") = String.Format("{0:N}", G_objService.SB_MyVal(_newRow("Local_Debit_Begin")))
                        _newRow("Local_Debit_Current") = String.Format("{0:N}", G_objService.SB_MyVal(_newRow("Local_Debit_Current")))
                        _newRow("Local_Debit_End") = String.Format("{0:N}", G_objService.SB_MyVal(_newRow("Local_Debit_End")))
                        _newRow("Local_Credit_Begin") = String.Format("{0:N}", G_objService.SB_MyVal(_newRow("Local_Credit_Begin")))
                        _newRow("Local_Credit_Current") = String.Format("{0:N}", G_objService.SB_MyVal(_newRow("Local_Credit_Current")))
                        _newRow("Local_Credit_End") = String.Format("{0:N}", G_objService.SB_MyVal(_newRow("Local_Credit_End")))
                    Case 0
                        ' Flag 0 nets opening and closing balances onto the larger side and shows
                        ' zero on the other. Example: debit 500, credit 200 gives debit 300.00 and
                        ' credit 0.00. Equal sides give 0.00 on both.
                        _newRow("Original_Debit_Begin") = String.Format("{0:N}", If(G_objService.SB_MyVal(_row.row("Original_Debit_Begin")) > G_objService.SB_MyVal(_row.row("Original_Credit_Begin")), G_objService.SB_MyVal(_row.row("Original_Debit_Begin")) - G_objService.SB_MyVal(_row.row("Original_Credit_Begin")), 0))
                        ' Period movements are shown gross, never netted.
                        _newRow("Original_Debit_Current") = String.Format("{0:N}", G_objService.SB_MyVal(_row.row("Original_Debit_Current")))
                        _newRow("Original_Debit_End") = String.Format("{0:N}", If(G_objService.SB_MyVal(_row.row("Original_Debit_End")) > G_objService.SB_MyVal(_row.row("Original_Credit_End")), G_objService.SB_MyVal(_row.row("Original_Debit_End")) - G_objService.SB_MyVal(_row.row("Original_Credit_End")), 0))
                        ' Each credit cell uses the reverse of its debit partner's comparison, so
                        ' for every begin or end pair at most one side is nonzero.
                        _newRow("Original_Credit_Begin") = String.Format("{0:N}", If(G_objService.SB_MyVal(_row.row("Original_Credit_Begin")) > G_objService.SB_MyVal(_row.row("Original_Debit_Begin")), G_objService.SB_MyVal(_row.row("Original_Credit_Begin")) - G_objService.SB_MyVal(_row.row("Original_Debit_Begin")), 0))
                        _newRow("Original_Credit_Current") = String.Format("{0:N}", G_objService.SB_MyVal(_row.row("Original_Credit_Current")))
                        _newRow("Original_Credit_End") = String.Format("{0:N}", If(G_objService.SB_MyVal(_row.row("Original_Credit_End")) > G_objService.SB_MyVal(_row.row("Original_Debit_End")), G_objService.SB_MyVal(_row.row("Original_Credit_End")) - G_objService.SB_MyVal(_row.row("Original_Debit_End")), 0))
                        ' Local amounts are netted separately from the original-currency amounts.
                        ' A row can therefore show a debit net in original currency and a credit
                        ' net in local currency if the source figures differ that way.
                        _newRow("Local_Debit_Begin") = String.Format("{0:N}", If(G_objService.SB_MyVal(_row.row("Local_Debit_Begin")) > G_objService.SB_MyVal(_row.row("Local_Credit_Begin")), G_objService.SB_MyVal(_row.row("Local_Debit_Begin")) - G_objService.SB_MyVal(_row.row("Local_Credit_Begin")), 0))
                        _newRow("Local_Debit_Current") = String.Format("{0:N}", G_objService.SB_MyVal(_row.row("Local_Debit_Current")))
                        _newRow("Local_Debit_End") = String.Format("{0:N}", If(G_objService.SB_MyVal(_row.row("Local_Debit_End")) > G_objService.SB_MyVal(_row.row("Local_Credit_End")), G_objService.SB_MyVal(_row.row("Local_Debit_End")) - G_objService.SB_MyVal(_row.row("Local_Credit_End")), 0))
                        _newRow("Local_Credit_Begin") = String.Format("{0:N}", If(G_objService.SB_MyVal(_row.row("Local_Credit_Begin")) > G_objService.SB_MyVal(_row.row("Local_Debit_Begin")), G_objService.SB_MyVal(_row.row("Local_Credit_Begin")) - G_objService.SB_MyVal(_row.row("Local_Debit_Begin")), 0))
                        _newRow("Local_Credit_Current") = String.Format("{0:N}", G_objService.SB_MyVal(_row.row("Local_Credit_Current")))
                        _newRow("Local_Credit_End") = String.Format("{0:N}", If(G_objService.SB_MyVal(_row.row("Local_Credit_End")) > G_objService.SB_MyVal(_row.row("Local_Debit_End")), G_objService.SB_MyVal(_row.row("Local_Credit_End")) - G_objService.SB_MyVal(_row.row("Local_Debit_End")), 0))
                    Case 1
                        ' Flag 1 puts the whole difference on the account's own side from
                        ' FinItemCDType, 0 debit or 1 credit. The other side is zero. The result
                        ' can be negative. Example: debit 200, credit 500 on a debit-side account
                        ' gives debit -300.00 and credit 0.00.
                        _newRow("Original_Debit_Begin") = String.Format("{0:N}", If(_row.FinItemCDType = 0, G_objService.SB_MyVal(_row.row("Original_Debit_Begin")) - G_objService.SB_MyVal(_row.row("Original_Credit_Begin")), 0))
                        ' Period movements are copied gross here too; only begin and end balances
                        ' depend on FinItemCDType.
                        _newRow("Original_Debit_Current") = String.Format("{0:N}", G_objService.SB_MyVal(_row.row("Original_Debit_Current")))
                        _newRow("Original_Debit_End") = String.Format("{0:N}", If(_row.FinItemCDType = 0, G_objService.SB_MyVal(_row.row("Original_Debit_End")) - G_objService.SB_MyVal(_row.row("Original_Credit_End")), 0))
                        ' Credit balances are filled only when FinItemCDType is 1 and debit
                        ' balances only when it is 0, so at most one side of each pair is nonzero.
                        _newRow("Original_Credit_Begin") = String.Format("{0:N}", If(_row.FinItemCDType = 1, G_objService.SB_MyVal(_row.row("Original_Credit_Begin")) - G_objService.SB_MyVal(_row.row("Original_Debit_Begin")), 0))
                        _newRow("Original_Credit_Current") = String.Format("{0:N}", G_objService.SB_MyVal(_row.row("Original_Credit_Current")))
                        _newRow("Original_Credit_End") = String.Format("{0:N}", If(_row.FinItemCDType = 1, G_objService.SB_MyVal(_row.row("Original_Credit_End")) - G_objService.SB_MyVal(_row.row("Original_Debit_End")), 0))
                        _newRow("Local_Debit_Begin") = String.Format("{0:N}", If(_row.FinItemCDType = 0, G_objService.SB_MyVal(_row.row("Local_Debit_Begin")) - G_objService.SB_MyVal(_row.row("Local_Credit_Begin")), 0))
                        _newRow("Local_Debit_Current") = String.Format("{0:N}", G_objService.SB_MyVal(_row.row("Local_Debit_Current")))
                        _newRow("Local_Debit_End") = String.Format("{0:N}", If(_row.FinItemCDType = 0, G_objService.SB_MyVal(_row.row("Local_Debit_End")) - G_objService.SB_MyVal(_row.row("Local_Credit_End")), 0))
                        ' The local columns follow the same FinItemCDType rule. Example: local
                        ' credit 800 and debit 300 on a credit-side account give credit 500.00 and
                        ' debit 0.00.
                        _newRow("Local_Credit_Begin") = String.Format("{0:N}", If(_row.FinItemCDType = 1, G_objService.SB_MyVal(_row.row("Local_Credit_Begin")) - G_objService.SB_MyVal(_row.row("Local_Debit_Begin")), 0))
                        _newRow("Local_Credit_Current") = String.Format("{0:N}", G_objService.SB_MyVal(_row.row("Local_Credit_Current")))
                        ' After this step every handled row's amount columns hold formatted
                        ' strings rather than numbers, so any later arithmetic on
                        ' dataSource_Result has to parse them back.
                        _newRow("Local_Credit_End") = String.Format("{0:N}", If(_row.FinItemCDType = 1, G_objService.SB_MyVal(_row.row("Local_Credit_End")) - G_objService.SB_MyVal(_row.row("Local_Debit_End")), 0))
                End Select
            Next
        Catch ex As Exception
            ' Any error is only logged and swallowed. Rows imported before the failure stay in the
            ' result, and the cleanup below still runs.
            G_objService.Sys_WriteDebug("_GETReport_MatchMT", ex.Message)
        End Try

        '释放内存
        dataSource_Result.AcceptChanges()
        ' The query above is evaluated lazily inside the For Each, so this Clear must stay after
        ' the loop. Cleared earlier, the loop would see no rows. Callers get dataSource_Basic back
        ' empty.
        dataSource_Basic.Clear()
        ' Both tables end with no pending row changes. The result's imported and edited rows were
        ' marked Unchanged before the clear, and this call does the same for the emptied source.
        dataSource_Basic.AcceptChanges()
    End Sub
#End Region

#End Region

End Class
