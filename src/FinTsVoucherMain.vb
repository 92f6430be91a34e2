Imports AWSysBase.DbConst
Imports AWSysBase.SysConst
Imports AWSysBase.SysBaseCargo
Imports AWFMSMainBase
Imports System.Text

''' <summary>
''' Extends the base voucher-template class with routines that turn service accounts into finance
''' vouchers and their fee lines. Template items (FinTsVoucherItem) under a FinTsVoucherMain decide,
''' for each side, which accounts they match and how amounts are grouped. The Make* methods create
''' FinVoucher headers and link SvcAccount rows to them. MakeVoucher or MakeVouchers then rebuild
''' the system-generated FinVoucherFee lines. The month-end routines (MakeACCToVoucherOVer,
''' Getexchange, GetUP) first delete earlier vouchers for the same period by searching the voucher
''' note, then build new ones. Errors go into strErrorMsg and are read through ErrorMessage.
''' </summary>
Public Class FinTsVoucherMain
    Inherits AWFMSMainBase.FinTsVoucherMain

#Region "Public Property"
    ''' <summary>
    ''' Holds the last error text set by this class's methods. No method shown resets it to empty.
    ''' Once set, it keeps taking precedence over MyBase.ErrorMessage in the property below for
    ''' later calls on the same instance.
    ''' </summary>
    Private strErrorMsg As String
    Public ReadOnly Property ErrorMessage() As String
        Get
            ' A failure that the base class reports is in MyBase.ErrorMessage.
            Return If(String.IsNullOrEmpty(strErrorMsg), MyBase.ErrorMessage, strErrorMsg)
        End Get
    End Property
#End Region

#Region "Public Method"
    ''' <summary>
    ''' 复制模板
    ''' </summary>
    Public Function DoCopy(ByVal lMyKey As Integer) As Boolean

        ' A key of zero or below is rejected before any database access. The caller gets False
        ' with no message set.
        If lMyKey <= 0 Then Return False


        ' The source header is loaded into this same instance, so from here on Me holds the data
        ' that becomes the copy.
        If Not Me.LoadFromDB(lMyKey) Then
            Return False
        End If

        ' Marking the loaded header fsoNew makes SaveToDB insert a new row instead of updating the
        ' source. The item loop below then treats Me.VoucherMainID as the key of the new header.
        Me.ObjStatus = SysObjStatusConstants.fsoNew
        If Not Me.SaveToDB() Then
            Return False
        End If

        Dim strSQL As String
        ' Items are read by the source key lMyKey, not by Me.VoucherMainID, because after the save
        ' above Me refers to the new header, which has no items yet.
        strSQL = "Select FinTsVoucherItem.VoucherItemID from FinTsVoucherItem where VoucherMainID=" & lMyKey
        Dim MyDataTable As DataTable
        MyDataTable = Me.G_objService.DB_ExecSelectSQLTable(strSQL, False)

        ' Each source item is loaded, flagged fsoNew and re-parented to the copy before saving.
        ' The source template therefore keeps its own item rows, and the copy gets new ones.
        MyDataTable.AsEnumerable.ToList.ForEach(
            Sub(r)
                Dim objVoucherItem As New FinTsVoucherItem
                objVoucherItem.SetService(G_objService)
                ' Field(Of Integer) requires VoucherItemID to be a non-null integer in every
                ' returned row.
                objVoucherItem.LoadFromDB(r.Field(Of Integer)("VoucherItemID"))
                objVoucherItem.ObjStatus = SysObjStatusConstants.fsoNew
                objVoucherItem.VoucherMainID = Me.VoucherMainID
                objVoucherItem.SaveToDB()
            End Sub)


        ' The result reflects the header load and save; the item copies in the loop do not affect
        ' it.
        Return True

    End Function

    ''' <summary>
    ''' 前台账目生成凭证（新）
    ''' </summary>
    Public Function MakeACCToVoucherNew(ByVal dtMyDate As DateTime, ByVal strAttSQL As String) As Boolean
        ' One FinVoucher object serves both the first and the second voucher. ClearData and fsoNew
        ' before each use make the second save insert a separate header rather than update the
        ' first.
        Dim objVoucher As New FinVoucher
        objVoucher.SetService(Me.G_objService)

        Dim strChk As String

        strChk = ""
        ' strChk selects accounts not yet linked to a voucher (AccVoucherID = -1) with a nonzero
        ' amount and AccountType 0 or 2, whose house bill has MBLCloseFlag 1. The split by
        ' CreditDebitType is added per query below.
        strChk = strChk & " select SvcAccount.AccountID, SvcAccount.TotalFeeAmount,SvcAccount.CreditDebitType,SvcAccount.CurrencyType,"
        strChk = strChk & " SvcAccount.ExchangeRate,SvcAccount.HBillID,SvcAccount.AccountType,SvcAccount.InnerFeeType,svchbill.mastercode  from SvcAccount "
        strChk = strChk & " inner join SvcHBill on SvcHBill.HBillID =SvcAccount.HBillID where SvcHBill.MBLCloseFlag =1"
        strChk = strChk & " and SvcAccount.TotalFeeAmount<>0 and SvcHBill.HBillID >0 And SvcAccount.AccVoucherID=-1 "
        strChk = strChk & " and (SvcAccount.AccountType=0 or SvcAccount.AccountType=2) "
        strChk = strChk & " and SvcAccount.lockFeeDate>='2018-12-31 23:59:59.000' "

        ' strAttSQL is appended raw after the WHERE conditions, so it must be empty or begin with
        ' " and ". The same filter is used for both queries below.
        strChk = strChk & strAttSQL

        Dim queryCredit, queryDebit As DataTable

        Dim strQry As String = ""
        ' Rows with CreditDebitType 0 go to a voucher with VCdtDbtType 0, and rows with 1 to a
        ' second voucher with VCdtDbtType 1. Each side gets its own header only when it has rows.
        queryCredit = G_objService.DB_ExecSelectSQLTable(strChk & " and SvcAccount.CreditDebitType=0", False)
        If Not queryCredit Is Nothing Then
            If queryCredit.Rows.Count > 0 Then
                objVoucher.ClearData(False)
                objVoucher.ObjStatus = SysObjStatusConstants.fsoNew
                ' Department and maker come from the session parameters of whoever runs the batch,
                ' not from the accounts themselves.
                objVoucher.DepartmentNo = G_objService.LG_GetParaStr(sgliDepartmentNo)
                objVoucher.VoucherFinType = 0 '凭证收入
                objVoucher.VoucherDate = dtMyDate
                ' MakingDate records the run time, while VoucherDate is the caller's dtMyDate.
                objVoucher.MakingDate = Now
                objVoucher.VCdtDbtType = 0
                objVoucher.MakingPersonNo = G_objService.LG_GetParaStr(sgliEmployeeNo)
                ' FlowNo is given the fin type and voucher date, so both must be set before the
                ' code is computed.
                objVoucher.VoucherCode = objVoucher.FlowNo(objVoucher.VoucherFinType, objVoucher.VoucherDate)
                ' The note takes the mastercode of the first returned row only; other bills in the
                ' same batch are not named in it.
                objVoucher.VoucherNote = queryCredit.Rows(0)("mastercode").ToString
                ' Accounts are linked only after the header saves, because the update needs the
                ' new VoucherID. A failed save leaves the accounts unlinked, so a later run
                ' selects them again.
                If objVoucher.SaveToDB Then
                    strQry = ""
                    ' Each account is updated by its own statement, which links it to the new
                    ' voucher and stamps the finish flag, time and person. An empty employee
                    ' number is written as ADMIN.
                    For i As Integer = 0 To queryCredit.Rows.Count - 1
                        Dim strsubPerson As String = G_objService.LG_GetParaStr(sgliEmployeeNo)
                        If strsubPerson = "" Then strsubPerson = "ADMIN"
                        G_objService.DB_ExecUpdateSQL("Update SvcAccount set AccVoucherID=" & objVoucher.VoucherID & ",FinOverFlag=1,FinOverDate='" & Now & "',FinOverPersonNo='" & strsubPerson & "' from SvcAccount  where SvcAccount.AccountID in (" & queryCredit.Rows(i)("AccountID").ToString & ")", False)
                    Next
                    ' Fee lines are built only after the accounts are linked. MakeVoucher's
                    ' business path selects accounts whose AccVoucherID equals this voucher.
                    MakeVoucher(objVoucher.VoucherID)
                End If
            End If
        End If
        ' The second query runs after the first side's accounts were linked. Those accounts now
        ' have AccVoucherID set, so they fall outside strChk in any case.
        queryDebit = G_objService.DB_ExecSelectSQLTable(strChk & " and SvcAccount.CreditDebitType=1", False)

        If Not queryDebit Is Nothing Then
            If queryDebit.Rows.Count > 0 Then

                objVoucher.ClearData(False)
                objVoucher.ObjStatus = SysObjStatusConstants.fsoNew
                objVoucher.DepartmentNo = G_objService.LG_GetParaStr(sgliDepartmentNo)
                objVoucher.VoucherFinType = 0 '凭证收入
                objVoucher.VoucherDate = dtMyDate
                objVoucher.MakingDate = Now
                objVoucher.VCdtDbtType = 1
                objVoucher.MakingPersonNo = G_objService.LG_GetParaStr(sgliEmployeeNo)
                objVoucher.VoucherCode = objVoucher.FlowNo(objVoucher.VoucherFinType, objVoucher.VoucherDate)
                objVoucher.VoucherNote = queryDebit.Rows(0)("mastercode").ToString
                If objVoucher.SaveToDB Then
                    strQry = ""
                    For i As Integer = 0 To queryDebit.Rows.Count - 1
                        G_objService.DB_ExecUpdateSQL("Update SvcAccount set AccVoucherID=" & objVoucher.VoucherID & ",FinOverFlag=1,FinOverDate='" & Now & "',FinOverPersonNo='" & G_objService.LG_GetParaStr(sgliEmployeeNo) & "' from SvcAccount  where SvcAccount.AccountID in (" & queryDebit.Rows(i)("AccountID").ToString & ")", False)
                    Next
                    MakeVoucher(objVoucher.VoucherID)
                End If
            End If
        End If
        ' Every path that finishes returns True. An empty selection or a failed header save leaves
        ' nothing created but is not reported.
        Return True
    End Function

    ''' <summary>
    ''' 前台账目生成凭证
    ''' </summary>
    Public Function MakeAccToVoucher(ByVal dtMyDate As DateTime, ByVal strAttSQL As String) As Boolean
        ' Does the same job as MakeACCToVoucherNew, but runs one query and splits it in memory by
        ' CreditDebitType. Both methods hand each finished header to MakeVoucher.
        Dim objVoucher As New FinVoucher
        objVoucher.SetService(Me.G_objService)

        Dim strChk As String

        strChk = ""
        strChk = strChk & " select SvcAccount.AccountID, SvcAccount.TotalFeeAmount,SvcAccount.CreditDebitType,SvcAccount.CurrencyType,"
        strChk = strChk & " SvcAccount.ExchangeRate,SvcAccount.HBillID,SvcAccount.AccountType,SvcAccount.InnerFeeType ,svchbill.mastercode from SvcAccount "
        ' The filters sit in the JOIN's ON clause and the query has no WHERE. strAttSQL is
        ' therefore appended to the ON condition and must be empty or start with " and ".
        strChk = strChk & " inner join SvcHBill on SvcHBill.HBillID =SvcAccount.HBillID and SvcHBill.MBLCloseFlag =1"
        strChk = strChk & " and SvcAccount.TotalFeeAmount<>0 and SvcHBill.HBillID >0 And SvcAccount.AccVoucherID=-1"
        strChk = strChk & " and (SvcAccount.AccountType=0 or SvcAccount.AccountType=2) "
        strChk = strChk & strAttSQL
        Dim MyAccDataTable1 As DataTable
        MyAccDataTable1 = G_objService.DB_ExecSelectSQLTable(strChk, False)
        Dim queryCredit, queryDebit As IEnumerable(Of DataRow)
        Dim strQry As String = ""
        ' LINQ over a DataTable is deferred, so every Count and For Each re-runs the filter over
        ' MyAccDataTable1. That is consistent here because the table is not changed afterwards.
        ' Field(Of Int32) throws if CreditDebitType is NULL in any row.
        queryCredit = From n In MyAccDataTable1
                      Where (n.Field(Of Int32)("CreditDebitType") = SysFinCDType.fccCredit)
        ' A zero count skips the header entirely, so no empty credit voucher is created.
        If queryCredit.Count > 0 Then
            objVoucher.ClearData(False)
            objVoucher.ObjStatus = SysObjStatusConstants.fsoNew
            objVoucher.DepartmentNo = G_objService.LG_GetParaStr(sgliDepartmentNo)
            objVoucher.VoucherFinType = SysFinVoucherTypeConstants.fvtBusiness '凭证收入
            objVoucher.VoucherDate = dtMyDate
            objVoucher.MakingDate = Now
            objVoucher.VCdtDbtType = SysFinCDType.fccCredit
            ' MakeVoucher chooses its branch by comparing VoucherType with fvtBusiness and
            ' fvtOver, so this value decides which builder produces the lines.
            objVoucher.VoucherType = 0
            objVoucher.MakingPersonNo = G_objService.LG_GetParaStr(sgliEmployeeNo)
            ' FlowNo gets only the fin type here, unlike MakeACCToVoucherNew, which also passes
            ' the voucher date.
            objVoucher.VoucherCode = objVoucher.FlowNo(objVoucher.VoucherFinType)
            ' The note uses the first row of the whole table, whichever side that row belongs to.
            objVoucher.VoucherNote = MyAccDataTable1.Rows(0)("mastercode").ToString
            If objVoucher.SaveToDB Then
                strQry = ""
                For Each dtrow As DataRow In queryCredit
                    ' IIf builds a comma list. For accounts 5, 7 and 9 the loop yields "5", then
                    ' "5,7", then "5,7,9", which becomes the IN list of one UPDATE.
                    strQry &= IIf(strQry.Length = 0, dtrow("AccountID"), "," & dtrow("AccountID"))
                Next
                ' A single UPDATE links all credit accounts at once, unlike the per-row updates in
                ' MakeACCToVoucherNew.
                G_objService.DB_ExecUpdateSQL("Update SvcAccount set AccVoucherID=" & objVoucher.VoucherID & ",FinOverFlag=1,FinOverDate='" & Now & "',FinOverPersonNo='" & G_objService.LG_GetParaStr(sgliEmployeeNo) & "' from SvcAccount  where SvcAccount.AccountID in (" & strQry & ")", False)
                MakeVoucher(objVoucher.VoucherID)
            End If
        End If
        queryDebit = From r In MyAccDataTable1
                     Where (r.Field(Of Int32)("CreditDebitType") = SysFinCDType.fccDebit)
        ' Writes the credit count to the debug log; queryCredit is evaluated again for this call.
        G_objService.Sys_WriteDebug("queryCredit.Count", queryCredit.Count)
        If queryDebit.Count > 0 Then

            objVoucher.ClearData(False)
            objVoucher.ObjStatus = SysObjStatusConstants.fsoNew
            objVoucher.DepartmentNo = G_objService.LG_GetParaStr(sgliDepartmentNo)
            objVoucher.VoucherFinType = SysFinVoucherTypeConstants.fvtBusiness '凭证收入
            objVoucher.VoucherDate = dtMyDate
            objVoucher.MakingDate = Now
            objVoucher.VCdtDbtType = SysFinCDType.fccDebit
            objVoucher.VoucherType = 0
            objVoucher.MakingPersonNo = G_objService.LG_GetParaStr(sgliEmployeeNo)
            objVoucher.VoucherCode = objVoucher.FlowNo(objVoucher.VoucherFinType)
            objVoucher.VoucherNote = MyAccDataTable1.Rows(0)("mastercode").ToString
            If objVoucher.SaveToDB Then
                strQry = ""
                For Each dtrow As DataRow In queryDebit
                    strQry &= IIf(strQry.Length = 0, dtrow("AccountID"), "," & dtrow("AccountID"))
                Next
                ' For debit accounts only AccVoucherID is set. The finish flag, date and person
                ' columns keep their previous values.
                G_objService.DB_ExecUpdateSQL("Update SvcAccount set AccVoucherID=" & objVoucher.VoucherID & " from SvcAccount  where SvcAccount.AccountID in (" & strQry & ")", False)
                MakeVoucher(objVoucher.VoucherID)
            End If
        End If

        Return True
    End Function


    ''' <summary>
    ''' Rebuilds a voucher's system-generated lines from the template whose type and side match the
    ''' voucher, then has the voucher recompute its credit and debit amounts. A voucher that cannot
    ''' be loaded yields True with nothing done.
    ''' </summary>
    Public Function MakeVoucher(ByVal lMyVoucherID As Integer) As Boolean

        ' oTsItems collects the template items in load order. The builders read items from it by
        ' the index that SubMatchTsItem returns.
        Dim objVoucher As New FinVoucher
        Dim oTsItems As New ArrayList
        objVoucher.SetService(Me.G_objService)
        Dim strSql As String = ""
        If Not objVoucher.LoadFromDB(lMyVoucherID) Then
            Return True
        End If
        ' The branch is chosen by VoucherType. A voucher of any other type gets no lines, and the
        ' method still returns True.
        If objVoucher.VoucherType = SysFinVoucherTypeConstants.fvtBusiness Then
            ' Deleting the lines with VouFromType 1 first makes the rebuild repeatable: earlier
            ' generated lines are replaced, and lines with other VouFromType values stay.
            ' VouFromType 1 is also the value DeleteFin refuses to remove by hand.
            ' DB_ExecSelectSQL is used here to run the DELETE.
            strSql = "delete FinVoucherFee where VouFromType=1 and VoucherID=" & lMyVoucherID
            G_objService.DB_ExecSelectSQL(strSql, False)
            ' The template is found by comparing FinTsVoucherMain.VoucherFinType with the
            ' voucher's VoucherType and matching its side. If several templates match, only the
            ' first row is used. If none matches, no lines are built and the result is True.
            strSql = "Select VoucherMainID From FinTsVoucherMain Where VoucherFinType=" & objVoucher.VoucherType & " and VCdtDbtType=" & objVoucher.VCdtDbtType
            Dim MyRs As ADODB.Recordset
            MyRs = G_objService.DB_ExecSelectSQL(strSql, False)
            If Not MyRs.EOF Then
                ' Items load in ItemOrderIdx order. SubMatchTsItem returns the first matching
                ' item, so a narrow item must sort before a broad one for the same side.
                strSql = "Select VoucherItemID From FinTsVoucherItem Where VoucherMainID=" & MyRs.Fields("VoucherMainID").Value & "  Order  by ItemOrderIdx "
                MyRs = G_objService.DB_ExecSelectSQL(strSql, False)
                Do While Not MyRs.EOF
                    Dim objVoucherItem As New FinTsVoucherItem
                    objVoucherItem.SetService(G_objService)
                    ' An item that fails to load is left out of the list, so rows it would have
                    ' matched fall to a later item or to none.
                    If objVoucherItem.LoadFromDB(MyRs.Fields("VoucherItemID").Value) Then
                        oTsItems.Add(objVoucherItem)
                    End If
                    MyRs.MoveNext()
                Loop
                ' SetVoucherCreditDebitAmount runs on both outcomes. In this branch a failed build
                ' still reaches the final Return True, with the reason left in strErrorMsg.
                If SubMakeVoucherCreditDebit(objVoucher, oTsItems) Then
                    objVoucher.SetVoucherCreditDebitAmount(lMyVoucherID)
                    Return True
                Else
                    objVoucher.SetVoucherCreditDebitAmount(lMyVoucherID)
                End If
            End If
        ElseIf objVoucher.VoucherType = SysFinVoucherTypeConstants.fvtOver Then
            strSql = "delete FinVoucherFee where VouFromType=1 and VoucherID=" & lMyVoucherID
            G_objService.DB_ExecSelectSQL(strSql, False)
            strSql = "Select VoucherMainID From FinTsVoucherMain Where VoucherFinType=" & objVoucher.VoucherType & " and VCdtDbtType=" & objVoucher.VCdtDbtType
            Dim MyRs As ADODB.Recordset
            MyRs = G_objService.DB_ExecSelectSQL(strSql, False)
            If Not MyRs.EOF Then
                strSql = "Select VoucherItemID From FinTsVoucherItem Where VoucherMainID=" & MyRs.Fields("VoucherMainID").Value & "  Order  by ItemOrderIdx "
                MyRs = G_objService.DB_ExecSelectSQL(strSql, False)
                Do While Not MyRs.EOF
                    Dim objVoucherItem As New FinTsVoucherItem
                    objVoucherItem.SetService(G_objService)
                    If objVoucherItem.LoadFromDB(MyRs.Fields("VoucherItemID").Value) Then
                        oTsItems.Add(objVoucherItem)
                    End If
                    MyRs.MoveNext()
                Loop
                If SubMakeVoucherByAccountOver(objVoucher, oTsItems) Then
                    objVoucher.SetVoucherCreditDebitAmount(lMyVoucherID)
                    Return True
                Else
                    objVoucher.SetVoucherCreditDebitAmount(lMyVoucherID)
                    Me.strErrorMsg = Me.strErrorMsg
                    Return False
                End If
            End If

        End If
        Return True
    End Function

    ''' <summary>
    ''' Builds the lines of a settlement voucher in a fixed order: bank amount, bank fee,
    ''' prepayment, each logged bill-linked account, then management-cost accounts. It then inserts
    ''' all lines in one batch, saves the header and checks that credits equal debits.
    ''' </summary>
    Private Function SubMakeVoucherByAccountOver(ByVal oVoucher As FinVoucher, ByVal oTsItems As ArrayList) As Boolean
        Dim vlist As New List(Of FinVoucherFee)
        Dim iTemIdx As Integer = 0
        Dim oItem As FinTsVoucherItem
        ' The bank pair is built only when the voucher names a bank and has an initial amount.
        ' Each side uses the four-argument SubMatchTsItem, which compares the passed value with
        ' the item's ItemCacuType.
        If oVoucher.VoucherBankNo <> "" And Val(oVoucher.VInitFeeAmount) Then

            ' SubMatchTsItem returns -1 when no item fits. The guard skips that side instead of
            ' indexing the list with -1.
            iTemIdx = SubMatchTsItem(oVoucher, SysFinCDType.fccCredit, oTsItems, SysFinAccountInnerType.fcaiti_system)
            If iTemIdx >= 0 Then
                oItem = oTsItems(iTemIdx)
                SubMakeVoucherFeeByAccountOver(oItem, oVoucher, vlist)
            End If
            iTemIdx = SubMatchTsItem(oVoucher, SysFinCDType.fccDebit, oTsItems, SysFinAccountInnerType.fcaiti_system)
            If iTemIdx >= 0 Then
                oItem = oTsItems(iTemIdx)
                SubMakeVoucherFeeByAccountOver(oItem, oVoucher, vlist)
            End If
        End If
        ' For the bank fee, the credit side matches on one value and the debit side on another.
        ' The debit line goes through the overload with an extra argument, which only produces a
        ' line for a vticTotal item on a credit voucher whose bank fee currency is fcnUSD.
        If Val(oVoucher.VBankFeeAmount) > 0 Then
            iTemIdx = SubMatchTsItem(oVoucher, SysFinCDType.fccCredit, oTsItems, SysFinAccountInnerType.fcaiti_bank)
            If iTemIdx >= 0 Then
                oItem = oTsItems(iTemIdx)
                SubMakeVoucherFeeByAccountOver(oItem, oVoucher, vlist)
            End If
            iTemIdx = SubMatchTsItem(oVoucher, SysFinCDType.fccDebit, oTsItems, SysFinAccountInnerType.fcaiti_system)
            If iTemIdx >= 0 Then
                oItem = oTsItems(iTemIdx)
                SubMakeVoucherFeeByAccountOver(oItem, oVoucher, vlist, SysFinAccountInnerType.fcaiti_bank)
            End If
        End If
        ' The prepayment pair is built only when PrePayAmount is positive.
        If Val(oVoucher.PrePayAmount) > 0 Then
            iTemIdx = SubMatchTsItem(oVoucher, SysFinCDType.fccCredit, oTsItems, SysFinAccountInnerType.fcaiti_prepay)
            If iTemIdx >= 0 Then
                oItem = oTsItems(iTemIdx)
                SubMakeVoucherFeeByAccountOver(oItem, oVoucher, vlist)
            End If
            iTemIdx = SubMatchTsItem(oVoucher, SysFinCDType.fccDebit, oTsItems, SysFinAccountInnerType.fcaiti_prepay)
            If iTemIdx >= 0 Then
                oItem = oTsItems(iTemIdx)
                SubMakeVoucherFeeByAccountOver(oItem, oVoucher, vlist)
            End If

        End If
        Dim strSql As String
        strSql = ""
        ' The query aliases the bill ID, department, employee name and logged OverFee, so later
        ' code reads them as AccHbillID, dep, employeeNC and OFeecount. The "*" that follows also
        ' brings in every column of the four joined tables, such as FeeObjectNo, Costcenter and
        ' ExchangeRate.
        strSql = "select svcaccount.hbillID AccHbillID, svcaccount.DepartmentNo dep, MTemployee.employeeNamec employeeNC, sysaccoverlog.OverFee OFeecount," & _
               "* from SysAccOverLog,SvcAccount,SVCHBILL,MTemployee where mtemployee.employeeNo=svcaccount.makingPersonNo and svcaccount.hbilliD=svchbill.hbillID " & _
               "and  SvcAccount.AccountID=SysAccOverLog.AccountID and SysAccOverLog.VoucherID=" & oVoucher.VoucherID
        Dim MyAccDataTable1 As DataTable
        ' Only accounts tied to a house bill (hbillID > 0) are matched against template items
        ' here. Bill-less accounts are handled by the update and the management-cost pass below.
        MyAccDataTable1 = G_objService.DB_ExecSelectSQLTable(strSql & " and (svcaccount.hbillID>0)", False)
        ' For each logged account, the first matching credit item and the first matching debit
        ' item each add or extend one line, so one row can affect two lines.
        For Each MyDataRow As DataRow In MyAccDataTable1.Rows
            iTemIdx = -1
            iTemIdx = SubMatchTsItem(oVoucher, SysFinCDType.fccCredit, oTsItems, MyDataRow, -1)
            If iTemIdx >= 0 Then
                oItem = oTsItems(iTemIdx)
                SubMakeVoucherFeeByAccountOver(oItem, oVoucher, MyDataRow, vlist)
            End If
            iTemIdx = SubMatchTsItem(oVoucher, SysFinCDType.fccDebit, oTsItems, MyDataRow, -1)
            If iTemIdx >= 0 Then
                oItem = oTsItems(iTemIdx)
                SubMakeVoucherFeeByAccountOver(oItem, oVoucher, MyDataRow, vlist)
            End If
        Next
        Dim strPerson As String
        strPerson = G_objService.LG_GetParaStr(sgliEmployeeNo)
        If strPerson = "" Then strPerson = "ADMIN"
        ' Links and stamps as finished the accounts logged against this voucher that have no house
        ' bill and no order bill and are still unlinked (AccVoucherID = -1). Bill-backed accounts
        ' are not touched by this statement.
        Dim strSQL1 As String = "Update SvcAccount set AccVoucherID=" & oVoucher.VoucherID & ",FinOverFlag=1,FinOverDate='" & Now & "',FinOverPersonNo='" & strPerson & "' from SysAccOverLog,SvcAccount" & _
                                " where  SvcAccount.AccountID=SysAccOverLog.AccountID  " & _
                                " and Svcaccount.AccVoucherID=-1 and (svcaccount.hbillID<=0 and svcaccount.orderbillID<=0)" & _
                                " and SysAccOverLog.VoucherID=" & oVoucher.VoucherID
        ' The update runs before the management-cost lines are built and before the batch insert.
        ' A later failure therefore still leaves these accounts linked.
        G_objService.DB_ExecUpdateSQL(strSQL1, False)
        Dim strSqlAcc As String
        strSqlAcc = "select   * from SysAccOverLog,SvcAccount where SvcAccount.AccountID=SysAccOverLog.AccountID and SysAccOverLog.VoucherID=" & oVoucher.VoucherID
        Dim MyDataTable As DataTable
        ' Management-cost rows are the bill-less logged accounts other than AccountType 4. Each
        ' becomes one line through the DataRow-only overload.
        MyDataTable = G_objService.DB_ExecSelectSQLTable(strSqlAcc & "  and SvcAccount.AccountType<>4  and (svcaccount.hbillID<=0 and svcaccount.orderbillID<=0)", False)
        ' These checks fail the build only when both the management-cost set and the bill-linked
        ' set are missing or empty. Once vlist already holds any line, the empty checks are
        ' skipped. For example, with no bank or prepayment lines and no logged rows of either
        ' kind, the "no fees found" message is returned.
        If MyDataTable Is Nothing Then
            If MyAccDataTable1 Is Nothing Then
                strErrorMsg = "当前销账凭证未查到相关费用!"
                Return False
            Else
                If MyAccDataTable1.Rows.Count = 0 Then
                    strErrorMsg = "当前销账凭证未查到相关费用!"
                    Return False
                End If
            End If
        Else
            If vlist.Count > 0 Then
            Else
                If MyDataTable.Rows.Count = 0 Then
                    If MyAccDataTable1 Is Nothing Then
                        strErrorMsg = "当前销账凭证未查到相关费用!"
                        Return False
                    Else
                        If MyAccDataTable1.Rows.Count = 0 Then
                            strErrorMsg = "当前销账凭证未查到相关费用!"
                            Return False
                        End If
                    End If
                End If
            End If
        End If


        feenotes = ""
        For Each MyDataRow3 As DataRow In MyDataTable.Rows
            SubMakeVoucherFeeByAccountOver(MyDataRow3, oVoucher, vlist)
        Next

        ' The header totals are reset and rebuilt from vlist, so they match exactly the lines
        ' inserted below.
        oVoucher.VPayMakeAmount = 0 '本次结算借方累计金额
        oVoucher.VPayMakeCreditAmount = 0 '本次结算贷方累计金额
        Dim strUpdateSql As New StringBuilder
        For Each vFee As FinVoucherFee In vlist
            oVoucher.VPayMakeAmount += vFee.VouDebitFee
            oVoucher.VPayMakeCreditAmount += vFee.VouCreditFee
            ' All inserts go to the database as one batch. On failure the method returns before
            ' the header save, while the account update above has already run.
            strUpdateSql.AppendLine(vFee.GetInsertSQL)
        Next
        ' DB_ExecUpdateSQL returning False stops the method. The message points the user to the
        ' server's error log.
        If G_objService.DB_ExecUpdateSQL(strUpdateSql.ToString, False) = False Then
            strErrorMsg = "科目明细保存操作失败,请联系系统管理员查看后台数据库执行错误日志"
            '异常时需要捕获的错误信息错误信息
            Return False
        End If
        ' Saving the header persists the rebuilt totals. On failure the voucher's own message is
        ' copied into strErrorMsg.
        If oVoucher.SaveToDB() = False Then
            strErrorMsg = oVoucher.ErrorMessage
            Return False
        Else
            Dim strSql1111 As String
            ' After saving, the sums are re-read from FinVoucherFee for this voucher, so lines
            ' kept from other sources count too. Unequal sums return False with the lines and the
            ' header already saved.
            strSql1111 = "select SUM( VouCreditFee) commoney,sum(VouDebitFee) goomoney from finvoucherfee where voucherID=" & oVoucher.VoucherID
            Dim MyDataTable11 As DataTable
            MyDataTable11 = G_objService.DB_ExecSelectSQLTable(strSql1111, False)
            If Not MyDataTable11 Is Nothing Then
                If MyDataTable11.Rows.Count > 0 Then
                    ' Val compares both sums as Doubles. A voucher with no lines gives NULL sums,
                    ' which Val reads as 0, so they count as equal.
                    If Val(MyDataTable11.Rows(0)("commoney").ToString) = Val(MyDataTable11.Rows(0)("goomoney").ToString) Then

                    Else
                        strErrorMsg = "科目已生成，但是借贷金额存在差额"
                        Return False
                    End If

                End If
            End If


            Return True
        End If
    End Function

    ''' <summary>
    ''' Turns one logged, bill-linked account row into a settlement-voucher line. The item's
    ''' ItemCacuType picks one of three paths, and amounts come from the logged OFeecount rather
    ''' than the account total.
    ''' </summary>
    Private Sub SubMakeVoucherFeeByAccountOver(ByVal oItem As FinTsVoucherItem, ByVal oVoucher As FinVoucher, ByVal oRow As DataRow, ByRef oList As List(Of FinVoucherFee))
        ' vticFlightNO items accumulate. A row is added to an existing line that has the item's
        ' side and matches every grouping key the item enables; only a row with no such line
        ' starts a new one.
        If oItem.ItemCacuType = SysFinVoucherItemCacuType.vticFlightNO Then
            ' A Sum flag of 0 turns its key off. SumByStdCurr switches between keys: at 1 the
            ' currency must match and the rate is ignored, at 0 the rate must match and the
            ' currency is ignored. For example, SumByBillTo 1, SumByCostcenter 0 and SumByStdCurr
            ' 0 merge rows with the same fee object and rate, whatever their cost centre.
            Dim vFees = From q In oList
                        Where (q.VouObjectNo = G_objService.SB_MyTrim(oRow("FeeObjectNo")) Or oItem.SumByBillTo = 0) And
                              (q.VouCostCenterNo = G_objService.SB_MyTrim(oRow("Costcenter")) Or oItem.SumByCostcenter = 0) And
                              (q.CurrencyType = G_objService.SB_MyVal(oRow("CurrencyType")) Or oItem.SumByStdCurr = 0) And
                              (q.VouExchRate = G_objService.SB_MyVal(oRow("ExchangeRate")) Or oItem.SumByStdCurr = 1) And
                              q.CreditDebitType = oItem.ItemCdtDbtType
                        Select q

            ' The first existing line in vlist order receives the amount. The query is evaluated
            ' against the current list, so lines created earlier in the same pass take part.
            If vFees.Count > 0 Then
                Dim vFee = vFees.First
                ' A merged line is restated at rate 1 in fcnRMB. Its side amount grows by
                ' OFeecount times the row rate, with a rate of zero or below counted as 1. For
                ' example, 100 at 7.1 adds 710, and FeeAmount is then set to the new side total.
                vFee.VouExchRate = 1
                vFee.CurrencyType = SysFinCurNoConstants.fcnRMB
                If oItem.ItemCdtDbtType = 0 Then
                    vFee.VouDebitFee += VoucherFormatMoney(G_objService.SB_MyVal(oRow("OFeecount")) * IIf((G_objService.SB_MyVal(oRow("ExchangeRate")) > 0), G_objService.SB_MyVal(oRow("ExchangeRate")), 1))
                    vFee.FeeAmount = vFee.VouDebitFee
                Else
                    vFee.VouCreditFee += VoucherFormatMoney(G_objService.SB_MyVal(oRow("OFeecount")) * IIf((G_objService.SB_MyVal(oRow("ExchangeRate")) > 0), G_objService.SB_MyVal(oRow("ExchangeRate")), 1))
                    vFee.FeeAmount = vFee.VouCreditFee
                End If
                vFee.FeeNote = vFee.FeeNote
            Else
                ' A new line takes the row's rate, or 1 when that rate is not positive. Its
                ' analysis dimensions come from the row only where the MTFinItem record for the
                ' item's fee type enables them.
                Dim vFee As New FinVoucherFee
                vFee.SetService(Me.G_objService)
                vFee.VoucherID = oVoucher.VoucherID
                vFee.MakingDate = Now()
                vFee.MakingPersonNo = Me.G_objService.LG_GetParaStr(sgliEmployeeNo)
                vFee.LatestDate = Now()
                vFee.LatestPersonNo = Me.G_objService.LG_GetParaStr(sgliEmployeeNo)
                vFee.VouExchRate = IIf((Me.G_objService.SB_MyVal(oRow("ExchangeRate")) > 0), Me.G_objService.SB_MyVal(oRow("ExchangeRate")), 1)
                Dim strSQL As String
                strSQL = "select * from MTFinItem where FinItemNo='" & Me.G_objService.SB_MyVal(oItem.ItemFeeTypeNo) & "' "
                Dim MyRs As DataTable
                MyRs = G_objService.DB_ExecSelectSQLTable(strSQL, False)
                ' If no MTFinItem row matches, all five dimension fields stay unset.
                If MyRs.Rows.Count > 0 Then
                    ' Each flag is compared with sgiYes. The columns dep, OPSessionNo, employeeNC,
                    ' Costcenter and FeeObjectNo must exist in oRow, or the DataRow lookup throws.
                    If Val(MyRs.Rows(0).Item("FinItemDepartmentFlag").ToString) = sgiYes Then
                        vFee.VouDepartmentNo = G_objService.SB_MyTrim(oRow("dep"))
                    End If
                    If Val(MyRs.Rows(0).Item("FinItemSessionFlag").ToString) = sgiYes Then
                        vFee.VouSessionNo = G_objService.SB_MyTrim(oRow("OPSessionNo"))
                    End If
                    If Val(MyRs.Rows(0).Item("FinItemUserFlag").ToString) = sgiYes Then
                        vFee.VouUserNo = G_objService.SB_MyTrim(oRow("employeeNC"))

                    End If
                    If Val(MyRs.Rows(0).Item("FinItemCostCenterFlag").ToString) = sgiYes Then
                        vFee.VouCostCenterNo = G_objService.SB_MyTrim(oRow("Costcenter"))
                    End If
                    If Val(MyRs.Rows(0).Item("FinItemObjectFlag").ToString) = sgiYes Then
                        vFee.VouObjectNo = G_objService.SB_MyTrim(oRow("FeeObjectNo"))
                    End If
                End If
                ' In VB, And binds tighter than Or. The test therefore holds for every
                ' fanic_YSZK_Hotel item, and for a fanic_Other_Collection item only on rows with a
                ' credit CreditDebitType. The lookup reads debit accounts of AccountType 4 on the
                ' same bill to find the counterpart object.
                If oItem.ItemFeeTypeNo = SysFinAccFeeItemNoConstants.fanic_YSZK_Hotel Or oItem.ItemFeeTypeNo = SysFinAccFeeItemNoConstants.fanic_Other_Collection And Val(oRow("CreditDebitType")) = SysFinCDType.fccCredit Then
                    Dim strSql2 As String
                    strSql2 = "select * from SvcAccount where CreditDebitType =1 and  SvcAccount.AccountType =4   and hbillID=" & Val(oRow("AccHbillID"))
                    Dim MyAccDataTable1 As DataTable
                    MyAccDataTable1 = G_objService.DB_ExecSelectSQLTable(strSql2, False)
                    ' With exactly one counterpart account, its FeeObjectNo is taken. With
                    ' several, the first whose TotalFeeAmount equals this row's is taken, and no
                    ' match leaves the object empty. With none, both object and cost centre are
                    ' cleared. For fanic_Other_Collection items the cost centre comes from the
                    ' first counterpart row.
                    If MyAccDataTable1.Rows.Count > 0 Then
                        If MyAccDataTable1.Rows.Count = 1 Then
                            vFee.VouObjectNo = Me.G_objService.SB_MyTrim(MyAccDataTable1.Rows(0).Item("FeeObjectNo").ToString)
                        Else
                            For i As Integer = 0 To MyAccDataTable1.Rows.Count - 1
                                If Val(MyAccDataTable1.Rows(i).Item("TotalFeeAmount").ToString) = Val(oRow("TotalFeeAmount")) Then
                                    vFee.VouObjectNo = Me.G_objService.SB_MyTrim(MyAccDataTable1.Rows(i).Item("FeeObjectNo").ToString)
                                    Exit For
                                Else
                                    vFee.VouObjectNo = ""
                                End If
                            Next
                        End If
                        If oItem.ItemFeeTypeNo = SysFinAccFeeItemNoConstants.fanic_Other_Collection Then
                            vFee.VouCostCenterNo = Me.G_objService.SB_MyTrim(MyAccDataTable1.Rows(0).Item("Costcenter").ToString)
                        End If
                    Else
                        vFee.VouObjectNo = ""
                        vFee.VouCostCenterNo = ""
                    End If
                End If
                ' FeeAmount starts as the logged amount in the row currency. The side amount is
                ' that amount times the line rate, so OFeecount 200 at rate 6.5 gives 1300 on the
                ' item's side.
                vFee.FeeAmount = VoucherFormatMoney(G_objService.SB_MyVal(oRow("OFeecount")))
                vFee.CurrencyType = G_objService.SB_MyVal(oRow("CurrencyType"))
                vFee.CreditDebitType = oItem.ItemCdtDbtType
                vFee.VouFromType = SysFinVoucherFeeFromType.vfft_Sys
                ' ItemCdtDbtType 0 fills VouDebitFee and any other value fills VouCreditFee; the
                ' other side is not set here.
                If oItem.ItemCdtDbtType = 0 Then
                    vFee.VouDebitFee = VoucherFormatMoney(G_objService.SB_MyVal(oRow("OFeecount")) * vFee.VouExchRate)
                Else
                    vFee.VouCreditFee = VoucherFormatMoney(G_objService.SB_MyVal(oRow("OFeecount")) * vFee.VouExchRate)
                End If
                ' With SumByStdCurr equal to sgiYes, the line keeps the foreign amount and rate.
                ' Otherwise FeeAmount becomes the converted amount and the line is restated as
                ' fcnRMB at rate 1; for example, 200 at 6.5 becomes FeeAmount 1300.
                If oItem.SumByStdCurr = sgiYes Then
                Else
                    vFee.FeeAmount = VoucherFormatMoney(G_objService.SB_MyVal(oRow("OFeecount")) * vFee.VouExchRate)
                    vFee.CurrencyType = SysFinCurNoConstants.fcnRMB
                    vFee.VouExchRate = 1
                End If
                ' FeeTypeName is read from MTFinItem. An unknown code leaves it as it was.
                If oItem.ItemFeeTypeNo.Length > 0 Then
                    vFee.FinFeeTypeNo = oItem.ItemFeeTypeNo
                    Dim strFeeSql As String
                    strFeeSql = " Select  * from MTFinItem where FinItemNo='" & vFee.FinFeeTypeNo & "'"
                    Dim MyFeeRs As ADODB.Recordset
                    MyFeeRs = Me.G_objService.DB_ExecSelectSQL(strFeeSql, False)
                    If Not MyFeeRs.EOF Then
                        vFee.FeeTypeName = Trim(MyFeeRs.Fields("FinItemNameC").Value)
                    End If
                End If
                ' The note starts with "AP-" for credit rows and "AR-" otherwise, then adds the
                ' voucher object's name. The text that follows depends on the item's fee type.
                If oItem.ItemFeeNote.Length > 0 Then
                    If G_objService.SB_MyVal(oRow("CreditDebitType")) = SysFinCDType.fccCredit Then
                        vFee.FeeNote = "AP-"
                    Else
                        vFee.FeeNote = "AR-"
                    End If
                    ' MTObject is loaded from the voucher's VoucherObjNo, so every line of the
                    ' voucher names the same object regardless of the row's own FeeObjectNo.
                    Dim objcom As New MTObject
                    objcom.SetService(Me.G_objService)
                    objcom.LoadFromDB(oVoucher.VoucherObjNo)
                    vFee.FeeNote = vFee.FeeNote
                    If oItem.ItemFeeTypeNo = SysFinAccFeeItemNoConstants.fanic_Other_Collection Then
                        ' For fanic_Other_Collection items, the fee type name of the row's
                        ' FeeTypeNo is appended. Rows(0) throws when mtfeetype has no row for that
                        ' code.
                        Dim oldRows As DataTable = G_objService.DB_ExecSelectSQLTable("select * from mtfeetype where FeeTypeNo='" & oRow("FeeTypeNo") & "'", False)
                        vFee.FeeNote = vFee.FeeNote & objcom.ObjectNameC & oldRows.Rows(0).Item("FeeTypeNameC").ToString

                    ElseIf oItem.ItemFeeTypeNo = SysFinAccFeeItemNoConstants.fanic_YSZK_Hotel Then
                        ' For fanic_YSZK_Hotel items the note is extended only when a counterpart
                        ' object was found. On a credit voucher, the counterpart's name follows
                        ' the voucher object's name; Rows(0) requires that object to exist in
                        ' mtobject.
                        If vFee.VouObjectNo <> "" Then
                            If oVoucher.VCdtDbtType = SysFinCDType.fccCredit Then

                                Dim DTAccName2 As DataTable = G_objService.DB_ExecSelectSQLTable("select * from mtobject where ObjectNo='" & vFee.VouObjectNo & "'", False)


                                vFee.FeeNote = vFee.FeeNote & "-Tax" & objcom.ObjectNameC & " 收" & DTAccName2.Rows(0).Item("ObjectNameC").ToString
                            Else
                                Dim DTAccName2 As DataTable = G_objService.DB_ExecSelectSQLTable("select * from mtobject where ObjectNo='" & vFee.VouObjectNo & "'", False)

                                vFee.FeeNote = vFee.FeeNote & "-Tax" & objcom.ObjectNameC
                            End If
                        End If
                    Else
                        vFee.FeeNote = vFee.FeeNote & objcom.ObjectNameC
                    End If
                End If
                oList.Add(vFee)
            End If
        ElseIf oItem.ItemCacuType = 2 Then
            Dim vFee As New FinVoucherFee
            vFee.SetService(Me.G_objService)
            vFee.VoucherID = oVoucher.VoucherID
            vFee.MakingDate = Now()
            vFee.MakingPersonNo = Me.G_objService.LG_GetParaStr(sgliEmployeeNo)
            vFee.LatestDate = Now()
            vFee.LatestPersonNo = Me.G_objService.LG_GetParaStr(sgliEmployeeNo)
            vFee.VouExchRate = IIf((Me.G_objService.SB_MyVal(oRow("ExchangeRate")) > 0), Me.G_objService.SB_MyVal(oRow("ExchangeRate")), 1)

            Dim strSQL As String
            strSQL = "select * from MTFinItem where FinItemNo='" & Me.G_objService.SB_MyVal(oItem.ItemFeeTypeNo) & "' "
            Dim MyRs As DataTable
            MyRs = G_objService.DB_ExecSelectSQLTable(strSQL, False)
            If MyRs.Rows.Count > 0 Then
                If Val(MyRs.Rows(0).Item("FinItemDepartmentFlag").ToString) = sgiYes Then
                    vFee.VouDepartmentNo = G_objService.SB_MyTrim(oRow("dep"))
                End If
                If Val(MyRs.Rows(0).Item("FinItemSessionFlag").ToString) = sgiYes Then
                    vFee.VouSessionNo = G_objService.SB_MyTrim(oRow("OPSessionNo"))
                End If
                If Val(MyRs.Rows(0).Item("FinItemUserFlag").ToString) = sgiYes Then
                    vFee.VouUserNo = G_objService.SB_MyTrim(oRow("employeeNC"))

                End If
                If Val(MyRs.Rows(0).Item("FinItemCostCenterFlag").ToString) = sgiYes Then
                    vFee.VouCostCenterNo = G_objService.SB_MyTrim(oRow("Costcenter"))
                End If
                If Val(MyRs.Rows(0).Item("FinItemObjectFlag").ToString) = sgiYes Then
                    vFee.VouObjectNo = G_objService.SB_MyTrim(oRow("FeeObjectNo"))
                End If
            End If
            If oItem.ItemFeeTypeNo = SysFinAccFeeItemNoConstants.fanic_YSZK_Hotel Or oItem.ItemFeeTypeNo = SysFinAccFeeItemNoConstants.fanic_Other_Collection And Val(oRow("CreditDebitType")) = SysFinCDType.fccCredit Then
                Dim strSql2 As String
                strSql2 = "select * from SvcAccount where CreditDebitType =1 and  SvcAccount.AccountType =4   and hbillID=" & Val(oRow("AccHbillID"))
                Dim MyAccDataTable1 As DataTable
                MyAccDataTable1 = G_objService.DB_ExecSelectSQLTable(strSql2, False)
                If MyAccDataTable1.Rows.Count > 0 Then
                    If MyAccDataTable1.Rows.Count = 1 Then
                        vFee.VouObjectNo = Me.G_objService.SB_MyTrim(MyAccDataTable1.Rows(0).Item("FeeObjectNo").ToString)
                    Else
                        For i As Integer = 0 To MyAccDataTable1.Rows.Count - 1
                            If Val(MyAccDataTable1.Rows(i).Item("TotalFeeAmount").ToString) = Val(oRow("TotalFeeAmount")) Then
                                vFee.VouObjectNo = Me.G_objService.SB_MyTrim(MyAccDataTable1.Rows(i).Item("FeeObjectNo").ToString)
                                Exit For
                            Else
                                vFee.VouObjectNo = ""
                            End If
                        Next
                    End If
                    If oItem.ItemFeeTypeNo = SysFinAccFeeItemNoConstants.fanic_Other_Collection Then
                        vFee.VouCostCenterNo = Me.G_objService.SB_MyTrim(MyAccDataTable1.Rows(0).Item("Costcenter").ToString)
                    End If
                Else
                    vFee.VouObjectNo = ""
                    vFee.VouCostCenterNo = ""
                End If
            End If
            vFee.FeeAmount = VoucherFormatMoney(G_objService.SB_MyVal(oRow("OFeecount")))
            vFee.CurrencyType = G_objService.SB_MyVal(oRow("CurrencyType"))
            vFee.CreditDebitType = oItem.ItemCdtDbtType
            vFee.VouFromType = SysFinVoucherFeeFromType.vfft_Sys
            If oItem.ItemCdtDbtType = 0 Then
                vFee.VouDebitFee = VoucherFormatMoney(G_objService.SB_MyVal(oRow("OFeecount")) * vFee.VouExchRate)
            Else
                vFee.VouCreditFee = VoucherFormatMoney(G_objService.SB_MyVal(oRow("OFeecount")) * vFee.VouExchRate)
            End If
            If oItem.SumByStdCurr = sgiYes Then
            Else
                vFee.FeeAmount = VoucherFormatMoney(G_objService.SB_MyVal(oRow("OFeecount")) * vFee.VouExchRate)
                vFee.CurrencyType = SysFinCurNoConstants.fcnRMB
                vFee.VouExchRate = 1
            End If
            If oItem.ItemFeeTypeNo.Length > 0 Then
                vFee.FinFeeTypeNo = oItem.ItemFeeTypeNo
                Dim strFeeSql As String
                strFeeSql = " Select  * from MTFinItem where FinItemNo='" & vFee.FinFeeTypeNo & "'"
                Dim MyFeeRs As ADODB.Recordset
                MyFeeRs = Me.G_objService.DB_ExecSelectSQL(strFeeSql, False)
                If Not MyFeeRs.EOF Then
                    vFee.FeeTypeName = Trim(MyFeeRs.Fields("FinItemNameC").Value)
                End If
            End If
            If oItem.ItemFeeNote.Length > 0 Then
                If G_objService.SB_MyVal(oRow("CreditDebitType")) = SysFinCDType.fccCredit Then
                    vFee.FeeNote = "AP-"
                Else
                    vFee.FeeNote = "AR-"
                End If
                Dim objcom As New MTObject
                objcom.SetService(Me.G_objService)
                objcom.LoadFromDB(oVoucher.VoucherObjNo)
                vFee.FeeNote = vFee.FeeNote
                If oItem.ItemFeeTypeNo = SysFinAccFeeItemNoConstants.fanic_Other_Collection Then
                    Dim DTAccName2 As DataTable = G_objService.DB_ExecSelectSQLTable("select * from mtfeetype where FeeTypeNo='" & oRow("FeeTypeNo") & "'", False)
                    vFee.FeeNote = vFee.FeeNote & objcom.ObjectNameC & DTAccName2.Rows(0).Item("FeeTypeNameC").ToString
                ElseIf oItem.ItemFeeTypeNo = SysFinAccFeeItemNoConstants.fanic_YSZK_Hotel Then
                    If vFee.VouObjectNo <> "" Then
                        If oVoucher.VCdtDbtType = SysFinCDType.fccCredit Then
                            Dim DTAccName2 As DataTable = G_objService.DB_ExecSelectSQLTable("select * from mtobject where ObjectNo='" & vFee.VouObjectNo & "'", False)
                            vFee.FeeNote = vFee.FeeNote & "-Tax" & objcom.ObjectNameC & " 收" & DTAccName2.Rows(0).Item("ObjectNameC").ToString
                        Else
                            Dim DTAccName2 As DataTable = G_objService.DB_ExecSelectSQLTable("select * from mtobject where ObjectNo='" & vFee.VouObjectNo & "'", False)
                            vFee.FeeNote = vFee.FeeNote & "-Tax" & objcom.ObjectNameC
                        End If
                    End If
                Else
                    vFee.FeeNote = vFee.FeeNote & objcom.ObjectNameC
                End If


            End If
            oList.Add(vFee)
        Else
            Dim vFee As New FinVoucherFee
            vFee.SetService(Me.G_objService)
            vFee.VoucherID = oVoucher.VoucherID
            vFee.MakingDate = Now()
            vFee.MakingPersonNo = Me.G_objService.LG_GetParaStr(sgliEmployeeNo)
            vFee.LatestDate = Now()
            vFee.LatestPersonNo = Me.G_objService.LG_GetParaStr(sgliEmployeeNo)
            vFee.VouExchRate = IIf((Me.G_objService.SB_MyVal(oRow("ExchangeRate")) > 0), Me.G_objService.SB_MyVal(oRow("ExchangeRate")), 1)

            Dim strSQL As String
            strSQL = "select * from MTFinItem where FinItemNo='" & Me.G_objService.SB_MyVal(oItem.ItemFeeTypeNo) & "' "
            Dim MyRs As DataTable
            MyRs = G_objService.DB_ExecSelectSQLTable(strSQL, False)
            If MyRs.Rows.Count > 0 Then
                If Val(MyRs.Rows(0).Item("FinItemDepartmentFlag").ToString) = sgiYes Then
                    vFee.VouDepartmentNo = G_objService.SB_MyTrim(oRow("dep"))
                End If
                If Val(MyRs.Rows(0).Item("FinItemSessionFlag").ToString) = sgiYes Then
                    vFee.VouSessionNo = G_objService.SB_MyTrim(oRow("OPSessionNo"))
                End If
                If Val(MyRs.Rows(0).Item("FinItemUserFlag").ToString) = sgiYes Then
                    vFee.VouUserNo = G_objService.SB_MyTrim(oRow("employeeNC"))

                End If
                If Val(MyRs.Rows(0).Item("FinItemCostCenterFlag").ToString) = sgiYes Then
                    vFee.VouCostCenterNo = G_objService.SB_MyTrim(oRow("Costcenter"))
                End If
                If Val(MyRs.Rows(0).Item("FinItemObjectFlag").ToString) = sgiYes Then
                    vFee.VouObjectNo = G_objService.SB_MyTrim(oRow("FeeObjectNo"))
                End If
            End If
            If oItem.ItemFeeTypeNo = SysFinAccFeeItemNoConstants.fanic_YSZK_Hotel Or oItem.ItemFeeTypeNo = SysFinAccFeeItemNoConstants.fanic_Other_Collection And Val(oRow("CreditDebitType")) = SysFinCDType.fccCredit Then
                Dim strSql2 As String
                strSql2 = "select * from SvcAccount where CreditDebitType =1 and  SvcAccount.AccountType =4   and hbillID=" & Val(oRow("AccHbillID"))
                Dim MyAccDataTable1 As DataTable
                MyAccDataTable1 = G_objService.DB_ExecSelectSQLTable(strSql2, False)
                If MyAccDataTable1.Rows.Count > 0 Then
                    If MyAccDataTable1.Rows.Count = 1 Then
                        vFee.VouObjectNo = Me.G_objService.SB_MyTrim(MyAccDataTable1.Rows(0).Item("FeeObjectNo").ToString)
                    Else
                        For i As Integer = 0 To MyAccDataTable1.Rows.Count - 1
                            If Val(MyAccDataTable1.Rows(i).Item("TotalFeeAmount").ToString) = Val(oRow("TotalFeeAmount")) Then
                                vFee.VouObjectNo = Me.G_objService.SB_MyTrim(MyAccDataTable1.Rows(i).Item("FeeObjectNo").ToString)
                                Exit For
                            Else
                                vFee.VouObjectNo = ""
                            End If
                        Next
                    End If
                    If oItem.ItemFeeTypeNo = SysFinAccFeeItemNoConstants.fanic_Other_Collection Then
                        vFee.VouCostCenterNo = Me.G_objService.SB_MyTrim(MyAccDataTable1.Rows(0).Item("Costcenter").ToString)
                    End If
                Else
                    vFee.VouObjectNo = ""
                    vFee.VouCostCenterNo = ""
                End If
            End If
            vFee.FeeAmount = VoucherFormatMoney(G_objService.SB_MyVal(oRow("OFeecount")))
            vFee.CurrencyType = G_objService.SB_MyVal(oRow("CurrencyType"))
            vFee.CreditDebitType = oItem.ItemCdtDbtType
            vFee.VouFromType = SysFinVoucherFeeFromType.vfft_Sys
            If oItem.ItemCdtDbtType = 0 Then
                vFee.VouDebitFee = VoucherFormatMoney(G_objService.SB_MyVal(oRow("OFeecount")) * vFee.VouExchRate)
            Else
                vFee.VouCreditFee = VoucherFormatMoney(G_objService.SB_MyVal(oRow("OFeecount")) * vFee.VouExchRate)
            End If
            If oItem.SumByStdCurr = sgiYes Then
            Else
                vFee.FeeAmount = VoucherFormatMoney(G_objService.SB_MyVal(oRow("OFeecount")) * vFee.VouExchRate)
                vFee.CurrencyType = SysFinCurNoConstants.fcnRMB
                vFee.VouExchRate = 1
            End If
            If oItem.ItemFeeTypeNo.Length > 0 Then
                vFee.FinFeeTypeNo = oItem.ItemFeeTypeNo
                Dim strFeeSql As String
                strFeeSql = " Select  * from MTFinItem where FinItemNo='" & vFee.FinFeeTypeNo & "'"
                Dim MyFeeRs As ADODB.Recordset
                MyFeeRs = Me.G_objService.DB_ExecSelectSQL(strFeeSql, False)
                If Not MyFeeRs.EOF Then
                    vFee.FeeTypeName = Trim(MyFeeRs.Fields("FinItemNameC").Value)
                End If
            End If
            If oItem.ItemFeeNote.Length > 0 Then
                vFee.FeeNote = GetZhaiYao(oItem, oVoucher, vFee)
                If G_objService.SB_MyVal(oRow("CreditDebitType")) = SysFinCDType.fccCredit Then
                    vFee.FeeNote = "AP-"
                Else
                    vFee.FeeNote = "AR-"
                End If
                Dim objcom As New MTObject
                objcom.SetService(Me.G_objService)
                objcom.LoadFromDB(oVoucher.VoucherObjNo)
                vFee.FeeNote = vFee.FeeNote
                If oItem.ItemFeeTypeNo = SysFinAccFeeItemNoConstants.fanic_Other_Collection Then
                    Dim DTAccName2 As DataTable = G_objService.DB_ExecSelectSQLTable("select * from mtfeetype where FeeTypeNo='" & oRow("FeeTypeNo") & "'", False)
                    vFee.FeeNote = vFee.FeeNote & objcom.ObjectNameC & DTAccName2.Rows(0).Item("FeeTypeNameC").ToString
                ElseIf oItem.ItemFeeTypeNo = SysFinAccFeeItemNoConstants.fanic_YSZK_Hotel Then
                    If vFee.VouObjectNo <> "" Then
                        If oVoucher.VCdtDbtType = SysFinCDType.fccCredit Then
                            Dim DTAccName2 As DataTable = G_objService.DB_ExecSelectSQLTable("select * from mtobject where ObjectNo='" & vFee.VouObjectNo & "'", False)
                            vFee.FeeNote = vFee.FeeNote & "-Tax" & objcom.ObjectNameC & " 收" & DTAccName2.Rows(0).Item("ObjectNameC").ToString
                        Else
                            Dim DTAccName2 As DataTable = G_objService.DB_ExecSelectSQLTable("select * from mtobject where ObjectNo='" & vFee.VouObjectNo & "'", False)
                            vFee.FeeNote = vFee.FeeNote & "-Tax" & objcom.ObjectNameC
                        End If
                    End If
                Else
                    vFee.FeeNote = vFee.FeeNote & objcom.ObjectNameC
                End If

            End If
            oList.Add(vFee)
        End If ' 'oItem.ItemCacuType = SysFinVoucherItemCacuType.vticFlightNO 
    End Sub

    ''' <summary>
    ''' Builds a line from voucher-level amounts rather than from account rows. The item's
    ''' ItemCacuType picks the amount: VInitFeeAmount for vticTotal, VBankFeeAmount for vticBank and
    ''' PrePayAmount for vticOverFeeObject. Any other type adds nothing.
    ''' </summary>
    Private Sub SubMakeVoucherFeeByAccountOver(ByVal oItem As FinTsVoucherItem, ByVal oVoucher As FinVoucher, ByRef oList As List(Of FinVoucherFee))
        If oItem.ItemCacuType = SysFinVoucherItemCacuType.vticTotal Then
            Dim vFee As New FinVoucherFee
            vFee.SetService(Me.G_objService)
            vFee.VoucherID = oVoucher.VoucherID
            vFee.MakingDate = Now()
            vFee.MakingPersonNo = Me.G_objService.LG_GetParaStr(sgliEmployeeNo)
            vFee.LatestDate = Now()
            vFee.LatestPersonNo = Me.G_objService.LG_GetParaStr(sgliEmployeeNo)
            ' The total line uses the voucher's USDExchangRate and VInitCurrType. VInitFeeAmount
            ' 1000 at a rate of 7 puts 7000 on the item's side, while FeeAmount stays 1000.
            vFee.VouExchRate = Me.G_objService.SB_MyVal(oVoucher.USDExchangRate)
            vFee.FeeAmount = VoucherFormatMoney(oVoucher.VInitFeeAmount)
            vFee.CurrencyType = G_objService.SB_MyVal(oVoucher.VInitCurrType)
            vFee.CreditDebitType = oItem.ItemCdtDbtType
            vFee.VouFromType = SysFinVoucherFeeFromType.vfft_Sys
            If oItem.ItemCdtDbtType = 0 Then
                vFee.VouDebitFee = VoucherFormatMoney(oVoucher.VInitFeeAmount * vFee.VouExchRate)
            Else
                vFee.VouCreditFee = VoucherFormatMoney(oVoucher.VInitFeeAmount * vFee.VouExchRate)
            End If
            If oItem.ItemFeeTypeNo.Length > 0 Then
                vFee.FinFeeTypeNo = oItem.ItemFeeTypeNo
                Dim strFeeSql As String
                strFeeSql = " Select  * from MTFinItem where FinItemNo='" & vFee.FinFeeTypeNo & "'"
                Dim MyFeeRs As ADODB.Recordset
                MyFeeRs = Me.G_objService.DB_ExecSelectSQL(strFeeSql, False)
                If Not MyFeeRs.EOF Then
                    vFee.FeeTypeName = Trim(MyFeeRs.Fields("FinItemNameC").Value)
                End If
            End If
            ' The note prefix follows the voucher's side, not a row. It is followed by the voucher
            ' object's name, a dash and the voucher note.
            If oItem.ItemFeeNote.Length > 0 Then
                If G_objService.SB_MyVal(oVoucher.VCdtDbtType) = SysFinCDType.fccCredit Then
                    vFee.FeeNote = "AP-"
                Else
                    vFee.FeeNote = "AR-"
                End If
                Dim objcom As New MTObject
                objcom.SetService(Me.G_objService)
                objcom.LoadFromDB(oVoucher.VoucherObjNo)
                vFee.FeeNote = vFee.FeeNote & objcom.ObjectNameC & "-" & oVoucher.VoucherNote
            End If
            oList.Add(vFee)
        ElseIf oItem.ItemCacuType = SysFinVoucherItemCacuType.vticBank Then
            Dim vFee As New FinVoucherFee
            vFee.SetService(Me.G_objService)
            vFee.VoucherID = oVoucher.VoucherID
            vFee.MakingDate = Now()
            vFee.MakingPersonNo = Me.G_objService.LG_GetParaStr(sgliEmployeeNo)
            vFee.LatestDate = Now()
            vFee.LatestPersonNo = Me.G_objService.LG_GetParaStr(sgliEmployeeNo)
            vFee.FeeAmount = VoucherFormatMoney(oVoucher.VBankFeeAmount)
            vFee.CreditDebitType = oItem.ItemCdtDbtType
            vFee.VouFromType = SysFinVoucherFeeFromType.vfft_Sys
            vFee.VouDepartmentNo = G_objService.SB_MyTrim(oVoucher.DepartmentNo)
            ' When VBankFeeCurrType is fcnRMB, the line uses the voucher's USD rate and initial
            ' currency; for any other currency it is booked at rate 1 as fcnRMB. A fee of 50 with
            ' fcnRMB and USDExchangRate 7 therefore yields 350 on the item's side.
            If oVoucher.VBankFeeCurrType = SysFinCurNoConstants.fcnRMB Then
                vFee.VouExchRate = G_objService.SB_MyVal(oVoucher.USDExchangRate)
                vFee.CurrencyType = G_objService.SB_MyVal(oVoucher.VInitCurrType)
            Else
                vFee.VouExchRate = 1
                vFee.CurrencyType = SysFinCurNoConstants.fcnRMB
            End If
            If oItem.ItemCdtDbtType = 0 Then
                vFee.VouDebitFee = VoucherFormatMoney(oVoucher.VBankFeeAmount * vFee.VouExchRate)
            Else
                vFee.VouCreditFee = VoucherFormatMoney(oVoucher.VBankFeeAmount * vFee.VouExchRate)
            End If
            If oItem.ItemFeeTypeNo.Length > 0 Then
                vFee.FinFeeTypeNo = oItem.ItemFeeTypeNo
                Dim strFeeSql As String
                strFeeSql = " Select  * from MTFinItem where FinItemNo='" & vFee.FinFeeTypeNo & "'"
                Dim MyFeeRs As ADODB.Recordset
                MyFeeRs = Me.G_objService.DB_ExecSelectSQL(strFeeSql, False)
                If Not MyFeeRs.EOF Then
                    vFee.FeeTypeName = Trim(MyFeeRs.Fields("FinItemNameC").Value)
                End If
            End If
            If oItem.ItemFeeNote.Length > 0 Then
                If G_objService.SB_MyVal(oVoucher.VCdtDbtType) = SysFinCDType.fccCredit Then
                    vFee.FeeNote = "AP-"
                Else
                    vFee.FeeNote = "AR-"
                End If
                Dim objcom As New MTObject
                objcom.SetService(Me.G_objService)
                objcom.LoadFromDB(oVoucher.VoucherObjNo)
                vFee.FeeNote = vFee.FeeNote & objcom.ObjectNameC & "-" & oVoucher.VoucherNote
            End If
            oList.Add(vFee)
        ElseIf oItem.ItemCacuType = SysFinVoucherItemCacuType.vticOverFeeObject Then
            Dim vFee As New FinVoucherFee
            vFee.SetService(Me.G_objService)
            vFee.VoucherID = oVoucher.VoucherID
            vFee.MakingDate = Now()
            vFee.MakingPersonNo = Me.G_objService.LG_GetParaStr(sgliEmployeeNo)
            vFee.LatestDate = Now()
            vFee.LatestPersonNo = Me.G_objService.LG_GetParaStr(sgliEmployeeNo)
            ' The prepayment line is always tied to the voucher's own object rather than to an
            ' account's object.
            vFee.VouObjectNo = G_objService.SB_MyTrim(oVoucher.VoucherObjNo)
            vFee.FeeAmount = VoucherFormatMoney(oVoucher.PrePayAmount)
            vFee.CreditDebitType = oItem.ItemCdtDbtType
            vFee.VouFromType = SysFinVoucherFeeFromType.vfft_Sys
            vFee.VouExchRate = Me.G_objService.SB_MyVal(oVoucher.USDExchangRate)
            vFee.CurrencyType = G_objService.SB_MyVal(oVoucher.VInitCurrType)
            If oItem.ItemCdtDbtType = 0 Then
                vFee.VouDebitFee = VoucherFormatMoney(oVoucher.PrePayAmount * vFee.VouExchRate)
            Else
                vFee.VouCreditFee = VoucherFormatMoney(oVoucher.PrePayAmount * vFee.VouExchRate)
            End If
            ' Without SumByStdCurr, the prepayment is restated in base currency: 300 at rate 7
            ' becomes FeeAmount 2100 in fcnRMB at rate 1.
            If oItem.SumByStdCurr = sgiYes Then
            Else
                vFee.FeeAmount = VoucherFormatMoney(oVoucher.PrePayAmount * vFee.VouExchRate)
                vFee.CurrencyType = SysFinCurNoConstants.fcnRMB
                vFee.VouExchRate = 1
            End If


            If oItem.ItemFeeTypeNo.Length > 0 Then
                vFee.FinFeeTypeNo = oItem.ItemFeeTypeNo
                Dim strFeeSql As String
                strFeeSql = " Select  * from MTFinItem where FinItemNo='" & vFee.FinFeeTypeNo & "'"
                Dim MyFeeRs As ADODB.Recordset
                MyFeeRs = Me.G_objService.DB_ExecSelectSQL(strFeeSql, False)
                If Not MyFeeRs.EOF Then
                    vFee.FeeTypeName = Trim(MyFeeRs.Fields("FinItemNameC").Value)
                End If
            End If
            If oItem.ItemFeeNote.Length > 0 Then
                If G_objService.SB_MyVal(oVoucher.VCdtDbtType) = SysFinCDType.fccCredit Then
                    vFee.FeeNote = "AP"
                Else
                    vFee.FeeNote = "AR"
                End If
                Dim objcom As New MTObject
                objcom.SetService(Me.G_objService)
                objcom.LoadFromDB(oVoucher.VoucherObjNo)
                vFee.FeeNote = vFee.FeeNote & objcom.ObjectNameC & "-" & oVoucher.VoucherNote
            End If

            oList.Add(vFee)
        End If
    End Sub
    ''' <summary>
    ''' Produces a line only for a vticTotal item on a credit voucher whose bank fee currency is
    ''' fcnUSD. It books VBankFeeAmount at rate 1, so FeeAmount and the side amount are equal.
    ''' </summary>
    Private Sub SubMakeVoucherFeeByAccountOver(ByVal oItem As FinTsVoucherItem, ByVal oVoucher As FinVoucher, ByRef oList As List(Of FinVoucherFee), ByVal ltype As Integer)
        If oItem.ItemCacuType = SysFinVoucherItemCacuType.vticTotal And oVoucher.VCdtDbtType = SysFinCDType.fccCredit And oVoucher.VBankFeeCurrType = SysFinCurNoConstants.fcnUSD Then
            Dim vFee As New FinVoucherFee
            vFee.SetService(Me.G_objService)
            vFee.VoucherID = oVoucher.VoucherID
            vFee.MakingDate = Now()
            vFee.MakingPersonNo = Me.G_objService.LG_GetParaStr(sgliEmployeeNo)
            vFee.LatestDate = Now()
            vFee.LatestPersonNo = Me.G_objService.LG_GetParaStr(sgliEmployeeNo)
            vFee.VouExchRate = 1
            vFee.FeeAmount = VoucherFormatMoney(oVoucher.VBankFeeAmount)
            vFee.CreditDebitType = oItem.ItemCdtDbtType
            vFee.VouFromType = SysFinVoucherFeeFromType.vfft_Sys
            vFee.VouDepartmentNo = G_objService.SB_MyTrim(oVoucher.DepartmentNo)

            If oItem.ItemCdtDbtType = 0 Then
                vFee.VouDebitFee = VoucherFormatMoney(oVoucher.VBankFeeAmount * vFee.VouExchRate)
            Else
                vFee.VouCreditFee = VoucherFormatMoney(oVoucher.VBankFeeAmount * vFee.VouExchRate)
            End If
            ' At rate 1 the base-currency restatement changes only the currency, since the amount
            ' times 1 is unchanged.
            If oItem.SumByStdCurr = sgiYes Then
            Else
                vFee.FeeAmount = VoucherFormatMoney(oVoucher.VBankFeeAmount * vFee.VouExchRate)
                vFee.CurrencyType = SysFinCurNoConstants.fcnRMB
                vFee.VouExchRate = 1
            End If

            If oItem.ItemFeeTypeNo.Length > 0 Then
                vFee.FinFeeTypeNo = oItem.ItemFeeTypeNo
                Dim strFeeSql As String
                strFeeSql = " Select  * from MTFinItem where FinItemNo='" & vFee.FinFeeTypeNo & "'"
                Dim MyFeeRs As ADODB.Recordset
                MyFeeRs = Me.G_objService.DB_ExecSelectSQL(strFeeSql, False)
                If Not MyFeeRs.EOF Then
                    vFee.FeeTypeName = Trim(MyFeeRs.Fields("FinItemNameC").Value)
                End If
            End If
            If oItem.ItemFeeNote.Length > 0 Then
                If G_objService.SB_MyVal(oVoucher.VCdtDbtType) = SysFinCDType.fccCredit Then
                    vFee.FeeNote = "AP-"
                Else
                    vFee.FeeNote = "AR-"
                End If
                Dim objcom As New MTObject
                objcom.SetService(Me.G_objService)

                objcom.LoadFromDB(oVoucher.VoucherObjNo)
                vFee.FeeNote = vFee.FeeNote & objcom.ObjectNameC
            End If
            oList.Add(vFee)
        End If
    End Sub
    ''' <summary>
    ''' Builds one line from a management-cost account row. The fee type, remark and all dimensions
    ''' come from the row's Mgrcost columns, and each dimension is filled only where the MTFinItem
    ''' record enables it. FinItemProjectFlag adds the project type as a sixth dimension.
    ''' </summary>
    Private Sub SubMakeVoucherFeeByAccountOver(ByVal oRow As DataRow, ByVal oVoucher As FinVoucher, ByRef oList As List(Of FinVoucherFee))
        Dim vFee As New FinVoucherFee
        vFee.SetService(Me.G_objService)
        vFee.VoucherID = oVoucher.VoucherID
        vFee.MakingDate = Now()
        vFee.MakingPersonNo = Me.G_objService.LG_GetParaStr(sgliEmployeeNo)
        vFee.LatestDate = Now()
        vFee.LatestPersonNo = Me.G_objService.LG_GetParaStr(sgliEmployeeNo)
        vFee.VouExchRate = IIf((Me.G_objService.SB_MyVal(oRow("ExchangeRate")) > 0), Me.G_objService.SB_MyVal(oRow("ExchangeRate")), 1)
        ' FeeAmount holds the account's TotalFeeAmount in its own currency. The rate falls back to
        ' 1 when the row's rate is not positive.
        vFee.FeeAmount = VoucherFormatMoney(Me.G_objService.SB_MyVal(oRow("TotalFeeAmount")))
        vFee.CurrencyType = G_objService.SB_MyVal(oRow("CurrencyType"))
        vFee.FinFeeTypeNo = Me.G_objService.SB_MyVal(oRow("MgrcostFeeTypeNo"))
        vFee.FeeNote = Me.G_objService.SB_MyTrim(oRow("MgrcostFeeRemark"))
        vFee.CreditDebitType = SysFinCDType.fccCredit
        vFee.VouFromType = SysFinVoucherFeeFromType.vfft_Sys
        Dim strSQL As String
        strSQL = "select * from MTFinItem where FinItemNo='" & Me.G_objService.SB_MyVal(oRow("MgrcostFeeTypeNo")) & "' "
        Dim MyRs As DataTable
        MyRs = G_objService.DB_ExecSelectSQLTable(strSQL, False)
        If MyRs.Rows.Count > 0 Then
            If Val(MyRs.Rows(0).Item("FinItemDepartmentFlag").ToString) = sgiYes Then
                vFee.VouDepartmentNo = G_objService.SB_MyTrim(oRow("MgrcostFeeDepartmentNo"))
            End If
            If Val(MyRs.Rows(0).Item("FinItemSessionFlag").ToString) = sgiYes Then
                vFee.VouSessionNo = G_objService.SB_MyTrim(oRow("MgrcostFeeSessionNo"))
            End If
            If Val(MyRs.Rows(0).Item("FinItemUserFlag").ToString) = sgiYes Then
                vFee.VouUserNo = G_objService.SB_MyTrim(oRow("MgrcostFeeUserNo"))

            End If
            If Val(MyRs.Rows(0).Item("FinItemCostCenterFlag").ToString) = sgiYes Then
                vFee.VouCostCenterNo = G_objService.SB_MyTrim(oRow("MgrcostFeeCostCenterNo"))
            End If
            If Val(MyRs.Rows(0).Item("FinItemObjectFlag").ToString) = sgiYes Then
                vFee.VouObjectNo = G_objService.SB_MyTrim(oRow("MgrcostFeeObjectNo"))
            End If
            If Val(MyRs.Rows(0).Item("FinItemProjectFlag").ToString) = sgiYes Then
                vFee.FinItemProjectType = G_objService.SB_MyTrim(oRow("FinItemProjectType"))
            End If
        End If

        If vFee.CreditDebitType = 0 Then
            vFee.VouDebitFee = VoucherFormatMoney(G_objService.SB_MyVal(oRow("TotalFeeAmount")) * vFee.VouExchRate)
        End If

        If vFee.FinFeeTypeNo.Length > 0 Then
            Dim strFeeSql As String
            strFeeSql = " Select  * from MTFinItem where FinItemNo='" & vFee.FinFeeTypeNo & "'"
            Dim MyFeeRs As ADODB.Recordset
            MyFeeRs = Me.G_objService.DB_ExecSelectSQL(strFeeSql, False)
            If Not MyFeeRs.EOF Then
                vFee.FeeTypeName = Trim(MyFeeRs.Fields("FinItemNameC").Value)
            End If
        End If
        oList.Add(vFee)

    End Sub

    ''' <summary>
    ''' Builds the lines of a business voucher from every account already linked to it by
    ''' AccVoucherID. That is why the Make*ToVoucher methods link accounts before calling
    ''' MakeVoucher.
    ''' </summary>
    Private Function SubMakeVoucherCreditDebit(ByVal oVoucher As FinVoucher, ByVal oTsItems As ArrayList) As Boolean

        Dim strSql As String
        strSql = ""
        strSql = strSql & " select SvcAccount.FeeObjectNo,FeeObjectNo.ObjectNameC as FeeObjectNo_NameC,"
        strSql = strSql & " SvcAccount.Costcenter, Costcenter.ProfitCenterNameC as Costcenter_NameC,"
        strSql = strSql & " SvcAccount.TotalFeeAmount ,SvcAccount.CurrencyType ,SvcAccount.InvoiceCode,svcaccount.FeeTypeNo,"
        ' The query turns a zero rate into 1, so the builders never multiply by zero. The joined
        ' display names are not read by the line builders here.
        strSql = strSql & " (case when SvcAccount.ExchangeRate=0 then 1 else SvcAccount.ExchangeRate end) as ExchangeRate,"
        strSql = strSql & " SvcAccount.TaxRate,SvcAccount.CreditDebitType,SvcAccount.AccountType,SvcAccount.InnerFeeType"
        strSql = strSql & " from SvcAccount"
        strSql = strSql & " left join MTObject as FeeObjectNo on FeeObjectNo.ObjectNo =SvcAccount.FeeObjectNo"
        strSql = strSql & " left join MTProfitCenter as Costcenter on Costcenter.ProfitCenterNo=SvcAccount.Costcenter"
        strSql = strSql & " where SvcAccount.AccVoucherID =" & oVoucher.VoucherID '当前收入成本凭证号
        Dim vlist As New List(Of FinVoucherFee)
        Dim MyDataTable As DataTable

        MyDataTable = G_objService.DB_ExecSelectSQLTable(strSql, False)
        ' A missing or empty result returns False with a message. MakeVoucher still recomputes the
        ' voucher amounts afterwards.
        If MyDataTable Is Nothing Then
            Me.strErrorMsg = "当前收入成本凭证未查到相关费用"
            Return False
        End If
        If MyDataTable.Rows.Count = 0 Then
            Me.strErrorMsg = "当前收入成本凭证未查到相关费用"
            Return False
        End If
        Dim iTemIdx As Integer
        Dim oItem As FinTsVoucherItem

        ' Each account can feed one credit and one debit line. SubMatchTsItem is called once per
        ' side, and the first matching item of that side wins. A row matching no item of a side
        ' adds nothing to that side.
        For Each MyDataRow1 As DataRow In MyDataTable.Rows
            iTemIdx = -1
            iTemIdx = SubMatchTsItem(oVoucher, SysFinCDType.fccCredit, oTsItems, MyDataRow1, -1)
            If iTemIdx >= 0 Then
                oItem = oTsItems(iTemIdx)
                SubMakeVoucherFeeCreditDebit(oItem, oVoucher, MyDataRow1, vlist)
            End If
            iTemIdx = SubMatchTsItem(oVoucher, SysFinCDType.fccDebit, oTsItems, MyDataRow1, -1)
            If iTemIdx >= 0 Then
                oItem = oTsItems(iTemIdx)
                SubMakeVoucherFeeCreditDebit(oItem, oVoucher, MyDataRow1, vlist)
            End If
        Next

        ' Totals and the batch insert follow the same rule as in SubMakeVoucherByAccountOver, but
        ' no balance check runs after this save.
        oVoucher.VPayMakeAmount = 0 '本次结算借方累计金额
        oVoucher.VPayMakeCreditAmount = 0 '本次结算贷方累计金额
        Dim strUpdateSql As New StringBuilder
        For Each vFee As FinVoucherFee In vlist
            oVoucher.VPayMakeAmount += vFee.VouDebitFee
            oVoucher.VPayMakeCreditAmount += vFee.VouCreditFee
            strUpdateSql.AppendLine(vFee.GetInsertSQL)
        Next
        If G_objService.DB_ExecUpdateSQL(strUpdateSql.ToString, False) = False Then
            strErrorMsg = "科目明细保存操作失败,请联系系统管理员查看后台数据库执行错误日志"
            '异常时需要捕获的错误信息错误信息
            Return False
        End If
        If oVoucher.SaveToDB() = False Then
            strErrorMsg = oVoucher.ErrorMessage
            Return False
        End If

        Return True
    End Function

    Dim feenotes As String = ""
    ''' <summary>
    ''' Builds or extends the line for one account row on a business or internal-balance voucher.
    ''' Amounts come from TotalFeeAmount, and the row's invoice code is added to the note.
    ''' </summary>
    Private Sub SubMakeVoucherFeeCreditDebit(ByVal oItem As FinTsVoucherItem, ByVal oVoucher As FinVoucher, ByVal oRow As DataRow, ByRef oList As List(Of FinVoucherFee))
        If oItem.ItemCacuType = SysFinVoucherItemCacuType.vticFlightNO Then
            ' Unlike the settlement version, merging here also requires the same fee type. Rows
            ' with InnerFeeType 2 never merge, so each such account gets its own line.
            Dim vFees = From q In oList
                        Where (q.VouObjectNo = G_objService.SB_MyTrim(oRow("FeeObjectNo")) Or oItem.SumByBillTo = 0) And
                              (q.VouCostCenterNo = G_objService.SB_MyTrim(oRow("Costcenter")) Or oItem.SumByCostcenter = 0) And
                              (q.CurrencyType = G_objService.SB_MyVal(oRow("CurrencyType")) Or oItem.SumByStdCurr = 0) And
                              (q.VouExchRate = G_objService.SB_MyVal(oRow("ExchangeRate")) Or oItem.SumByStdCurr = 1) And
                              q.FinFeeTypeNo = G_objService.SB_MyVal(oItem.ItemFeeTypeNo) And
                              q.CreditDebitType = oItem.ItemCdtDbtType And
                              Not (G_objService.SB_MyVal(oRow("InnerFeeType")) = 2)
                        Select q
            If vFees.Count > 0 Then
                Dim vFee = vFees.First
                vFee.VouExchRate = IIf((Me.G_objService.SB_MyVal(oRow("ExchangeRate")) > 0), Me.G_objService.SB_MyVal(oRow("ExchangeRate")), 1)
                vFee.CurrencyType = G_objService.SB_MyVal(oRow("CurrencyType"))
                ' On merge the line takes the row's rate and currency. With a rate other than 1,
                ' both the converted side amount and the foreign FeeAmount grow: with SumByStdCurr
                ' at sgiYes, rows of 100 and 50 at rate 7 give a side of 1050 and FeeAmount 150.
                ' At rate 1, FeeAmount is set to the side total.
                If vFee.VouExchRate <> 1 Then
                    If oItem.ItemCdtDbtType = 0 Then
                        vFee.VouDebitFee += VoucherFormatMoney(G_objService.SB_MyVal(oRow("TotalFeeAmount")) * IIf((G_objService.SB_MyVal(oRow("ExchangeRate")) > 0), G_objService.SB_MyVal(oRow("ExchangeRate")), 1))
                        vFee.FeeAmount += VoucherFormatMoney(G_objService.SB_MyVal(oRow("TotalFeeAmount")))
                    Else
                        vFee.VouCreditFee += VoucherFormatMoney(G_objService.SB_MyVal(oRow("TotalFeeAmount")) * IIf((G_objService.SB_MyVal(oRow("ExchangeRate")) > 0), G_objService.SB_MyVal(oRow("ExchangeRate")), 1))
                        vFee.FeeAmount += VoucherFormatMoney(G_objService.SB_MyVal(oRow("TotalFeeAmount")))
                    End If
                Else
                    If oItem.ItemCdtDbtType = 0 Then
                        vFee.VouDebitFee += VoucherFormatMoney(G_objService.SB_MyVal(oRow("TotalFeeAmount")) * IIf((G_objService.SB_MyVal(oRow("ExchangeRate")) > 0), G_objService.SB_MyVal(oRow("ExchangeRate")), 1))
                        vFee.FeeAmount = vFee.VouDebitFee
                    Else
                        vFee.VouCreditFee += VoucherFormatMoney(G_objService.SB_MyVal(oRow("TotalFeeAmount")) * IIf((G_objService.SB_MyVal(oRow("ExchangeRate")) > 0), G_objService.SB_MyVal(oRow("ExchangeRate")), 1))
                        vFee.FeeAmount = vFee.VouCreditFee
                    End If
                End If
                ' An invoice code is appended as "发票为：" plus the code unless the note already
                ' equals that code; a blank code adds nothing. Every merge appends its row's code
                ' again.
                If vFee.FeeNote = Me.G_objService.SB_MyTrim(oRow("InvoiceCode")) Then
                    vFee.FeeNote = vFee.FeeNote
                Else
                    If Me.G_objService.SB_MyTrim(oRow("InvoiceCode")) <> "" Then
                        vFee.FeeNote = vFee.FeeNote & "发票为：" & Me.G_objService.SB_MyTrim(oRow("InvoiceCode"))
                    End If
                End If
            Else
                Dim vFee As New FinVoucherFee
                vFee.SetService(Me.G_objService)
                vFee.VoucherID = oVoucher.VoucherID
                vFee.MakingDate = Now()
                vFee.MakingPersonNo = Me.G_objService.LG_GetParaStr(sgliEmployeeNo)
                vFee.LatestDate = Now()
                vFee.LatestPersonNo = Me.G_objService.LG_GetParaStr(sgliEmployeeNo)
                ' Object and cost centre are stored only when the item groups by them. This keeps
                ' the stored keys consistent with the merge filter, which compares them only under
                ' the same flags.
                If oItem.SumByBillTo = sgiYes Then
                    vFee.VouObjectNo = Me.G_objService.SB_MyTrim(oRow("FeeObjectNo"))
                End If
                If oItem.SumByCostcenter = sgiYes Then
                    vFee.VouCostCenterNo = Me.G_objService.SB_MyTrim(oRow("Costcenter"))
                End If
                ' FeeAmount starts as TotalFeeAmount in the account currency, and the side amount
                ' is TotalFeeAmount times the rate; 250 at rate 7 gives 1750.
                vFee.FeeAmount = VoucherFormatMoney(Me.G_objService.SB_MyVal(oRow("TotalFeeAmount")))
                vFee.CurrencyType = G_objService.SB_MyVal(oRow("CurrencyType"))
                vFee.VouExchRate = IIf((Me.G_objService.SB_MyVal(oRow("ExchangeRate")) > 0), Me.G_objService.SB_MyVal(oRow("ExchangeRate")), 1)
                vFee.CreditDebitType = oItem.ItemCdtDbtType
                vFee.VouFromType = SysFinVoucherFeeFromType.vfft_Sys
                If oItem.ItemCdtDbtType = 0 Then
                    vFee.VouDebitFee = VoucherFormatMoney(G_objService.SB_MyVal(oRow("TotalFeeAmount")) * vFee.VouExchRate)
                Else
                    vFee.VouCreditFee = VoucherFormatMoney(G_objService.SB_MyVal(oRow("TotalFeeAmount")) * vFee.VouExchRate)
                End If
                If oItem.SumByStdCurr = sgiYes Then
                Else
                    vFee.FeeAmount = VoucherFormatMoney(G_objService.SB_MyVal(oRow("TotalFeeAmount")) * vFee.VouExchRate)
                    vFee.CurrencyType = SysFinCurNoConstants.fcnRMB
                    vFee.VouExchRate = 1
                End If
                If oItem.ItemFeeTypeNo.Length > 0 Then
                    vFee.FinFeeTypeNo = oItem.ItemFeeTypeNo
                    Dim strFeeSql As String
                    strFeeSql = " Select  * from MTFinItem where FinItemNo='" & vFee.FinFeeTypeNo & "'"
                    Dim MyFeeRs As ADODB.Recordset
                    MyFeeRs = Me.G_objService.DB_ExecSelectSQL(strFeeSql, False)
                    If Not MyFeeRs.EOF Then
                        vFee.FeeTypeName = Trim(MyFeeRs.Fields("FinItemNameC").Value)
                    End If
                End If
                If oItem.ItemFeeNote.Length > 0 Then
                    ' The note comes from the item's ItemFeeNote pattern through GetZhaiYao. @CUST
                    ' and @COSTCENTER use the object and cost centre just stored on this line.
                    vFee.FeeNote = GetZhaiYao(oItem, oVoucher, vFee)
                    If Me.G_objService.SB_MyTrim(oRow("InvoiceCode")) <> "" Then
                        vFee.FeeNote = vFee.FeeNote & "发票为：" & Me.G_objService.SB_MyTrim(oRow("InvoiceCode"))
                    End If
                End If
                oList.Add(vFee)
            End If
        Else
            ' Other calculation types create one line per row with the same dimension and amount
            ' rules as a new vticFlightNO line. The row's rate is kept until SumByStdCurr decides
            ' the currency.
            Dim vFee As New FinVoucherFee
            vFee.SetService(Me.G_objService)
            vFee.VoucherID = oVoucher.VoucherID
            vFee.MakingDate = Now()
            vFee.MakingPersonNo = Me.G_objService.LG_GetParaStr(sgliEmployeeNo)
            vFee.LatestDate = Now()
            vFee.LatestPersonNo = Me.G_objService.LG_GetParaStr(sgliEmployeeNo)
            vFee.VouExchRate = IIf((Me.G_objService.SB_MyVal(oRow("ExchangeRate")) > 0), Me.G_objService.SB_MyVal(oRow("ExchangeRate")), 1)
            If oItem.SumByBillTo = sgiYes Then
                vFee.VouObjectNo = Me.G_objService.SB_MyTrim(oRow("FeeObjectNo"))
            End If
            If oItem.SumByCostcenter = sgiYes Then
                vFee.VouCostCenterNo = Me.G_objService.SB_MyTrim(oRow("Costcenter"))
            End If
            vFee.FeeAmount = VoucherFormatMoney(Me.G_objService.SB_MyVal(oRow("TotalFeeAmount")))
            vFee.CurrencyType = G_objService.SB_MyVal(oRow("CurrencyType"))
            vFee.CreditDebitType = oItem.ItemCdtDbtType
            vFee.VouFromType = SysFinVoucherFeeFromType.vfft_Sys
            If oItem.ItemCdtDbtType = 0 Then
                vFee.VouDebitFee = VoucherFormatMoney(G_objService.SB_MyVal(oRow("TotalFeeAmount")) * vFee.VouExchRate)
            Else
                vFee.VouCreditFee = VoucherFormatMoney(G_objService.SB_MyVal(oRow("TotalFeeAmount")) * vFee.VouExchRate)
            End If
            If oItem.SumByStdCurr = sgiYes Then
            Else
                vFee.FeeAmount = VoucherFormatMoney(G_objService.SB_MyVal(oRow("TotalFeeAmount")) * vFee.VouExchRate)
                vFee.CurrencyType = SysFinCurNoConstants.fcnRMB
                vFee.VouExchRate = 1
            End If
            If oItem.ItemFeeTypeNo.Length > 0 Then
                vFee.FinFeeTypeNo = oItem.ItemFeeTypeNo
                Dim strFeeSql As String
                strFeeSql = " Select  * from MTFinItem where FinItemNo='" & vFee.FinFeeTypeNo & "'"
                Dim MyFeeRs As ADODB.Recordset
                MyFeeRs = Me.G_objService.DB_ExecSelectSQL(strFeeSql, False)
                If Not MyFeeRs.EOF Then
                    vFee.FeeTypeName = Trim(MyFeeRs.Fields("FinItemNameC").Value)
                End If
            End If
            If oItem.ItemFeeNote.Length > 0 Then
                vFee.FeeNote = GetZhaiYao(oItem, oVoucher, vFee)
                If Me.G_objService.SB_MyTrim(oRow("InvoiceCode")) <> "" Then
                    vFee.FeeNote = vFee.FeeNote & "发票为：" & Me.G_objService.SB_MyTrim(oRow("InvoiceCode"))
                End If
            End If
            oList.Add(vFee)
        End If
    End Sub

    ''' <summary>
    ''' Returns the index of the first item on the requested side whose filters all accept the
    ''' account row, or -1 if none does. In the item fields, -1 means any value (ItemAccType also
    ''' accepts 99). An empty CostCenterNo or ItemACCFeeTypeNo also means any.
    ''' </summary>
    Private Function SubMatchTsItem(ByVal oVoucher As FinVoucher, ByVal iTemCDType As Integer, ByVal oTsItems As ArrayList, ByVal oRow As DataRow, Optional ByVal lMatchType As Integer = -1) As Integer
        Dim i As Integer
        For i = 0 To oTsItems.Count - 1
            Dim oItem As FinTsVoucherItem
            oItem = oTsItems(i)
            Dim bMatch As Boolean
            bMatch = True
            If oItem.ItemCdtDbtType <> iTemCDType Then
                bMatch = False
            End If
            ' Here lMatchType is compared with AccInnerType, unlike the other overload, which
            ' compares it with ItemCacuType. Every call shown passes -1.
            If lMatchType <> -1 And oItem.AccInnerType <> lMatchType Then
                bMatch = False
            End If
            Dim feeobject As String = G_objService.SB_MyVal(oRow("FeeObjectNo"))
            Dim AccountType As String = G_objService.SB_MyVal(oRow("AccountType"))
            If oItem.ItemAccType <> -1 And oItem.ItemAccType <> 99 And G_objService.SB_MyVal(oRow("AccountType")) <> oItem.ItemAccType Then
                bMatch = False
            End If
            Dim CurrencyType As String = G_objService.SB_MyVal(oRow("CurrencyType"))
            If oItem.ItemCurrency <> -1 And G_objService.SB_MyVal(oRow("CurrencyType")) <> oItem.ItemCurrency Then
                bMatch = False
            End If
            Dim CreditDebitType As String = G_objService.SB_MyVal(oRow("CreditDebitType"))
            If oItem.ItemAccCdtDbtType <> -1 And G_objService.SB_MyVal(oRow("CreditDebitType")) <> oItem.ItemAccCdtDbtType Then
                bMatch = False
            End If
            Dim InnerFeeType As String = G_objService.SB_MyVal(oRow("InnerFeeType"))
            If oItem.AccInnerType <> -1 And G_objService.SB_MyVal(oRow("InnerFeeType")) <> oItem.AccInnerType Then
                bMatch = False
            End If
            Dim Costcenter As String = G_objService.SB_MyVal(oRow("Costcenter"))

            ' Cost centre and fee type are compared as trimmed text. An item with CostCenterNo
            ' "A1" rejects a row whose Costcenter is "A2", even when every numeric filter passes.
            If oItem.CostCenterNo <> "" And G_objService.SB_MyTrim(oRow("Costcenter")) <> oItem.CostCenterNo Then
                bMatch = False
            End If
            If oItem.ItemACCFeeTypeNo <> "" And G_objService.SB_MyTrim(oRow("FeeTypeNo")) <> oItem.ItemACCFeeTypeNo Then
                bMatch = False
            End If

            If bMatch Then
                Return i
            End If
        Next
        Return -1
    End Function

    Private Function GetZhaiYao(ByVal oItem As FinTsVoucherItem, ByVal oVoucher As FinVoucher, ByVal oVoucherFee As FinVoucherFee) As String
        Dim strZhaiYao As String = ""
        Dim oParas() As String
        oParas = oItem.ItemFeeNote.Split(",")
        For i As Integer = 0 To oParas.Length - 1
            ' Only the first character decides: a part like "@X" goes to the Select Case, and a
            ' part with "@" elsewhere is copied literally.
            If Left(oParas(i), 1) = "@" Then
                Select Case oParas(i)
                    Case "@AT"
                        Dim MyRs As ADODB.Recordset
                        ' @AT formats a stored setting as yyyyMM and uses the current month when
                        ' no row exists. CDate throws if the stored value is not a date.
                        MyRs = Me.G_objService.DB_ExecSelectSQL("select SetValue from SystemSet where SetIndex=950", False)
                        If Not MyRs.EOF Then
                            strZhaiYao += Format(CDate(MyRs.Fields("SetValue").Value), "yyyyMM")
                        Else
                            strZhaiYao += Format(Now(), "yyyyMM")
                        End If

                    Case "@PD"
                        strZhaiYao += Format(oVoucher.MakingDate, "yyyyMMdd")
                    Case "@PRD"
                        strZhaiYao += Format(oVoucher.VoucherDate, "yyyyMMdd")
                    Case "@DEP"
                        ' @DEP, @SET and @VCUST use the voucher's department, section and object.
                        ' @CUST and @COSTCENTER use the line's own values, so lines of one voucher
                        ' can get different notes.
                        strZhaiYao += GetDepartmentNameC(oVoucher.DepartmentNo)
                    Case "@SET"
                        strZhaiYao += GetSectionNameC(oVoucher.SectionNo)
                    Case "@CUST"
                        strZhaiYao += GetObjectNameC(oVoucherFee.VouObjectNo)
                    Case "@VNOTE"
                        ' @VNOTE falls back to the current yyyyMM when the voucher note is empty.
                        strZhaiYao += IIf(oVoucher.VoucherNote = "", Format(Now(), "yyyyMM"), oVoucher.VoucherNote)
                    Case "@VCUST"
                        strZhaiYao += GetObjectNameC(oVoucher.VoucherObjNo)
                    Case "@COSTCENTER"
                        strZhaiYao += GetCostCenterNameC(oVoucherFee.VouCostCenterNo)
                    ' A whole part "@@" writes one literal "@", since any other part starting with
                    ' "@" is treated as a placeholder.
                    Case "@@"
                        strZhaiYao += "@"
                    Case Else
                End Select
            Else
                strZhaiYao += oParas(i)
            End If
        Next
        ' Outer spaces are dropped and inner spaces become underscores, so "Dept A - note" becomes
        ' "Dept_A_-_note".
        Return strZhaiYao.Trim.Replace(" ", "_")
    End Function
    ''' <summary>
    ''' The four name helpers share one pattern. Single quotes in the key are doubled so the key
    ''' stays inside the SQL literal. Any exception, including a NULL name that cannot become a
    ''' String, yields an empty string.
    ''' </summary>
    Private Function GetSectionNameC(ByVal SectionNo As String) As String
        Dim zhiwei As String = ""
        Dim strsql As String = "select SectionNameC from MTSection Where SectionNo='" & Replace(SectionNo, "'", "''") & "'"
        Try
            Dim rs As ADODB.Recordset = G_objService.DB_ExecSelectSQL(strsql, False)
            If Not rs.EOF Then
                zhiwei = rs.Fields("SectionNameC").Value
            End If
        Catch ex As Exception

        End Try
        Return zhiwei
    End Function

    Private Function GetDepartmentNameC(ByVal DepartmentNo As String) As String
        Dim zhiwei As String = ""
        Dim strsql As String = "Select DepartmentNameC from MTDepartment where DepartmentNo='" & Replace(DepartmentNo, "'", "''") & "'"
        Try
            Dim rs As ADODB.Recordset = G_objService.DB_ExecSelectSQL(strsql, False)
            If Not rs.EOF Then
                zhiwei = rs.Fields("DepartmentNameC").Value
            End If
        Catch ex As Exception
        End Try
        Return zhiwei
    End Function

    Private Function GetObjectNameC(ByVal ObjectNo As String) As String
        Dim zhiwei As String = ""
        Dim strsql As String = "Select ObjectNameC from MTObject where ObjectNo='" & Replace(ObjectNo, "'", "''") & "'"
        Try
            Dim rs As ADODB.Recordset = G_objService.DB_ExecSelectSQL(strsql, False)
            If Not rs.EOF Then
                zhiwei = rs.Fields("ObjectNameC").Value
            End If
        Catch ex As Exception
        End Try
        Return zhiwei
    End Function

    Private Function GetCostCenterNameC(ByVal CostCenterNo As String) As String
        Dim zhiwei As String = ""
        Dim strsql As String = "select ProfitCenterNameC from MTProfitCenter where MTProfitCenter.ProfitCenterNo='" & Replace(CostCenterNo, "'", "''") & "'"
        Try
            Dim rs As ADODB.Recordset = G_objService.DB_ExecSelectSQL(strsql, False)
            If Not rs.EOF Then
                zhiwei = rs.Fields("ProfitCenterNameC").Value
            End If
        Catch ex As Exception
        End Try
        Return zhiwei
    End Function


    ''' <summary>
    ''' Matches by calculation type instead of account data. It returns the first item on the side
    ''' whose ItemCacuType equals lMatchType, or any item when lMatchType is -1.
    ''' </summary>
    Private Function SubMatchTsItem(ByVal oVoucher As FinVoucher, ByVal iTemCDType As Integer, ByVal oTsItems As ArrayList, ByVal lMatchType As Integer) As Integer
        Dim i As Integer
        For i = 0 To oTsItems.Count - 1
            Dim oItem As FinTsVoucherItem
            oItem = oTsItems(i)
            Dim bMatch As Boolean
            bMatch = True
            If oItem.ItemCdtDbtType <> iTemCDType Then
                bMatch = False
            End If
            If lMatchType <> -1 And oItem.ItemCacuType <> lMatchType Then
                bMatch = False
            End If
            ' For vticTotal the item's bank number must also equal the voucher's. A voucher whose
            ' bank has no such item gets no total line on that side.
            If lMatchType = SysFinVoucherItemCacuType.vticTotal Then
                If oItem.ItemBankNo <> oVoucher.VoucherBankNo Then
                    bMatch = False
                End If
            End If
            If bMatch Then
                Return i
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Removes one hand-made line. It refuses when the line or its voucher cannot be loaded, when
    ''' the voucher is finished (VOverFlag 1), or when the line has VouFromType 1. The checks run in
    ''' that order, and the first reason is left in ErrorMessage.
    ''' </summary>
    Public Function DeleteFin(ByVal lfinvoucherFeeID As Integer) As Boolean
        Dim objfinvoucherFee As New FinVoucherFee
        Dim objfinvoucher As New FinVoucher
        objfinvoucher.SetService(Me.G_objService)
        objfinvoucherFee.SetService(Me.G_objService)
        If Not objfinvoucherFee.LoadFromDB(lfinvoucherFeeID) Then
            Me.strErrorMsg = "数据读取失败"
            Return False
        End If
        If Not objfinvoucher.LoadFromDB(objfinvoucherFee.VoucherID) Then
            Me.strErrorMsg = "凭证验证失败"
            Return False
        End If
        If objfinvoucher.VOverFlag = 1 Then
            Me.strErrorMsg = "凭证已完成，无法生成！"
            Return False
        End If
        If objfinvoucherFee.VouFromType = 1 Then
            Me.strErrorMsg = "系统生成无法删除"
            Return False
        End If
        If Not objfinvoucherFee.Delete(lfinvoucherFeeID) Then
            Me.strErrorMsg = "删除失败，请检查"
            Return False
        End If
        Return True
    End Function


    ''' <summary>
    ''' Builds the internal balancing voucher for the period in strzhangqi. It deletes earlier ones
    ''' for that period, computes the last day of the month, creates a finished credit voucher and
    ''' lets MakeVouchers add its lines.
    ''' </summary>
    Public Function MakeACCToVoucherOVer(ByVal strzhangqi As String, ByVal dtMyDate As DateTime, ByVal strAttSQL As String) As Boolean
        Dim objVoucher As New FinVoucher
        objVoucher.SetService(Me.G_objService)
        Dim strChk As String
        strChk = ""
        strChk = strChk & " select SvcAccount.AccountID, SvcAccount.TotalFeeAmount,SvcAccount.CreditDebitType,SvcAccount.CurrencyType,"
        strChk = strChk & " SvcAccount.ExchangeRate,SvcAccount.HBillID,SvcAccount.AccountType,SvcAccount.InnerFeeType,svchbill.mastercode  from SvcAccount "
        strChk = strChk & " inner join SvcHBill on SvcHBill.HBillID =SvcAccount.HBillID inner join finvoucher on finvoucher.voucherID= svcaccount.accvoucherID where "
        strChk = strChk & "   SvcAccount.AccVoucherID>0 "
        strChk = strChk & " and SvcAccount.InnerFeeType=2 "
        ' The selected accounts are already linked to some voucher and have InnerFeeType 2. This
        ' query only decides whether a new header is created.
        strChk = strChk & strAttSQL

        Dim queryCredit As DataTable
        ' STUFF with FOR XML PATH('') joins the MasterCode of every qualifying account with ";"
        ' and drops the leading separator, so codes A, B and C become "A;B;C".
        Dim strjibenchk As String = " select top 1 stuff((select ';'+MasterCode from SvcAccount inner join SvcHBill on SvcHBill.HBillID =SvcAccount.HBillID inner join finvoucher on finvoucher.voucherID= svcaccount.accvoucherID where "
        strjibenchk = strjibenchk & "  SvcAccount.AccVoucherID>0  and SvcAccount.InnerFeeType=2 " & strAttSQL
        strjibenchk = strjibenchk & " for xml path('')),1,1,'') as name "

        Dim DTstrjibenchk As DataTable = G_objService.DB_ExecSelectSQLTable(strjibenchk, False)

        ' Any voucher whose note contains the period followed later by "平帐凭证" is deleted with its
        ' lines. The note given to the new voucher below contains both, so a rerun replaces the
        ' earlier voucher instead of adding another. The delete runs even when no accounts
        ' qualify.
        Dim strdelsql As String = " Select VoucherID from finvoucher where VoucherNote like '%" & Replace(strzhangqi, "'", "''") & "%平帐凭证%'"
        Dim Dtdel As DataTable = G_objService.DB_ExecSelectSQLTable(strdelsql, False)

        If Dtdel.Rows.Count > 0 Then
            For i As Integer = 0 To Dtdel.Rows.Count - 1
                G_objService.DB_ExecSelectSQL("delete FinVoucherFee where  VoucherID=" & Val(Dtdel.Rows(i)(0).ToString), False)
                G_objService.DB_ExecSelectSQL("delete FinVoucher where  VoucherID=" & Val(Dtdel.Rows(i)(0).ToString), False)
            Next
        End If

        ' Only the first four and last two characters are read, so the year and month must sit at
        ' the two ends of the period text.
        Dim strpinzhdate As String = Left(strzhangqi, 4)
        Dim strpinzhmouth As String = Right(strzhangqi, 2)
        Dim retrundate As String = ""
        ' Month end is 31 or 30 by month number. Any other month value falls to the last test,
        ' which gives 29 when the year is divisible by 4 and 28 otherwise. The time 23:59:59.999
        ' keeps the whole last day inside ranges that end here.
        If Val(strpinzhmouth) = 1 Or Val(strpinzhmouth) = 3 Or Val(strpinzhmouth) = 5 Or Val(strpinzhmouth) = 7 Or Val(strpinzhmouth) = 8 Or Val(strpinzhmouth) = 10 Or Val(strpinzhmouth) = 12 Then
            retrundate = strpinzhdate & "-" & strpinzhmouth & "-31 23:59:59.999"
        ElseIf Val(strpinzhmouth) = 4 Or Val(strpinzhmouth) = 6 Or Val(strpinzhmouth) = 9 Or Val(strpinzhmouth) = 11 Then
            retrundate = strpinzhdate & "-" & strpinzhmouth & "-30 23:59:59.999"
        ElseIf Val(strpinzhdate) Mod (4) = 0 Then
            retrundate = strpinzhdate & "-" & strpinzhmouth & "-29 23:59:59.999"
        Else
            retrundate = strpinzhdate & "-" & strpinzhmouth & "-28 23:59:59.999"
        End If


        ' The accounts query runs after the deletion, so a period with no qualifying accounts ends
        ' with no balancing voucher at all.
        queryCredit = G_objService.DB_ExecSelectSQLTable(strChk, False)
        If Not queryCredit Is Nothing Then
            If queryCredit.Rows.Count > 0 Then
                objVoucher.ClearData(False)
                objVoucher.ObjStatus = SysObjStatusConstants.fsoNew
                objVoucher.DepartmentNo = G_objService.LG_GetParaStr(sgliDepartmentNo)
                objVoucher.VoucherFinType = SysFinVoucherTypeConstants.fvtOver
                ' CDate parses the built text with the current culture. Both the voucher date and
                ' the FlowNo sequence use this month end.
                objVoucher.VoucherDate = CDate(retrundate)
                objVoucher.MakingDate = Now
                objVoucher.VCdtDbtType = SysFinCDType.fccCredit
                objVoucher.VoucherType = SysFinVoucherType.fvt_Ins_PingZhang
                objVoucher.MakingPersonNo = G_objService.LG_GetParaStr(sgliEmployeeNo)
                objVoucher.VoucherCode = objVoucher.FlowNo(objVoucher.VoucherFinType, CDate(retrundate))
                objVoucher.VoucherNote = strzhangqi & "拟内部平帐凭证"
                ' The voucher is saved already finished (VOverFlag 1, with person and time). This
                ' makes DeleteFin refuse manual deletion of its lines.
                objVoucher.VOverFlag = 1
                objVoucher.VOverPersonNo = G_objService.LG_GetParaStr(sgliEmployeeNo)
                objVoucher.VOverDate = Now
                If objVoucher.SaveToDB Then
                    strjibenchk = ""
                    ' strAttSQL is passed on, so MakeVouchers applies the same account filter as
                    ' the query above.
                    MakeVouchers(objVoucher.VoucherID, strAttSQL)
                End If
            End If
        End If

        Return True
    End Function
    ''' <summary>
    ''' Rebuilds the lines of an internal balancing voucher. It deletes the voucher's generated
    ''' lines, gathers items from every template whose name contains "拟内部平账", and builds lines
    ''' through SubMakeVoucherCreditDebitNNB. A voucher that cannot be loaded yields True.
    ''' </summary>
    Public Function MakeVouchers(ByVal lMyVoucherID As Integer, ByVal strArrSQL As String) As Boolean

        Dim objVoucher As New FinVoucher
        Dim oTsItems As New ArrayList
        objVoucher.SetService(Me.G_objService)
        Dim strSql As String = ""
        If objVoucher.LoadFromDB(lMyVoucherID) Then
            strSql = "delete FinVoucherFee where VouFromType=1 and VoucherID=" & lMyVoucherID
            G_objService.DB_ExecSelectSQL(strSql, False)
            ' Items from all matching templates are pooled. With no ORDER BY, SubMatchTsItem tries
            ' them in the order the database returns them.
            strSql = "Select VoucherItemID From FinTsVoucherItem,FinTsVoucherMain Where FinTsVoucherItem.VoucherMainID=FinTsVoucherMain.VoucherMainID and VoucherMainName like '%拟内部平账%'"
            Dim MyRs As ADODB.Recordset
            MyRs = G_objService.DB_ExecSelectSQL(strSql, False)
            Do While Not MyRs.EOF

                Dim objVoucherItem As New FinTsVoucherItem
                objVoucherItem.SetService(G_objService)
                If objVoucherItem.LoadFromDB(MyRs.Fields("VoucherItemID").Value) Then
                    oTsItems.Add(objVoucherItem)
                End If

                MyRs.MoveNext()
            Loop

            ' The voucher amounts are recomputed on both outcomes. False means strErrorMsg holds
            ' the reason set by the builder.
            If SubMakeVoucherCreditDebitNNB(objVoucher, oTsItems, strArrSQL) Then
                objVoucher.SetVoucherCreditDebitAmount(lMyVoucherID)
                Return True
            Else
                objVoucher.SetVoucherCreditDebitAmount(lMyVoucherID)
                Me.strErrorMsg = Me.strErrorMsg
                Return False
            End If
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Same build as SubMakeVoucherCreditDebit, but the accounts are all linked ones with
    ''' InnerFeeType 2, narrowed by strArrSQL, rather than those linked to this voucher. This
    ''' voucher only receives the lines.
    ''' </summary>
    Private Function SubMakeVoucherCreditDebitNNB(ByVal oVoucher As FinVoucher, ByVal oTsItems As ArrayList, ByVal strArrSQL As String) As Boolean


        Dim strSql As String
        strSql = ""
        strSql = strSql & " select SvcAccount.FeeObjectNo,FeeObjectNo.ObjectNameC as FeeObjectNo_NameC,"
        strSql = strSql & " SvcAccount.Costcenter, Costcenter.ProfitCenterNameC as Costcenter_NameC,"
        strSql = strSql & " SvcAccount.TotalFeeAmount ,SvcAccount.CurrencyType ,SvcAccount.InvoiceCode,svcaccount.FeeTypeNo,"
        strSql = strSql & " (case when SvcAccount.ExchangeRate=0 then 1 else SvcAccount.ExchangeRate end) as ExchangeRate,"
        strSql = strSql & " SvcAccount.TaxRate,SvcAccount.CreditDebitType,SvcAccount.AccountType,SvcAccount.InnerFeeType"
        strSql = strSql & " from SvcAccount inner join finvoucher on finvoucher.voucherID= svcaccount.accvoucherID"
        strSql = strSql & " left join MTObject as FeeObjectNo on FeeObjectNo.ObjectNo =SvcAccount.FeeObjectNo"
        strSql = strSql & " left join MTProfitCenter as Costcenter on Costcenter.ProfitCenterNo=SvcAccount.Costcenter"
        strSql = strSql & " where    SvcAccount.AccVoucherID>0 and SvcAccount.InnerFeeType=2 "
        ' strArrSQL is appended after the WHERE conditions and must be empty or begin with " and
        ' ".
        strSql = strSql & strArrSQL
        Dim vlist As New List(Of FinVoucherFee)
        Dim MyDataTable As DataTable

        MyDataTable = G_objService.DB_ExecSelectSQLTable(strSql, False)
        If MyDataTable Is Nothing Then
            Me.strErrorMsg = "当前收入成本凭证未查到相关费用"
            Return False
        End If
        If MyDataTable.Rows.Count = 0 Then
            Me.strErrorMsg = "当前收入成本凭证未查到相关费用"
            Return False
        End If
        Dim iTemIdx As Integer
        Dim oItem As FinTsVoucherItem

        For Each MyDataRow1 As DataRow In MyDataTable.Rows
            iTemIdx = -1
            iTemIdx = SubMatchTsItem(oVoucher, SysFinCDType.fccCredit, oTsItems, MyDataRow1, -1)
            If iTemIdx >= 0 Then
                oItem = oTsItems(iTemIdx)
                SubMakeVoucherFeeCreditDebit(oItem, oVoucher, MyDataRow1, vlist)
            End If
            iTemIdx = SubMatchTsItem(oVoucher, SysFinCDType.fccDebit, oTsItems, MyDataRow1, -1)
            If iTemIdx >= 0 Then
                oItem = oTsItems(iTemIdx)
                SubMakeVoucherFeeCreditDebit(oItem, oVoucher, MyDataRow1, vlist)
            End If
        Next

        oVoucher.VPayMakeAmount = 0 '本次结算借方累计金额
        oVoucher.VPayMakeCreditAmount = 0 '本次结算贷方累计金额
        Dim strUpdateSql As New StringBuilder
        For Each vFee As FinVoucherFee In vlist
            oVoucher.VPayMakeAmount += vFee.VouDebitFee
            oVoucher.VPayMakeCreditAmount += vFee.VouCreditFee
            strUpdateSql.AppendLine(vFee.GetInsertSQL)
        Next
        If G_objService.DB_ExecUpdateSQL(strUpdateSql.ToString, False) = False Then
            strErrorMsg = "科目明细保存操作失败,请联系系统管理员查看后台数据库执行错误日志"
            '异常时需要捕获的错误信息错误信息
            Return False
        End If
        If oVoucher.SaveToDB() = False Then
            strErrorMsg = oVoucher.ErrorMessage
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Returns the first ExchRate from MTAccountingRate for the period's year and month and the
    ''' target currency number, or 1 when no row is found. Val reads text it cannot parse as 0.
    ''' </summary>
    Public Function GetAccountingRate(ByVal StrZhangQi As String, ByVal currucy As Integer) As Decimal


        Dim strpinzhdate As String = Left(StrZhangQi, 4)
        Dim strpinzhmouth As String = Right(StrZhangQi, 2)
        Dim strMTAccountingRateQJ As String
        strMTAccountingRateQJ = " select *  from MTAccountingRate where year(exchDate)='" & Replace(strpinzhdate, "'", "''") & "' and month='" & Replace(strpinzhmouth, "'", "''") & "' and CurrTo='" & currucy & "'"

        Dim DTMTAccountingRateQJ As DataTable
        DTMTAccountingRateQJ = G_objService.DB_ExecSelectSQLTable(strMTAccountingRateQJ, False)
        If Not DTMTAccountingRateQJ Is Nothing Then
            If DTMTAccountingRateQJ.Rows.Count > 0 Then
                Dim decvou As Decimal = Val(DTMTAccountingRateQJ.Rows(0)("ExchRate").ToString)
                Return decvou
            End If
        End If
        Return 1
    End Function

    ''' <summary>
    ''' Builds the exchange-revaluation voucher for a period. It removes earlier ones, creates a
    ''' finished credit header dated at month end, and revalues each exchange-flagged item held in a
    ''' currency other than RMB, using balances from getYEdetail and the period's accounting rate.
    ''' One balancing line closes the voucher.
    ''' </summary>
    Public Function Getexchange(ByVal strZhangQi As String) As Boolean
        Dim strdelsql As String = " Select VoucherID from finvoucher where VoucherNote like '%" & Replace(strZhangQi, "'", "''") & "汇兑损益凭证%'"
        Dim Dtdel As DataTable = G_objService.DB_ExecSelectSQLTable(strdelsql, False)

        ' Deleting at the start means a failed run leaves the period without a revaluation voucher
        ' until a later run succeeds.
        If Dtdel.Rows.Count > 0 Then
            For i As Integer = 0 To Dtdel.Rows.Count - 1
                G_objService.DB_ExecSelectSQL("delete FinVoucherFee where  VoucherID=" & Val(Dtdel.Rows(i)(0).ToString), False)
                G_objService.DB_ExecSelectSQL("delete FinVoucher where  VoucherID=" & Val(Dtdel.Rows(i)(0).ToString), False)
            Next
        End If

        Dim strpinzhdate As String = Left(strZhangQi, 4)
        Dim strpinzhmouth As String = Right(strZhangQi, 2)
        ' The previous period is derived as month minus 1; 0 becomes 12, and only then is the year
        ' reduced by one. Months below 10 get a leading zero. A period ending in 01 therefore
        ' refers to month 12 of the prior year, and one ending in 05 to month 04 of the same year.
        Dim strqitrandate As String = Val(strpinzhdate) - 1
        Dim StrQitrMonth As String = Val(strpinzhmouth) - 1
        If Val(StrQitrMonth) = 0 Then
            StrQitrMonth = "12"
        End If
        If StrQitrMonth = 12 Then
            strqitrandate = Val(strpinzhdate) - 1
        Else
            strqitrandate = strpinzhdate
        End If
        If Val(StrQitrMonth) < 10 Then
            StrQitrMonth = "0" & StrQitrMonth
        End If

        Dim strQJcloise As String
        ' strQJcloise selects the closing of the previous period. strconditon covers vouchers from
        ' the first day of that previous month through the end of the current month.
        strQJcloise = " and CloseYear='" & strqitrandate & "' and CloseMonth ='" & StrQitrMonth & "' "

        Dim strStartTime As String = strqitrandate & "-" & StrQitrMonth & "-01 00:00:00.000"

        Dim strEndTime As String = ""

        If Val(strpinzhmouth) = 1 Or Val(strpinzhmouth) = 3 Or Val(strpinzhmouth) = 5 Or Val(strpinzhmouth) = 7 Or Val(strpinzhmouth) = 8 Or Val(strpinzhmouth) = 10 Or Val(strpinzhmouth) = 12 Then
            strEndTime = strpinzhdate & "-" & strpinzhmouth & "-31 23:59:59.999"
        ElseIf Val(strpinzhmouth) = 4 Or Val(strpinzhmouth) = 6 Or Val(strpinzhmouth) = 9 Or Val(strpinzhmouth) = 11 Then
            strEndTime = strpinzhdate & "-" & strpinzhmouth & "-30 23:59:59.999"
        ElseIf Val(strpinzhdate) Mod (4) = 0 Then
            strEndTime = strpinzhdate & "-" & strpinzhmouth & "-29 23:59:59.999"
        Else
            strEndTime = strpinzhdate & "-" & strpinzhmouth & "-28 23:59:59.999"
        End If

        ' The lower bound is the built text, while the upper bound goes through CDate and back to
        ' text in the current culture's date format.
        Dim strconditon As String = " and finvoucher.voucherdate>='" & strStartTime & "'  and finvoucher.voucherdate<='" & CDate(strEndTime) & "' "

        Dim objFinVoucherNNB As New FinVoucher
        objFinVoucherNNB.SetService(G_objService)
        objFinVoucherNNB.ClearData(False)
        objFinVoucherNNB.ObjStatus = SysObjStatusConstants.fsoNew
        objFinVoucherNNB.DepartmentNo = G_objService.LG_GetParaStr(sgliDepartmentNo)
        objFinVoucherNNB.VoucherFinType = SysFinVoucherTypeConstants.fvtOver
        objFinVoucherNNB.VoucherDate = CDate(strEndTime)
        objFinVoucherNNB.MakingDate = Now
        objFinVoucherNNB.VCdtDbtType = SysFinCDType.fccCredit
        objFinVoucherNNB.VoucherType = 2
        objFinVoucherNNB.MakingPersonNo = G_objService.LG_GetParaStr(sgliEmployeeNo)
        objFinVoucherNNB.VoucherCode = objFinVoucherNNB.FlowNo(objFinVoucherNNB.VoucherFinType)
        objFinVoucherNNB.VoucherNote = strZhangQi & "汇兑损益凭证"
        objFinVoucherNNB.VOverFlag = 1
        objFinVoucherNNB.VOverPersonNo = G_objService.LG_GetParaStr(sgliEmployeeNo)
        objFinVoucherNNB.VOverDate = Now

        Dim voucherid As Integer = -1
        ' The header is saved before any line is built, so the inserts have a VoucherID. If no
        ' line is produced, the header is deleted again in the Else branch at the end.
        If objFinVoucherNNB.SaveToDB Then
            voucherid = objFinVoucherNNB.VoucherID
        Else
            strErrorMsg = "汇兑损益添加凭证失败！"
            Return False
        End If

        '取日志中科目代码相关数据

        Dim objjiesuan As New FunJournaling
        objjiesuan.SetService(G_objService)

        ' getYEdetail receives the previous closing filter and the date range. Its rows must carry
        ' FinFeeTypeNo, CurrencyType, kmqmyb, kmqmbwb and FeTypeNoName, which are read below.
        Dim DTjienshuan As DataTable = objjiesuan.getYEdetail(strQJcloise, strconditon)

        '月末转出
        Dim strkemu As String = "select  finitemNo,Finitemexchangeflag from MTFinItem "
        ' All MTFinItem rows are read once. The exchange flag is tested per row inside the LINQ
        ' filter.
        Dim DTkemu As DataTable = G_objService.DB_ExecSelectSQLTable(strkemu, False)

        Dim dectotaldebit As Decimal = 0
        Dim dectotalcredit As Decimal = 0

        Dim list As New List(Of FinVoucherFee)

        ' Each MTFinItem row with Finitemexchangeflag 1 is paired with result rows of the same
        ' item in a currency other than "RMB". Only the first such row is revalued, so an item
        ' with balances in two foreign currencies yields one line.
        For Each Myrow As DataRow In DTkemu.Rows
            Dim lalalal As IEnumerable(Of DataRow) = From q As DataRow In DTjienshuan
                                                     Where Trim(Myrow("finitemNo")) = q.Field(Of String)("FinFeeTypeNo") And Val(Myrow("Finitemexchangeflag")) = 1 And q.Field(Of String)("CurrencyType") <> "RMB"
                                                     Select q

            ' Count runs the deferred filter, and each later First call runs it again.
            If lalalal.Count > 0 Then
                Dim objVoucherfFooete As New FinVoucherFee
                objVoucherfFooete.SetService(G_objService)
                Dim strexchangeRate As Decimal = 0
                Dim deccucy As Decimal = 0
                Dim intcucde As Decimal = 0
                Dim decdiudu As Decimal = 0
                Dim dectotaludb As Decimal = 0

                strexchangeRate = lalalal.First.Field(Of String)("kmqmyb")
                deccucy = lalalal.First.Field(Of String)("kmqmbwb")
                ' GetCurrID turns the currency code into the number used both for the rate lookup
                ' and for the line's CurrencyType.
                intcucde = GetAccountingRate(strZhangQi, GetCurrID(lalalal.First()("CurrencyType")))

                ' The difference is intcucde times strexchangeRate minus deccucy. For example,
                ' rate 7.2, strexchangeRate 1000 and deccucy 7100 give 100, booked as a debit,
                ' while rate 6.9 gives −200, booked as a credit of 200. A difference of exactly 0
                ' lands in the credit branch with amount 0.
                decdiudu = intcucde * strexchangeRate
                dectotaludb = decdiudu - deccucy

                If dectotaludb > 0 Then
                    objVoucherfFooete.CreditDebitType = 0
                    objVoucherfFooete.VouDebitFee = dectotaludb
                    objVoucherfFooete.VouCreditFee = 0
                    dectotaldebit += dectotaludb
                Else
                    dectotaludb = 0 - dectotaludb
                    objVoucherfFooete.CreditDebitType = 1
                    objVoucherfFooete.VouDebitFee = 0
                    objVoucherfFooete.VouCreditFee = dectotaludb
                    dectotalcredit += dectotaludb
                End If

                objVoucherfFooete.VoucherID = voucherid
                objVoucherfFooete.FinFeeTypeNo = lalalal.First()("FinFeeTypeNo")
                objVoucherfFooete.FeeTypeName = lalalal.First()("FeTypeNoName")
                objVoucherfFooete.FeeNote = "汇兑损益结转"
                objVoucherfFooete.CurrencyType = GetCurrID(lalalal.First()("CurrencyType"))
                ' VouFeeAmount holds strexchangeRate, the kmqmyb value, not the difference booked
                ' above.
                objVoucherfFooete.VouFeeAmount = strexchangeRate

                objVoucherfFooete.MakingDate = Now()
                objVoucherfFooete.MakingPersonNo = G_objService.LG_GetParaStr(sgliEmployeeNo)
                list.Add(objVoucherfFooete)
            End If
        Next


        ' The closing line carries the net on the opposite side. Debits above credits become a
        ' credit of the difference on the fixed item set below; otherwise it is a debit. With the
        ' 100 debit above, the closing line is a 100 credit, keeping the voucher balanced.
        If list.Count > 0 Then
            Dim objVoucherfFooete As New FinVoucherFee
            objVoucherfFooete.SetService(G_objService)
            Dim dectotal As Decimal = 0
            dectotal = dectotaldebit - dectotalcredit
            If dectotal > 0 Then
                objVoucherfFooete.CreditDebitType = 1
                objVoucherfFooete.VouDebitFee = 0
                objVoucherfFooete.VouCreditFee = dectotaldebit - dectotalcredit
            Else
                objVoucherfFooete.CreditDebitType = 0
                objVoucherfFooete.VouDebitFee = dectotalcredit - dectotaldebit
                objVoucherfFooete.VouCreditFee = 0
            End If

            objVoucherfFooete.VoucherID = voucherid
            objVoucherfFooete.FinFeeTypeNo = "550302"
            objVoucherfFooete.FeeTypeName = "汇兑损益"
            objVoucherfFooete.FeeNote = "汇兑损益结转"
            objVoucherfFooete.MakingDate = Now()
            objVoucherfFooete.MakingPersonNo = G_objService.LG_GetParaStr(sgliEmployeeNo)
            objVoucherfFooete.VouDepartmentNo = G_objService.LG_GetParaStr(sgliDepartmentNo)
            list.Add(objVoucherfFooete)
            objFinVoucherNNB.VPayMakeAmount = 0 '本次结算借方累计金额
            objFinVoucherNNB.VPayMakeCreditAmount = 0 '本次结算贷方累计金额
            Dim strUpdateSql As New StringBuilder
            For Each vFee As FinVoucherFee In list
                objFinVoucherNNB.VPayMakeAmount += vFee.VouDebitFee
                objFinVoucherNNB.VPayMakeCreditAmount += vFee.VouCreditFee
                strUpdateSql.AppendLine(vFee.GetInsertSQL)
            Next
            If G_objService.DB_ExecUpdateSQL(strUpdateSql.ToString, False) = False Then
                strErrorMsg = "科目明细保存操作失败,请联系系统管理员查看后台数据库执行错误日志"
                '异常时需要捕获的错误信息错误信息
                Return False
            End If
            If objFinVoucherNNB.SaveToDB() = False Then
                strErrorMsg = objFinVoucherNNB.ErrorMessage
                Return False
            End If
        Else
            ' With no revaluation line, the header saved earlier, and any other voucher with the
            ' same note pattern, is removed. The period then keeps no empty revaluation voucher.
            Dim strdelsqltr As String = " Select VoucherID from finvoucher where VoucherNote like '%" & Replace(strZhangQi, "'", "''") & "汇兑损益凭证%'"
            Dim Dtdeltr As DataTable = G_objService.DB_ExecSelectSQLTable(strdelsqltr, False)
            If Dtdeltr.Rows.Count > 0 Then
                For i As Integer = 0 To Dtdeltr.Rows.Count - 1
                    G_objService.DB_ExecSelectSQL("delete FinVoucherFee where  VoucherID=" & Val(Dtdeltr.Rows(i)(0).ToString), False)
                    G_objService.DB_ExecSelectSQL("delete FinVoucher where  VoucherID=" & Val(Dtdeltr.Rows(i)(0).ToString), False)
                Next
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Builds the period's profit-and-loss transfer voucher. It deletes earlier ones and creates a
    ''' finished header. It then sums the lines of finished vouchers in the date range for items
    ''' with FinItemType 4, reverses each group's balance and closes with one balancing line.
    ''' </summary>
    Public Function GetUP(ByVal strZhangQi As String) As Boolean

        Dim strVoucherFee As String = " Select VoucherID from finvoucher where VoucherNote like '%" & Replace(strZhangQi, "'", "''") & "损益结转凭证%'"
        Dim DTVoucherFee As DataTable = G_objService.DB_ExecSelectSQLTable(strVoucherFee, False)
        If DTVoucherFee.Rows.Count > 0 Then
            For i As Integer = 0 To DTVoucherFee.Rows.Count - 1
                G_objService.DB_ExecSelectSQL("delete FinVoucherFee where  VoucherID=" & Val(DTVoucherFee.Rows(i)(0).ToString), False)
                G_objService.DB_ExecSelectSQL("delete FinVoucher where  VoucherID=" & Val(DTVoucherFee.Rows(i)(0).ToString), False)
            Next
        End If

        Dim strpinzhdate As String = Left(strZhangQi, 4)
        Dim strpinzhmouth As String = Right(strZhangQi, 2)
        Dim strqitrandate As String = Val(strpinzhdate) - 1
        Dim StrQitrMonth As String = Val(strpinzhmouth) - 1
        If Val(StrQitrMonth) = 0 Then
            StrQitrMonth = "12"
        End If
        If StrQitrMonth = 12 Then
            strqitrandate = Val(strpinzhdate) - 1
        Else
            strqitrandate = strpinzhdate
        End If
        If Val(StrQitrMonth) < 10 Then
            StrQitrMonth = "0" & StrQitrMonth
        End If

        Dim strQJcloise As String
        strQJcloise = " and CloseYear='" & strqitrandate & "' and CloseMonth ='" & StrQitrMonth & "' "

        Dim strStartTime As String = ""
        strStartTime = strqitrandate & "-" & StrQitrMonth & "-01 00:00:00.000"
        Dim strEndTime As String = ""

        If Val(strpinzhmouth) = 1 Or Val(strpinzhmouth) = 3 Or Val(strpinzhmouth) = 5 Or Val(strpinzhmouth) = 7 Or Val(strpinzhmouth) = 8 Or Val(strpinzhmouth) = 10 Or Val(strpinzhmouth) = 12 Then
            strEndTime = strpinzhdate & "-" & strpinzhmouth & "-31 23:59:59.999"
        ElseIf Val(strpinzhmouth) = 4 Or Val(strpinzhmouth) = 6 Or Val(strpinzhmouth) = 9 Or Val(strpinzhmouth) = 11 Then
            strEndTime = strpinzhdate & "-" & strpinzhmouth & "-30 23:59:59.999"
        ElseIf Val(strpinzhdate) Mod (4) = 0 Then
            strEndTime = strpinzhdate & "-" & strpinzhmouth & "-29 23:59:59.999"
        Else
            strEndTime = strpinzhdate & "-" & strpinzhmouth & "-28 23:59:59.999"
        End If

        ' Both bounds go through CDate and back to text in the current culture's format before the
        ' database parses them.
        Dim strconditon As String = " and finvoucher.voucherdate>='" & CDate(strStartTime) & "'  and finvoucher.voucherdate<='" & CDate(strEndTime) & "' "


        Dim objFinVoucher As New FinVoucher
        objFinVoucher.SetService(G_objService)
        objFinVoucher.ClearData(False)
        objFinVoucher.ObjStatus = SysObjStatusConstants.fsoNew
        objFinVoucher.DepartmentNo = G_objService.LG_GetParaStr(sgliDepartmentNo)
        objFinVoucher.VoucherFinType = SysFinVoucherTypeConstants.fvtOver
        ' VoucherDate is the month end of the current period, while the summed range starts on the
        ' first day of the previous month.
        objFinVoucher.VoucherDate = CDate(strEndTime)
        objFinVoucher.MakingDate = Now
        objFinVoucher.VCdtDbtType = SysFinCDType.fccCredit
        objFinVoucher.VoucherType = 2
        objFinVoucher.MakingPersonNo = G_objService.LG_GetParaStr(sgliEmployeeNo)
        objFinVoucher.VoucherCode = objFinVoucher.FlowNo(objFinVoucher.VoucherFinType)
        objFinVoucher.VoucherNote = strZhangQi & "损益结转凭证"
        objFinVoucher.VOverFlag = 1
        objFinVoucher.VOverPersonNo = G_objService.LG_GetParaStr(sgliEmployeeNo)
        objFinVoucher.VOverDate = Now

        Dim voucherid As Integer = -1
        If objFinVoucher.SaveToDB Then
            voucherid = objFinVoucher.VoucherID
        Else
            strErrorMsg = "损益结转添加凭证失败！"
            Return False
        End If

        '计算科目

        Dim strvoucher As String = "select    FinFeeTypeNo,FeeTypeName,MTFinItem.FinItemCDType,CurrencyType,VouDepartmentNo,VouSessionNo,VouUserNo,VouCostCenterNo,VouObjectNo,FinItemProjectType ,sum(VouCreditFee) a1,sum(VouDebitFee) a2,SUM((case when CreditDebitType=0 then  FeeAmount else 0 end)) a3 ,SUM((case when CreditDebitType=1 then  FeeAmount else 0 end)) a4 "
        ' Lines are grouped by item, currency and all six dimensions. a1 and a2 are the credit and
        ' debit sums; a3 and a4 are FeeAmount on debit and on credit lines.
        strvoucher = strvoucher & " from FinVoucherFee,MTFinItem,finvoucher where finvoucher.voucherID=finvoucherfee.voucherID and finvoucher.Voverflag=1 and MTFinItem.FinItemNo =FinVoucherFee.FinFeeTypeNo and MTFinItem.FinItemType=4  " & strconditon
        strvoucher = strvoucher & "group by FinFeeTypeNo,CurrencyType,VouDepartmentNo,VouSessionNo,VouUserNo,VouCostCenterNo,VouObjectNo,FinItemProjectType,FeeTypeName,FinItemCDType"
        Dim pandun As DataTable = G_objService.DB_ExecSelectSQLTable(strvoucher, False)


        '月末转出

        Dim listvoucher As New List(Of FinVoucherFee)
        Dim dectotalgoin As Decimal = 0
        Dim dectotalloss As Decimal = 0

        If voucherid > 0 Then

            ' A Nothing result skips both the lines and the "no groups" error, so the method
            ' returns True with only the header saved.
            If Not pandun Is Nothing Then
                If pandun.Rows.Count > 0 Then
                    For i As Integer = 0 To pandun.Rows.Count - 1
                        Dim objvoucherforfinotherOver As New FinVoucherFee
                        objvoucherforfinotherOver.SetService(G_objService)
                        objvoucherforfinotherOver.VoucherID = voucherid
                        objvoucherforfinotherOver.MakingDate = Now()
                        objvoucherforfinotherOver.MakingPersonNo = G_objService.LG_GetParaStr(sgliEmployeeNo)
                        objvoucherforfinotherOver.LatestDate = Now()
                        objvoucherforfinotherOver.LatestPersonNo = G_objService.LG_GetParaStr(sgliEmployeeNo) '将主账期的数据填入
                        objvoucherforfinotherOver.FinFeeTypeNo = pandun.Rows(i)("FinFeeTypeNo").ToString
                        objvoucherforfinotherOver.FeeTypeName = pandun.Rows(i)("FeeTypeName").ToString
                        ' CInt requires CurrencyType and FinItemProjectType to be non-empty
                        ' numbers in every grouped row.
                        objvoucherforfinotherOver.CurrencyType = CInt(pandun.Rows(i)("CurrencyType").ToString)
                        objvoucherforfinotherOver.VouDepartmentNo = pandun.Rows(i)("VouDepartmentNo").ToString
                        objvoucherforfinotherOver.VouSessionNo = pandun.Rows(i)("VouSessionNo").ToString
                        objvoucherforfinotherOver.VouUserNo = pandun.Rows(i)("VouUserNo").ToString
                        objvoucherforfinotherOver.VouCostCenterNo = pandun.Rows(i)("VouCostCenterNo").ToString
                        objvoucherforfinotherOver.VouObjectNo = pandun.Rows(i)("VouObjectNo").ToString
                        objvoucherforfinotherOver.FinItemProjectType = CInt(pandun.Rows(i)("FinItemProjectType").ToString)
                        ' Each group is reversed. A net credit (a1 above a2) becomes a debit of a1
                        ' − a2, and a net debit becomes a credit of a2 − a1, with FeeAmount
                        ' reversed the same way. For example, credits 500 and debits 200 give a
                        ' 300 debit added to dectotalgoin; equal sums give a zero credit line.
                        If Val(pandun.Rows(i)("a1").ToString) > Val(pandun.Rows(i)("a2").ToString) Then
                            objvoucherforfinotherOver.CreditDebitType = 0
                            objvoucherforfinotherOver.VouDebitFee = Val(pandun.Rows(i)("a1").ToString) - Val(pandun.Rows(i)("a2").ToString)
                            objvoucherforfinotherOver.VouCreditFee = 0
                            objvoucherforfinotherOver.FeeAmount = Val(pandun.Rows(i)("a4").ToString) - Val(pandun.Rows(i)("a3").ToString)
                            dectotalgoin += objvoucherforfinotherOver.VouDebitFee
                        Else
                            objvoucherforfinotherOver.CreditDebitType = 1
                            objvoucherforfinotherOver.VouDebitFee = 0
                            objvoucherforfinotherOver.VouCreditFee = Val(pandun.Rows(i)("a2").ToString) - Val(pandun.Rows(i)("a1").ToString)
                            objvoucherforfinotherOver.FeeAmount = Val(pandun.Rows(i)("a3").ToString) - Val(pandun.Rows(i)("a4").ToString)
                            dectotalloss += objvoucherforfinotherOver.VouCreditFee
                        End If
                        objvoucherforfinotherOver.FeeNote = "损益结转"
                        listvoucher.Add(objvoucherforfinotherOver)
                    Next
                Else
                    ' The header saved above remains on this path. The note search at the top of
                    ' the next run deletes it.
                    strErrorMsg = "无损益类费用！"
                    Return False
                End If
            End If
        Else
            strErrorMsg = "加载错误！"
            Return False
        End If
        ' The balancing line on the fixed item takes the net. dectotalgoin above dectotalloss
        ' becomes a credit of the difference, otherwise a debit; with the 300 debit above, it is a
        ' 300 credit.
        If listvoucher.Count > 0 Then
            Dim objvoucherforfin As New FinVoucherFee
            objvoucherforfin.SetService(G_objService)
            Dim dectotal As Decimal = 0
            dectotal = dectotalgoin - dectotalloss
            If dectotal > 0 Then
                objvoucherforfin.CreditDebitType = 1
                objvoucherforfin.VouDebitFee = 0
                objvoucherforfin.VouCreditFee = dectotalgoin - dectotalloss
            Else
                objvoucherforfin.CreditDebitType = 0
                objvoucherforfin.VouDebitFee = dectotalloss - dectotalgoin
                objvoucherforfin.VouCreditFee = 0
            End If

            objvoucherforfin.VoucherID = voucherid
            objvoucherforfin.FinFeeTypeNo = "3131"
            objvoucherforfin.FeeTypeName = "本年利润"
            objvoucherforfin.FeeNote = "损益结转"
            objvoucherforfin.MakingDate = Now()
            objvoucherforfin.MakingPersonNo = G_objService.LG_GetParaStr(sgliEmployeeNo)
            objvoucherforfin.VouDepartmentNo = G_objService.LG_GetParaStr(sgliDepartmentNo)
            listvoucher.Add(objvoucherforfin)
            objFinVoucher.VPayMakeAmount = 0 '本次结算借方累计金额
            objFinVoucher.VPayMakeCreditAmount = 0 '本次结算贷方累计金额
            Dim strUpdateSql As New StringBuilder
            For Each vFee As FinVoucherFee In listvoucher
                objFinVoucher.VPayMakeAmount += vFee.VouDebitFee
                objFinVoucher.VPayMakeCreditAmount += vFee.VouCreditFee
                strUpdateSql.AppendLine(vFee.GetInsertSQL)
            Next
            If G_objService.DB_ExecUpdateSQL(strUpdateSql.ToString, False) = False Then
                strErrorMsg = "科目明细保存操作失败,请联系系统管理员查看后台数据库执行错误日志"
                '异常时需要捕获的错误信息错误信息
                Return False
            End If
            If objFinVoucher.SaveToDB() = False Then
                strErrorMsg = objFinVoucher.ErrorMessage
                Return False
            End If
        End If
        Return True
    End Function
#End Region

    ''' <summary>
    ''' Maps a three-letter currency code to its number, from RMB 0 and USD 1 up to NOK 15. Select
    ''' Case compares by the project's Option Compare setting, binary by default. An unlisted code
    ''' returns 0, the same number as RMB.
    ''' </summary>
    Public Function GetCurrID(ByVal lnum As String) As Integer
        Dim lcurrencytype As Integer = 0
        Select Case lnum
            Case "RMB"
                lcurrencytype = 0
            Case "USD"
                lcurrencytype = 1
            Case "HKD"
                lcurrencytype = 2
            Case "EUR"
                lcurrencytype = 3
            Case "JPY"
                lcurrencytype = 4
            Case "GBP"
                lcurrencytype = 5
            Case "AUD"
                lcurrencytype = 6
            Case "SGD"
                lcurrencytype = 7
            Case "TWD"
                lcurrencytype = 8
            Case "CHF"
                lcurrencytype = 9
            Case "SEK"
                lcurrencytype = 10
            Case "DKK"
                lcurrencytype = 11
            Case "CAD"
                lcurrencytype = 12
            Case "ZAR"
                lcurrencytype = 13
            Case "NZD"
                lcurrencytype = 14
            Case "NOK"
                lcurrencytype = 15
            Case Else
        End Select

        Return lcurrencytype
    End Function
End Class
