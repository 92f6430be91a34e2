' Builds a voucher-detail report. It copies each row of the basic table into the result table,
' replaces coded columns with display names from master data, formats the amount columns as text
' and adds the items posted on the opposite side of the same voucher. Master tables are fetched
' once for the distinct non-blank codes. All rows are then resolved through one chain of group
' joins. The basic table is emptied at the end.
Imports System.Data
Imports Fennoza.AWSysBase
Imports Newtonsoft.Json.Linq
Imports System.Runtime.Serialization.Formatters.Binary
Partial Public Class FunReport

#Region "基础函数"

    ''' <summary>
    ''' Both tables must be non-null or nothing happens. The result table needs the same columns as
    ''' the basic table, since rows are imported and then overwritten by name.
    ''' </summary>
    Private Sub _GETReport_BMS_MatchMT_SubjectDetail(ByVal dataSource_Result As DataTable, ByVal dataSource_Basic As DataTable)
        If dataSource_Result Is Nothing Then
            Exit Sub
        End If
        If dataSource_Basic Is Nothing Then
            Exit Sub
        End If

        ' Each lookup gets only the distinct trimmed non-blank codes, so a master fetch covers the
        ' codes actually present and each code is requested once.
        Dim tb_MTFinItem As DataTable = GET_MTFinItem(dataSource_Basic.Rows.Cast(Of DataRow).Where(Function(_row) G_objService.SB_MyTrim(_row("FinItemNo")) <> "").
            Select(Function(_row) G_objService.SB_MyTrim(_row("FinItemNo"))).Distinct().ToArray())
        ' Constant tables are matched on numeric values through SB_MyVal, while master tables are
        ' matched on trimmed strings.
        Dim tb_ConstCurrencyType As DataTable = GET_Const(61)
        Dim tb_ConstFinItemProjectType As DataTable = GET_Const(7100213)
        '获取部门、部组、员工、项目、成本项目、会计主体信息
        Dim tb_MTDepartment As DataTable = GET_MTDepartment(dataSource_Basic.Rows.Cast(Of DataRow).
                Where(Function(_row) G_objService.SB_MyTrim(_row("VouDepartment")) <> "").
                Select(Function(_row) G_objService.SB_MyTrim(_row("VouDepartment"))).Distinct().ToArray())
        Dim tb_MTSection As DataTable = GET_MTSection(dataSource_Basic.Rows.Cast(Of DataRow).
                Where(Function(_row) G_objService.SB_MyTrim(_row("VouSession")) <> "").
                Select(Function(_row) G_objService.SB_MyTrim(_row("VouSession"))).Distinct().ToArray())
        Dim tb_MTEmployye As DataTable = GET_MTEmployee(dataSource_Basic.Rows.Cast(Of DataRow).
                Where(Function(_row) G_objService.SB_MyTrim(_row("VouUser")) <> "").
                Select(Function(_row) G_objService.SB_MyTrim(_row("VouUser"))).Distinct.ToArray())
        Dim tb_MTProfitCenter As DataTable = GET_MTProfitCenter(dataSource_Basic.Rows.Cast(Of DataRow).
                Where(Function(_row) G_objService.SB_MyTrim(_row("VouCostObject")) <> "").
                Select(Function(_row) G_objService.SB_MyTrim(_row("VouCostObject"))).Distinct().ToArray())
        Dim tb_MTObject As DataTable = GET_MTObject(dataSource_Basic.Rows.Cast(Of DataRow).
                Where(Function(_row) G_objService.SB_MyTrim(_row("VouObject")) <> "").
                Select(Function(_row) G_objService.SB_MyTrim(_row("VouObject"))).Distinct().ToArray())

        ' Group joins act as left outer joins. A row with no match keeps an empty group, and its
        ' display field becomes "". When several master rows match, only the first one's name is
        ' used.
        Dim query =
                From _row1 In dataSource_Basic.Rows.Cast(Of DataRow)
                Group Join _row_FinItem In tb_MTFinItem.AsEnumerable()
                 On G_objService.SB_MyTrim(_row1("FinItemNo")) Equals G_objService.SB_MyTrim(_row_FinItem("FinItemNo"))
                 Into MTFinItem = Group
                Group Join _row_CurrencyType In tb_ConstCurrencyType.Rows.Cast(Of DataRow)
                 On G_objService.SB_MyVal(_row1("Currency")) Equals G_objService.SB_MyVal(_row_CurrencyType("ConstValue"))
                 Into ConstCurrency = Group
                Group Join _row_Department In tb_MTDepartment
                 On G_objService.SB_MyTrim(_row1("VouDepartment")) Equals G_objService.SB_MyTrim(_row_Department("DepartmentNo"))
                 Into MTDepartment = Group
                Group Join _row_Section In tb_MTSection
                 On G_objService.SB_MyTrim(_row1("VouSession")) Equals G_objService.SB_MyTrim(_row_Section("SectionNo"))
                 Into MTSection = Group
                Group Join _row_Employye In tb_MTEmployye
                 On G_objService.SB_MyTrim(_row1("VouUser")) Equals G_objService.SB_MyTrim(_row_Employye("EmployeeNo"))
                 Into MTEmployye = Group
                Group Join _row_ProfitCenter In tb_MTProfitCenter
                 On G_objService.SB_MyTrim(_row1("VouCostObject")) Equals G_objService.SB_MyTrim(_row_ProfitCenter("ProfitCenterNo"))
                 Into MTProfitCenter = Group
                Group Join _row_Object In tb_MTObject
                 On G_objService.SB_MyTrim(_row1("VouObject")) Equals G_objService.SB_MyTrim(_row_Object("ObjectNo"))
                 Into MTObject = Group
                Group Join _row_FinItemProjectType In tb_ConstFinItemProjectType
                 On G_objService.SB_MyVal(_row1("VouProject")) Equals G_objService.SB_MyVal(_row_FinItemProjectType("ConstValue"))
                 Into ConstFinItemProjectType = Group
                Select New With {
                    .row = _row1,
                    .FinItemNo = G_objService.SB_MyTrim(_row1("FinItemNo")),
                    .FinItemName = If(MTFinItem.Count() > 0, G_objService.SB_MyTrim(MTFinItem(0)("FinItemNameC")), ""),
                    .VouFeeCDType = G_objService.SB_MyVal(_row1("VouFeeCDType")),
                    .VouCherCode = G_objService.SB_MyTrim(_row1("VouCherCode")),
                    .Currency = If(ConstCurrency.Count() > 0, G_objService.SB_MyTrim(ConstCurrency(0)("Language1")), ""),
                    .VouDepartment = If(MTDepartment.Count() > 0, G_objService.SB_MyTrim(MTDepartment(0)("DepartmentNameC")), ""),
                    .VouSession = If(MTSection.Count() > 0, G_objService.SB_MyTrim(MTSection(0)("SectionNameC")), ""),
                    .VouUser = If(MTEmployye.Count() > 0, G_objService.SB_MyTrim(MTEmployye(0)("EmployeeNameC")), ""),
                    .VouCostObject = If(MTProfitCenter.Count() > 0, G_objService.SB_MyTrim(MTProfitCenter(0)("ProfitCenterNameC")), ""),
                    .VouObject = If(MTObject.Count() > 0, G_objService.SB_MyTrim(MTObject(0)("ObjectNameC")), ""),
                    .VouProject = If(ConstFinItemProjectType.Count() > 0, G_objService.SB_MyTrim(ConstFinItemProjectType(0)("Language1")), "")
                }

        ' Groups rows with a non-blank voucher code by code and by debit/credit type. Each group
        ' holds the distinct FinItemNo/FinItemName pairs posted on that side of the voucher.
        Dim query_Opposite =
                From obj_Q1 In query
                Where obj_Q1.VouCherCode.Trim() <> ""
                Group obj_Q1.FinItemName, obj_Q1.FinItemNo By VouCherCode = obj_Q1.VouCherCode.Trim(), obj_Q1.VouFeeCDType Into Distinct()

        ' Pairs each row with the group from the other side of its voucher. Type 0 looks for type
        ' 1, and every other type looks for type 0. So in a voucher with item A as type 0 and item
        ' B as type 1, A's row gets B and B's row gets A.
        Dim query_Result =
                From obj_Q1 In query
                Group Join obj_Q2 In query_Opposite
                 On obj_Q1.VouCherCode Equals obj_Q2.VouCherCode And If(obj_Q1.VouFeeCDType = 0, 1, 0) Equals obj_Q2.VouFeeCDType
                 Into FinItemName_Opposite = Group

        ' The queries are deferred and read dataSource_Basic as this loop runs. That is why the
        ' clear at the end must come after the loop.
        For Each _row In query_Result
            ' ImportRow adds a copy of the source row with its values. The last row of the result
            ' table is therefore the copy just added.
            dataSource_Result.ImportRow(_row.obj_Q1.row)
            ' Overwrites the copied code columns with the resolved names. Those columns must
            ' accept strings.
            With dataSource_Result.Rows(dataSource_Result.Rows.Count - 1)
                .Item("Currency") = _row.obj_Q1.Currency
                .Item("VouDepartment") = _row.obj_Q1.VouDepartment
                .Item("VouSession") = _row.obj_Q1.VouSession
                .Item("VouUser") = _row.obj_Q1.VouUser
                .Item("VouCostObject") = _row.obj_Q1.VouCostObject
                .Item("VouObject") = _row.obj_Q1.VouObject
                .Item("VouProject") = _row.obj_Q1.VouProject
                ' The N format writes numbers as text with group separators and the culture's
                ' default decimals, for example 1234.5 becomes "1,234.50" under an en-US culture.
                ' Values are read through SB_MyVal before formatting.
                .Item("Original_Debit") = String.Format("{0:N}", G_objService.SB_MyVal(.Item("Original_Debit")))
                .Item("Original_Credit") = String.Format("{0:N}", G_objService.SB_MyVal(.Item("Original_Credit")))
                .Item("Local_Debit") = String.Format("{0:N}", G_objService.SB_MyVal(.Item("Local_Debit")))
                .Item("Local_Credit") = String.Format("{0:N}", G_objService.SB_MyVal(.Item("Local_Credit")))
                .Item("Original_Debit_Balance") = String.Format("{0:N}", G_objService.SB_MyVal(.Item("Original_Debit_Balance")))
                .Item("Original_Credit_Balance") = String.Format("{0:N}", G_objService.SB_MyVal(.Item("Original_Credit_Balance")))
                .Item("Local_Debit_Balance") = String.Format("{0:N}", G_objService.SB_MyVal(.Item("Local_Debit_Balance")))
                .Item("Local_Credit_Balance") = String.Format("{0:N}", G_objService.SB_MyVal(.Item("Local_Credit_Balance")))
                ' FinItemName_Opposite holds at most one group here, because the join key is
                ' unique per voucher and side.
                For Each _row_Opposite In _row.FinItemName_Opposite
                    For Each obj_Q3 In _row_Opposite.Distinct
                        ' Entries are appended as FinItemNo(FinItemName) with no separator between
                        ' them, for example "1001(Cash)1002(Bank)".
                        .Item("FinItemName_Opposite") &= $"{obj_Q3.FinItemNo}({obj_Q3.FinItemName})"
                    Next
                Next
            End With
        Next
        ' Marks the imported and edited rows as unchanged, so the result carries no pending
        ' changes.
        dataSource_Result.AcceptChanges()

        ' Empties the basic table after it has been consumed. Callers cannot read its rows once
        ' this method returns.
        dataSource_Basic.Clear()
        dataSource_Basic.AcceptChanges()

    End Sub

#End Region

End Class
