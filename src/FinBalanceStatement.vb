' Gathers balance-statement rows for the FinBalanceStatement service by composing SQL text and
' running it through G_objService.DB_ExecSelectSQLTable. Six lookup functions fetch code-and-name
' rows from master tables, or, called with no keys, return an empty table of the same shape built
' locally without a query. Two private builders union opening amounts from FinMonthlyCloseDetail
' with period postings from FinVoucherFee, grouped by finance item plus whichever analysis
' dimensions the integer flags switch on; one keeps currencies apart, the other merges them. Two
' small helpers convert between an item level and its code length.
Imports System.Collections.Generic
Imports Newtonsoft.JSON
Imports System.Web.HttpUtility
Imports System.Math

Imports AWSysBase
Imports AWFMSMainBase
Imports AWSysPrevlige


''' <summary>
''' s103 Svc Object (s103报表服务类对象) <para></para>
''' Its Method (该对象下所有的过程) <para></para>
''' The Common Function (所有可调用的公共函数,外部可调用) <para></para>
''' The Sub with "BMS_" Prefix is Inside Public Sub (所有BMS_打头的,是外部可调用的公共过程)  <para></para>
''' The Sub with "BMC_" Prefix is Outside call the Sub (所有BMC_打头的,是外部可调用的公共过程)  <para></para>
''' The Sub with "CS_" Prefix is Inside Call The OutSide Sub (所有CS_打头的是在本对象内部调用) <para></para>
''' </summary>
''' <remarks> Renewal history information（修改履历）<para></para>
''' [Coder（作成）]2015/10/27<para></para>
''' [Reviewer（レビューア）]<para></para>
''' </remarks>
Partial Public Class FinBalanceStatement
    Inherits SvcHBill

#Region " Common Property (公共属性) "

    ''' <summary>
    ''' Result Message (返回消息)
    ''' </summary> 
    Public Property Message As String = ""

#End Region '#Region " Common Property (公共属性) "






#Region "Private Sub & Func(内部过程，以CS_打头)"

    ''' <summary>
    ''' Get Object (获得试算表对象数据)  <para></para>
    ''' </summary>
    ''' <remarks><para></para>
    ''' [Coder（作成）]2015/10/27<para></para>
    ''' [Reviewer（レビューア）]<para></para>
    ''' </remarks>
    Friend Function GET_MTObject(ByVal ParamArray arrObjectNo() As String) As DataTable
        ' Returns MTObject rows matching any of the given object numbers as ObjectNo plus
        ' ObjectNameC, with a null name turned into ''. Called with no arguments it returns an
        ' empty table with those two string columns instead and never queries, so both paths give
        ' callers the same column names.
        Dim dtReturn As DataTable = Nothing
        Dim strSQL As String

        '如果求取表结构
        If arrObjectNo.Length = 0 Then
            dtReturn = New DataTable
            ' Default values of '' let a caller add a row and fill only ObjectNo without leaving
            ' ObjectNameC null, matching what the ISNULL in the query path returns.
            dtReturn.Columns.AddRange(New DataColumn() {
                New DataColumn With {.ColumnName = "ObjectNo", .DataType = GetType(String), .DefaultValue = ""},
                New DataColumn With {.ColumnName = "ObjectNameC", .DataType = GetType(String), .DefaultValue = ""}})
            Return dtReturn
        End If

        '如果取表结构以外
        strSQL = ""
        strSQL = strSQL & vbNewLine & "Select"
        strSQL = strSQL & vbNewLine & "	MTObject.ObjectNo"
        strSQL = strSQL & vbNewLine & "	,ISNULL(MTObject.ObjectNameC,'') As 'ObjectNameC'"
        strSQL = strSQL & vbNewLine & "From"
        strSQL = strSQL & vbNewLine & "	MTObject"
        strSQL = strSQL & vbNewLine & "Where"
        strSQL = strSQL & vbNewLine & "	("
        ' UBound gives the last index, so the loop visits every key once. The first key is written
        ' bare and each later one is prefixed with Or, so ("A","B") yields ObjectNo = 'A' Or
        ' ObjectNo = 'B' inside the parentheses; a repeated key only repeats a term and does not
        ' duplicate rows.
        For intindex As Integer = 0 To UBound(arrObjectNo, 1)
            If intindex = 0 Then
                ' Each key goes through SB_FormatSQLString before being wrapped in single quotes,
                ' so keys are compared as string literals.
                strSQL = strSQL & vbNewLine & "    MTObject.ObjectNo = '" & G_objService.SB_FormatSQLString(arrObjectNo(intindex)) & "'"
            Else
                strSQL = strSQL & vbNewLine & "	Or MTObject.ObjectNo = '" & G_objService.SB_FormatSQLString(arrObjectNo(intindex)) & "'"
            End If
        Next
        ' Closes the parenthesis opened before the loop; the loop runs at least once because the
        ' empty case already returned, so the parentheses never enclose an empty condition.
        strSQL = strSQL & vbNewLine & "	)"

        ' Keys with no MTObject row contribute no row, so the result can hold fewer rows than
        ' keys, and rows come in database order, not argument order.
        dtReturn = G_objService.DB_ExecSelectSQLTable(strSQL, False)

        Return dtReturn
    End Function

    ''' <summary>
    ''' Get Const Data (获得分类常量)  <para></para>
    ''' </summary>
    ''' <remarks><para></para>
    ''' [Coder（作成）]2015/10/27<para></para>
    ''' [Reviewer（レビューア）]<para></para>
    ''' </remarks>
    Friend Function GET_Const(ByVal lConverIdx As Integer) As DataTable
        ' Returns every SysConst row for one ConvertIdx as ConstValue plus three language text
        ' columns, nulls replaced by ''. Unlike the lookups around it there is no schema-only
        ' branch: it always queries, and an index with no entries gives an empty table.
        Dim dtReturn As DataTable = Nothing
        Dim strSQL As String

        strSQL = ""
        strSQL = strSQL & vbNewLine & "Select"
        strSQL = strSQL & vbNewLine & "	SysConst.ConstValue"
        strSQL = strSQL & vbNewLine & "	,ISNULL(SysConst.Language0,'') As 'Language0'"
        strSQL = strSQL & vbNewLine & "	,ISNULL(SysConst.Language1,'') As 'Language1'"
        strSQL = strSQL & vbNewLine & "	,ISNULL(SysConst.Language2,'') As 'Language2'"
        strSQL = strSQL & vbNewLine & "From"
        strSQL = strSQL & vbNewLine & "	SysConst"
        strSQL = strSQL & vbNewLine & "Where"
        ' The integer is concatenated without quotes, so ConvertIdx is compared as a number.
        strSQL = strSQL & vbNewLine & "	SysConst.ConvertIdx = " & lConverIdx

        dtReturn = G_objService.DB_ExecSelectSQLTable(strSQL, False)

        Return dtReturn
    End Function

    ''' <summary>
    ''' Get MTEmployee Data (获得职员的描述)  <para></para>
    ''' </summary>
    ''' <remarks><para></para>
    ''' [Coder（作成）]2015/10/27<para></para>
    ''' [Reviewer（レビューア）]<para></para>
    ''' </remarks>
    Friend Function GET_MTEmployee(ByVal ParamArray arrEmployee() As String) As DataTable
        ' Same pattern as GET_MTObject over MTEmployee: no arguments give an empty
        ' EmployeeNo/EmployeeNameC table, otherwise one row per matching employee number with a
        ' null name read as ''.
        Dim dtReturn As DataTable = Nothing
        Dim strSQL As String

        '如果求取表结构
        If arrEmployee.Length = 0 Then
            dtReturn = New DataTable
            dtReturn.Columns.AddRange(New DataColumn() {
                New DataColumn With {.ColumnName = "EmployeeNo", .DataType = GetType(String), .DefaultValue = ""},
                New DataColumn With {.ColumnName = "EmployeeNameC", .DataType = GetType(String), .DefaultValue = ""}})
            Return dtReturn
        End If

        '如果取表结构以外
        strSQL = ""
        strSQL = strSQL & vbNewLine & "Select"
        strSQL = strSQL & vbNewLine & "	MTEmployee.EmployeeNo"
        strSQL = strSQL & vbNewLine & "	,ISNULL(MTEmployee.EmployeeNameC,'') As 'EmployeeNameC'"
        strSQL = strSQL & vbNewLine & "From"
        strSQL = strSQL & vbNewLine & "	MTEmployee"
        strSQL = strSQL & vbNewLine & "Where"
        strSQL = strSQL & vbNewLine & "	("
        ' Builds the Or chain the same way as the object lookup; keeping the first term without Or
        ' is what makes the parenthesised condition valid.
        For intindex As Integer = 0 To UBound(arrEmployee, 1)
            If intindex = 0 Then
                strSQL = strSQL & vbNewLine & "	MTEmployee.EmployeeNo = '" & G_objService.SB_FormatSQLString(arrEmployee(intindex)) & "'"
            Else
                strSQL = strSQL & vbNewLine & "	Or MTEmployee.EmployeeNo = '" & G_objService.SB_FormatSQLString(arrEmployee(intindex)) & "'"
            End If
        Next
        strSQL = strSQL & vbNewLine & "	)"

        dtReturn = G_objService.DB_ExecSelectSQLTable(strSQL, False)

        Return dtReturn
    End Function

    ''' <summary>
    ''' Get MTDepartment Data (获得部门的描述)  <para></para>
    ''' </summary>
    ''' <remarks><para></para>
    ''' [Coder（作成）]2015/10/27<para></para>
    ''' [Reviewer（レビューア）]<para></para>
    ''' </remarks>
    Friend Function GET_MTDepartment(ByVal ParamArray arrDepartmentNo() As String) As DataTable
        ' Same pattern over MTDepartment: no arguments give an empty DepartmentNo/DepartmentNameC
        ' table, otherwise one row per matching department number with a null name read as ''.
        Dim dtReturn As DataTable = Nothing
        Dim strSQL As String

        '如果求取表结构
        If arrDepartmentNo.Length = 0 Then
            dtReturn = New DataTable
            dtReturn.Columns.AddRange(New DataColumn() {
                New DataColumn With {.ColumnName = "DepartmentNo", .DataType = GetType(String), .DefaultValue = ""},
                New DataColumn With {.ColumnName = "DepartmentNameC", .DataType = GetType(String), .DefaultValue = ""}})
            Return dtReturn
        End If

        '如果取表结构以外
        strSQL = ""
        strSQL = strSQL & vbNewLine & "Select"
        strSQL = strSQL & vbNewLine & "	MTDepartment.DepartmentNo"
        strSQL = strSQL & vbNewLine & "	,ISNULL(MTDepartment.DepartmentNameC,'') As 'DepartmentNameC'"
        strSQL = strSQL & vbNewLine & "From"
        strSQL = strSQL & vbNewLine & "	MTDepartment"
        strSQL = strSQL & vbNewLine & "Where"
        strSQL = strSQL & vbNewLine & "	("
        ' Keys are matched exactly against DepartmentNo, one equality per key joined by Or.
        For intindex As Integer = 0 To UBound(arrDepartmentNo, 1)
            If intindex = 0 Then
                strSQL = strSQL & vbNewLine & "	MTDepartment.DepartmentNo = '" & G_objService.SB_FormatSQLString(arrDepartmentNo(intindex)) & "'"
            Else
                strSQL = strSQL & vbNewLine & "	Or MTDepartment.DepartmentNo = '" & G_objService.SB_FormatSQLString(arrDepartmentNo(intindex)) & "'"
            End If
        Next
        strSQL = strSQL & vbNewLine & "	)"

        dtReturn = G_objService.DB_ExecSelectSQLTable(strSQL, False)

        Return dtReturn
    End Function

    ''' <summary>
    ''' Get MTSection Data (获得课的描述)  <para></para>
    ''' </summary>
    ''' <remarks><para></para>
    ''' [Coder（作成）]2015/10/27<para></para>
    ''' [Reviewer（レビューア）]<para></para>
    ''' </remarks>
    Friend Function GET_MTSection(ByVal ParamArray arrSectionNo() As String) As DataTable
        ' Same pattern over MTSection: no arguments give an empty SectionNo/SectionNameC table,
        ' otherwise one row per matching section number with a null name read as ''.
        Dim dtReturn As DataTable = Nothing
        Dim strSQL As String

        '如果求取表结构
        If arrSectionNo.Length = 0 Then
            dtReturn = New DataTable
            dtReturn.Columns.AddRange(New DataColumn() {
                New DataColumn With {.ColumnName = "SectionNo", .DataType = GetType(String), .DefaultValue = ""},
                New DataColumn With {.ColumnName = "SectionNameC", .DataType = GetType(String), .DefaultValue = ""}})
            Return dtReturn
        End If

        '如果取表结构以外
        strSQL = ""
        strSQL = strSQL & vbNewLine & "Select"
        strSQL = strSQL & vbNewLine & "	MTSection.SectionNo"
        strSQL = strSQL & vbNewLine & "	,ISNULL(MTSection.SectionNameC,'') As 'SectionNameC'"
        strSQL = strSQL & vbNewLine & "From"
        strSQL = strSQL & vbNewLine & "	MTSection"
        strSQL = strSQL & vbNewLine & "Where"
        strSQL = strSQL & vbNewLine & "	("
        ' Keys are matched exactly against SectionNo, one equality per key joined by Or.
        For intindex As Integer = 0 To UBound(arrSectionNo, 1)
            If intindex = 0 Then
                strSQL = strSQL & vbNewLine & "	MTSection.SectionNo = '" & G_objService.SB_FormatSQLString(arrSectionNo(intindex)) & "'"
            Else
                strSQL = strSQL & vbNewLine & "	Or MTSection.SectionNo = '" & G_objService.SB_FormatSQLString(arrSectionNo(intindex)) & "'"
            End If
        Next
        strSQL = strSQL & vbNewLine & "	)"

        dtReturn = G_objService.DB_ExecSelectSQLTable(strSQL, False)

        Return dtReturn
    End Function

    ''' <summary>
    ''' Get MTProfitCenter Data (获得利益中心的描述)  <para></para>
    ''' </summary>
    ''' <remarks><para></para>
    ''' [Coder（作成）]2015/10/27<para></para>
    ''' [Reviewer（レビューア）]<para></para>
    ''' </remarks>
    Friend Function GET_MTProfitCenter(ByVal ParamArray arrProfitCenterNo() As String) As DataTable
        ' Same pattern over MTProfitCenter: no arguments give an empty
        ' ProfitCenterNo/ProfitCenterNameC table, otherwise one row per matching profit center
        ' number with a null name read as ''.
        Dim dtReturn As DataTable = Nothing
        Dim strSQL As String

        '如果求取表结构
        If arrProfitCenterNo.Length = 0 Then
            dtReturn = New DataTable
            dtReturn.Columns.AddRange(New DataColumn() {
                New DataColumn With {.ColumnName = "ProfitCenterNo", .DataType = GetType(String), .DefaultValue = ""},
                New DataColumn With {.ColumnName = "ProfitCenterNameC", .DataType = GetType(String), .DefaultValue = ""}})
            Return dtReturn
        End If

        '如果取表结构以外
        strSQL = ""
        strSQL = strSQL & vbNewLine & "Select"
        strSQL = strSQL & vbNewLine & "	MTProfitCenter.ProfitCenterNo"
        strSQL = strSQL & vbNewLine & "	,ISNULL(MTProfitCenter.ProfitCenterNameC,'') As 'ProfitCenterNameC'"
        strSQL = strSQL & vbNewLine & "From"
        strSQL = strSQL & vbNewLine & "	MTProfitCenter"
        strSQL = strSQL & vbNewLine & "Where"
        strSQL = strSQL & vbNewLine & "	("
        ' Keys are matched exactly against ProfitCenterNo, one equality per key joined by Or.
        For intindex As Integer = 0 To UBound(arrProfitCenterNo, 1)
            If intindex = 0 Then
                strSQL = strSQL & vbNewLine & "	MTProfitCenter.ProfitCenterNo = '" & G_objService.SB_FormatSQLString(arrProfitCenterNo(intindex)) & "'"
            Else
                strSQL = strSQL & vbNewLine & "	Or MTProfitCenter.ProfitCenterNo = '" & G_objService.SB_FormatSQLString(arrProfitCenterNo(intindex)) & "'"
            End If
        Next
        strSQL = strSQL & vbNewLine & "	)"

        dtReturn = G_objService.DB_ExecSelectSQLTable(strSQL, False)

        Return dtReturn
    End Function

    ''' <summary>
    ''' Get MTFinItem Data (获得会计项目)  <para></para>
    ''' </summary>
    ''' <remarks><para></para>
    ''' [Coder（作成）]2015/10/27<para></para>
    ''' [Reviewer（レビューア）]<para></para>
    ''' </remarks>
    Friend Function GET_MTFinItem(ByVal ParamArray arrFinItemNo() As String) As DataTable
        ' Looks up finance items and returns six columns: number, name, a level text,
        ' FinItemCDType, FinItemNewNameC and DebitCreditFlag. The no-argument branch builds all
        ' six as empty string columns, while the query path wraps only the name and level in
        ' ISNULL, so the last three can come back null.
        Dim dtReturn As DataTable = Nothing
        Dim strSQL As String

        '如果求取表结构
        If arrFinItemNo.Length = 0 Then
            dtReturn = New DataTable
            dtReturn.Columns.AddRange(New DataColumn() {
                New DataColumn With {.ColumnName = "FinItemNo", .DataType = GetType(String), .DefaultValue = ""},
                New DataColumn With {.ColumnName = "FinItemNameC", .DataType = GetType(String), .DefaultValue = ""},
                New DataColumn With {.ColumnName = "FinItemLevel", .DataType = GetType(String), .DefaultValue = ""},
                New DataColumn With {.ColumnName = "FinItemCDType", .DataType = GetType(String), .DefaultValue = ""},
                New DataColumn With {.ColumnName = "FinItemNewNameC", .DataType = GetType(String), .DefaultValue = ""},
                New DataColumn With {.ColumnName = "DebitCreditFlag", .DataType = GetType(String), .DefaultValue = ""}})
            Return dtReturn
        End If

        '如果取表结构以外
        strSQL = ""
        strSQL = strSQL & vbNewLine & "Select"
        strSQL = strSQL & vbNewLine & "	MTFinItem.FinItemNo"
        strSQL = strSQL & vbNewLine & "	,ISNULL(MTFinItem.FinItemNameC,'') As 'FinItemNameC'"
        ' The FinItemLevel column returned is not the item's stored level but the Language1 text
        ' of the SysConst entry matched on it; with no matching entry the Left Join yields null,
        ' turned into '' here.
        strSQL = strSQL & vbNewLine & "	,ISNULL(SysConst.Language1,'') As 'FinItemLevel'"
        strSQL = strSQL & vbNewLine & "	,MTFinItem.FinItemCDType"
        strSQL = strSQL & vbNewLine & "	,MTFinItem.FinItemNewNameC"
        strSQL = strSQL & vbNewLine & "	,MTFinItem.DebitCreditFlag"
        strSQL = strSQL & vbNewLine & "From"
        ' Left Join keeps every requested item even when its level has no SysConst entry; the
        ' ConvertIdx test sits in the On clause because in the Where clause it would drop those
        ' unmatched items.
        strSQL = strSQL & vbNewLine & "	MTFinItem Left Join SysConst"
        strSQL = strSQL & vbNewLine & "	On SysConst.ConvertIdx = 7000211"
        strSQL = strSQL & vbNewLine & "	And MTFinItem.FinItemLevel = SysConst.ConstValue"
        strSQL = strSQL & vbNewLine & "Where"
        strSQL = strSQL & vbNewLine & "	("
        For intindex As Integer = 0 To UBound(arrFinItemNo, 1)
            If intindex = 0 Then
                strSQL = strSQL & vbNewLine & "	MTFinItem.FinItemNo = '" & G_objService.SB_FormatSQLString(arrFinItemNo(intindex)) & "'"
            Else
                strSQL = strSQL & vbNewLine & "	Or MTFinItem.FinItemNo = '" & G_objService.SB_FormatSQLString(arrFinItemNo(intindex)) & "'"
            End If
        Next
        strSQL = strSQL & vbNewLine & "	)"

        dtReturn = G_objService.DB_ExecSelectSQLTable(strSQL, False)

        Return dtReturn
    End Function

    ''' <summary>
    ''' Get FinItemNo Length (获得科目长度)  <para></para>
    ''' </summary>
    ''' <remarks><para></para>
    ''' [Coder（作成）]2015/10/27<para></para>
    ''' [Reviewer（レビューア）]<para></para>
    ''' </remarks>
    Private Function GET_FinItemNoLen(ByVal lFinItemLevel As Integer) As Integer

        ' Maps a level to a code length of two characters per level plus two: level 0 gives 2,
        ' level 2 gives (2+1)*2 = 6. No range check is made, so level -1 gives 0.
        Return (lFinItemLevel + 1) * 2

    End Function

    ''' <summary>
    ''' Get FinItem Level (获得科目的层级)  <para></para>
    ''' </summary>
    ''' <remarks><para></para>
    ''' [Coder（作成）]2015/10/27<para></para>
    ''' [Reviewer（レビューア）]<para></para>
    ''' </remarks>
    Private Function GET_FinItemLevel(ByVal lFinItemNoLen As Integer) As Integer

        ' Inverse of GET_FinItemNoLen for even lengths: 6 gives 6/2-1 = 2. The / operator yields a
        ' Double and CInt rounds half to even, so an odd length such as 5 gives 1.5, then 2, and 7
        ' gives 2.5, then 2.
        Return CInt((lFinItemNoLen / 2) - 1)

    End Function

    ''' <summary>
    ''' Get Blance Statement Data Sum Source (获得试算表初始数据)  <para></para>
    ''' </summary>
    ''' <remarks><para></para>
    ''' [Coder（作成）]2015/9/25<para></para>
    ''' [Reviewer（レビューア）]<para></para>
    ''' </remarks>
    Private Function _BMS_THREE_CUR_BalanceBasic(ByVal strAttSQL_Before As String _
                                                , ByVal strAttSQL_Current As String _
                                                , ByVal lDepartment As Integer _
                                                , ByVal lSession As Integer _
                                                , ByVal lUser As Integer _
                                                , ByVal lCostCenter As Integer _
                                                , ByVal lOjbect As Integer _
                                                , ByVal FinItemProjectType As Integer) As DataTable
        ' Builds one UNION ALL query: the first half (BeginFlag 1) totals opening amounts from
        ' FinMonthlyCloseDetail filtered by strAttSQL_Before, the second half (BeginFlag 0) totals
        ' postings from FinVoucherFee filtered by strAttSQL_Current. Both halves group by finance
        ' item and currency plus each dimension whose flag equals 1, so each row is one item,
        ' currency and dimension combination from one source; the two sources are not added
        ' together here.
        Dim strSQL As String = ""

        strSQL = strSQL & vbNewLine & "Select"
        ' BeginFlag lets the consumer tell opening rows (1) from posting rows (0) after the union,
        ' since both halves otherwise share one column layout.
        strSQL = strSQL & vbNewLine & "	1 As BeginFlag"
        strSQL = strSQL & vbNewLine & "	,CloseFinItem As FinItemNo"
        strSQL = strSQL & vbNewLine & "    ,CloseCurrency As Currency"
        ' Each flag is compared with = 1 only; 0, 2 or any other value leaves the dimension out. A
        ' dimension appears in both halves' Select and Group By in the same position, as UNION ALL
        ' needs equal column count and order: with only lDepartment = 1 each row holds BeginFlag,
        ' FinItemNo, Currency, VouDepartment, then the four sums and three item columns.
        If lDepartment = 1 Then
            strSQL = strSQL & vbNewLine & "    ,CloseDepartment As VouDepartment"
        End If
        If lSession = 1 Then
            strSQL = strSQL & vbNewLine & "    ,CloseSession As VouSession"
        End If
        If lUser = 1 Then
            strSQL = strSQL & vbNewLine & "    ,CloseUser As VouUser"
        End If
        If lCostCenter = 1 Then
            strSQL = strSQL & vbNewLine & "    ,CloseCostCenter As VouCostObject"
        End If
        If lOjbect = 1 Then
            strSQL = strSQL & vbNewLine & "    ,CloseObject As VouObject"
        End If
        If FinItemProjectType = 1 Then
            ' FinItemProjectType is written unqualified in both the Select and the Group By of
            ' this half, and is aliased VouProject to line up with the posting half.
            strSQL = strSQL & vbNewLine & "    ,FinItemProjectType As VouProject"
        End If
        ' Opening amounts are split by CloseFinItemDRType: 0 adds to the debit sums, 1 to the
        ' credit sums, any other value to neither. Original columns total CloseInitOrgAmt and
        ' local columns CloseInitAmt; e.g. two type-0 rows with local 100 and 50 and one type-1
        ' row with local 30 give Local_Debit 150 and Local_Credit 30.
        strSQL = strSQL & vbNewLine & "    ,sum(CASE FinMonthlyCloseDetail.CloseFinItemDRType WHEN 0 THEN FinMonthlyCloseDetail.CloseInitOrgAmt Else 0 END) AS Original_Debit"
        strSQL = strSQL & vbNewLine & "    ,sum(CASE FinMonthlyCloseDetail.CloseFinItemDRType WHEN 1 THEN FinMonthlyCloseDetail.CloseInitOrgAmt Else 0 END) AS Original_Credit"
        strSQL = strSQL & vbNewLine & "    ,sum(CASE FinMonthlyCloseDetail.CloseFinItemDRType WHEN 0 THEN FinMonthlyCloseDetail.CloseInitAmt Else 0 END) As Local_Debit"
        strSQL = strSQL & vbNewLine & "    ,sum(CASE FinMonthlyCloseDetail.CloseFinItemDRType WHEN 1 THEN FinMonthlyCloseDetail.CloseInitAmt Else 0 END) AS Local_Credit"
        ' Item attributes from MTFinItem are selected without aggregation, which is why they also
        ' appear in the Group By.
        strSQL = strSQL & vbNewLine & "    ,MTFinItem.FinItemCDType"
        strSQL = strSQL & vbNewLine & "    ,MTFinItem.FinItemType"
        strSQL = strSQL & vbNewLine & "    ,MTFinItem.DebitCreditFlag    "
        strSQL = strSQL & vbNewLine & "From"
        ' Inner Join drops opening rows whose CloseFinItem has no MTFinItem row.
        strSQL = strSQL & vbNewLine & "	FinMonthlyCloseDetail Inner Join MTFinItem"
        strSQL = strSQL & vbNewLine & "	On FinMonthlyCloseDetail.CloseFinItem = MTFinItem.FinItemNo"
        strSQL = strSQL & vbNewLine & "Where "
        strSQL = strSQL & vbNewLine & "	1 = 1 "
        ' The caller's filter is appended straight after 1 = 1, so it must be empty or start with
        ' a connective such as And; an empty string keeps every closing row.
        strSQL = strSQL & strAttSQL_Before
        ' The Group By must list every non-aggregated column of this half; the optional dimensions
        ' are appended below with leading commas in the same order as in the Select.
        strSQL = strSQL & vbNewLine & " group by CloseFinItem,CloseCurrency,MTFinItem.FinItemCDType,MTFinItem.FinItemType,MTFinItem.DebitCreditFlag "
        If lDepartment = 1 Then
            strSQL = strSQL & vbNewLine & "    ,CloseDepartment"
        End If
        If lSession = 1 Then
            strSQL = strSQL & vbNewLine & "    ,CloseSession"
        End If
        If lUser = 1 Then
            strSQL = strSQL & vbNewLine & "    ,CloseUser"
        End If
        If lCostCenter = 1 Then
            strSQL = strSQL & vbNewLine & "    ,CloseCostCenter"
        End If
        If lOjbect = 1 Then
            strSQL = strSQL & vbNewLine & "    ,CloseObject"
        End If
        If FinItemProjectType = 1 Then
            strSQL = strSQL & vbNewLine & "    ,FinItemProjectType"
        End If
        ' The posting half below follows the same column layout so its columns line up
        ' positionally with the opening half.
        strSQL = strSQL & vbNewLine & "	"
        strSQL = strSQL & vbNewLine & "Union All"
        strSQL = strSQL & vbNewLine & "Select"
        strSQL = strSQL & vbNewLine & "	0 As BeginFlag"
        strSQL = strSQL & vbNewLine & "	,FinVoucherFee.FinFeeTypeNo As FinItemNo"
        strSQL = strSQL & vbNewLine & "	,FinVoucherFee.CurrencyType As Currency"
        If lDepartment = 1 Then
            strSQL = strSQL & vbNewLine & "	,FinVoucherFee.VouDepartmentNo As VouDepartment"
        End If
        If lSession = 1 Then
            strSQL = strSQL & vbNewLine & "	,FinVoucherFee.VouSessionNo As VouSession"
        End If
        If lUser = 1 Then
            strSQL = strSQL & vbNewLine & "	,FinVoucherFee.VouUserNo As VouUser"
        End If
        If lCostCenter = 1 Then
            strSQL = strSQL & vbNewLine & "	,FinVoucherFee.VouCostCenterNo As VouCostObject"
        End If
        If lOjbect = 1 Then
            strSQL = strSQL & vbNewLine & "	,FinVoucherFee.VouObjectNo As VouObject"
        End If
        If FinItemProjectType = 1 Then
            strSQL = strSQL & vbNewLine & "	,FinVoucherFee.FinItemProjectType As VouProject"
        End If
        ' Posting original amounts come from FeeAmount split by CreditDebitType 0 (debit) or 1
        ' (credit), while local amounts take the separate VouDebitFee and VouCreditFee columns
        ' without any type test.
        strSQL = strSQL & vbNewLine & "	,sum(CASE FinVoucherFee.CreditDebitType WHEN 0 THEN FinVoucherFee.FeeAmount Else 0 END) AS Original_Debit"
        strSQL = strSQL & vbNewLine & "	,sum(CASE FinVoucherFee.CreditDebitType WHEN 1 THEN FinVoucherFee.FeeAmount Else 0 END) AS Original_Credit"
        strSQL = strSQL & vbNewLine & "	,sum(FinVoucherFee.VouDebitFee) As Local_Debit"
        strSQL = strSQL & vbNewLine & "	,sum(FinVoucherFee.VouCreditFee) AS Local_Credit"
        strSQL = strSQL & vbNewLine & "	,MTFinItem.FinItemCDType"
        strSQL = strSQL & vbNewLine & "    ,MTFinItem.FinItemType"
        strSQL = strSQL & vbNewLine & "    ,MTFinItem.DebitCreditFlag "
        strSQL = strSQL & vbNewLine & "From"
        ' Joining FinVoucher keeps only fees whose VoucherID has a voucher row and makes
        ' FinVoucher columns available to strAttSQL_Current.
        strSQL = strSQL & vbNewLine & "	FinVoucherFee INNER JOIN FinVoucher"
        strSQL = strSQL & vbNewLine & "	On FinVoucherFee.VoucherID = FinVoucher.VoucherID"
        strSQL = strSQL & vbNewLine & "	Inner Join MTFinItem"
        strSQL = strSQL & vbNewLine & "	On FinVoucherFee.FinFeeTypeNo = MTFinItem.FinItemNo"
        strSQL = strSQL & vbNewLine & "Where "
        strSQL = strSQL & vbNewLine & "	1 = 1 "
        ' Same rule as strAttSQL_Before: appended after 1 = 1, so empty or starting with a
        ' connective.
        strSQL = strSQL & strAttSQL_Current
        ' Group By mirrors this half's Select; a dimension added to one half must be added in all
        ' four places (two Selects, two Group Bys) in the same order.
        strSQL = strSQL & vbNewLine & " group by FinVoucherFee.FinFeeTypeNo,FinVoucherFee.CurrencyType,MTFinItem.FinItemCDType,MTFinItem.FinItemType,MTFinItem.DebitCreditFlag "
        If lDepartment = 1 Then
            strSQL = strSQL & vbNewLine & "	,FinVoucherFee.VouDepartmentNo"
        End If
        If lSession = 1 Then
            strSQL = strSQL & vbNewLine & "	,FinVoucherFee.VouSessionNo"
        End If
        If lUser = 1 Then
            strSQL = strSQL & vbNewLine & "	,FinVoucherFee.VouUserNo"
        End If
        If lCostCenter = 1 Then
            strSQL = strSQL & vbNewLine & "	,FinVoucherFee.VouCostCenterNo"
        End If
        If lOjbect = 1 Then
            strSQL = strSQL & vbNewLine & "	,FinVoucherFee.VouObjectNo"
        End If
        If FinItemProjectType = 1 Then
            strSQL = strSQL & vbNewLine & "	,FinVoucherFee.FinItemProjectType"
        End If

        ' No Order By is added, so row order is whatever the database returns.
        Return G_objService.DB_ExecSelectSQLTable(strSQL, False)

    End Function

    ''' <summary>
    ''' Get Blance Statement Data Sum Source (获得试算表初始数据)  <para></para>
    ''' </summary>
    ''' <remarks><para></para>
    ''' [Coder（作成）]2015/9/25<para></para>
    ''' [Reviewer（レビューア）]<para></para>
    ''' </remarks>
    Private Function _BMS_THREE_BalanceBasic(ByVal strAttSQL_Before As String _
                                            , ByVal strAttSQL_Current As String _
                                            , ByVal lDepartment As Integer _
                                            , ByVal lSession As Integer _
                                            , ByVal lUser As Integer _
                                            , ByVal lCostCenter As Integer _
                                            , ByVal lOjbect As Integer _
                                            , ByVal FinItemProjectType As Integer) As DataTable
        ' Same UNION ALL shape, parameters and column layout as _BMS_THREE_CUR_BalanceBasic, but
        ' currency is dropped from every Group By and the Currency column is the literal 99 in
        ' both halves, so all currencies of an item and dimension combination fall into one row
        ' per source.
        Dim strSQL As String = ""

        strSQL = strSQL & vbNewLine & "Select"
        strSQL = strSQL & vbNewLine & "	1 As BeginFlag"
        strSQL = strSQL & vbNewLine & "	,CloseFinItem As FinItemNo"
        ' Both halves must emit the same literal so their Currency columns agree after the union.
        strSQL = strSQL & vbNewLine & "	,99 as Currency"
        If lDepartment = 1 Then
            strSQL = strSQL & vbNewLine & "    ,CloseDepartment As VouDepartment"
        End If
        If lSession = 1 Then
            strSQL = strSQL & vbNewLine & "    ,CloseSession As VouSession"
        End If
        If lUser = 1 Then
            strSQL = strSQL & vbNewLine & "    ,CloseUser As VouUser"
        End If
        If lCostCenter = 1 Then
            strSQL = strSQL & vbNewLine & "    ,CloseCostCenter As VouCostObject"
        End If
        If lOjbect = 1 Then
            strSQL = strSQL & vbNewLine & "    ,CloseObject As VouObject"
        End If
        If FinItemProjectType = 1 Then
            strSQL = strSQL & vbNewLine & "    ,FinItemProjectType As VouProject"
        End If
        ' All four sums here take the local CloseInitAmt, so Original_Debit equals Local_Debit and
        ' Original_Credit equals Local_Credit in every opening row; e.g. an item with opening
        ' debits of local 700 in one currency and 300 in another gives one row with both debit
        ' columns 1000.
        strSQL = strSQL & vbNewLine & "    ,sum(CASE FinMonthlyCloseDetail.CloseFinItemDRType WHEN 0 THEN FinMonthlyCloseDetail.CloseInitAmt Else 0 END) AS Original_Debit"
        strSQL = strSQL & vbNewLine & "    ,sum(CASE FinMonthlyCloseDetail.CloseFinItemDRType WHEN 1 THEN FinMonthlyCloseDetail.CloseInitAmt Else 0 END) AS Original_Credit"
        strSQL = strSQL & vbNewLine & "    ,sum(CASE FinMonthlyCloseDetail.CloseFinItemDRType WHEN 0 THEN FinMonthlyCloseDetail.CloseInitAmt Else 0 END) As Local_Debit"
        strSQL = strSQL & vbNewLine & "    ,sum(CASE FinMonthlyCloseDetail.CloseFinItemDRType WHEN 1 THEN FinMonthlyCloseDetail.CloseInitAmt Else 0 END) AS Local_Credit"
        strSQL = strSQL & vbNewLine & "    ,MTFinItem.FinItemCDType"
        strSQL = strSQL & vbNewLine & "    ,MTFinItem.FinItemType"
        strSQL = strSQL & vbNewLine & "    ,MTFinItem.DebitCreditFlag    "
        strSQL = strSQL & vbNewLine & "From"
        strSQL = strSQL & vbNewLine & "	FinMonthlyCloseDetail Inner Join MTFinItem"
        strSQL = strSQL & vbNewLine & "	On FinMonthlyCloseDetail.CloseFinItem = MTFinItem.FinItemNo"
        strSQL = strSQL & vbNewLine & "Where "
        strSQL = strSQL & vbNewLine & "	1 = 1 "
        strSQL = strSQL & strAttSQL_Before
        ' Currency is absent from this Group By, which is what merges the currencies; adding it
        ' back would split rows again while the Currency column still showed 99.
        strSQL = strSQL & vbNewLine & " group by CloseFinItem,MTFinItem.FinItemCDType,MTFinItem.FinItemType,MTFinItem.DebitCreditFlag "
        If lDepartment = 1 Then
            strSQL = strSQL & vbNewLine & "    ,CloseDepartment"
        End If
        If lSession = 1 Then
            strSQL = strSQL & vbNewLine & "    ,CloseSession"
        End If
        If lUser = 1 Then
            strSQL = strSQL & vbNewLine & "    ,CloseUser"
        End If
        If lCostCenter = 1 Then
            strSQL = strSQL & vbNewLine & "    ,CloseCostCenter"
        End If
        If lOjbect = 1 Then
            strSQL = strSQL & vbNewLine & "    ,CloseObject"
        End If
        If FinItemProjectType = 1 Then
            strSQL = strSQL & vbNewLine & "    ,FinItemProjectType"
        End If
        strSQL = strSQL & vbNewLine & "	"
        strSQL = strSQL & vbNewLine & "Union All"
        strSQL = strSQL & vbNewLine & "Select"
        strSQL = strSQL & vbNewLine & "	0 As BeginFlag"
        strSQL = strSQL & vbNewLine & "	,FinVoucherFee.FinFeeTypeNo As FinItemNo"
        strSQL = strSQL & vbNewLine & "	,99 as Currency"
        If lDepartment = 1 Then
            strSQL = strSQL & vbNewLine & "	,FinVoucherFee.VouDepartmentNo As VouDepartment"
        End If
        If lSession = 1 Then
            strSQL = strSQL & vbNewLine & "	,FinVoucherFee.VouSessionNo As VouSession"
        End If
        If lUser = 1 Then
            strSQL = strSQL & vbNewLine & "	,FinVoucherFee.VouUserNo As VouUser"
        End If
        If lCostCenter = 1 Then
            strSQL = strSQL & vbNewLine & "	,FinVoucherFee.VouCostCenterNo As VouCostObject"
        End If
        If lOjbect = 1 Then
            strSQL = strSQL & vbNewLine & "	,FinVoucherFee.VouObjectNo As VouObject"
        End If
        If FinItemProjectType = 1 Then
            strSQL = strSQL & vbNewLine & "	,FinVoucherFee.FinItemProjectType As VouProject"
        End If
        ' Postings also use the local VouDebitFee and VouCreditFee for both the original and local
        ' pairs, so FeeAmount and CreditDebitType play no part in this version.
        strSQL = strSQL & vbNewLine & "	,sum(FinVoucherFee.VouDebitFee) AS Original_Debit"
        strSQL = strSQL & vbNewLine & "	,sum(FinVoucherFee.VouCreditFee) AS Original_Credit"
        strSQL = strSQL & vbNewLine & "	,sum(FinVoucherFee.VouDebitFee) As Local_Debit"
        strSQL = strSQL & vbNewLine & "	,sum(FinVoucherFee.VouCreditFee) AS Local_Credit"
        strSQL = strSQL & vbNewLine & "	,MTFinItem.FinItemCDType"
        strSQL = strSQL & vbNewLine & "    ,MTFinItem.FinItemType"
        strSQL = strSQL & vbNewLine & "    ,MTFinItem.DebitCreditFlag "
        strSQL = strSQL & vbNewLine & "From"
        strSQL = strSQL & vbNewLine & "	FinVoucherFee INNER JOIN FinVoucher"
        strSQL = strSQL & vbNewLine & "	On FinVoucherFee.VoucherID = FinVoucher.VoucherID"
        strSQL = strSQL & vbNewLine & "	Inner Join MTFinItem"
        strSQL = strSQL & vbNewLine & "	On FinVoucherFee.FinFeeTypeNo = MTFinItem.FinItemNo"
        strSQL = strSQL & vbNewLine & "Where "
        strSQL = strSQL & vbNewLine & "	1 = 1 "
        strSQL = strSQL & strAttSQL_Current
        ' As in the opening half, the Group By omits currency; optional dimensions follow in the
        ' same order as in this half's Select.
        strSQL = strSQL & vbNewLine & " group by FinVoucherFee.FinFeeTypeNo,MTFinItem.FinItemCDType,MTFinItem.FinItemType,MTFinItem.DebitCreditFlag "
        If lDepartment = 1 Then
            strSQL = strSQL & vbNewLine & "	,FinVoucherFee.VouDepartmentNo"
        End If
        If lSession = 1 Then
            strSQL = strSQL & vbNewLine & "	,FinVoucherFee.VouSessionNo"
        End If
        If lUser = 1 Then
            strSQL = strSQL & vbNewLine & "	,FinVoucherFee.VouUserNo"
        End If
        If lCostCenter = 1 Then
            strSQL = strSQL & vbNewLine & "	,FinVoucherFee.VouCostCenterNo"
        End If
        If lOjbect = 1 Then
            strSQL = strSQL & vbNewLine & "	,FinVoucherFee.VouObjectNo"
        End If
        If FinItemProjectType = 1 Then
            strSQL = strSQL & vbNewLine & "	,FinVoucherFee.FinItemProjectType"
        End If

        ' The table comes back straight from G_objService with BeginFlag 1 and 0 rows mixed; any
        ' totals across the two sources are left to the caller.
        Return G_objService.DB_ExecSelectSQLTable(strSQL, False)

    End Function

#End Region 'Private Sub & Func(内部过程，以CS_打头)


End Class
