' Builds the DataTables a report needs from the database through the shared SysServer held in
' G_objService, which the constructor sets before any query runs. Each master-table lookup
' (objects, employees, departments, sections, profit centers, financial items) takes any number of
' codes: with none it returns an empty table with the query's column layout, otherwise it runs one
' SELECT whose Where clause ORs together the escaped codes. GET_Const reads the constant rows for
' one conversion index, and two helpers convert between a financial-item level and its code
' length. The subject-balance query unions opening balances from monthly close details with
' voucher fee lines, each half narrowed by a filter fragment the caller passes in.
Imports AWSysBase
Imports AWSysBase.SysServer


Partial Public Class FunReport


#Region "AWPara"

    ''' <summary>
    ''' 客户端处理时的暂存系统服务指针
    ''' </summary>
    Public Property G_objService As SysServer = Nothing
    Public Property Message As String = ""

#End Region

    ''' <summary>
    ''' Falls back to a new SysServer when Nothing is passed, so the query methods below have a
    ''' service to call right after construction.
    ''' </summary>
    Public Sub New(ByVal objSer As SysServer)
        If objSer Is Nothing Then
            G_objService = New SysServer
        Else
            G_objService = objSer
        End If
    End Sub

#Region "构建DataTable"

    ''' <summary>
    ''' With no codes it returns a table with no rows, holding the same two string columns the query
    ''' yields, so callers see one layout either way. With codes ("A", "B") the Where becomes (
    ''' ObjectNo = 'A' Or ObjectNo = 'B' ). A repeated code only adds a redundant Or term and does
    ''' not duplicate rows.
    ''' </summary>
    Private Function GET_MTObject(ByVal ParamArray arrObjectNo() As String) As DataTable
        ' Both branches below overwrite this, so Nothing is returned only if the database call
        ' itself yields Nothing.
        GET_MTObject = Nothing

        Dim strSql As String

        If arrObjectNo.Length = 0 Then
            GET_MTObject = New DataTable

            ' The bound 1 gives two slots, one per column added below.
            Dim objColumns(1) As DataColumn

            objColumns(0) = New DataColumn
            With objColumns(0)
                .ColumnName = "ObjectNo"
                .DataType = GetType(String)
                .DefaultValue = ""
            End With

            objColumns(1) = New DataColumn
            With objColumns(1)
                .ColumnName = "ObjectNameC"
                .DataType = GetType(String)
                .DefaultValue = ""
            End With

            GET_MTObject.Columns.AddRange(objColumns)
        Else
            strSql = ""
            strSql &= vbCrLf & "Select"
            strSql &= vbCrLf & "	MTObject.ObjectNo"
            ' ISNULL turns a missing name into '', matching the "" default the empty-table branch
            ' gives the same column.
            strSql &= vbCrLf & "	,ISNULL(MTObject.ObjectNameC,'') As 'ObjectNameC'"
            strSql &= vbCrLf & "From"
            strSql &= vbCrLf & "	MTObject"
            strSql &= vbCrLf & "Where"
            strSql &= vbCrLf & "	("

            ' The first term is written without Or so the parenthesised chain stays valid. Each
            ' code passes through SB_FormatSQLString before it is put inside quotes.
            For lLoop As Integer = 0 To UBound(arrObjectNo)
                If lLoop = 0 Then
                    strSql &= vbCrLf & "    MTObject.ObjectNo = '" & G_objService.SB_FormatSQLString(arrObjectNo(lLoop)) & "'"
                Else
                    strSql &= vbCrLf & "	Or MTObject.ObjectNo = '" & G_objService.SB_FormatSQLString(arrObjectNo(lLoop)) & "'"
                End If
            Next
            strSql &= vbCrLf & "	)"

            GET_MTObject = G_objService.DB_ExecSelectSQLTable(strSql, False)
        End If
    End Function

    ''' <summary>
    ''' Always queries, with no empty-input branch. The index is an Integer, so it is appended
    ''' unquoted. Each language column comes back as '' instead of null.
    ''' </summary>
    Private Function GET_Const(ByVal lConverIdx As Integer) As DataTable
        GET_Const = Nothing

        Dim strSql As String

        strSql = ""

        strSql &= vbCrLf & "Select"
        strSql &= vbCrLf & "	SysConst.ConstValue"
        strSql &= vbCrLf & "	,ISNULL(SysConst.Language0,'') As 'Language0'"
        strSql &= vbCrLf & "	,ISNULL(SysConst.Language1,'') As 'Language1'"
        strSql &= vbCrLf & "	,ISNULL(SysConst.Language2,'') As 'Language2'"
        strSql &= vbCrLf & "From"
        strSql &= vbCrLf & "	SysConst"
        strSql &= vbCrLf & "Where"
        strSql &= vbCrLf & "	SysConst.ConvertIdx = " & lConverIdx

        GET_Const = G_objService.DB_ExecSelectSQLTable(strSql, False)

    End Function


    ''' <summary>
    ''' Same pattern as GET_MTObject, keyed on EmployeeNo. With no codes the result is an empty
    ''' two-column table (EmployeeNo, EmployeeNameC), otherwise it is the rows matching any of the
    ''' given codes.
    ''' </summary>
    Private Function GET_MTEmployee(ByVal ParamArray arrEmployee() As String) As DataTable
        GET_MTEmployee = Nothing

        Dim strSql As String

        If arrEmployee.Length = 0 Then
            GET_MTEmployee = New DataTable

            Dim objColumns(1) As DataColumn

            objColumns(0) = New DataColumn
            With objColumns(0)
                .ColumnName = "EmployeeNo"
                .DataType = GetType(String)
                .DefaultValue = ""
            End With

            objColumns(1) = New DataColumn
            With objColumns(1)
                .ColumnName = "EmployeeNameC"
                .DataType = GetType(String)
                .DefaultValue = ""
            End With

            GET_MTEmployee.Columns.AddRange(objColumns)
        Else
            strSql = ""
            strSql &= vbCrLf & "Select"
            strSql &= vbCrLf & "	MTEmployee.EmployeeNo"
            strSql &= vbCrLf & "	,ISNULL(MTEmployee.EmployeeNameC,'') As 'EmployeeNameC'"
            strSql &= vbCrLf & "From"
            strSql &= vbCrLf & "	MTEmployee"
            strSql &= vbCrLf & "Where"
            strSql &= vbCrLf & "	("

            For lLoop As Integer = 0 To UBound(arrEmployee)
                If lLoop = 0 Then
                    strSql &= vbCrLf & "	MTEmployee.EmployeeNo = '" & G_objService.SB_FormatSQLString(arrEmployee(lLoop)) & "'"
                Else
                    strSql &= vbCrLf & "	Or MTEmployee.EmployeeNo = '" & G_objService.SB_FormatSQLString(arrEmployee(lLoop)) & "'"
                End If
            Next
            strSql &= vbCrLf & "	)"

            GET_MTEmployee = G_objService.DB_ExecSelectSQLTable(strSql, False)
        End If
    End Function

    ''' <summary>
    ''' Same pattern keyed on DepartmentNo. With no codes the result is an empty
    ''' DepartmentNo/DepartmentNameC table, otherwise one OR-chained query.
    ''' </summary>
    Private Function GET_MTDepartment(ByVal ParamArray arrDepartmentNo() As String) As DataTable
        GET_MTDepartment = Nothing

        Dim strSql As String

        If arrDepartmentNo.Length = 0 Then
            GET_MTDepartment = New DataTable

            Dim objColumns(1) As DataColumn

            objColumns(0) = New DataColumn
            With objColumns(0)
                .ColumnName = "DepartmentNo"
                .DataType = GetType(String)
                .DefaultValue = ""
            End With

            objColumns(1) = New DataColumn
            With objColumns(1)
                .ColumnName = "DepartmentNameC"
                .DataType = GetType(String)
                .DefaultValue = ""
            End With

            GET_MTDepartment.Columns.AddRange(objColumns)
        Else
            strSql = ""
            strSql &= vbCrLf & "Select"
            strSql &= vbCrLf & "	MTDepartment.DepartmentNo"
            strSql &= vbCrLf & "	,ISNULL(MTDepartment.DepartmentNameC,'') As 'DepartmentNameC'"
            strSql &= vbCrLf & "From"
            strSql &= vbCrLf & "	MTDepartment"
            strSql &= vbCrLf & "Where"
            strSql &= vbCrLf & "	("

            For lLoop As Integer = 0 To UBound(arrDepartmentNo)
                If lLoop = 0 Then
                    strSql &= vbCrLf & "	MTDepartment.DepartmentNo = '" & G_objService.SB_FormatSQLString(arrDepartmentNo(lLoop)) & "'"
                Else
                    strSql &= vbCrLf & "	Or MTDepartment.DepartmentNo = '" & G_objService.SB_FormatSQLString(arrDepartmentNo(lLoop)) & "'"
                End If
            Next
            strSql &= vbCrLf & "	)"

            GET_MTDepartment = G_objService.DB_ExecSelectSQLTable(strSql, False)
        End If
    End Function

    ''' <summary>
    ''' Same pattern keyed on SectionNo. With no codes the result is an empty SectionNo/SectionNameC
    ''' table, otherwise the matching rows with null names returned as ''.
    ''' </summary>
    Private Function GET_MTSection(ByVal ParamArray arrSectionNo() As String) As DataTable
        GET_MTSection = Nothing

        Dim strSql As String

        If arrSectionNo.Length = 0 Then
            GET_MTSection = New DataTable

            Dim objColumns(1) As DataColumn

            objColumns(0) = New DataColumn
            With objColumns(0)
                .ColumnName = "SectionNo"
                .DataType = GetType(String)
                .DefaultValue = ""
            End With

            objColumns(1) = New DataColumn
            With objColumns(1)
                .ColumnName = "SectionNameC"
                .DataType = GetType(String)
                .DefaultValue = ""
            End With

            GET_MTSection.Columns.AddRange(objColumns)
        Else
            strSql = ""
            strSql &= vbCrLf & "Select"
            strSql &= vbCrLf & "	MTSection.SectionNo"
            strSql &= vbCrLf & "	,ISNULL(MTSection.SectionNameC,'') As 'SectionNameC'"
            strSql &= vbCrLf & "From"
            strSql &= vbCrLf & "	MTSection"
            strSql &= vbCrLf & "Where"
            strSql &= vbCrLf & "	("

            For lLoop As Integer = 0 To UBound(arrSectionNo)
                If lLoop = 0 Then
                    strSql &= vbCrLf & "	MTSection.SectionNo = '" & G_objService.SB_FormatSQLString(arrSectionNo(lLoop)) & "'"
                Else
                    strSql &= vbCrLf & "	Or MTSection.SectionNo = '" & G_objService.SB_FormatSQLString(arrSectionNo(lLoop)) & "'"
                End If
            Next
            strSql &= vbCrLf & "	)"

            GET_MTSection = G_objService.DB_ExecSelectSQLTable(strSql, False)
        End If
    End Function

    ''' <summary>
    ''' Same pattern keyed on ProfitCenterNo. With no codes the result is an empty
    ''' ProfitCenterNo/ProfitCenterNameC table, otherwise one OR-chained query.
    ''' </summary>
    Private Function GET_MTProfitCenter(ByVal ParamArray arrProfitCenterNo() As String) As DataTable
        GET_MTProfitCenter = Nothing

        Dim strSql As String

        If arrProfitCenterNo.Length = 0 Then
            GET_MTProfitCenter = New DataTable

            Dim objColumns(1) As DataColumn

            objColumns(0) = New DataColumn
            With objColumns(0)
                .ColumnName = "ProfitCenterNo"
                .DataType = GetType(String)
                .DefaultValue = ""
            End With

            objColumns(1) = New DataColumn
            With objColumns(1)
                .ColumnName = "ProfitCenterNameC"
                .DataType = GetType(String)
                .DefaultValue = ""
            End With

            GET_MTProfitCenter.Columns.AddRange(objColumns)
        Else
            strSql = ""
            strSql &= vbCrLf & "Select"
            strSql &= vbCrLf & "	MTProfitCenter.ProfitCenterNo"
            strSql &= vbCrLf & "	,ISNULL(MTProfitCenter.ProfitCenterNameC,'') As 'ProfitCenterNameC'"
            strSql &= vbCrLf & "From"
            strSql &= vbCrLf & "	MTProfitCenter"
            strSql &= vbCrLf & "Where"
            strSql &= vbCrLf & "	("

            For lLoop As Integer = 0 To UBound(arrProfitCenterNo)
                If lLoop = 0 Then
                    strSql &= vbCrLf & "	MTProfitCenter.ProfitCenterNo = '" & G_objService.SB_FormatSQLString(arrProfitCenterNo(lLoop)) & "'"
                Else
                    strSql &= vbCrLf & "	Or MTProfitCenter.ProfitCenterNo = '" & G_objService.SB_FormatSQLString(arrProfitCenterNo(lLoop)) & "'"
                End If
            Next
            strSql &= vbCrLf & "	)"

            GET_MTProfitCenter = G_objService.DB_ExecSelectSQLTable(strSql, False)
        End If
    End Function

    ''' <summary>
    ''' Unlike the other lookups it returns five columns. FinItemLevel here is not the stored level
    ''' but the Language1 text of the SysConst row that matches it.
    ''' </summary>
    Private Function GET_MTFinItem(ByVal ParamArray arrFinItemNo() As String) As DataTable
        GET_MTFinItem = Nothing

        Dim strSql As String

        If arrFinItemNo.Length = 0 Then
            GET_MTFinItem = New DataTable

            ' The bound 4 gives five slots, matching the five columns the query selects.
            Dim objColumns(4) As DataColumn

            objColumns(0) = New DataColumn
            With objColumns(0)
                .ColumnName = "FinItemNo"
                .DataType = GetType(String)
                .DefaultValue = ""
            End With

            objColumns(1) = New DataColumn
            With objColumns(1)
                .ColumnName = "FinItemNameC"
                .DataType = GetType(String)
                .DefaultValue = ""
            End With

            objColumns(2) = New DataColumn
            With objColumns(2)
                .ColumnName = "FinItemLevel"
                .DataType = GetType(String)
                .DefaultValue = ""
            End With

            objColumns(3) = New DataColumn
            With objColumns(3)
                .ColumnName = "FinItemCDType"
                .DataType = GetType(String)
                .DefaultValue = ""
            End With


            objColumns(4) = New DataColumn
            With objColumns(4)
                .ColumnName = "FinItemNewNameC"
                .DataType = GetType(String)
                .DefaultValue = ""
            End With

            GET_MTFinItem.Columns.AddRange(objColumns)
        Else
            strSql = ""
            strSql &= vbCrLf & "Select"
            strSql &= vbCrLf & "	MTFinItem.FinItemNo"
            strSql &= vbCrLf & "	,ISNULL(MTFinItem.FinItemNameC,'') As 'FinItemNameC'"
            ' The Left Join keeps items whose level has no SysConst match, and ISNULL then gives
            ' '' for them.
            strSql &= vbCrLf & "	,ISNULL(SysConst.Language1,'') As 'FinItemLevel'"
            ' These two columns are not wrapped in ISNULL, so they can come back as DBNull, while
            ' the empty-table branch defaults them to "".
            strSql &= vbCrLf & "	,MTFinItem.FinItemCDType"
            strSql &= vbCrLf & "	,MTFinItem.FinItemNewNameC"
            strSql &= vbCrLf & "From"
            strSql &= vbCrLf & "	MTFinItem Left Join SysConst"
            ' Restricts the join to constants under one fixed conversion index, so a level value
            ' maps to one row of that group only.
            strSql &= vbCrLf & "	On SysConst.ConvertIdx = 7000211"
            strSql &= vbCrLf & "	And MTFinItem.FinItemLevel = SysConst.ConstValue"
            strSql &= vbCrLf & "Where"
            strSql &= vbCrLf & "	("

            For lLoop As Integer = 0 To UBound(arrFinItemNo)
                If lLoop = 0 Then
                    strSql &= vbCrLf & "	MTFinItem.FinItemNo = '" & G_objService.SB_FormatSQLString(arrFinItemNo(lLoop)) & "'"
                Else
                    strSql &= vbCrLf & "	Or MTFinItem.FinItemNo = '" & G_objService.SB_FormatSQLString(arrFinItemNo(lLoop)) & "'"
                End If
            Next
            strSql &= vbCrLf & "	)"

            GET_MTFinItem = G_objService.DB_ExecSelectSQLTable(strSql, False)
        End If
    End Function


#End Region

    ''' <summary>
    ''' Maps a level to the length of its item code: level 0 gives 2 and level 2 gives 6.
    ''' GET_FinItemLevel is its inverse.
    ''' </summary>
    Private Function GET_FinItemNoLen(ByVal lFinItemLevel As Integer) As Integer
        GET_FinItemNoLen = (lFinItemLevel + 1) * 2
    End Function

    ''' <summary>
    ''' The inverse of GET_FinItemNoLen: 6 gives 2 and 2 gives 0. Odd lengths go through CInt's
    ''' round-half-to-even, so 5 gives 1.5, which rounds to 2, and 3 gives 0.5, which rounds to 0.
    ''' </summary>
    Private Function GET_FinItemLevel(ByVal lFinItemNoLen As Integer) As Integer
        GET_FinItemLevel = CInt((lFinItemNoLen / 2) - 1)
    End Function

    ''' <summary>
    ''' Returns one row set mixing opening balances (BeginFlag 1) from FinMonthlyCloseDetail with
    ''' posted voucher fee lines (BeginFlag 0). strAttSQL_Before narrows only the first half and
    ''' strAttSQL_Current only the second. Both fragments are attached through SB_AddSQLString after
    ''' the "1 = 1" predicate.
    ''' </summary>
    Private Function _GETReport_BMS_DataBasic_SubjectBalance(ByVal strAttSQL_Before As String, ByVal strAttSQL_Current As String) As DataTable
        _GETReport_BMS_DataBasic_SubjectBalance = Nothing
        Dim strSql As String

        strSql = ""

        strSql &= vbCrLf & "Select"
        strSql &= vbCrLf & "	1 As BeginFlag"
        ' YM here is built by trimming CloseYear and CloseMonth and joining them with '-'. The
        ' voucher half derives YM from the voucher date instead.
        strSql &= vbCrLf & "	,RTRIM(CloseYear) + '-' + RTRIM(CloseMonth) As YM"
        strSql &= vbCrLf & "	,CloseFinItem As FinItemNo"
        strSql &= vbCrLf & "    ,CloseCurrency As Currency"
        strSql &= vbCrLf & "    ,CloseDepartment As VouDepartment"
        strSql &= vbCrLf & "    ,CloseSession As VouSession"
        strSql &= vbCrLf & "    ,CloseUser As VouUser"
        strSql &= vbCrLf & "    ,CloseCostCenter As VouCostObject"
        strSql &= vbCrLf & "    ,CloseObject As VouObject"
        strSql &= vbCrLf & "    ,FinItemProjectType As VouProject"
        ' The amount is routed by CloseFinItemDRType: 0 puts it in the debit column and 1 in the
        ' credit column. Any other value leaves both at 0, and the same split applies to the local
        ' amounts below.
        strSql &= vbCrLf & "    ,CASE FinMonthlyCloseDetail.CloseFinItemDRType WHEN 0 THEN FinMonthlyCloseDetail.CloseInitOrgAmt Else 0 END AS Original_Debit"
        strSql &= vbCrLf & "    ,CASE FinMonthlyCloseDetail.CloseFinItemDRType WHEN 1 THEN FinMonthlyCloseDetail.CloseInitOrgAmt Else 0 END AS Original_Credit"
        strSql &= vbCrLf & "    ,CASE FinMonthlyCloseDetail.CloseFinItemDRType WHEN 0 THEN FinMonthlyCloseDetail.CloseInitAmt Else 0 END As Local_Debit"
        strSql &= vbCrLf & "    ,CASE FinMonthlyCloseDetail.CloseFinItemDRType WHEN 1 THEN FinMonthlyCloseDetail.CloseInitAmt Else 0 END AS Local_Credit"
        strSql &= vbCrLf & "    ,MTFinItem.FinItemCDType"
        strSql &= vbCrLf & "    ,MTFinItem.FinItemType"
        strSql &= vbCrLf & "    ,MTFinItem.DebitCreditFlag    "
        strSql &= vbCrLf & "From"
        ' The Inner Join drops close rows whose CloseFinItem has no MTFinItem record.
        strSql &= vbCrLf & "	FinMonthlyCloseDetail Inner Join MTFinItem"
        strSql &= vbCrLf & "	On FinMonthlyCloseDetail.CloseFinItem = MTFinItem.FinItemNo"
        strSql &= vbCrLf & "Where " & vbCrLf & "	1 = 1 "
        strSql = G_objService.SB_AddSQLString(strSql, strAttSQL_Before)
        strSql &= vbCrLf & vbTab & ""
        ' UNION ALL pairs columns by position and keeps duplicates. Both Select lists must
        ' therefore keep the same 17 columns in the same order, or values land under the wrong
        ' names.
        strSql &= vbCrLf & "Union All"
        strSql &= vbCrLf & "Select"
        strSql &= vbCrLf & "	0 As BeginFlag"
        ' Style 120 formats the date as yyyy-mm-dd, and varchar(7) keeps only the year and month,
        ' so 2023-03-15 becomes '2023-03'.
        strSql &= vbCrLf & "	,CONVERT(varchar(7),FinVoucher.VoucherDate,120) As YM"
        strSql &= vbCrLf & "	,FinVoucherFee.FinFeeTypeNo As FinItemNo"
        strSql &= vbCrLf & "	,FinVoucherFee.CurrencyType As Currency"
        strSql &= vbCrLf & "	,FinVoucherFee.VouDepartmentNo As VouDepartment"
        strSql &= vbCrLf & "	,FinVoucherFee.VouSessionNo As VouSession"
        strSql &= vbCrLf & "	,FinVoucherFee.VouUserNo As VouUser"
        strSql &= vbCrLf & "	,FinVoucherFee.VouCostCenterNo As VouCostObject"
        strSql &= vbCrLf & "	,FinVoucherFee.VouObjectNo As VouObject"
        strSql &= vbCrLf & "	,FinVoucherFee.FinItemProjectType As VouProject"
        ' Original-currency amounts are split by CreditDebitType the same way the close half
        ' splits by CloseFinItemDRType.
        strSql &= vbCrLf & "	,CASE FinVoucherFee.CreditDebitType WHEN 0 THEN FinVoucherFee.FeeAmount Else 0 END AS Original_Debit"
        strSql &= vbCrLf & "	,CASE FinVoucherFee.CreditDebitType WHEN 1 THEN FinVoucherFee.FeeAmount Else 0 END AS Original_Credit"
        ' Local amounts are taken directly from the stored debit and credit fee columns rather
        ' than routed by type.
        strSql &= vbCrLf & "	,FinVoucherFee.VouDebitFee As Local_Debit"
        strSql &= vbCrLf & "	,FinVoucherFee.VouCreditFee AS Local_Credit"
        strSql &= vbCrLf & "	,MTFinItem.FinItemCDType"
        strSql &= vbCrLf & "    ,MTFinItem.FinItemType"
        strSql &= vbCrLf & "    ,MTFinItem.DebitCreditFlag "
        strSql &= vbCrLf & "From"
        ' Fee lines need both a parent voucher (for the date) and a matching MTFinItem row. Lines
        ' missing either are excluded.
        strSql &= vbCrLf & "	FinVoucherFee INNER JOIN FinVoucher"
        strSql &= vbCrLf & "	On FinVoucherFee.VoucherID = FinVoucher.VoucherID"
        strSql &= vbCrLf & "	Inner Join MTFinItem"
        strSql &= vbCrLf & "	On FinVoucherFee.FinFeeTypeNo = MTFinItem.FinItemNo"
        strSql &= vbCrLf & "Where " & vbCrLf & "	1 = 1 "
        strSql = G_objService.SB_AddSQLString(strSql, strAttSQL_Current)

        ' The second argument matches every other query in this class. The combined Select runs in
        ' a single call.
        _GETReport_BMS_DataBasic_SubjectBalance = G_objService.DB_ExecSelectSQLTable(strSql, False)

    End Function

End Class
