' Extends the base voucher record with voucher numbering, write-off bookkeeping, period closing
' and status changes, and does all its SQL, logging and parameter lookups through the shared
' G_objService. Many methods first call LoadFromDB on this same instance. Calling one therefore
' replaces the voucher the object held before, and the flags they test (VOverFlag, VConfirmFlag,
' TransFlag) come from that reload. Write-off changes flow from MakeAccountOver or DeleteOverItem
' through RecalculateAccountOver and then RecalculateFinVoucher, which rebuild totals from the
' SysAccOverLog rows rather than adjusting stored totals. Period closing writes
' SvcOrderProfitMonth rows and SvcAccount close flags, and CancelGuanZhang undoes them by period
' string; failures set strErrorMsg and return False instead of throwing.
Imports AWSysBase
Imports AWFMSMainBase
Public Class FinVoucher
    Inherits AWFMSMainBase.FinVoucher
    ''' <summary>
    ''' Holds the message of the latest failure in this class. Code here only assigns failure
    ''' messages to it and never clears it, so after one failure it keeps hiding MyBase.ErrorMessage
    ''' on later calls until another failure overwrites it.
    ''' </summary>
    Dim strErrorMsg As String
    Public ReadOnly Property ErrorMessage() As String
        Get
            ' A failure that the base class reports is in MyBase.ErrorMessage.
            Return If(String.IsNullOrEmpty(strErrorMsg), MyBase.ErrorMessage, strErrorMsg)
        End Get
    End Property
    ''' <summary>
    ''' Builds the next voucher code for the current day. "VOU" plus the date as yyMMdd gives a
    ''' 9-character prefix, and SB_GetNextIndex is asked for the next number among
    ''' FinVoucher.VoucherCode values with that prefix and length 13, with "0001" as the seed. A
    ''' result longer than 4 characters is used as the whole code; otherwise it is appended, so a
    ''' 4-digit suffix gives a 13-character code shaped VOUyyMMdd0001. Errors are written with
    ''' Sys_WriteDebug and rethrown.
    ''' </summary>
    Public Function FlowNo(ByVal lMyVoucherType As Integer) As String
        Dim strCode As String = "VOU"
        Try
            strCode = strCode & Format(Now, "yyMMdd")
            ' The length=13 condition keeps only codes of the prefix-plus-four-digits shape in the
            ' sequence, so codes of other lengths that share the prefix do not affect the next
            ' number.
            Dim strOrderNo As String = G_objService.SB_GetNextIndex("FinVoucher", "VoucherCode", "substring(VoucherCode,1,9)='" & strCode & "'and len(VoucherCode)=13", "0001")
            ' Both shapes of result are accepted: a bare suffix such as 0002 is joined to the
            ' prefix, while a longer value is taken to already be the full code.
            If strOrderNo.Length > 4 Then
                strCode = strOrderNo
            Else
                strCode = strCode & strOrderNo
            End If
        Catch ex As Exception
            G_objService.Sys_WriteDebug("FlowNo", ex.Message)
            Throw ex
        End Try
        Return strCode
    End Function
    ''' <summary>
    ''' Same numbering as the overload above, but the date part comes from times instead of the
    ''' clock, so codes can be issued for a chosen day. The sequence is still per day, keyed on that
    ''' day's 9-character prefix.
    ''' </summary>
    Public Function FlowNo(ByVal lMyVoucherType As Integer, ByVal times As Date) As String
        Dim strCode As String = "VOU"
        Try
            strCode = strCode & Format(times, "yyMMdd")
            Dim strOrderNo As String = G_objService.SB_GetNextIndex("FinVoucher", "VoucherCode", "substring(VoucherCode,1,9)='" & strCode & "'and len(VoucherCode)=13", "0001")
            If strOrderNo.Length > 4 Then
                strCode = strOrderNo
            Else
                strCode = strCode & strOrderNo
            End If
        Catch ex As Exception
            G_objService.Sys_WriteDebug("FlowNo", ex.Message)
            Throw ex
        End Try
        Return strCode
    End Function
    ''' <summary>
    ''' 检测一批账目的折后总金额
    ''' </summary>
    ''' <param name="strMyAccIDs">账目ID组</param>
    ''' <param name="lMyCurrType">货币类型</param>
    ''' <param name="dMyExchRate">对指定币种的汇兑价格，用于总额的折算</param>
    ''' <param name="lMyCreditDebitType">收支标志</param>
    ''' <returns>折后总金额</returns>
    Public Function CheckAccTotalWithoutOver(ByVal strMyAccIDs As String, ByVal lMyCurrType As Integer, ByVal dMyExchRate As Decimal, ByVal lMyCreditDebitType As Integer) As Decimal
        ' Returns the remaining (not yet written-off) total of a set of accounts, expressed in
        ' currency lMyCurrType and signed relative to direction lMyCreditDebitType. Each account
        ' contributes TotalFeeAmount − OverFeeAmount. Accounts in the same direction add and
        ' accounts in the opposite direction subtract. Accounts in another currency are converted
        ' with their own ExchangeRate and then divided by dMyExchRate. Empty input, an unparsable
        ' ID, or a null query result all give 0.
        CheckAccTotalWithoutOver = 0
        If String.IsNullOrEmpty(strMyAccIDs) Then Return CheckAccTotalWithoutOver
        Dim lstAccIDs As New List(Of Integer)
        ' Accepts pieces like 12, '12' or ' 12 '. Empty pieces from doubled or trailing commas are
        ' skipped, but a single non-integer piece makes the whole call return 0 rather than
        ' dropping that piece.
        For Each strAccID As String In strMyAccIDs.Split(","c)
            Dim strID As String = strAccID.Trim().Trim("'"c).Trim()
            If strID = "" Then Continue For
            Dim lAccID As Integer
            If Not Integer.TryParse(strID, lAccID) Then Return CheckAccTotalWithoutOver
            lstAccIDs.Add(lAccID)
        Next
        ' A string made only of commas, quotes and spaces parses to no IDs and returns 0 without
        ' querying.
        If lstAccIDs.Count = 0 Then Return CheckAccTotalWithoutOver
        ' Only the parsed integers are joined into the IN list, so the raw text of strMyAccIDs
        ' does not reach the SQL.
        Dim strSQL As String = "Select SvcAccount.CreditDebitType,SvcAccount.TotalFeeAmount,SvcAccount.OverFeeAmount,SvcAccount.CurrencyType,SvcAccount.ExchangeRate,SvcAccount.AccountType from SvcAccount where SvcAccount.AccountID in (" & String.Join(",", lstAccIDs) & ")"
        Dim tblAcc As DataTable = G_objService.DB_ExecSelectSQLTable(strSQL, False)
        If tblAcc Is Nothing Then Return CheckAccTotalWithoutOver
        ' Four buckets by currency match and direction match. Example with lMyCurrType 0,
        ' lMyCreditDebitType 1 and dMyExchRate 7: an account (currency 0, type 1, total 100, over
        ' 30) adds 70. One with (currency 0, type 0, total 50, over 0) subtracts 50. One with
        ' (currency 1, type 1, total 10, over 0, rate 7) adds 70 / 7 = 10, so the result is 30.
        ' The Field(Of Integer) and Field(Of Decimal) reads expect non-null values of exactly
        ' those types.
        CheckAccTotalWithoutOver = tblAcc.AsEnumerable().Where(Function(r) r.Field(Of Integer)("CurrencyType") = lMyCurrType And r.Field(Of Integer)("CreditDebitType") = lMyCreditDebitType).Sum(Function(r) r.Field(Of Decimal)("TotalFeeAmount") - r.Field(Of Decimal)("OverFeeAmount"))
        CheckAccTotalWithoutOver += -1 * tblAcc.AsEnumerable().Where(Function(r) r.Field(Of Integer)("CurrencyType") = lMyCurrType And r.Field(Of Integer)("CreditDebitType") <> lMyCreditDebitType).Sum(Function(r) r.Field(Of Decimal)("TotalFeeAmount") - r.Field(Of Decimal)("OverFeeAmount"))
        ' A dMyExchRate of 0 is replaced by 1 before dividing. The converted amount then stays in
        ' the row-rate scale: a remaining 10 at rate 7 adds 70 instead of 10.
        CheckAccTotalWithoutOver += tblAcc.AsEnumerable().Where(Function(r) r.Field(Of Integer)("CurrencyType") <> lMyCurrType And r.Field(Of Integer)("CreditDebitType") = lMyCreditDebitType).Sum(Function(r) r.Field(Of Decimal)("TotalFeeAmount") * r.Field(Of Decimal)("ExchangeRate") - r.Field(Of Decimal)("OverFeeAmount") * r.Field(Of Decimal)("ExchangeRate")) / IIf(dMyExchRate = 0, 1, dMyExchRate)
        CheckAccTotalWithoutOver += -1 * tblAcc.AsEnumerable().Where(Function(r) r.Field(Of Integer)("CurrencyType") <> lMyCurrType And r.Field(Of Integer)("CreditDebitType") <> lMyCreditDebitType).Sum(Function(r) r.Field(Of Decimal)("TotalFeeAmount") * r.Field(Of Decimal)("ExchangeRate") - r.Field(Of Decimal)("OverFeeAmount") * r.Field(Of Decimal)("ExchangeRate")) / IIf(dMyExchRate = 0, 1, dMyExchRate)
    End Function

    ''' <summary>
    ''' 生成账目销账明细数据
    ''' </summary>
    ''' <param name="lMyVoucherID">销账凭证ID</param>
    ''' <param name="lMyAccountID">销账账目ID</param>
    ''' <param name="dMyOverAmount">销账金额</param>
    ''' <returns>true False</returns>
    Public Function MakeAccountOver(ByVal lMyVoucherID As Integer, ByVal lMyAccountID As Integer, ByVal dMyOverAmount As Decimal, ByVal dtoberdate As DateTime) As Boolean
        ' Records a write-off of dMyOverAmount against one account under voucher lMyVoucherID,
        ' then rebuilds the account's and the voucher's written-off totals. The voucher is loaded
        ' into this instance first, so a voucher ID that does not load stops the call before
        ' anything is written.
        If LoadFromDB(lMyVoucherID) = False Then
            strErrorMsg = "信息加载失败！"
            Return False
        End If
        '账目信息加载
        Dim objSvcAccount As New SvcAccount
        objSvcAccount.SetService(G_objService)
        ' The account's current TotalFeeAmount and OverFeeAmount from this load drive the
        ' remaining-amount checks below.
        If objSvcAccount.LoadFromDB(lMyAccountID) = False Then
            strErrorMsg = objSvcAccount.ErrorMessage
            Return False
        End If
        '判断信息有效性
        '销账金额
        If dMyOverAmount = 0 Then
            strErrorMsg = "当前销账金额错误,不能够进行当前操作！"
            Return False
        End If
        ' A zero amount was rejected above. The remaining check depends on the sign of the account
        ' total. For a positive total the amount may not exceed Total − Over: total 100 with over
        ' 30 leaves 70, so 80 is rejected and 70 passes. For a negative total the amount may not
        ' be below the remaining: total −100 with over −40 leaves −60, so −70 is rejected while
        ' −60 or −50 pass. A zero total skips both checks, and the amount's sign is not compared
        ' with the total's.
        If objSvcAccount.TotalFeeAmount > 0 And (objSvcAccount.TotalFeeAmount - objSvcAccount.OverFeeAmount) < dMyOverAmount Then
            strErrorMsg = "剩余未销金额小于当前销账金额,不能够进行当前操作！"
            Return False
        End If
        If objSvcAccount.TotalFeeAmount < 0 And (objSvcAccount.TotalFeeAmount - objSvcAccount.OverFeeAmount) > dMyOverAmount Then
            strErrorMsg = "剩余未销金额小于当前销账金额,不能够进行当前操作！"
            Return False
        End If

        '销账明细数据生成
        Dim objAccOverLog As New SysAccOverLog
        objAccOverLog.SetService(G_objService)
        ' The log row starts from cleared data and is marked new before its fields are filled.
        objAccOverLog.ClearData(False)
        objAccOverLog.ObjStatus = SysConst.SysObjStatusConstants.ObjectStatusNew
        objAccOverLog.AccountID = lMyAccountID
        objAccOverLog.VoucherID = lMyVoucherID
        objAccOverLog.AccOverType = 0
        objAccOverLog.OPOverDate = dtoberdate
        objAccOverLog.OverFee = dMyOverAmount
        objAccOverLog.OverCurrType = objSvcAccount.CurrencyType
        objAccOverLog.OverPayType = objSvcAccount.AccountPayType
        ' Pay amount and pay currency mirror the written-off amount and the account's currency, so
        ' no conversion is recorded on the log row.
        objAccOverLog.PayAmount = objAccOverLog.OverFee
        objAccOverLog.PayCurrencyType = objAccOverLog.OverCurrType
        objAccOverLog.MakingDate = Now()
        objAccOverLog.MakingPersonNo = G_objService.LG_GetParaStr(101)
        ' If this save fails nothing has been written yet. A failure in the recalculations below
        ' returns False with this log row already saved.
        If objAccOverLog.SaveToDB() = False Then
            strErrorMsg = objAccOverLog.ErrorMessage
            Return False
        End If

        ' Written to the account's history before the totals are rebuilt, whether or not the
        ' rebuild then succeeds.
        SysAccLog.AccountLog(G_objService, lMyAccountID, "本次销账金额为：" & dMyOverAmount)

        ' Account first, then voucher. RecalculateFinVoucher reloads this instance from the
        ' database, so any unsaved field changes on it are replaced.
        If RecalculateAccountOver(lMyAccountID) = False Then Return False
        If RecalculateFinVoucher(lMyVoucherID) = False Then Return False

        Return True
    End Function
    ''' <summary>
    ''' 重新计算账目的已销账金额
    ''' </summary>
    ''' <param name="lMyAccountID">账目ID</param>
    Public Function RecalculateAccountOver(ByVal lMyAccountID As Integer) As Boolean
        '账目信息加载
        Dim objSvcAccount As New SvcAccount
        ' Rebuilds the account's written-off total as the plain sum of OverFee over all its
        ' SysAccOverLog rows, across every voucher and with no currency conversion. It then sets
        ' OverFlag to 0 when the sum is 0, 1 when it equals TotalFeeAmount, and 2 for any other
        ' nonzero sum. For example, total 100 with logs 30 and 70 gives 100 and flag 1; logs 30
        ' and 20 give 50 and flag 2.
        objSvcAccount.SetService(G_objService)
        If objSvcAccount.LoadFromDB(lMyAccountID) = False Then
            strErrorMsg = objSvcAccount.ErrorMessage
            Return False
        End If

        '重新核算
        Dim strSQL As String = "select SysAccOverLog.AccountID,SysAccOverLog.VoucherID ,SysAccOverLog.OverFee  from SysAccOverLog where SysAccOverLog.AccountID=" & lMyAccountID
        Dim tblRS As DataTable = G_objService.DB_ExecSelectSQLTable(strSQL, False)
        Dim dTotalOverFee As Decimal = 0
        ' A null query result leaves the total at 0, which takes the zero branch below just as
        ' having no log rows does.
        If tblRS IsNot Nothing Then
            dTotalOverFee = tblRS.AsEnumerable().Sum(Function(r) r.Field(Of Decimal)("OverFee"))
        End If
        ' The stored total is replaced outright rather than adjusted, so repeated calls give the
        ' same result for the same log rows.
        objSvcAccount.OverFeeAmount = dTotalOverFee
        If objSvcAccount.OverFeeAmount = 0 Then
            objSvcAccount.OverFlag = 0
            objSvcAccount.OverPersonNo = ""
            objSvcAccount.OverDate = "1900-01-01"
            ' A zero total sets AccVoucherID to -1 only when both HBillID and OrderBillID are -1.
            ' Otherwise the voucher link is kept.
            If objSvcAccount.HBillID = -1 And objSvcAccount.OrderBillID = -1 Then
                objSvcAccount.AccVoucherID = -1
            End If
        Else
            ' A sum above the total, or of the opposite sign, also lands on flag 2, because only
            ' exact equality gives 1.
            If objSvcAccount.OverFeeAmount <> objSvcAccount.TotalFeeAmount Then
                objSvcAccount.OverFlag = 2
            Else
                objSvcAccount.OverFlag = 1
            End If
        End If
        ' These two assignments run in every branch, so for a zero total the blank person and the
        ' 1900 date set above are overwritten with the operator and the current time before
        ' SaveToDB.
        objSvcAccount.OverPersonNo = G_objService.LG_GetParaStr(101)
        objSvcAccount.OverDate = Now()
        If objSvcAccount.SaveToDB() = False Then
            strErrorMsg = objSvcAccount.ErrorMessage
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' 删除一个销账明细
    ''' </summary>
    ''' <param name="lMyAccOverLogID">回款明细ID</param>
    ''' <returns>True False</returns>
    Public Function DeleteOverItem(ByVal lMyAccOverLogID As Integer) As Boolean
        '销账明细信息加载
        Dim objSysAccOverLog As New SysAccOverLog
        ' Deletes one write-off log row and then rebuilds the totals it fed into. The account and
        ' voucher totals are recomputed from the remaining rows, so the deleted row's OverFee
        ' simply drops out of both sums.
        objSysAccOverLog.SetService(G_objService)
        If objSysAccOverLog.LoadFromDB(lMyAccOverLogID) = False Then
            strErrorMsg = objSysAccOverLog.ErrorMessage
            Return False
        End If
        ' The account and voucher IDs are read before Delete so the recalculations below can still
        ' target them.
        Dim lMyAccountID As Integer = objSysAccOverLog.AccountID
        Dim lMyVoucherID As Integer = objSysAccOverLog.VoucherID
        '删除明细
        If objSysAccOverLog.Delete(lMyAccOverLogID) = False Then
            strErrorMsg = objSysAccOverLog.ErrorMessage
            Return False
        End If

        ' After a successful delete, a failed recalculation returns False but the log row stays
        ' deleted.
        If RecalculateAccountOver(lMyAccountID) = False Then Return False
        If RecalculateFinVoucher(lMyVoucherID) = False Then Return False
        Return True
    End Function
    ''' <summary>
    ''' 重新计算凭证销账金额
    ''' </summary>
    ''' <param name="lMyVoucherID">凭证ID</param>
    Public Function RecalculateFinVoucher(ByVal lMyVoucherID As Integer) As Boolean
        ' Rebuilds VOverFeeAmount for a voucher from all its write-off log rows, each joined to
        ' its account. OverFee is added when the account's CreditDebitType matches the voucher's
        ' VCdtDbtType and subtracted otherwise. Accounts in a currency other than VInitCurrType
        ' are converted with the account's ExchangeRate and divided by USDExchangRate, with 0
        ' treated as 1. This instance is reloaded first, so the save writes the stored voucher
        ' plus the new total.
        If LoadFromDB(lMyVoucherID) = False Then
            strErrorMsg = "数据加载出错！"
            Return False
        End If

        Dim dTotalOverFee As Decimal = 0
        Dim strSQL As String = ""
        strSQL = strSQL & " select SysAccOverLog.OverFee,SvcAccount.CreditDebitType,SvcAccount.CurrencyType,SvcAccount.ExchangeRate,SvcAccount.AccountType  "
        strSQL = strSQL & " from SysAccOverLog "
        strSQL = strSQL & " inner join SvcAccount on SvcAccount.AccountID = SysAccOverLog .AccountID "
        strSQL = strSQL & "   where SysAccOverLog.VoucherID = " & lMyVoucherID
        Dim tblOverLog As DataTable = G_objService.DB_ExecSelectSQLTable(strSQL, False)
        If tblOverLog IsNot Nothing Then
            ' Example with VInitCurrType 0, VCdtDbtType 1 and USDExchangRate 7: a log of 100 on a
            ' (0, 1) account adds 100. A log of 20 on a (0, 0) account subtracts 20. A log of 10
            ' on a (1, 1) account at rate 7 adds 70 / 7 = 10, giving 90.
            dTotalOverFee = tblOverLog.AsEnumerable().Where(Function(r) r.Field(Of Integer)("CurrencyType") = VInitCurrType And r.Field(Of Integer)("CreditDebitType") = VCdtDbtType).Sum(Function(r) r.Field(Of Decimal)("OverFee"))
            dTotalOverFee += -1 * tblOverLog.AsEnumerable().Where(Function(r) r.Field(Of Integer)("CurrencyType") = VInitCurrType And r.Field(Of Integer)("CreditDebitType") <> VCdtDbtType).Sum(Function(r) r.Field(Of Decimal)("OverFee"))
            dTotalOverFee += tblOverLog.AsEnumerable().Where(Function(r) r.Field(Of Integer)("CurrencyType") <> VInitCurrType And r.Field(Of Integer)("CreditDebitType") = VCdtDbtType).Sum(Function(r) r.Field(Of Decimal)("OverFee") * r.Field(Of Decimal)("ExchangeRate")) / IIf(USDExchangRate = 0, 1, USDExchangRate)
            dTotalOverFee += -1 * tblOverLog.AsEnumerable().Where(Function(r) r.Field(Of Integer)("CurrencyType") <> VInitCurrType And r.Field(Of Integer)("CreditDebitType") <> VCdtDbtType).Sum(Function(r) r.Field(Of Decimal)("OverFee") * r.Field(Of Decimal)("ExchangeRate")) / IIf(USDExchangRate = 0, 1, USDExchangRate)
        End If
        ' A null query result stores 0, the same as a voucher with no log rows.
        VOverFeeAmount = dTotalOverFee
        If SaveToDB() = False Then
            strErrorMsg = "数据保存失败！"
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' 检测销账明细数据有效性问题,用于销账确认时的检测
    ''' </summary>
    ''' <param name="lMyVoucherID">凭证ID</param>
    Public Function CheckOverItem(ByVal lMyVoucherID As Integer) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' 生成关账SVCORderProfit表
    ''' </summary>
    Public Function GuanZhang(ByVal dtMyCloseDate As Date) As Boolean
        ' Closes every account whose SvcHBill row has HBLCloseFlag = 1 and HBLCloseDate on or
        ' before dtMyCloseDate, that is not yet financially closed, and that has a nonzero total.
        ' It first summarises those accounts per HBillID into SvcOrderProfitMonth and then flags
        ' them closed. The select and the update use the same join and filters, so the accounts
        ' summed are the ones flagged, as long as nothing changes between the two statements.
        Dim strSql As String = ""
        strSql = " select UserGroupNo from SysSetUserGroup where EmployeeNo ='" & Replace(G_objService.LG_GetParaStr(101), "'", "''") & "' "
        Dim rs As ADODB.Recordset = G_objService.DB_ExecSelectSQL(strSql, False)
        ' Only the first group row of the operator is checked. An operator with no group row, or
        ' whose first group value is not 38, continues; a first group value of 38 is refused.
        If rs.EOF = False Then
            If G_objService.SB_MyVal(rs.Fields("UserGroupNo").Value) = 38 Then
                strErrorMsg = "对不起，你的权限只读无法操作哦，喵~"
                Return False
            End If
        End If
        Dim strMySQL As String = ""
        strMySQL = strMySQL & " select SvcAccount.TotalFeeAmount,SvcAccount.CreditDebitType,SvcAccount.CurrencyType,SvcAccount.AccountID,SvcAccount.VoucherID,"
        strMySQL = strMySQL & " SvcAccount.ExchangeRate,SvcAccount.HBillID  from SvcAccount "
        strMySQL = strMySQL & " inner join SvcHBill on SvcHBill.HBillID =SvcAccount.HBillID and SvcHBill.HBLCloseFlag =1"
        strMySQL = strMySQL & " and SvcAccount.FinCloseFlag =0 and SvcAccount.TotalFeeAmount<>0 and SvcHBill.HBillID >0"
        strMySQL = strMySQL & " and SvcHBill.HBLCloseDate<='" & Format(dtMyCloseDate, "yyyy-MM-dd HH:mm:ss") & "'"
        ' Dates are passed to SQL as yyyy-MM-dd HH:mm:ss text, so the time of day in dtMyCloseDate
        ' matters: a bill closed later on the same day is left out.
        Dim tblMy As DataTable = G_objService.DB_ExecSelectSQLTable(strMySQL, False)
        If tblMy IsNot Nothing Then
            ' One profit row per distinct HBillID. Income is the sum of TotalFeeAmount ×
            ' ExchangeRate over CreditDebitType 1 rows and cost is the same over type 0 rows;
            ' other types count in neither. For example, rows (type 1, 100, rate 7) and (type 0,
            ' 50, rate 7) give income 700 and cost 350.
            For Each lHBillID As Integer In tblMy.AsEnumerable().Select(Function(q) q.Field(Of Integer)("HBillID")).Distinct.ToList
                Dim obr As New SvcOrderProfitMonth
                obr.SetService(G_objService)
                obr.ClearData(False)
                obr.HBillID = lHBillID
                obr.MakingDate = Now
                obr.MakingPersonNo = G_objService.LG_GetParaStr(101)
                obr.ProfitDate = Now
                obr.IncomeRMB = tblMy.AsEnumerable().Where(Function(x) x.Field(Of Integer)("HBillID") = lHBillID And x.Field(Of Integer)("CreditDebitType") = 1).Sum(Function(x) x.Field(Of Decimal)("TotalFeeAmount") * x.Field(Of Decimal)("ExchangeRate"))
                obr.CostRMB = tblMy.AsEnumerable().Where(Function(x) x.Field(Of Integer)("HBillID") = lHBillID And x.Field(Of Integer)("CreditDebitType") = 0).Sum(Function(x) x.Field(Of Decimal)("TotalFeeAmount") * x.Field(Of Decimal)("ExchangeRate"))
                ' The save result is not checked, and ProfitDate here is the run time, not
                ' dtMyCloseDate.
                obr.SaveToDB()
            Next
        End If
        ' GETDATE() stamps the database server's time. The result of this update is not checked,
        ' and the method returns True regardless.
        strSql = "update SvcAccount set FinCloseDate = GETDATE() , FinCloseFlag =1 , FinClosePersonNo ='" & Replace(G_objService.LG_GetParaStr(101), "'", "''") & "'"
        strSql = strSql & " from SvcAccount "
        strSql = strSql & " inner join SvcHBill on SvcHBill.HBillID =SvcAccount.HBillID and SvcHBill.HBLCloseFlag =1"
        strSql = strSql & " and SvcAccount.FinCloseFlag =0 and SvcAccount.TotalFeeAmount<>0 and SvcHBill.HBillID >0"
        strSql = strSql & " and SvcHBill.HBLCloseDate<='" & Format(dtMyCloseDate, "yyyy-MM-dd HH:mm:ss") & "'"
        G_objService.DB_ExecUpdateSQL(strSql, False)
        Return True

    End Function
    ''' <summary>
    ''' 生成关账SVCORderProfit表
    ''' </summary>
    Public Function MakeGuanZhang(ByVal dtMyCloseDate As Date, ByVal strMyZhangQi As String) As Boolean
        ' Performs the same two-step close as GuanZhang, but keyed on MBLCloseFlag and
        ' MBLCloseDate. It tags profit rows and accounts with the period string strMyZhangQi and
        ' dates the profit rows at dtMyCloseDate. It finishes by storing the close date and the
        ' period in SystemSet entries 10800 and 10801.
        Dim strMySQL As String = ""
        strMySQL = strMySQL & " select SvcAccount.TotalFeeAmount,SvcAccount.CreditDebitType,SvcAccount.CurrencyType,SvcAccount.AccountID,SvcAccount.AccVoucherID,"
        strMySQL = strMySQL & " SvcAccount.ExchangeRate,SvcAccount.HBillID,SvcAccount.AccountType,SvcAccount.InnerFeeType  from SvcAccount "
        strMySQL = strMySQL & " inner join SvcHBill on SvcHBill.HBillID =SvcAccount.HBillID and SvcHBill.MBLCloseFlag =1"
        strMySQL = strMySQL & " and SvcAccount.FinCloseFlag =0 and SvcAccount.TotalFeeAmount<>0 and SvcHBill.HBillID >0 "
        strMySQL = strMySQL & " and SvcHBill.MBLCloseDate<='" & Format(dtMyCloseDate, "yyyy-MM-dd HH:mm:ss") & "'"
        Dim tblMy As DataTable = G_objService.DB_ExecSelectSQLTable(strMySQL, False)

        If tblMy IsNot Nothing Then
            ' ProfitDate is dtMyCloseDate here and Zhangqi carries the period, which is what
            ' CancelGuanZhang deletes by.
            For Each lHBillID As Integer In tblMy.AsEnumerable().Select(Function(q) q.Field(Of Integer)("HBillID")).Distinct.ToList
                Dim obr As New SvcOrderProfitMonth
                obr.SetService(G_objService)
                obr.ClearData(False)
                obr.HBillID = lHBillID
                obr.MakingDate = Now
                obr.MakingPersonNo = G_objService.LG_GetParaStr(101)
                obr.ProfitDate = dtMyCloseDate
                obr.Zhangqi = strMyZhangQi
                ' Rows with AccountType 4 or InnerFeeType 2 are left out of income and cost. The
                ' update below has no such filter, so those accounts are still flagged closed and
                ' tagged with the period.
                obr.IncomeRMB = tblMy.AsEnumerable().Where(Function(x) x.Field(Of Integer)("HBillID") = lHBillID And x.Field(Of Integer)("CreditDebitType") = 1 And x.Field(Of Integer)("AccountType") <> 4 And x.Field(Of Integer)("InnerFeeType") <> 2).Sum(Function(x) x.Field(Of Decimal)("TotalFeeAmount") * x.Field(Of Decimal)("ExchangeRate"))
                obr.CostRMB = tblMy.AsEnumerable().Where(Function(x) x.Field(Of Integer)("HBillID") = lHBillID And x.Field(Of Integer)("CreditDebitType") = 0 And x.Field(Of Integer)("AccountType") <> 4 And x.Field(Of Integer)("InnerFeeType") <> 2).Sum(Function(x) x.Field(Of Decimal)("TotalFeeAmount") * x.Field(Of Decimal)("ExchangeRate"))
                obr.SaveToDB()
            Next
        End If

        '更新SVCACCOunt表的关账信息
        Dim strSql As String = "update SvcAccount set Zhangqi='" & Replace(strMyZhangQi, "'", "''") & "', FinCloseDate ='" & Format(dtMyCloseDate, "yyyy-MM-dd HH:mm:ss") & "' , FinCloseFlag =1 , FinClosePersonNo ='" & Replace(G_objService.LG_GetParaStr(101), "'", "''") & "'"
        strSql = strSql & " from SvcAccount "
        strSql = strSql & " inner join SvcHBill on SvcHBill.HBillID =SvcAccount.HBillID and SvcHBill.MBLCloseFlag =1"
        strSql = strSql & " and SvcAccount.FinCloseFlag =0 and SvcAccount.TotalFeeAmount<>0 and SvcHBill.HBillID >0"
        strSql = strSql & " and SvcHBill.MBLCloseDate<='" & Format(dtMyCloseDate, "yyyy-MM-dd HH:mm:ss") & "'"
        ' Unlike GuanZhang, a failed update is reported with the SQL written to the debug log, and
        ' SystemSet is not touched.
        If G_objService.DB_ExecUpdateSQL(strSql, False) = False Then
            strErrorMsg = "费用更新关帐信息失败,请联系管理员 "
            G_objService.Sys_WriteDebug("费用更新关帐信息失败:账期" & strMyZhangQi, strSql)
            Return False
        End If
        Dim strSql1 As String = ""
        ' Both SystemSet updates go in one batch separated by a line break: 10800 receives the
        ' close date and 10801 the period.
        strSql1 = "Update SystemSet set SetValue='" & Format(dtMyCloseDate, "yyyy-MM-dd HH:mm:ss") & "' where SetIndex=10800"
        strSql1 = strSql1 & vbCrLf & "Update SystemSet set SetValue='" & Replace(strMyZhangQi, "'", "''") & "' where SetIndex=10801"
        If G_objService.DB_ExecUpdateSQL(strSql1, False) = False Then
            strErrorMsg = "费用更新关帐设置信息失败,请联系管理员 "
            G_objService.Sys_WriteDebug("费用更新关帐设置信息失败:账期" & strMyZhangQi, strSql1)
            Return False
        End If
        Return True

    End Function
    ''' <summary>
    ''' 取消关账数据
    ''' </summary>
    Public Function CancelGuanZhang(ByVal strMyZhangQi As String) As Boolean
        ' Reverses MakeGuanZhang for one period. It deletes that period's profit rows, reopens
        ' every account tagged with the period, then sets SystemSet 10801 to the month before the
        ' period. Steps already done are not undone on a later failure, so a failure in the second
        ' step leaves the profit rows already deleted. SystemSet 10800 is not changed.
        Dim strSql As String = ""
        strSql = "Delete SvcOrderProfitMonth where Zhangqi='" & Replace(strMyZhangQi, "'", "''") & "'"
        If G_objService.DB_ExecUpdateSQL(strSql, False) = False Then
            strErrorMsg = "取消关帐失败,请联系管理员"
            G_objService.Sys_WriteDebug("取消关帐失败:账期" & strMyZhangQi, strSql)
            Return False
        End If
        Dim strSqlAcc As String = ""
        ' Reopened accounts get an empty period, the 1900 date and FinCloseFlag 0, which puts them
        ' back inside MakeGuanZhang's selection.
        strSqlAcc = strSqlAcc & "update SvcAccount set Zhangqi='', FinCloseDate ='1900-01-01' , FinCloseFlag =0 , FinClosePersonNo =''"
        strSqlAcc = strSqlAcc & " from SvcAccount where Zhangqi='" & Replace(strMyZhangQi, "'", "''") & "'"
        If G_objService.DB_ExecUpdateSQL(strSqlAcc, False) = False Then
            strErrorMsg = "取消关帐失败,请联系管理员"
            G_objService.Sys_WriteDebug("取消关帐失败:账期" & strMyZhangQi, strSqlAcc)
            Return False
        End If
        Dim strSql1 As String = ""
        ' The period is read with the year as its first four characters and the month as its last
        ' two, and the previous month is written as yyyyMM. A period ending in 01 gives December
        ' of the year before. A string that does not form a valid date makes CDate throw instead
        ' of returning False.
        strSql1 = "Update SystemSet set SetValue='" & DateAdd(DateInterval.Month, -1, CDate(Left(strMyZhangQi, 4) & "-" & Right(strMyZhangQi, 2) & "-01")).ToString("yyyyMM") & "' where SetIndex=10801"
        If G_objService.DB_ExecUpdateSQL(strSql1, False) = False Then
            strErrorMsg = "费用更新关帐设置信息失败,请联系管理员 "
            G_objService.Sys_WriteDebug("费用更新关帐设置信息失败:账期" & strMyZhangQi, strSql1)
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' 重新设置关账数据
    ''' </summary>
    Public Function ResetGuanZhang(ByVal dtMyCloseDate As Date, ByVal strMyZhangQi As String) As Boolean
        ' Cancel runs before make so that the period's accounts are reopened and fall back into
        ' MakeGuanZhang's filter. If cancelling fails, nothing is rebuilt.
        If CancelGuanZhang(strMyZhangQi) = False Then Return False
        If MakeGuanZhang(dtMyCloseDate, strMyZhangQi) = False Then Return False
        Return True
    End Function
    '''<summary>
    ''' 设置凭证的借贷方金额
    ''' </summary>
    ''' <param name="lMyVoucherID">凭证ID</param>
    ''' <returns>True False</returns>
    Public Function SetVoucherCreditDebitAmount(ByVal lMyVoucherID As Integer) As Boolean
        ' Copies the sums of the voucher's entry lines into the header: the VouDebitFee total goes
        ' to VPayMakeAmount and the VouCreditFee total to VPayMakeCreditAmount, each cell
        ' converted by SB_MyVal. With no entry rows, or no table, both header totals are zeroed
        ' and saved, yet the method still returns False with the not-found message. Callers
        ' therefore see a failure even when that save succeeded.
        If lMyVoucherID <= 0 Then
            strErrorMsg = "非有效凭证记录"
            Return False
        End If
        If LoadFromDB(lMyVoucherID) = False Then
            strErrorMsg = "凭证数据加载出错"
            Return False
        End If
        Dim strMySQl As String = "Select VouCreditFee,VouDebitFee from FinVoucherFee where VoucherID=" & lMyVoucherID
        Dim tblMy As DataTable = G_objService.DB_ExecSelectSQLTable(strMySQl, False)
        If tblMy Is Nothing Then
            VPayMakeAmount = 0
            VPayMakeCreditAmount = 0
            If SaveToDB() = False Then
                strErrorMsg = MyBase.ErrorMessage
                Return False
            End If
            strErrorMsg = "未能查到明细科目"
            Return False
        End If
        If tblMy.Rows.Count <= 0 Then
            VPayMakeAmount = 0
            VPayMakeCreditAmount = 0
            If SaveToDB() = False Then
                strErrorMsg = MyBase.ErrorMessage
                Return False
            End If
            strErrorMsg = "未能查到明细科目"
            Return False
        End If
        ' For example, lines (debit 100, credit 0) and (debit 0, credit 100) give both totals 100;
        ' SetVoucherFinish later requires these two header totals to be equal.
        Dim VMakeCredit As Decimal = tblMy.AsEnumerable().Sum(Function(r) G_objService.SB_MyVal(r("VouCreditFee")))
        Dim VMakeDebit As Decimal = tblMy.AsEnumerable().Sum(Function(r) G_objService.SB_MyVal(r("VouDebitFee")))
        VPayMakeAmount = VMakeDebit
        VPayMakeCreditAmount = VMakeCredit
        If SaveToDB() = False Then
            strErrorMsg = MyBase.ErrorMessage
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Does the same as SetVoucherCreditDebitAmount, but zeroes and saves the header totals before
    ''' looking at the entry query result. A voucher with lines is therefore saved twice, first with
    ''' zeros and then with the sums. If the second save fails, the zeros stay stored.
    ''' </summary>
    Public Function SetVoucherCreditDebitAmountchange(ByVal lMyVoucherID As Integer) As Boolean
        If lMyVoucherID <= 0 Then
            strErrorMsg = "非有效凭证记录"
            Return False
        End If
        If LoadFromDB(lMyVoucherID) = False Then
            strErrorMsg = "凭证数据加载出错"
            Return False
        End If
        Dim strMySQl As String = "Select VouCreditFee,VouDebitFee from FinVoucherFee where VoucherID=" & lMyVoucherID
        Dim tblMy As DataTable = G_objService.DB_ExecSelectSQLTable(strMySQl, False)
        VPayMakeAmount = 0
        VPayMakeCreditAmount = 0
        If SaveToDB() = False Then
            strErrorMsg = MyBase.ErrorMessage
            Return False
        End If
        ' At this point the zeros are already saved, so a missing table or no rows leaves the
        ' header at 0 and returns False.
        If tblMy Is Nothing Then
            strErrorMsg = "未能查到明细科目"
            Return False
        End If
        If tblMy.Rows.Count <= 0 Then
            strErrorMsg = "未能查到明细科目"
            Return False
        End If
        Dim VMakeCredit As Decimal = tblMy.AsEnumerable().Sum(Function(r) G_objService.SB_MyVal(r("VouCreditFee")))
        Dim VMakeDebit As Decimal = tblMy.AsEnumerable().Sum(Function(r) G_objService.SB_MyVal(r("VouDebitFee")))
        VPayMakeAmount = VMakeDebit
        VPayMakeCreditAmount = VMakeCredit
        If SaveToDB() = False Then
            strErrorMsg = MyBase.ErrorMessage
            Return False
        End If
        Return True
    End Function
    ''' <summary>设置凭证的记账标志</summary>
    ''' <param name="lMyVoucherID">凭证ID</param>
    ''' <param name="lMyVConfirmFlag">记账标志</param>
    ''' <returns>True False</returns>
    Public Function SetVoucherConfirm(ByVal lMyVoucherID As Integer, Optional ByVal lMyVConfirmFlag As Integer = 1) As Boolean
        ' Confirms (1) or unconfirms (0) a finished voucher. A voided voucher (TransFlag = 1) can
        ' be unconfirmed but not confirmed, and an unfinished one (VOverFlag <> 1) can be neither.
        ' Asking for the current state fails with a message instead of succeeding quietly. On
        ' success the method stamps the operator and the time and writes a Y/N log entry.
        If lMyVoucherID <= 0 Then
            strErrorMsg = "非有效凭证记录"
            Return False
        End If
        ' Only 0 and 1 are accepted, so the Y/N text in the log below covers every value that
        ' reaches it.
        If lMyVConfirmFlag <> 1 And lMyVConfirmFlag <> 0 Then
            strErrorMsg = "记账标志的值为无效值"
            Return False
        End If
        If LoadFromDB(lMyVoucherID) = False Then
            strErrorMsg = "凭证数据加载出错"
            Return False
        End If
        If TransFlag = 1 And lMyVConfirmFlag = 1 Then
            strErrorMsg = "凭证已作废,不能修改记账标志"
            Return False
        End If
        ' Because the finished check comes before the state check, a confirmed voucher must still
        ' be finished to be unconfirmed; SetUNVoucherFinish in turn refuses confirmed vouchers, so
        ' unconfirming comes first.
        If VOverFlag <> 1 Then
            strErrorMsg = "凭证处于未完成状态,不能修改记账标志"
            Return False
        End If
        If VConfirmFlag = lMyVConfirmFlag Then
            strErrorMsg = "已处于当前状态,无需修改"
            Return False
        End If
        Dim strMySql As String = "select SetValue from SystemSet where SetIndex=10801"
        Dim tblMy As DataTable = G_objService.DB_ExecSelectSQLTable(strMySql, False)
        VConfirmDate = Now()
        VConfirmPersonNo = G_objService.LG_GetParaStr(101)
        VConfirmFlag = lMyVConfirmFlag
        If SaveToDB() = False Then
            strErrorMsg = MyBase.ErrorMessage
            Return False
        End If
        FinVouLog(G_objService, lMyVoucherID, "该凭证记账标志改为" & IIf(lMyVConfirmFlag = 0, "N", "Y") & "！")

        Return True
    End Function
    ''' <summary>设置凭证的完成标志</summary>
    ''' <param name="lMyVoucherID">凭证ID</param>
    ''' <returns>True False</returns>
    Public Function SetVoucherFinish(ByVal lMyVoucherID As Integer) As Boolean
        ' Marks a voucher finished only after three checks. First, the header totals
        ' VPayMakeAmount and VPayMakeCreditAmount must agree. Second, every entry line whose
        ' MTFinItem row requires an auxiliary field must have that field filled. Third, the entry
        ' lines' own credit and debit sums must agree. The header check alone is not enough,
        ' because the header totals are only as current as the last SetVoucherCreditDebitAmount
        ' call.
        If lMyVoucherID <= 0 Then
            strErrorMsg = "非有效凭证记录"
            Return False
        End If
        If LoadFromDB(lMyVoucherID) = False Then
            strErrorMsg = "凭证数据加载出错"
            Return False
        End If
        ' Already-finished vouchers are rejected before the void check, so a voided voucher that
        ' is somehow finished reports the state message.
        If VOverFlag = 1 Then
            strErrorMsg = "已处于当前状态,无需修改"
            Return False
        End If
        If TransFlag = 1 Then
            strErrorMsg = "凭证已作废,不能修改记账标志"
            Return False
        End If
        If VPayMakeAmount <> VPayMakeCreditAmount Then
            strErrorMsg = "当前凭证的借方金额和贷方金额不平,无法修改完成状态"
            Return False
        End If
        Dim debitamout As Decimal = 0
        Dim loanamount As Decimal = 0
        Dim tblvoucherfee As DataTable = G_objService.DB_ExecSelectSQLTable("select  * from finvoucherfee where voucherid=" & lMyVoucherID, False)
        ' debitamout collects VouCreditFee and loanamount collects VouDebitFee; only their
        ' equality is tested below. For example, lines (credit 0, debit 100) and (credit 60, debit
        ' 0) give 60 against 100 and fail.
        For i As Integer = 0 To tblvoucherfee.Rows.Count - 1
            debitamout += Val(tblvoucherfee.Rows(i).Item("VouCreditFee").ToString)
            loanamount += Val(tblvoucherfee.Rows(i).Item("VouDebitFee").ToString)
            ' The fee type number passes through SB_MyVal before being quoted into the lookup. Fee
            ' types with no MTFinItem row skip all auxiliary checks.
            Dim strsql As String = "select * from MTFinItem where FinItemNo='" & G_objService.SB_MyVal(tblvoucherfee.Rows(i).Item("FinFeeTypeNo").ToString) & "' "
            Dim tblmy As DataTable = G_objService.DB_ExecSelectSQLTable(strsql, False)
            If tblmy.Rows.Count > 0 Then
                If Val(tblmy.Rows(0).Item("FinItemDepartmentFlag").ToString) = 1 Then
                    ' Each flag equal to 1 demands its matching field on the line
                    ' (VouDepartmentNo, VouSessionNo, VouUserNo, VouCostCenterNo, VouObjectNo).
                    ' The first blank field found returns with that fee type in the message.
                    If Trim(tblvoucherfee.Rows(i).Item("VouDepartmentNo")) = "" Then '分支机构
                        strErrorMsg = tblvoucherfee.Rows(i).Item("FinFeeTypeNo").ToString & "辅助分公司未填,无法修改完成状态"
                        Return False
                    End If
                End If
                If Val(tblmy.Rows(0).Item("FinItemSessionFlag").ToString) = 1 Then
                    If Trim(tblvoucherfee.Rows(i).Item("VouSessionNo")) = "" Then '部门
                        strErrorMsg = tblvoucherfee.Rows(i).Item("FinFeeTypeNo").ToString & "辅助部门未填,无法修改完成状态"
                        Return False
                    End If
                End If
                If Val(tblmy.Rows(0).Item("FinItemUserFlag").ToString) = 1 Then
                    If Trim(tblvoucherfee.Rows(i).Item("VouUserNo")) = "" Then '人员
                        strErrorMsg = tblvoucherfee.Rows(i).Item("FinFeeTypeNo").ToString & "辅助人员未填,无法修改完成状态"
                        Return False
                    End If
                End If
                If Val(tblmy.Rows(0).Item("FinItemCostCenterFlag").ToString) = 1 Then
                    If Trim(tblvoucherfee.Rows(i).Item("VouCostCenterNo")) = "" Then  '利润中心
                        strErrorMsg = tblvoucherfee.Rows(i).Item("FinFeeTypeNo").ToString & "辅助利润中心未填,无法修改完成状态"
                        Return False
                    End If
                End If
                If Val(tblmy.Rows(0).Item("FinItemObjectFlag").ToString) = 1 Then
                    If Trim(tblvoucherfee.Rows(i).Item("VouObjectNo")) = "" Then ' 往来
                        strErrorMsg = tblvoucherfee.Rows(i).Item("FinFeeTypeNo").ToString & "辅助往来未填,无法修改完成状态"
                        Return False
                    End If
                End If
            End If
        Next
        ' The line totals are compared only after every line has passed the auxiliary checks, so
        ' an unbalanced voucher with a missing field reports the missing field.
        If debitamout <> loanamount Then
            strErrorMsg = "当前凭证的分录借方金额和贷方金额不平,无法修改完成状态"
            Return False
        End If
        Dim strMySql As String = "select SetValue from SystemSet where SetIndex=10801"
        Dim tblMySet As DataTable = G_objService.DB_ExecSelectSQLTable(strMySql, False)
        VOverDate = Now()
        VOverPersonNo = G_objService.LG_GetParaStr(101)
        VOverFlag = 1
        If SaveToDB() = False Then
            strErrorMsg = MyBase.ErrorMessage
            Return False
        End If
        FinVouLog(G_objService, lMyVoucherID, "该凭证完成状态改为Y！")

        Return True
    End Function
    ''' <summary>设置凭证的完成标志
    ''' </summary>
    ''' <param name="lMyVoucherID">凭证ID</param>
    ''' <returns>True False</returns>
    Public Function SetUNVoucherFinish(ByVal lMyVoucherID As Integer) As Boolean
        ' Reopens a finished voucher. It requires the header totals to still agree and the voucher
        ' not to be confirmed, so a confirmed voucher needs SetVoucherConfirm with 0 first.
        ' TransFlag is not checked here.
        If lMyVoucherID <= 0 Then
            strErrorMsg = "非有效凭证记录"
            Return False
        End If
        If LoadFromDB(lMyVoucherID) = False Then
            strErrorMsg = "凭证数据加载出错"
            Return False
        End If
        If VOverFlag = 0 Then
            strErrorMsg = "已处于当前状态,无需修改"
            Return False
        End If
        If VPayMakeAmount <> VPayMakeCreditAmount Then
            strErrorMsg = "当前凭证的借方金额和贷方金额不平,无法修改完成状态"
            Return False
        End If
        Dim strMySql As String = "select SetValue from SystemSet where SetIndex=10801"
        Dim tblMy As DataTable = G_objService.DB_ExecSelectSQLTable(strMySql, False)
        If VConfirmFlag = 1 Then
            strErrorMsg = "当前凭证已记账，请取消记账后再修改完成状态！"
            Return False
        End If

        ' Reopening stamps VOverDate and VOverPersonNo with the current operator, replacing the
        ' stamps from when the voucher was finished.
        VOverDate = Now()
        VOverPersonNo = G_objService.LG_GetParaStr(101)
        VOverFlag = 0
        If SaveToDB() = False Then
            strErrorMsg = MyBase.ErrorMessage
            Return False
        End If
        FinVouLog(G_objService, lMyVoucherID, "该凭证完成状态改为N！")


        Return True
    End Function
    ''' <summary>
    ''' 记录语句日志
    ''' </summary>
    ''' <param name="lMyFinVoucherID">凭证ID</param>
    ''' <param name="strMyLogMsg">日志信息</param>
    Public Sub FinVouLog(ByVal G_objService As SysServer, ByVal lMyFinVoucherID As Integer, ByVal strMyLogMsg As String)
        ' Appends a SysAccLog row tied to the voucher, stamped with the current time and operator.
        ' The G_objService parameter shadows the member of the same name inside this method, so
        ' the service passed in is used for the save and for the operator lookup. The save result
        ' is ignored, so a failed log entry never stops the caller.
        Dim objLog As New AWFMSMainBase.SysAccLog
        objLog.SetService(G_objService)
        objLog.ClearData(False)
        objLog.ObjStatus = SysConst.SysObjStatusConstants.ObjectStatusNew
        objLog.VoucherID = lMyFinVoucherID
        objLog.OperateDate = Now
        objLog.OperatePersonNo = G_objService.LG_GetParaStr(101)
        objLog.OperateNote = strMyLogMsg
        objLog.SaveToDB()
    End Sub
    '''<summary>
    ''' 客户对账单
    ''' </summary>
    ''' <param name="lMyVoucherID">凭证ID</param>
    Public Function getAPAR(ByVal lMyVoucherID As Integer) As DataTable
        ' Builds a statement table for the voucher's VoucherObjNo covering finance items 2140 and
        ' 1136. Each row gives an item, the object, a currency and its balance. The balance
        ' combines the previous month's FinMonthlyCloseDetail totals with the voucher month's
        ' entries from finished vouchers (VOverFlag = 1). Item 2140 is signed credit-positive and
        ' item 1136 debit-positive; the sign picks the 借 or 贷 label and the amount is stored as a
        ' positive number. Each item is read in three passes: opening with month activity, opening
        ' without activity, and activity without opening.
        SetService(G_objService)
        LoadFromDB(lMyVoucherID)
        Dim strYear As String = Year(VoucherDate)
        Dim strMonth As String = Month(VoucherDate)
        If strMonth >= 10 Then
            strMonth = strMonth
        Else
            strMonth = ("0" & strMonth)
        End If
        Dim Month1 As String = (Val(strMonth))
        Dim year1 As String = Val(strYear)
        ' Previous-month period: month 1 becomes 12 of the previous year, and any other month is
        ' reduced by one. Both are zero-padded to two characters for comparison with CloseMonth,
        ' so month 03 gives 02 of the same year.
        If Month1 = 1 And Val(Month1) < 10 Then
            Month1 = 12
            year1 = Val(strYear) - 1
        Else
            Month1 = Month1 - 1
        End If
        If Month1 >= 10 Then
            Month1 = Month1
        Else
            Month1 = ("0" & Month1)
        End If
        ' The columns are added without a type, so every column holds text, including the amount
        ' YBJE.
        Dim dtlaststep As New DataTable
        dtlaststep.Columns.Add("closeFinitem")
        dtlaststep.Columns.Add("CloseObject")
        dtlaststep.Columns.Add("CloseCurrency")
        dtlaststep.Columns.Add("closefinitemdrtype")
        dtlaststep.Columns.Add("YBJE")
        ' In subquery a, a1 sums opening amounts with CloseFinItemDRType 0 and a2 those with 1. In
        ' subquery b, lastborrow and lastloan sum FeeAmount over the month by CreditDebitType 0
        ' and 1, which Getcdt labels 借 and 贷.
        Dim strsql As String = "select  * from(select  closeFinitem,CloseObject,CloseCurrency, sum(case when CloseFinItemDRType=0 then CloseFinOrgAmt else 0 end) a1,sum(case when CloseFinItemDRType=1 then CloseFinOrgAmt else 0 end) a2 from FinMonthlyCloseDetail where CloseObject='" & Replace(VoucherObjNo, "'", "''") & "' "
        strsql &= " and closeFinitem=2140  and CloseYear='" & year1 & "' and CloseMonth='" & Month1 & "'   group by CloseObject,CloseCurrency,CloseFinItem)a left join "
        strsql &= " (select  VouObjectNo,FinFeeTypeNo,CurrencyType,SUM(VouDebitFee) borrow, SUM((case when CreditDebitType=0 then FeeAmount else 0 end)) lastborrow,SUM(VouCreditFee) loan ,"
        strsql &= "  SUM((case when CreditDebitType=1 then FeeAmount else 0 end)) lastloan  from FinVoucherFee,FinVoucher  where FinVoucher.VoucherID=FinVoucherFee.VoucherID and finvoucher.VOverFlag=1 "
        strsql &= "  and year(VoucherDate)='" & strYear & "' and MONTH(VoucherDate)='" & strMonth & "'  and FinFeeTypeNo=2140   and FinVoucherFee.VouObjectNo='" & Replace(VoucherObjNo, "'", "''") & "' group by FinFeeTypeNo,CurrencyType,VouObjectNo)b on a.closeFinitem =b.FinFeeTypeNo and  a.CloseObject =b.VouObjectNo  and  a.CloseCurrency =b.CurrencyType "
        ' The same SQL is reused twice with opposite filters on b, so the first loop sees openings
        ' that have month activity and the second sees openings without it.
        Dim okstep As DataTable = G_objService.DB_ExecSelectSQLTable(strsql & " where b.FinFeeTypeNo is not null", False)
        If okstep.Rows.Count > 0 Then
            For k As Integer = 0 To okstep.Rows.Count - 1
                Dim dtlaststeprow As DataRow = dtlaststep.NewRow
                dtlaststeprow("closeFinitem") = okstep.Rows(k).Item("closeFinitem")
                dtlaststeprow("CloseObject") = okstep.Rows(k).Item("CloseObject")
                dtlaststeprow("CloseCurrency") = GetCurr(Val(okstep.Rows(k).Item("CloseCurrency")))
                Dim skrmb As Decimal = 0
                ' Credit-positive: opening a2 500 and a1 200 with month lastloan 100 and
                ' lastborrow 50 give 50 + 300 = 350, labelled 贷. A result of −350 would be
                ' labelled 借 and stored as 350. A zero balance falls into the else branch and is
                ' labelled 借 with amount 0.
                skrmb = Val(okstep.Rows(k).Item("lastloan")) - Val(okstep.Rows(k).Item("lastborrow")) + (Val(okstep.Rows(k).Item("a2")) - Val(okstep.Rows(k).Item("a1")))
                If skrmb > 0 Then
                    dtlaststeprow("closefinitemdrtype") = Getcdt(1)
                Else
                    dtlaststeprow("closefinitemdrtype") = Getcdt(0)
                    skrmb = 0 - (skrmb)
                End If
                dtlaststeprow("YBJE") = skrmb
                dtlaststep.Rows.Add(dtlaststeprow)
            Next
        End If
        ' Openings with no matching month activity carry forward alone as a2 − a1.
        okstep = G_objService.DB_ExecSelectSQLTable(strsql & " where b.FinFeeTypeNo is  null", False)
        If okstep.Rows.Count > 0 Then
            For k As Integer = 0 To okstep.Rows.Count - 1
                Dim dtlaststeprow As DataRow = dtlaststep.NewRow
                dtlaststeprow("closeFinitem") = okstep.Rows(k).Item("closeFinitem")
                dtlaststeprow("CloseObject") = okstep.Rows(k).Item("CloseObject")
                dtlaststeprow("CloseCurrency") = GetCurr(Val(okstep.Rows(k).Item("CloseCurrency")))
                Dim skrmb As Decimal = 0
                skrmb = Val(okstep.Rows(k).Item("a2")) - Val(okstep.Rows(k).Item("a1"))
                If skrmb > 0 Then
                    dtlaststeprow("closefinitemdrtype") = Getcdt(1)
                Else
                    dtlaststeprow("closefinitemdrtype") = Getcdt(0)
                    skrmb = 0 - (skrmb)
                End If
                dtlaststeprow("YBJE") = skrmb
                dtlaststep.Rows.Add(dtlaststeprow)
            Next
        End If
        strsql = "select  * from(select  closeFinitem,CloseObject,CloseCurrency,closefinitemdrtype, sum(case when CloseFinItemDRType=0 then CloseFinOrgAmt else 0 end) a1,sum(case when CloseFinItemDRType=1 then CloseFinOrgAmt else 0 end) a2 from FinMonthlyCloseDetail where CloseObject='" & Replace(VoucherObjNo, "'", "''") & "' "
        ' This pass groups by direction as well, but joins on item, object and currency as the
        ' first pass does, so a balance the first pass netted is not listed again.
        strsql &= " and closeFinitem=2140  and CloseYear='" & year1 & "' and CloseMonth='" & Month1 & "'   group by CloseObject,CloseCurrency,CloseFinItem,closefinitemdrtype)a right join "
        strsql &= " (select  VouObjectNo,FinFeeTypeNo,CreditDebitType,CurrencyType,SUM(VouDebitFee) borrow, SUM((case when CreditDebitType=0 then FeeAmount else 0 end)) lastborrow,SUM(VouCreditFee) loan ,"
        strsql &= "  SUM((case when CreditDebitType=1 then FeeAmount else 0 end)) lastloan  from FinVoucherFee,FinVoucher  where FinVoucher.VoucherID=FinVoucherFee.VoucherID and finvoucher.VOverFlag=1 "
        strsql &= "  and year(VoucherDate)='" & strYear & "' and MONTH(VoucherDate)='" & strMonth & "'  and FinFeeTypeNo=2140   and FinVoucherFee.VouObjectNo='" & Replace(VoucherObjNo, "'", "''") & "' group by FinFeeTypeNo,CreditDebitType,CurrencyType,VouObjectNo)b on a.closeFinitem =b.FinFeeTypeNo and  a.CloseObject =b.VouObjectNo  and  a.CloseCurrency =b.CurrencyType "
        ' Month activity with no opening row. Here b is grouped by direction, so a currency with
        ' both directions gives two rows, one holding only lastloan and one only lastborrow, each
        ' turned into its own balance line.
        okstep = G_objService.DB_ExecSelectSQLTable(strsql & " where a.closeFinitem is  null", False)
        If okstep.Rows.Count > 0 Then
            For k As Integer = 0 To okstep.Rows.Count - 1
                Dim dtlaststeprow As DataRow = dtlaststep.NewRow
                dtlaststeprow("closeFinitem") = okstep.Rows(k).Item("FinFeeTypeNo")
                dtlaststeprow("CloseObject") = okstep.Rows(k).Item("VouObjectNo")
                dtlaststeprow("CloseCurrency") = GetCurr(Val(okstep.Rows(k).Item("CurrencyType")))
                Dim skrmb As Decimal = 0
                skrmb = Val(okstep.Rows(k).Item("lastloan")) - Val(okstep.Rows(k).Item("lastborrow"))
                If skrmb > 0 Then
                    dtlaststeprow("closefinitemdrtype") = Getcdt(1)
                Else
                    dtlaststeprow("closefinitemdrtype") = Getcdt(0)
                    skrmb = 0 - (skrmb)
                End If
                dtlaststeprow("YBJE") = skrmb
                dtlaststep.Rows.Add(dtlaststeprow)
            Next
        End If
        ' Item 1136 also groups by direction and joins on it (b.CreditDebitType =
        ' a.closefinitemdrtype), so each opening direction pairs only with month activity of the
        ' same direction.
        strsql = "select  * from(select  closeFinitem,CloseObject,CloseCurrency,closefinitemdrtype, sum(case when CloseFinItemDRType=0 then CloseFinOrgAmt else 0 end) a1,sum(case when CloseFinItemDRType=1 then CloseFinOrgAmt else 0 end) a2 from FinMonthlyCloseDetail where CloseObject='" & Replace(VoucherObjNo, "'", "''") & "' "
        strsql &= " and closeFinitem=1136  and CloseYear='" & year1 & "' and CloseMonth='" & Month1 & "'   group by CloseObject,CloseCurrency,CloseFinItem,closefinitemdrtype)a left join "
        strsql &= " (select  VouObjectNo,FinFeeTypeNo,CreditDebitType,CurrencyType,SUM(VouDebitFee) borrow, SUM((case when CreditDebitType=0 then FeeAmount else 0 end)) lastborrow,SUM(VouCreditFee) loan ,"
        strsql &= "  SUM((case when CreditDebitType=1 then FeeAmount else 0 end)) lastloan  from FinVoucherFee,FinVoucher  where FinVoucher.VoucherID=FinVoucherFee.VoucherID and finvoucher.VOverFlag=1 "
        strsql &= "  and year(VoucherDate)='" & strYear & "' and MONTH(VoucherDate)='" & strMonth & "'  and FinFeeTypeNo=1136   and FinVoucherFee.VouObjectNo='" & Replace(VoucherObjNo, "'", "''") & "' group by FinFeeTypeNo,CreditDebitType,CurrencyType,VouObjectNo)b on a.closeFinitem =b.FinFeeTypeNo and  a.CloseObject =b.VouObjectNo  and  a.CloseCurrency =b.CurrencyType  and b.CreditDebitType =a.closefinitemdrtype"

        Dim okstep1 As DataTable = G_objService.DB_ExecSelectSQLTable(strsql & " where b.FinFeeTypeNo is not null", False)
        If okstep1.Rows.Count > 0 Then
            For i1 As Integer = 0 To okstep1.Rows.Count - 1
                Dim dtlaststeprow As DataRow = dtlaststep.NewRow
                dtlaststeprow("closeFinitem") = okstep1.Rows(i1).Item("closeFinitem")
                dtlaststeprow("CloseObject") = okstep1.Rows(i1).Item("CloseObject")
                dtlaststeprow("CloseCurrency") = GetCurr(Val(okstep1.Rows(i1).Item("CloseCurrency")))
                Dim skrmb As Decimal = 0
                ' Debit-positive, the mirror of item 2140. An opening row of direction 0 with a1
                ' 300 and a2 0, joined to month activity with lastborrow 80 and lastloan 0, gives
                ' 80 + 300 = 380, labelled 借. A zero balance is labelled 贷 here.
                skrmb = Val(okstep1.Rows(i1).Item("lastborrow")) - Val(okstep1.Rows(i1).Item("lastloan")) + (Val(okstep1.Rows(i1).Item("a1")) - Val(okstep1.Rows(i1).Item("a2")))
                If skrmb > 0 Then
                    dtlaststeprow("closefinitemdrtype") = Getcdt(0)
                Else
                    dtlaststeprow("closefinitemdrtype") = Getcdt(1)
                    skrmb = 0 - (skrmb)
                End If
                dtlaststeprow("YBJE") = skrmb
                dtlaststep.Rows.Add(dtlaststeprow)
            Next
        End If
        ' Openings of item 1136 without same-direction activity carry forward as a1 − a2.
        okstep1 = G_objService.DB_ExecSelectSQLTable(strsql & " where b.FinFeeTypeNo is  null", False)
        If okstep1.Rows.Count > 0 Then
            For i1 As Integer = 0 To okstep1.Rows.Count - 1
                Dim dtlaststeprow As DataRow = dtlaststep.NewRow
                dtlaststeprow("closeFinitem") = okstep1.Rows(i1).Item("closeFinitem")
                dtlaststeprow("CloseObject") = okstep1.Rows(i1).Item("CloseObject")
                dtlaststeprow("CloseCurrency") = GetCurr(Val(okstep1.Rows(i1).Item("CloseCurrency")))
                Dim skrmb As Decimal = 0
                skrmb = Val(okstep1.Rows(i1).Item("a1")) - Val(okstep1.Rows(i1).Item("a2"))
                If skrmb > 0 Then
                    dtlaststeprow("closefinitemdrtype") = Getcdt(0)
                Else
                    dtlaststeprow("closefinitemdrtype") = Getcdt(1)
                    skrmb = 0 - (skrmb)
                End If
                dtlaststeprow("YBJE") = skrmb
                dtlaststep.Rows.Add(dtlaststeprow)
            Next
        End If
        strsql = "select  * from(select  closeFinitem,CloseObject,CloseCurrency,closefinitemdrtype, sum(case when CloseFinItemDRType=0 then CloseFinOrgAmt else 0 end) a1,sum(case when CloseFinItemDRType=1 then CloseFinOrgAmt else 0 end) a2 from FinMonthlyCloseDetail where CloseObject='" & Replace(VoucherObjNo, "'", "''") & "' "
        strsql &= " and closeFinitem=1136  and CloseYear='" & year1 & "' and CloseMonth='" & Month1 & "'   group by CloseObject,CloseCurrency,CloseFinItem,closefinitemdrtype)a right join "
        strsql &= " (select  VouObjectNo,FinFeeTypeNo,CreditDebitType,CurrencyType,SUM(VouDebitFee) borrow, SUM((case when CreditDebitType=0 then FeeAmount else 0 end)) lastborrow,SUM(VouCreditFee) loan ,"
        strsql &= "  SUM((case when CreditDebitType=1 then FeeAmount else 0 end)) lastloan  from FinVoucherFee,FinVoucher  where FinVoucher.VoucherID=FinVoucherFee.VoucherID and finvoucher.VOverFlag=1 "
        strsql &= "  and year(VoucherDate)='" & strYear & "' and MONTH(VoucherDate)='" & strMonth & "'  and FinFeeTypeNo=1136   and FinVoucherFee.VouObjectNo='" & Replace(VoucherObjNo, "'", "''") & "' group by FinFeeTypeNo,CreditDebitType,CurrencyType,VouObjectNo)b on a.closeFinitem =b.FinFeeTypeNo and  a.CloseObject =b.VouObjectNo  and  a.CloseCurrency =b.CurrencyType  and b.CreditDebitType =a.closefinitemdrtype"
        ' Month activity of item 1136 with no opening of the same direction, balanced as
        ' lastborrow − lastloan.
        okstep1 = G_objService.DB_ExecSelectSQLTable(strsql & " where a.closeFinitem is  null", False)
        If okstep1.Rows.Count > 0 Then
            For i1 As Integer = 0 To okstep1.Rows.Count - 1
                Dim dtlaststeprow As DataRow = dtlaststep.NewRow
                dtlaststeprow("closeFinitem") = okstep1.Rows(i1).Item("FinFeeTypeNo")
                dtlaststeprow("CloseObject") = okstep1.Rows(i1).Item("VouObjectNo")
                dtlaststeprow("CloseCurrency") = GetCurr(Val(okstep1.Rows(i1).Item("CurrencyType")))
                Dim skrmb As Decimal = 0
                skrmb = Val(okstep1.Rows(i1).Item("lastborrow")) - Val(okstep1.Rows(i1).Item("lastloan"))
                If skrmb > 0 Then
                    dtlaststeprow("closefinitemdrtype") = Getcdt(0)
                Else
                    dtlaststeprow("closefinitemdrtype") = Getcdt(1)
                    skrmb = 0 - (skrmb)
                End If
                dtlaststeprow("YBJE") = skrmb
                dtlaststep.Rows.Add(dtlaststeprow)
            Next
        End If
        Return dtlaststep
    End Function
    ''' <summary>
    ''' Maps currency codes 0 to 15 to three-letter ISO codes for display. Any other value gives an
    ''' empty string, so an unmapped currency shows as blank in getAPAR's output.
    ''' </summary>
    Public Function GetCurr(ByVal lnum As Integer) As String
        Dim strback As String = ""
        Select Case lnum
            Case 0
                strback = "RMB"
            Case 1
                strback = "USD"
            Case 2
                strback = "HKD"
            Case 3
                strback = "EUR"
            Case 4
                strback = "JPY"
            Case 5
                strback = "GBP"
            Case 6
                strback = "AUD"
            Case 7
                strback = "SGD"
            Case 8
                strback = "TWD"
            Case 9
                strback = "CHF"
            Case 10
                strback = "SEK"
            Case 11
                strback = "DKK"
            Case 12
                strback = "CAD"
            Case 13
                strback = "ZAR"
            Case 14
                strback = "NZD"
            Case 15
                strback = "NOK"
        End Select
        Return strback
    End Function
    ''' <summary>
    ''' 0 gives 借 (debit), 1 gives 贷 (credit), and any other value an empty string.
    ''' </summary>
    Public Function Getcdt(ByVal lnum As Integer) As String
        Dim strback As String = ""
        Select Case lnum
            Case 0
                strback = "借"
            Case 1
                strback = "贷"
        End Select
        Return strback
    End Function
    ''' <summary>
    ''' Returns False when any voucher of type ltype is dated on a later day than LMyVouDate, and
    ''' puts the latest such date in the message. A voucher on the same day does not block, because
    ''' the comparison is a strict greater-than. Style 23 renders yyyy-mm-dd, so string order
    ''' matches date order. Every call writes the SQL to the debug log.
    ''' </summary>
    Public Function GetVouDate(ByVal LMyVouDate As Date, ByVal ltype As Integer) As Boolean
        Dim strsql As String = "select  top 1 Voucherdate  vdate from Finvoucher where VoucherType='" & ltype & "' and convert(varchar,Voucherdate,23) >'" & Format(LMyVouDate, "yyyy-MM-dd") & "' order by VoucherDate desc"
        Dim okstep As DataTable = G_objService.DB_ExecSelectSQLTable(strsql, False)
        G_objService.Sys_WriteDebug("bug", strsql)
        ' A null or empty result means no later voucher, and the date is accepted.
        If okstep IsNot Nothing Then
            If okstep.Rows.Count > 0 Then
                strErrorMsg = "录入时间小于系统之前的凭证时间，请录入时间不得小于" & Format(CDate(okstep.Rows(0).Item("vdate").ToString), "yyyy-MM-dd")
                Return False
            End If
        End If
        Return True

    End Function
    ''' <summary>
    ''' Copies a voucher and its entry lines into a new draft on this instance. It loads the source,
    ''' marks it new, sets type 2, and resets the date, the code and the finished and confirmed
    ''' stamps, then saves. The VoucherID read after SaveToDB is taken as the copy's ID. On failure
    ''' lNewVoucherID is left unchanged.
    ''' </summary>
    Public Function CopyFin(ByVal lMyVoucherID As Integer, ByRef lNewVoucherID As Integer) As Boolean '复制
        Dim strMyNewVoucherID As Integer = -1
        SetService(G_objService)
        LoadFromDB(lMyVoucherID)
        ObjStatus = SysConst.SysObjStatusConstants.ObjectStatusNew
        MakingDate = Now
        MakingPersonNo = G_objService.LG_GetParaStr(101)
        VoucherType = 2
        VoucherDate = "1900-01-01"
        VoucherCode = ""
        VOverFlag = 0
        VOverDate = "1900-01-01"
        VOverPersonNo = ""
        VConfirmFlag = 0
        VConfirmDate = "1900-01-01"
        VConfirmPersonNo = ""
        If SaveToDB() = False Then
            strErrorMsg = "复制数据加载失败"
            Return False
        End If
        ' After the save this instance represents the copy, so VoucherID now refers to the new
        ' voucher and not to lMyVoucherID.
        strMyNewVoucherID = VoucherID

        Dim finvouchercopy As New FinVoucherFee
        finvouchercopy.SetService(G_objService)
        Dim strsqlcopy As String = "select VoucherFeeID from finvoucherfee where voucherID=" & lMyVoucherID
        Dim tblcopy As DataTable = G_objService.DB_ExecSelectSQLTable(strsqlcopy, False)
        If tblcopy IsNot Nothing Then
            If tblcopy.Rows.Count > 0 Then
                For icopy As Integer = 0 To tblcopy.Rows.Count - 1
                    Dim lVoucherFeeID As Integer = Val(tblcopy.Rows(icopy)("VoucherFeeID").ToString)
                    ' One FinVoucherFee object is reused for every line. Each line is loaded,
                    ' marked new, pointed at the copy and saved. Line save results are not
                    ' checked, so the method returns True even if some lines were not copied.
                    finvouchercopy.LoadFromDB(lVoucherFeeID)
                    finvouchercopy.ObjStatus = SysConst.SysObjStatusConstants.ObjectStatusNew
                    finvouchercopy.VoucherID = strMyNewVoucherID
                    finvouchercopy.MakingDate = Now
                    finvouchercopy.MakingPersonNo = G_objService.LG_GetParaStr(101)
                    finvouchercopy.SaveToDB()
                Next
            End If
        End If
        lNewVoucherID = strMyNewVoucherID

        Return True

    End Function
    ''' <summary>
    ''' Returns True only when the voucher loads and is neither confirmed nor finished. On True,
    ''' this instance holds that voucher.
    ''' </summary>
    Public Function ISChange(ByVal lMyvoucherID As Integer) As Boolean
        SetService(G_objService)
        If LoadFromDB(lMyvoucherID) = False Then ''判断凭证是否被关
            strErrorMsg = "加载凭证错误！"
            Return False
        End If
        If VConfirmFlag = 1 Then
            strErrorMsg = "凭证已记账，无法新增或修改！"
            Return False
        End If
        If VOverFlag = 1 Then
            strErrorMsg = "凭证已完成，无法新增或修改！！"
            Return False
        End If
        Return True

    End Function
    ''' <summary>设置凭证的作废标志</summary>
    ''' <param name="lMyVoucherID">凭证ID</param>
    ''' <param name="lTransFlag">作废标志</param>
    ''' <returns>True False</returns>
    Public Function ToVoild(ByVal lMyVoucherID As Integer, Optional ByVal lTransFlag As Integer = 1) As Boolean
        ' Sets or clears the void flag on a voucher that is unconfirmed, unfinished and has no
        ' entry lines. Only operators in group '001' or a group containing BMS may do this.
        ' Afterwards it removes the voucher's write-offs and its bank-cash link. The cleanup runs
        ' whether lTransFlag is 1 or 0 and its results are not checked, so the method returns True
        ' once the flag is saved.
        If lMyVoucherID <= 0 Then
            strErrorMsg = "非有效凭证记录"
            Return False
        End If
        If lTransFlag <> 1 And lTransFlag <> 0 Then
            strErrorMsg = "作废标志的值为无效值"
            Return False
        End If
        If LoadFromDB(lMyVoucherID) = False Then
            strErrorMsg = "凭证数据加载出错"
            Return False
        End If
        If VConfirmFlag = 1 Then
            strErrorMsg = "凭证处于审核状态,不能作废"
            Return False
        End If
        If VOverFlag = 1 Then
            strErrorMsg = "凭证处于完成状态,不能作废"
            Return False
        End If
        Dim strSql1 As String = " select UserGroupNo from SysSetUserGroup where EmployeeNo ='" & Replace(G_objService.LG_GetParaStr(101), "'", "''") & "' and (UserGroupNo='001' or  UserGroupNo like '%BMS%' )"
        Dim rs As ADODB.Recordset = G_objService.DB_ExecSelectSQL(strSql1, False)
        If rs.EOF Then
            strErrorMsg = "对不起，你的权限不足无法作废，请联系财务作废！"
            Return False
        End If
        Dim tblMy As DataTable = G_objService.DB_ExecSelectSQLTable("select * from finvoucherfee where voucherID=" & lMyVoucherID, False)
        ' A voucher with entry lines is refused outright. Its lines must be deleted first, so only
        ' the write-off and bank-cash records remain to clean up below.
        If tblMy.Rows.Count > 0 Then
            strErrorMsg = "凭证已经存在分录,不能直接作废，请删除分录后再点击作废"
            Return False
        End If
        ' The state check comes after the permission and entry checks, so an operator lacking
        ' permission gets the permission message even when no change is needed.
        If TransFlag = lTransFlag Then
            strErrorMsg = "已处于当前状态,无需修改"
            Return False
        End If
        TransDate = Now()
        TransPersonNo = G_objService.LG_GetParaStr(101)
        TransFlag = lTransFlag
        If SaveToDB() = False Then
            strErrorMsg = MyBase.ErrorMessage
            Return False
        End If
        ''删除销账单据
        tblMy = G_objService.DB_ExecSelectSQLTable("select SysAccOverLog.AccOverLogID  from SysAccOverLog where SysAccOverLog.VoucherID=" & lMyVoucherID, False)
        ' Each deletion rebuilds the affected account and this voucher's total. DeleteOverItem
        ' reloads this instance through RecalculateFinVoucher, so VoucherCode in the bank log
        ' below is read after that reload. The ID text converts implicitly to the Integer
        ' parameter.
        If tblMy.Rows.Count > 0 Then
            For il = 0 To tblMy.Rows.Count - 1
                DeleteOverItem(tblMy.Rows(il).Item("AccOverLogID").ToString)
            Next
        End If


        ''取消银行流水
        Dim lBankCashID As Integer = 0
        ' Only the first BankCashID found is used. With none it stays 0: the delete then removes
        ' only rows with BankCashID 0 for this voucher, and the bank recalculation, ChangeOccany
        ' and the bank log still run with 0.
        tblMy = G_objService.DB_ExecSelectSQLTable("select  BankCashID from  FinBankCashDtl where VoucherID=" & lMyVoucherID, False)
        If tblMy.Rows.Count > 0 Then
            lBankCashID = Val(tblMy.Rows(0)(0).ToString)
        End If
        G_objService.DB_ExecUpdateSQL("delete FinBankCashDtl where BankCashID=" & lBankCashID & " and  voucherID=" & lMyVoucherID, False)
        Dim objFinBank As New FinBank
        objFinBank.SetService(G_objService)
        ' The bank-cash totals are recalculated after its detail row for this voucher has been
        ' deleted.
        objFinBank.RecalculateBankCash(lBankCashID)
        objFinBank.ChangeOccany(lBankCashID)
        objFinBank.FinBancashLog(G_objService, lBankCashID, "销账单作废，明细清空！作废销账流水：" & VoucherCode & "！")
        ' The voucher log reflects the requested flag value, 0 as N and 1 as Y.
        FinVouLog(G_objService, lMyVoucherID, "该凭证作废标志改为" & IIf(lTransFlag = 0, "N", "Y") & "！")

        Return True
    End Function

End Class
