Imports AWSysPrevlige
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports Fennoza.AWSysScript
Imports Fennoza.AWSysScript.ScriptTypeDefine

Partial Public Class FunReport

#Region "科目余额【按科目明细】"
    ''' <summary>
    ''' 获取科目余额明细信息
    ''' </summary>
    ''' <param name="strAttSQL_Before">期初床书SQL</param>
    ''' <param name="strAttSQL_Current">凭证资料SQL</param>
    ''' <param name="bIsForeignCurrency"></param>
    ''' <param name="bIsVouDepartment">是否使用了部门</param>
    ''' <param name="bIsVouSession">是否使用了期别</param>
    ''' <param name="bIsVouUser">是否使用了个人</param>
    ''' <param name="bIsVouCostObject">是否使用了成本中心</param>
    ''' <param name="bIsVouObject">是否使用了往来单位</param>
    ''' <param name="bIsVouProject">是否使用了科目动向</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GETReport_BMS_SubjectDetail(ByVal strAttSQL_Before As String, ByVal strAttSQL_Current As String,
                                                 ByVal bIsForeignCurrency As Boolean,
                                                 ByVal bIsVouDepartment As Boolean, ByVal bIsVouSession As Boolean, ByVal bIsVouUser As Boolean,
                                                 ByVal bIsVouCostObject As Boolean,
                                                 ByVal bIsVouObject As Boolean, ByVal bIsVouProject As Boolean) As DataTable
        ' Exceptions thrown while querying or building the detail lines are caught here, so the
        ' caller gets either the built table or an empty table with the same 22 columns.
        Try
            ' The filter strings and the dimension flags are passed on unchanged; the flags decide
            ' which dimension columns become part of the grouping key in the line builder.
            GETReport_BMS_SubjectDetail = _GETReport_BMS_SubjectDetail_Line(strAttSQL_Before, strAttSQL_Current,
                                                bIsForeignCurrency,
                                                bIsVouDepartment, bIsVouSession, bIsVouUser,
                                                     bIsVouCostObject, bIsVouObject, bIsVouProject)
        Catch ex As Exception
            ' Only the exception message is logged, under this method's name; the stack trace is
            ' not passed on.
            G_objService.Sys_WriteDebug("GETReport_BMS_SubjectDetail", ex.Message)

            ' On failure the result is the empty column layout, so a grid or export bound to the
            ' result still finds every column name it expects.
            GETReport_BMS_SubjectDetail = _GETReport_BMS_ShowDataStructure_SubjectDetail()
        End Try
    End Function

    ''' <summary>
    ''' 获取科目余额表的表结构
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function _GETReport_BMS_ShowDataStructure_SubjectDetail() As DataTable
        ' A new table with no rows is built on every call; the line builder takes separate
        ' instances for the begin rows, the scratch row and the returned result, so these tables
        ' share no rows.
        _GETReport_BMS_ShowDataStructure_SubjectDetail = New DataTable
        ' The upper bound 21 gives 22 slots, indices 0 to 21, one for each report column.
        Dim objColumns(21) As DataColumn

        '科目编号
        objColumns(0) = New DataColumn()
        ' Rows are filled by column name, so these names must match the aliases in the SQL of
        ' _GETReport_BMS_DataBasic_SubjectDetail and the names the line builder passes to
        ' Item(...).
        objColumns(0).ColumnName = "FinItemNo"
        objColumns(0).DataType = GetType(String)
        objColumns(0).DefaultValue = ""

        '币种
        objColumns(1) = New DataColumn()
        objColumns(1).ColumnName = "Currency"
        objColumns(1).DataType = GetType(String)
        objColumns(1).DefaultValue = ""

        '部门
        objColumns(2) = New DataColumn()
        objColumns(2).ColumnName = "VouDepartment"
        objColumns(2).DataType = GetType(String)
        objColumns(2).DefaultValue = ""

        '期别
        objColumns(3) = New DataColumn()
        objColumns(3).ColumnName = "VouSession"
        objColumns(3).DataType = GetType(String)
        objColumns(3).DefaultValue = ""

        '个人
        objColumns(4) = New DataColumn()
        objColumns(4).ColumnName = "VouUser"
        objColumns(4).DataType = GetType(String)
        objColumns(4).DefaultValue = ""

        '成本中心
        objColumns(5) = New DataColumn()
        objColumns(5).ColumnName = "VouCostObject"
        objColumns(5).DataType = GetType(String)
        objColumns(5).DefaultValue = ""

        '往来单位
        objColumns(6) = New DataColumn()
        objColumns(6).ColumnName = "VouObject"
        objColumns(6).DataType = GetType(String)
        objColumns(6).DefaultValue = ""

        '科目动向
        objColumns(7) = New DataColumn()
        objColumns(7).ColumnName = "VouProject"
        objColumns(7).DataType = GetType(String)
        objColumns(7).DefaultValue = ""


        '原币借方
        objColumns(8) = New DataColumn()
        ' The amount columns are typed String, so the Double sums the line builder assigns are
        ' stored as text, and any later arithmetic on them has to parse them back.
        objColumns(8).ColumnName = "Original_Debit"
        objColumns(8).DataType = GetType(String)
        objColumns(8).DefaultValue = ""

        '原币贷方
        objColumns(9) = New DataColumn()
        objColumns(9).ColumnName = "Original_Credit"
        objColumns(9).DataType = GetType(String)
        objColumns(9).DefaultValue = ""

        '本币借方
        objColumns(10) = New DataColumn()
        objColumns(10).ColumnName = "Local_Debit"
        objColumns(10).DataType = GetType(String)
        objColumns(10).DefaultValue = ""

        '本币贷方
        objColumns(11) = New DataColumn()
        objColumns(11).ColumnName = "Local_Credit"
        objColumns(11).DataType = GetType(String)
        objColumns(11).DefaultValue = ""

        '原币借差
        objColumns(12) = New DataColumn()
        objColumns(12).ColumnName = "Original_Debit_Balance"
        objColumns(12).DataType = GetType(String)
        objColumns(12).DefaultValue = ""

        '原币贷差
        objColumns(13) = New DataColumn()
        objColumns(13).ColumnName = "Original_Credit_Balance"
        objColumns(13).DataType = GetType(String)
        objColumns(13).DefaultValue = ""

        '本币借差
        objColumns(14) = New DataColumn()
        objColumns(14).ColumnName = "Local_Debit_Balance"
        objColumns(14).DataType = GetType(String)
        objColumns(14).DefaultValue = ""

        '本币贷差
        objColumns(15) = New DataColumn()
        objColumns(15).ColumnName = "Local_Credit_Balance"
        objColumns(15).DataType = GetType(String)
        objColumns(15).DefaultValue = ""

        '传票日期
        objColumns(16) = New DataColumn()
        ' Besides voucher dates, this column carries the row labels 期初统计 and 累计 that the line
        ' builder writes on summary rows.
        objColumns(16).ColumnName = "VoucherDate"
        objColumns(16).DataType = GetType(String)
        objColumns(16).DefaultValue = ""

        '传票编号
        objColumns(17) = New DataColumn()
        objColumns(17).ColumnName = "VoucherCode"
        objColumns(17).DataType = GetType(String)
        objColumns(17).DefaultValue = ""

        '摘要
        objColumns(18) = New DataColumn()
        objColumns(18).ColumnName = "VoucherNote"
        objColumns(18).DataType = GetType(String)
        objColumns(18).DefaultValue = ""

        '汇率
        objColumns(19) = New DataColumn()
        objColumns(19).ColumnName = "VouExchRate"
        objColumns(19).DataType = GetType(String)
        objColumns(19).DefaultValue = ""

        '对方科目名称
        objColumns(20) = New DataColumn()
        objColumns(20).ColumnName = "FinItemName_Opposite"
        objColumns(20).DataType = GetType(String)
        objColumns(20).DefaultValue = ""

        '科目金额类型
        objColumns(21) = New DataColumn()
        ' In the query this is -1 for opening-balance rows and the voucher line's CreditDebitType
        ' for entry rows.
        objColumns(21).ColumnName = "VouFeeCDType"
        objColumns(21).DataType = GetType(String)
        objColumns(21).DefaultValue = ""

        '组合数据
        _GETReport_BMS_ShowDataStructure_SubjectDetail.Columns.AddRange(objColumns)
        ' No rows exist yet, so nothing is pending after this call; the table is handed out as an
        ' empty schema.
        _GETReport_BMS_ShowDataStructure_SubjectDetail.AcceptChanges()
    End Function


#Region " 内部使用函数 "

    ''' <summary>
    ''' 获取科目余额基础数据
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function _GETReport_BMS_DataBasic_SubjectDetail(ByVal strAttSQL_Before As String,
                                                     ByVal strAttSQL_Current As String) As DataTable

        Dim strSQL As String = ""

        ' The statement is a UNION ALL of two SELECTs: opening balances from FinMonthlyCloseDetail
        ' tagged BeginFlag 1, and voucher entry lines tagged BeginFlag 0. UNION matches columns by
        ' position, so both parts must keep the same column count and order.
        strSQL &= vbCrLf & "Select"
        strSQL &= vbCrLf & vbTab & "1 As BeginFlag"
        ' Month is joined without zero padding, so month 3 gives 'year-3'. Only BeginFlag 0 rows
        ' are later grouped and sorted by YM, so this format does not affect month ordering.
        strSQL &= vbCrLf & vbTab & ",RTRIM(CloseYear) + '-' + RTRIM(CloseMonth) As YM"
        strSQL &= vbCrLf & vbTab & ",CloseFinItem As FinItemNo"
        strSQL &= vbCrLf & "    ,CloseCurrency As Currency"
        strSQL &= vbCrLf & "    ,CloseDepartment As VouDepartment"
        strSQL &= vbCrLf & "    ,CloseSession As VouSession"
        strSQL &= vbCrLf & "    ,CloseUser As VouUser"
        strSQL &= vbCrLf & "    ,CloseCostCenter As VouCostObject"
        strSQL &= vbCrLf & "    ,CloseObject As VouObject"
        strSQL &= vbCrLf & "    ,FinItemProjectType As VouProject"
        ' CloseFinItemDRType 0 puts the opening original-currency amount on the debit side and 1
        ' on the credit side; any other value gives 0 on both sides.
        strSQL &= vbCrLf & "    ,CASE FinMonthlyCloseDetail.CloseFinItemDRType WHEN 0 THEN FinMonthlyCloseDetail.CloseInitOrgAmt Else 0 END AS Original_Debit"
        strSQL &= vbCrLf & "    ,CASE FinMonthlyCloseDetail.CloseFinItemDRType WHEN 1 THEN FinMonthlyCloseDetail.CloseInitOrgAmt Else 0 END AS Original_Credit"
        ' The local-currency opening amount is split by the same direction code as the
        ' original-currency amount.
        strSQL &= vbCrLf & "    ,CASE FinMonthlyCloseDetail.CloseFinItemDRType WHEN 0 THEN FinMonthlyCloseDetail.CloseInitAmt Else 0 END As Local_Debit"
        strSQL &= vbCrLf & "    ,CASE FinMonthlyCloseDetail.CloseFinItemDRType WHEN 1 THEN FinMonthlyCloseDetail.CloseInitAmt Else 0 END AS Local_Credit "
        ' Opening rows have no voucher, so the voucher fields are blank strings, keeping the
        ' column layout equal to the voucher part.
        strSQL &= vbCrLf & "    ,'' As VoucherDate"
        strSQL &= vbCrLf & "    ,'' As VoucherCode"
        strSQL &= vbCrLf & "    ,'' As VoucherNote"
        strSQL &= vbCrLf & "    ,'' As VouExchRate"
        ' The value -1 keeps opening rows apart from the 0/1 debit-credit codes of voucher lines.
        strSQL &= vbCrLf & "    ,-1 As VouFeeCDType"
        ' These three item-master fields are part of the grouping key in the line builder, and
        ' DebitCreditFlag with FinItemCDType selects how balances are computed.
        strSQL &= vbCrLf & "    ,MTFinItem.FinItemCDType"
        strSQL &= vbCrLf & "    ,MTFinItem.FinItemType"
        strSQL &= vbCrLf & "    ,MTFinItem.DebitCreditFlag"
        strSQL &= vbCrLf & "From"
        ' Being an inner join, it drops close rows whose item number has no row in MTFinItem.
        strSQL &= vbCrLf & vbTab & "FinMonthlyCloseDetail Inner Join MTFinItem"
        strSQL &= vbCrLf & vbTab & "On FinMonthlyCloseDetail.CloseFinItem = MTFinItem.FinItemNo"
        strSQL &= vbCrLf & "Where "
        ' The fixed true condition gives the WHERE clause a condition of its own for the caller's
        ' fragment to be added to.
        strSQL &= vbCrLf & vbTab & "1 = 1 "
        ' strAttSQL_Before is applied only to the opening-balance part; its text becomes part of
        ' the executed statement.
        strSQL = G_objService.SB_AddSQLString(strSQL, strAttSQL_Before)
        strSQL &= vbCrLf & vbTab & ""
        strSQL &= vbCrLf & "Union All"
        strSQL &= vbCrLf & "Select"
        strSQL &= vbCrLf & vbTab & "0 As BeginFlag"
        ' Style 120 cut to 7 characters gives a zero-padded year-month, so string order of YM
        ' equals calendar order for voucher rows.
        strSQL &= vbCrLf & vbTab & ",CONVERT(varchar(7),FinVoucher.VoucherDate,120) As YM"
        strSQL &= vbCrLf & vbTab & ",FinVoucherFee.FinFeeTypeNo As FinItemNo"
        strSQL &= vbCrLf & vbTab & ",FinVoucherFee.CurrencyType As Currency"
        strSQL &= vbCrLf & vbTab & ",FinVoucherFee.VouDepartmentNo As VouDepartment"
        strSQL &= vbCrLf & vbTab & ",FinVoucherFee.VouSessionNo As VouSession"
        strSQL &= vbCrLf & vbTab & ",FinVoucherFee.VouUserNo As VouUser"
        strSQL &= vbCrLf & vbTab & ",FinVoucherFee.VouCostCenterNo As VouCostObject"
        strSQL &= vbCrLf & vbTab & ",FinVoucherFee.VouObjectNo As VouObject"
        strSQL &= vbCrLf & vbTab & ",FinVoucherFee.FinItemProjectType As VouProject"
        ' The original-currency fee amount goes to debit for CreditDebitType 0 and to credit for
        ' 1; other values give 0 on both sides.
        strSQL &= vbCrLf & vbTab & ",CASE FinVoucherFee.CreditDebitType WHEN 0 THEN FinVoucherFee.FeeAmount Else 0 END AS Original_Debit"
        strSQL &= vbCrLf & vbTab & ",CASE FinVoucherFee.CreditDebitType WHEN 1 THEN FinVoucherFee.FeeAmount Else 0 END AS Original_Credit"
        ' Local amounts are read directly from the separate debit and credit fee columns instead
        ' of being split by a CASE.
        strSQL &= vbCrLf & vbTab & ",FinVoucherFee.VouDebitFee As Local_Debit"
        strSQL &= vbCrLf & vbTab & ",FinVoucherFee.VouCreditFee AS Local_Credit"
        ' A null voucher date becomes an empty string; otherwise style 120 cut to 10 characters
        ' gives year-month-day.
        strSQL &= vbCrLf & vbTab & ",ISNULL(CONVERT(varchar(10),FinVoucher.VoucherDate,120),'') As VoucherDate"
        strSQL &= vbCrLf & vbTab & ",FinVoucher.VoucherCode"
        strSQL &= vbCrLf & vbTab & ",FinVoucherFee.FeeNote"
        ' CAST to varchar without a length uses SQL Server's default of 30 characters; a null rate
        ' becomes an empty string.
        strSQL &= vbCrLf & vbTab & ",ISNULL(CAST(FinVoucherFee.VouExchRate As varchar),'') As VouExchRate"
        ' A UNION takes its column names from its first SELECT, so this value is returned under
        ' the name VouFeeCDType.
        strSQL &= vbCrLf & vbTab & ",FinVoucherFee.CreditDebitType As VovFeeCDType"
        strSQL &= vbCrLf & vbTab & ",MTFinItem.FinItemCDType"
        strSQL &= vbCrLf & vbTab & ",MTFinItem.FinItemType"
        strSQL &= vbCrLf & "    ,MTFinItem.DebitCreditFlag"
        strSQL &= vbCrLf & "From"
        ' Both joins are inner joins, so fee lines without a voucher header or an item-master row
        ' are left out.
        strSQL &= vbCrLf & vbTab & "FinVoucherFee INNER JOIN FinVoucher"
        strSQL &= vbCrLf & vbTab & "On FinVoucherFee.VoucherID = FinVoucher.VoucherID"
        strSQL &= vbCrLf & vbTab & "Inner Join MTFinItem"
        strSQL &= vbCrLf & vbTab & "On FinVoucherFee.FinFeeTypeNo = MTFinItem.FinItemNo"
        strSQL &= vbCrLf & "Where "
        strSQL &= vbCrLf & vbTab & "1 = 1 "
        ' strAttSQL_Current filters only the voucher part, independent of the opening-balance
        ' filter.
        strSQL = G_objService.SB_AddSQLString(strSQL, strAttSQL_Current)

        ' The line builder treats a Nothing result as a read failure and returns the empty layout.
        Return G_objService.DB_ExecSelectSQLTable(strSQL, False)
    End Function

    ''' <summary>
    ''' 获取科目余额的明细行 2015年1月29日
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function _GETReport_BMS_SubjectDetail_Line(ByVal strAttSQL_Before As String, ByVal strAttSQL_Current As String,
                                                ByVal bIsForeignCurrency As Boolean,
                                                ByVal bIsVouDepartment As Boolean, ByVal bIsVouSession As Boolean, ByVal bIsVouUser As Boolean,
                                                          ByVal bIsVouCostObject As Boolean,
                                                          ByVal bIsVouObject As Boolean, ByVal bIsVouProject As Boolean) As DataTable

        ' objTempTN is both the early-return value and the table finally passed to
        ' _GETReport_BMS_MatchMT_SubjectDetail and returned.
        Dim objTempTN As DataTable = _GETReport_BMS_ShowDataStructure_SubjectDetail()

        Dim objResultTN As DataTable = _GETReport_BMS_DataBasic_SubjectDetail(strAttSQL_Before, strAttSQL_Current)
        ' A Nothing result is logged and answered with the empty layout instead of raising an
        ' error.
        If objResultTN Is Nothing Then
            G_objService.Sys_WriteDebug("读取科目明细行数据(分录表)异常", "")
            Return objTempTN
        End If

        '没有的话，也返回一个表结构
        If objResultTN.Rows.Count = 0 Then
            ' An empty result is not logged; only the layout is returned.
            Return objTempTN
        End If
        ' objBeginTN collects the 期初统计 rows and a snapshot of the running row after each month;
        ' ResultTN01 only gives the running row a table to belong to.
        Dim objBeginTN As DataTable = _GETReport_BMS_ShowDataStructure_SubjectDetail()
        Dim ResultTN01 As DataTable = _GETReport_BMS_ShowDataStructure_SubjectDetail()

        ' The key always holds item number, FinItemCDType, FinItemType and DebitCreditFlag; each
        ' dimension joins the key only when its flag is set, otherwise it is a constant "" or 0.0.
        ' With bIsVouDepartment False, rows of departments A and B for one item fall into one
        ' group. Currency and VouProject go through SB_MyVal, the other dimensions through
        ' SB_MyTrim.
        Dim mQuery = From _row As DataRow In objResultTN.Rows
                     Group By FinItemNo = G_objService.SB_MyTrim(_row.Item("FinItemNo")),
                              FinItemCDType = G_objService.SB_MyVal(_row.Item("FinItemCDType")),
                              FinItemType = G_objService.SB_MyVal(_row.Item("FinItemType")),
                              DebitCreditFliag = G_objService.SB_MyVal(_row.Item("DebitCreditFlag")),
                              Currency = If(bIsForeignCurrency, G_objService.SB_MyVal(_row.Item("Currency")), 0.0),
                              VouDepartment = If(bIsVouDepartment, G_objService.SB_MyTrim(_row.Item("VouDepartment")), ""),
                              VouSession = If(bIsVouSession, G_objService.SB_MyTrim(_row.Item("VouSession")), ""),
                              VouUser = If(bIsVouUser, G_objService.SB_MyTrim(_row.Item("VouUser")), ""),
                              VouCostObject = If(bIsVouCostObject, G_objService.SB_MyTrim(_row.Item("VouCostObject")), ""),
                              VouObject = If(bIsVouObject, G_objService.SB_MyTrim(_row.Item("VouObject")), ""),
                              VouProject = If(bIsVouProject, G_objService.SB_MyVal(_row.Item("VouProject")), 0.0)
                     Into Group

        ' Groups are processed by item number, then currency; Enumerable ordering is stable, so
        ' groups tying on both keep their Group By order.
        For Each entry In (From obj In mQuery Order By obj.FinItemNo, obj.Currency)
            '科目  币种 科目借贷方向类型 科目金额类型  都相同的传票放在一起统计金额
            '-——————————————————————————————————————— 科目余额汇总表格生成 开始  ——————————————————————————————————————————

            '-——————————————————————————————————————— 科目余额明细表生成  ——————————————————————————————————————————
            'Group by FinItemNO,Currency

            '-- 期初金额行（期初金额—）生成logic
            Dim objTempRow As DataRow = ResultTN01.NewRow
            ' The running row is added to ResultTN01 before it is filled; its values are later
            ' copied into objBeginTN with ImportRow.
            ResultTN01.Rows.Add(objTempRow)

            ' On the running 累计 row only item number and currency are set; the other dimension
            ' columns keep their "" default.
            objTempRow.Item("VoucherDate") = "累计"

            objTempRow.Item("FinItemNo") = entry.FinItemNo
            objTempRow.Item("Currency") = entry.Currency

            ' This query is deferred: Count enumerates the group's opening rows once and the
            ' Aggregate below enumerates them again.
            Dim objBeginRows = From _row In entry.Group Where G_objService.SB_MyVal(_row.Item("BeginFlag")) = 1
            '出现过期初数
            If objBeginRows.Count > 0 Then
                ' One 期初统计 row is added per group that has opening rows, carrying the full
                ' grouping key.
                Dim objBeginRow As DataRow = objBeginTN.NewRow
                objBeginTN.Rows.Add(objBeginRow)

                objBeginRow.Item("VoucherDate") = "期初统计"

                objBeginRow.Item("FinItemNo") = entry.FinItemNo
                objBeginRow.Item("Currency") = entry.Currency
                objBeginRow.Item("VouDepartment") = entry.VouDepartment
                objBeginRow.Item("VouSession") = entry.VouSession
                objBeginRow.Item("VouUser") = entry.VouUser
                objBeginRow.Item("VouCostObject") = entry.VouCostObject
                objBeginRow.Item("VouObject") = entry.VouObject
                objBeginRow.Item("VouProject") = entry.VouProject

                '期初的金额计算
                Dim objTempResult = Aggregate _row In objBeginRows
                                    Into Original_Debit = Sum(G_objService.SB_MyVal(_row.Item("Original_Debit"))),
                                    Original_Credit = Sum(G_objService.SB_MyVal(_row.Item("Original_Credit"))),
                                    Local_Debit = Sum(G_objService.SB_MyVal(_row.Item("Local_Debit"))),
                                    Local_Credit = Sum(G_objService.SB_MyVal(_row.Item("Local_Credit")))

                '期初的金额
                objBeginRow.Item("Original_Debit") = objTempResult.Original_Debit
                objBeginRow.Item("Original_Credit") = objTempResult.Original_Credit
                objBeginRow.Item("Local_Debit") = objTempResult.Local_Debit
                objBeginRow.Item("Local_Credit") = objTempResult.Local_Credit

                '借正+ 贷反- 借反- 贷正+,借正-  贷反-  借反+ 贷正+
                If entry.DebitCreditFliag = 1 Then
                    objBeginRow.Item("Original_Debit_Balance") = If(entry.FinItemCDType = 0, objTempResult.Original_Debit - objTempResult.Original_Credit, 0.0)
                    objBeginRow.Item("Original_Credit_Balance") = If(entry.FinItemCDType = 1, objTempResult.Original_Credit - objTempResult.Original_Debit, 0.0)

                    objBeginRow.Item("Local_Debit_Balance") = If(entry.FinItemCDType = 0, objTempResult.Local_Debit - objTempResult.Local_Credit, 0.0)
                    objBeginRow.Item("Local_Credit_Balance") = If(entry.FinItemCDType = 1, objTempResult.Local_Credit - objTempResult.Local_Debit, 0.0)
                Else
                    ' Otherwise the side follows the sign: debit 100 and credit 150 give a credit
                    ' balance of 50 and a debit balance of 0; equal totals give 0 on both sides.
                    objBeginRow.Item("Original_Debit_Balance") = If(objTempResult.Original_Debit > objTempResult.Original_Credit, Math.Abs(objTempResult.Original_Debit - objTempResult.Original_Credit), 0.0)
                    objBeginRow.Item("Original_Credit_Balance") = If(objTempResult.Original_Debit < objTempResult.Original_Credit, Math.Abs(objTempResult.Original_Debit - objTempResult.Original_Credit), 0.0)

                    objBeginRow.Item("Local_Debit_Balance") = If(objTempResult.Local_Debit > objTempResult.Local_Credit, Math.Abs(objTempResult.Local_Debit - objTempResult.Local_Credit), 0.0)
                    objBeginRow.Item("Local_Credit_Balance") = If(objTempResult.Local_Debit < objTempResult.Local_Credit, Math.Abs(objTempResult.Local_Debit - objTempResult.Local_Credit), 0.0)
                End If

                ' The running row starts from the opening totals; a group without opening rows
                ' leaves its amounts and balances at the "" default.
                objTempRow.Item("Original_Debit") = objTempResult.Original_Debit
                objTempRow.Item("Original_Credit") = objTempResult.Original_Credit
                objTempRow.Item("Local_Debit") = objTempResult.Local_Debit
                objTempRow.Item("Local_Credit") = objTempResult.Local_Credit

                ' The running balances begin equal to the opening balances computed just above.
                objTempRow.Item("Original_Debit_Balance") = objBeginRow.Item("Original_Debit_Balance")
                objTempRow.Item("Original_Credit_Balance") = objBeginRow.Item("Original_Credit_Balance")
                objTempRow.Item("Local_Debit_Balance") = objBeginRow.Item("Local_Debit_Balance")
                objTempRow.Item("Local_Credit_Balance") = objBeginRow.Item("Local_Credit_Balance")
            End If

            '期初金额

            '-- 科目发生行
            Dim objResultRows = From _row In entry.Group
                                Where G_objService.SB_MyVal(_row.Item("BeginFlag")) = 0
                                Group By YM = G_objService.SB_MyTrim(_row.Item("YM"))
                                Into Group
                                Order By YM

            '-- 本期发生行
            For Each objResultRow In objResultRows
                ' For each month, the begin table, the running row and that month's rows go to
                ' _GETReport_BMS_SubjectDetail_Line_Full; the same running row object is passed
                ' every month, so whatever that call writes to it carries into the next month.
                Call _GETReport_BMS_SubjectDetail_Line_Full(objBeginTN, objTempRow, objResultRow.Group.ToArray)
                ' ImportRow copies the running row's current values into objBeginTN as a new row,
                ' so each month leaves its own snapshot and later changes to objTempRow leave
                ' earlier copies unchanged.
                objBeginTN.ImportRow(objTempRow)
            Next
            '——————————————————————————————————————— 》》 生成科目 币种 科目借贷方向类型 相同的汇总传票样本  ————————————————————————————————————
        Next

        ' Only the reference is dropped; the running rows' values already live on as imported
        ' copies in objBeginTN.
        ResultTN01 = Nothing

        '只返回有币种信息的，第1行有的
        _GETReport_BMS_MatchMT_SubjectDetail(objTempTN, objBeginTN)

        ' objTempTN was created empty here, so any rows it holds when returned come from the
        ' _GETReport_BMS_MatchMT_SubjectDetail call with objBeginTN.
        _GETReport_BMS_SubjectDetail_Line = objTempTN
    End Function
#End Region

#End Region
End Class
