' Builds and maintains check notes. It attaches SvcAccount rows to a note as SvcCheckNoteDetail
' rows, keeps the note's totals and each account's check or payment flags in step, and sets the
' note's ApplyFlag, CheckOverFlag, PrintFlag, FinishFlag and DeleteFlag. Many operations reload
' this same instance with LoadFromDB, change its inherited fields and write them back with
' SaveToDB, so one call replaces whatever note the object held before. Adding or removing a line
' follows a fixed order: the detail row is written first, then SvcAccount is stamped or cleared by
' SQL, then RecalculateAccount recomputes that account from all its detail rows, and last
' RecalculateCheckNote (or MakeCheckTotal on the older path) rebuilds the note's sums. Fee-based
' entry points first turn order fees into account IDs and then reuse the account-based ones, and
' failures are reported through strErrorMsg.
Imports AWSysBase.SysConst
Imports AWSysBase.BaseUtility
Imports ADODB
Imports System.Data
Imports Microsoft.VisualBasic
Imports System.Linq


''' <summary>
''' Inherited fields such as CheckStatus, the five state flags, the totals and CheckNoteID are
''' filled by LoadFromDB and persisted by SaveToDB, so the methods below work by mutating this
''' instance's loaded copy of one note.
''' </summary>
Public Class SvcCheckNote
    Inherits AWFMSMainBase.SvcCheckNote

    ''' <summary>
    ''' Set on failure paths and read through ErrorMessage. Nothing in this class resets it between
    ''' calls, and MakeAddFee appends row messages to whatever text it already holds.
    ''' </summary>
    Private strErrorMsg As String

    ''' <summary>
    ''' Returns this class's own message, or else the failure that the base class reports.
    ''' </summary>
    Public ReadOnly Property ErrorMessage As String
        Get
            ' String.IsNullOrEmpty treats the initial Nothing as empty, so until this class
            ' records a failure the base class's message is what callers see.
            Return If(String.IsNullOrEmpty(strErrorMsg), MyBase.ErrorMessage, strErrorMsg)
        End Get
    End Property


#Region "生成对账单操作"
    ''' <summary>
    ''' 生成对账单
    ''' </summary>
    ''' <param name="lMyCheckNoteID"></param>
    ''' <param name="lMyAccID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function MakeAddAcc(lMyCheckNoteID As Integer, lMyAccID As Integer) As Boolean
        ' The result stays False when the account cannot be loaded; in that case no message is
        ' written here, and only failures inside SubMakeAddAccToCheckNote fill strErrorMsg.
        Dim bln As Boolean = False
        Try
            Dim svc As New SvcAccount
            svc.SetService(G_objService)
            ' The loaded SvcAccount object is handed over whole, because the detail's currency,
            ' rate and open amount are read from its fields rather than queried again.
            If svc.LoadFromDB(lMyAccID) Then
                bln = SubMakeAddAccToCheckNote(lMyCheckNoteID, svc)
            End If
        Catch ex As Exception
            Throw ex
        End Try
        Return bln
    End Function

    ''' <summary>
    ''' 生成对账单
    ''' </summary>
    ''' <param name="lMyCheckNoteID"></param>
    ''' <param name="oMyAcc"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function SubMakeAddAccToCheckNote(lMyCheckNoteID As Integer, oMyAcc As SvcAccount) As Boolean
        Dim bln As Boolean = False
        Try
            Dim oDet As SvcCheckNoteDetail = New SvcCheckNoteDetail
            oDet.SetService(G_objService)
            ' Reloads this instance from the note ID so that the CheckStatus test below reads the
            ' stored note rather than whatever note the object held before.
            Me.LoadFromDB(lMyCheckNoteID)
            ' Any status above 0 blocks adding; only a status of 0 or below lets the account
            ' through. MakeCancel sets 20, so a voided note is refused here.
            If Me.CheckStatus > 0 Then
                strErrorMsg = "当前对账单的状态非初始,不能添加费用！"
                Return False
            End If

            ' A second account service is used only to recompute the account's checked amount
            ' after the link is written.
            Dim oAccSvc As SvcAccount = New SvcAccount
            oAccSvc.SetService(G_objService)

            ' ClearData followed by sysOSAdd makes the following SaveToDB insert a new detail row
            ' instead of updating one loaded earlier.
            oDet.ClearData(False)
            oDet.ObjStatus = SysObjStatusConstants.sysOSAdd
            oDet.AccountID = oMyAcc.AccountID
            oDet.CheckNoteID = lMyCheckNoteID
            oDet.CurrencyType = oMyAcc.CurrencyType
            ' A stored rate of 0 is read as 1, so an account with AccExchRate 0 gets a detail rate
            ' of 1, while 7.1 is kept as 7.1.
            oDet.ExchRate = IIf(oMyAcc.AccExchRate = 0, 1, oMyAcc.AccExchRate)
            ' Only the part not yet checked is put on the note: TotalFeeAmount 500 with
            ' CheckAmount 200 gives a detail amount of 300.
            oDet.FeeAmount = oMyAcc.TotalFeeAmount - oMyAcc.CheckAmount
            oDet.MakingDate = Now
            oDet.MakingPersonNo = G_objService.LG_GetParaStr(101)

            ' The detail is saved before anything else changes; if the save fails, the account
            ' keeps its old CheckNoteID and no totals are touched.
            If oDet.SaveToDB Then
                ' The account is bound to the note by direct SQL on SvcAccount.CheckNoteID;
                ' MakeAddAcc's string overload and MakeCancel filter on this column.
                Dim strSQL As String = "Update SvcAccount Set CheckNoteID=" & lMyCheckNoteID & " Where AccountID=" & oMyAcc.AccountID
                G_objService.DB_ExecUpdateSQL(strSQL, False)
                ' Runs after the update so that the just-saved detail is part of the recomputed
                ' checked amount.
                oAccSvc.MakeReCalculateCheckAmount(oDet.AccountID)
                ' MakeCheckTotal reloads this instance and rewrites the credit, debit and total
                ' fields from all of the note's details.
                MakeCheckTotal(lMyCheckNoteID)
                bln = True
            Else
                strErrorMsg = "SvcCheckNoteDetail保存出错！" & oDet.ErrorMessage
                G_objService.Sys_WriteDebug("AWFinMain.SvcCheckNote.MakeAddAccToCheckNote-2", strErrorMsg)
            End If

        Catch ex As Exception
            Throw ex
        End Try
        Return bln
    End Function

    ''' <summary>
    ''' 生成对账单
    ''' </summary>
    ''' <param name="lMyCheckNoteID"></param>
    ''' <param name="strAccIDs"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function MakeAddAcc(lMyCheckNoteID As Integer, strAccIDs As String) As Boolean
        ' This separate instance only tests that the note exists; this object is loaded again
        ' further down for the status check.
        Dim oMyCheckNote As SvcCheckNote = New SvcCheckNote
        oMyCheckNote.SetService(G_objService)
        Dim oMyCheckNoteDetail As SvcCheckNoteDetail = New SvcCheckNoteDetail
        oMyCheckNoteDetail.SetService(G_objService)

        If oMyCheckNote.LoadFromDB(lMyCheckNoteID) Then
            Dim lIdx As Integer
            Dim strSQL As String = ""
            ' Only items whose value comes out above 0 are kept. For "12,15" the loop builds " Or
            ' SvcAccount.AccountID=12 Or SvcAccount.AccountID=15".
            Dim iCount As Integer = G_objService.SB_SeperateGetCount(strAccIDs, ",")
            For lIdx = 1 To iCount
                Dim lAccountID As Integer = G_objService.SB_MyVal(G_objService.SB_SeperateGetItem(strAccIDs, lIdx, ","))
                If lAccountID > 0 Then
                    strSQL = strSQL & " Or SvcAccount.AccountID=" & lAccountID
                End If
            Next
            If strSQL.Length > 0 Then
                ' Right(len - 3) drops the leading " Or", so the example becomes " And (
                ' SvcAccount.AccountID=12 Or SvcAccount.AccountID=15)", ready to append to a WHERE
                ' clause.
                strSQL = " And (" & Right(strSQL, strSQL.Length - 3) & ")"
            End If
            ' When every item was 0 or below, no filter was built and the call stops before any
            ' row is written.
            If strSQL.Length = 0 Then
                strErrorMsg = "不可没有AccountID值!"
                Return False
            End If

            Me.LoadFromDB(lMyCheckNoteID)
            If Me.CheckStatus > 0 Then
                strErrorMsg = "当前对账单的状态非初始,不能添加费用！"
                Return False
            End If
            Dim strCheckNoteDetail As String = ""
            ' CheckNoteID<1 picks only accounts not bound to any note, so requested IDs that
            ' already sit on a note are passed over without a message.
            Dim strSelect As String = "Select AccountID,AccountObjectNo,CreditDebitType,AccountType,CurrencyType,TotalFeeAmount,CheckNoteID,AccExchRate,TotalFeeAmount,CheckAmount From SvcAccount Where CheckNoteID<1 " & strSQL
            Dim adoR As Recordset = New Recordset
            G_objService.DB_GetRecordSet(adoR, strSelect, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockReadOnly, -1)
            ' MoveFirst is issued only when the static cursor holds a row, which avoids moving on
            ' an empty recordset.
            If Not adoR.EOF Then adoR.MoveFirst()
            While Not adoR.EOF
                ' One detail object is reused for every row; ClearData plus sysOSAdd on each pass
                ' turns it back into a fresh insert.
                oMyCheckNoteDetail.ClearData(False)
                oMyCheckNoteDetail.ObjStatus = SysObjStatusConstants.sysOSAdd
                oMyCheckNoteDetail.AccountID = G_objService.SB_MyVal(adoR.Fields("AccountID").Value)
                oMyCheckNoteDetail.CheckNoteID = lMyCheckNoteID
                oMyCheckNoteDetail.CurrencyType = G_objService.SB_MyVal(adoR.Fields("CurrencyType").Value)
                ' The same zero-means-one rule as in SubMakeAddAccToCheckNote, applied to the
                ' queried AccExchRate.
                oMyCheckNoteDetail.ExchRate = IIf(G_objService.SB_MyVal(adoR.Fields("AccExchRate").Value) = 0, 1, G_objService.SB_MyVal(adoR.Fields("AccExchRate").Value))
                ' Open amount per account: TotalFeeAmount minus CheckAmount, e.g. 800 − 0 = 800
                ' for an account never checked.
                oMyCheckNoteDetail.FeeAmount = G_objService.SB_MyVal(adoR.Fields("TotalFeeAmount").Value) - G_objService.SB_MyVal(adoR.Fields("CheckAmount").Value)
                oMyCheckNoteDetail.MakingDate = Now
                oMyCheckNoteDetail.MakingPersonNo = G_objService.LG_GetParaStr(101)
                oMyCheckNoteDetail.SaveToDB()
                adoR.MoveNext()
            End While
            ' The binding update reuses the same CheckNoteID<1 filter, so it must run after the
            ' insert loop: run first, it would bind the accounts and the select would then find
            ' none.
            strCheckNoteDetail = "Update SvcAccount Set CheckNoteID=" & lMyCheckNoteID & " Where CheckNoteID<1 " & strSQL
            G_objService.DB_ExecUpdateSQL(strCheckNoteDetail, False)
            ' Totals are rebuilt once, after all details and bindings are in place.
            MakeCheckTotal(lMyCheckNoteID)
            Return True
        Else
            ' The note ID did not load, so nothing is added.
            strErrorMsg = "未找到符合条件的账单!"
            Return False
        End If
    End Function

    ''' <summary>
    ''' 生成对账单
    ''' </summary>
    ''' <param name="lMyCheckNoteID"></param>
    ''' <param name="lMyOrderFeeID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function MakeAddFee(lMyCheckNoteID As Integer, lMyOrderFeeID As Integer) As Boolean
        Dim bln As Boolean = False
        Try
            Dim svcFee As SvcOrderFee = New SvcOrderFee
            svcFee.SetService(G_objService)
            ' MakeFeeToAcc gives the fee's account ID. Only a positive result is passed on;
            ' otherwise the method returns False without a message.
            Dim lAccID As Integer = svcFee.MakeFeeToAcc(lMyOrderFeeID)

            If lAccID > 0 Then bln = MakeAddAcc(lMyCheckNoteID, lAccID)

        Catch ex As Exception
            Throw ex
        End Try
        Return bln
    End Function

    ''' <summary>
    ''' 生成对账单
    ''' </summary>
    ''' <param name="lMyCheckNoteID"></param>
    ''' <param name="strFeeIDs"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function MakeAddFee(lMyCheckNoteID As Integer, strFeeIDs As String) As Boolean

        Dim oMyFee As SvcOrderFee = New SvcOrderFee
        oMyFee.SetService(G_objService)
        Dim oMyCheckNote As SvcCheckNote = New SvcCheckNote
        oMyCheckNote.SetService(G_objService)

        ' A staging table of Int32 columns holds one row per requested fee, so that missing
        ' accounts can be created before deciding which rows to pass on.
        Dim oTable As DataTable = New DataTable
        oTable.Columns.Add("OrderFeeID", Type.GetType("System.Int32"))
        oTable.Columns.Add("AccountID", Type.GetType("System.Int32"))
        oTable.Columns.Add("OrderBillID", Type.GetType("System.Int32"))
        oTable.Columns.Add("CheckNoteID", Type.GetType("System.Int32"))

        ' An unknown note returns False without setting a message.
        If oMyCheckNote.LoadFromDB(lMyCheckNoteID) Then
            Dim lIdx As Integer
            Dim strSQL As String = ""
            Dim iCount As Integer = G_objService.SB_SeperateGetCount(strFeeIDs, ",")

            ' Builds the same " Or …" chain as the account overload, here over
            ' SvcOrderFee.OrderFeeID, and wraps it into " And (…)".
            For lIdx = 1 To iCount
                Dim lFeeID As Integer = G_objService.SB_MyVal(G_objService.SB_SeperateGetItem(strFeeIDs, lIdx, ","))
                If lFeeID > 0 Then
                    strSQL = strSQL & " Or SvcOrderFee.OrderFeeID=" & lFeeID
                End If
            Next

            If strSQL.Length > 0 Then
                strSQL = " And (" & Right(strSQL, strSQL.Length - 3) & ")"
            End If
            If strSQL.Length = 0 Then
                strErrorMsg = "不可没有FeeID值!"
                Return False
            End If

            Dim strCheckNoteDetail As String = ""
            ' A fee without an account row comes along too, so that one is made for it below.
            strSQL = "Select SvcOrderFee.OrderFeeID,SvcOrderFee.AccountID,SvcAccount.CheckNoteID,SvcOrderFee.OrderBillID From SvcOrderFee Left Join SvcAccount On SvcOrderFee.AccountID=SvcAccount.AccountID Where 1=1 " & strSQL
            Dim aRS As Recordset = G_objService.DB_ExecSelectSQL(strSQL, False)

            While Not aRS.EOF
                Dim acc As DataRow = oTable.NewRow
                acc("OrderFeeID") = G_objService.SB_MyVal(aRS.Fields("OrderFeeID").Value)
                acc("AccountID") = G_objService.SB_MyVal(aRS.Fields("AccountID").Value)
                acc("OrderBillID") = G_objService.SB_MyVal(aRS.Fields("OrderBillID").Value)
                acc("CheckNoteID") = G_objService.SB_MyVal(aRS.Fields("CheckNoteID").Value)
                ' Only a negative AccountID counts as missing; a fee with an order bill then gets
                ' an account from MakeFeeToAcc. An ID of 0 is left as it is and then fails the >0
                ' test below.
                If acc("AccountID") < 0 Then
                    If acc("OrderBillID") > 0 Then
                        Dim lAccID As Integer = oMyFee.MakeFeeToAcc(aRS.Fields("OrderFeeID").Value)
                        If lAccID > 0 Then
                            acc("AccountID") = lAccID
                        End If
                    End If
                End If
                oTable.Rows.Add(acc)
                aRS.MoveNext()
            End While
            Dim row As Integer = 0
            Dim strA As String = ""
            ' A row is passed on when it has an account and that account is not yet on a note
            ' (CheckNoteID below 1). For other rows a message is added that quotes lIdx, the
            ' zero-based row index, so the second fee is reported as 第1.
            For lIdx = 0 To oTable.Rows.Count - 1
                If oTable.Rows(lIdx)("AccountID") > 0 And oTable.Rows(lIdx)("CheckNoteID") < 1 Then
                    strA = strA & oTable.Rows(lIdx)("AccountID") & ","
                    row = row + 1
                Else
                    If oTable.Rows(lIdx)("CheckNoteID") > 0 Then
                        strErrorMsg = strErrorMsg & "第" & lIdx & "行已生成过对账单!<BR>"
                    End If
                    If oTable.Rows(lIdx)("OrderBillID") > 0 Then
                        strErrorMsg = strErrorMsg & "第" & lIdx & "没有对应托单!<BR>"
                    End If
                End If
            Next
            If strA.Length > 0 Then
                ' Drops the trailing comma, turning "12,15," into "12,15" for the string overload
                ' of MakeAddAcc, which filters on CheckNoteID<1 again.
                strA = Left(strA, strA.Length - 1)
                Return MakeAddAcc(lMyCheckNoteID, strA)
            End If
            ' No row qualified; the messages collected above stay in strErrorMsg.
            Return False
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' 重新计算账单总额
    ''' </summary>
    ''' <param name="lMyCheckNoteID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function MakeCheckTotal(lMyCheckNoteID As Integer) As Boolean
        Dim bln As Boolean = False
        ' Note IDs of 0 or below are rejected before any database work.
        If lMyCheckNoteID <= 0 Then
            Return False
        End If
        Try
            If Me.LoadFromDB(lMyCheckNoteID) Then
                Dim strSQLOneAc As String = ""
                ' Both sums weight each detail by its own rate (FeeAmount × ExchRate) and split by
                ' the account's CreditDebitType: 0 goes to Credit, 1 to Debit, and any other type
                ' goes to neither.
                strSQLOneAc = "select SUM(Case when SvcAccount.CreditDebitType=0 then SvcCheckNoteDetail.FeeAmount *SvcCheckNoteDetail.ExchRate else 0 end) as Credit,"
                strSQLOneAc = strSQLOneAc & " sum(Case when SvcAccount.CreditDebitType=1 then  SvcCheckNoteDetail.FeeAmount *SvcCheckNoteDetail.ExchRate else 0 end) as Debit"
                strSQLOneAc = strSQLOneAc & " from SvcCheckNoteDetail "
                strSQLOneAc = strSQLOneAc & " inner join SvcAccount on SvcAccount.AccountID =SvcCheckNoteDetail.AccountID"
                strSQLOneAc = strSQLOneAc & " where SvcCheckNoteDetail.CheckNoteID=" & lMyCheckNoteID
                Dim aRS As Recordset = G_objService.DB_ExecSelectSQL(strSQLOneAc, False)
                ' An aggregate without GROUP BY returns one row even when the note has no details,
                ' with NULL in both sums.
                If Not aRS.EOF Then
                    Me.ChkTotalCreditRMB = G_objService.SB_MyVal(aRS.Fields("Credit").Value)
                    Me.ChkTotalDebitRMB = G_objService.SB_MyVal(aRS.Fields("Debit").Value)
                End If
                ' Net amount in note currency: Debit 1000, Credit 300 and ChkExchRate 7 give (1000
                ' − 300) / 7 = 100. A ChkExchRate of 0 is treated as 1.
                Me.ChkTotalAmount = (Me.ChkTotalDebitRMB - Me.ChkTotalCreditRMB) / (IIf(Me.ChkExchRate = 0, 1, Me.ChkExchRate))

                ' For notes whose ChkCdtDbtType is 0 the sign is flipped, so the example above is
                ' stored as −100.
                If Me.ChkCdtDbtType = 0 Then
                    Me.ChkTotalAmount = Me.ChkTotalAmount * -1
                End If
                If Me.SaveToDB Then
                    bln = True
                Else
                    strErrorMsg = "SvcCheckNote保存出错了" & MyBase.ErrorMessage
                    G_objService.Sys_WriteDebug("AWFinMain.SvcCheckNote.MakeReCalculateCheckNote", strErrorMsg)
                End If
            Else
                strErrorMsg = "SvcCheckNote加载出错了" & MyBase.ErrorMessage
                G_objService.Sys_WriteDebug("AWFinMain.SvcCheckNote.MakeReCalculateCheckNote", strErrorMsg)
            End If

        Catch ex As Exception
            Throw ex
        End Try
        Return bln
    End Function


    ''' <summary>
    ''' 生成空的对账单
    ''' </summary>
    ''' <param name="strMyAccIDs"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function MakeFromAcc(strMyAccIDs As String) As Boolean
        Dim bln As Boolean = False
        Try
            ' Starts a blank note: ClearData then sysOSAdd makes SaveToDB insert it, and the
            ' CheckNoteID it then holds is what the account lines are added to.
            Me.ClearData(False)
            Me.ObjStatus = SysObjStatusConstants.sysOSAdd
            If Me.SaveToDB Then
                Dim aryA As String() = strMyAccIDs.Split(New Char() {","}, StringSplitOptions.RemoveEmptyEntries)
                For Each strA As String In aryA
                    ' Each pass hands the full list to MakeAddAcc. Because that method selects
                    ' only accounts with CheckNoteID<1, the accounts bound on the first pass are
                    ' not picked up again on later passes.
                    Me.MakeAddAcc(Me.CheckNoteID, strMyAccIDs)
                Next
                ' Returns True once the blank note is saved; MakeAddAcc's own result does not
                ' change it.
                bln = True
            End If
        Catch ex As Exception
            Throw ex
        End Try
        Return bln
    End Function

    ''' <summary>
    ''' 生成空的对账单
    ''' </summary>
    ''' <param name="strMyOrderFeeIDs"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function MakeFromFee(strMyOrderFeeIDs As String) As Boolean
        Dim bln As Boolean = False
        Try
            Dim svcFee As SvcOrderFee = New SvcOrderFee
            svcFee.SetService(G_objService)
            Dim aryA As String() = strMyOrderFeeIDs.Split(New Char() {","}, StringSplitOptions.RemoveEmptyEntries)

            Dim strA As String = ""
            For Each strB As String In aryA
                ' For each fee, the existing account is used if AccountID is positive; otherwise
                ' MakeFeeToAcc creates one and its ID is used.
                svcFee.LoadFromDB(G_objService.SB_MyVal(strB))
                Dim lAccID As Integer = -1
                If svcFee.AccountID <= 0 Then
                    lAccID = svcFee.MakeFeeToAcc(svcFee.OrderFeeID)
                Else
                    lAccID = svcFee.AccountID
                End If
                ' Joins IDs with commas and no leading separator: account 40 for the first fee and
                ' a new account 41 for the second give "40,41". A non-positive ID in the list is
                ' later skipped by MakeAddAcc.
                strA = strA & IIf(strA = "", lAccID, "," & lAccID)
            Next
            If MakeFromAcc(strA) Then
                bln = True
            End If
        Catch ex As Exception
            Throw ex
        End Try
        Return bln
    End Function


    ''' <summary>
    ''' 对账单作废
    ''' </summary>
    ''' <param name="lMyCheckNoteID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function MakeCancel(lMyCheckNoteID As Integer) As Boolean
        Dim bln As Boolean = False
        Try
            If Me.LoadFromDB(lMyCheckNoteID) Then
                ' Sets status 20. Any value above 0 makes the CheckStatus checks in the MakeAddAcc
                ' paths refuse further additions to this note.
                Me.CheckStatus = 20
                ' Appends a line to the note text with the parameter-101 string and a yyyy-MM-dd
                ' HH:mm:ss timestamp, keeping earlier text.
                Me.CheckNote = Me.CheckNote & vbCrLf & "作废人:" & G_objService.LG_GetParaStr(101) & " 作废时间：" & Now.ToString("yyyy-MM-dd HH:mm:ss")
                Dim strSql As String = ""
                strSql = "select SvcCheckNoteDetail.AccountID from SvcCheckNoteDetail where SvcCheckNoteDetail.CheckNoteID=" & lMyCheckNoteID
                Dim oMyRecordset As Recordset
                oMyRecordset = G_objService.DB_ExecSelectSQL(strSql, False)
                Dim aryA As String() = Nothing
                If Not oMyRecordset.EOF Then
                    ' GetString with "," as both column and row delimiter flattens the one-column
                    ' result: account rows 12 and 15 give "12,15,", and RemoveEmptyEntries drops
                    ' the empty tail, leaving {"12","15"}.
                    aryA = oMyRecordset.GetString(StringFormatEnum.adClipString, -1, ",", ",").Split(New Char() {","}, StringSplitOptions.RemoveEmptyEntries)

                End If

                ' Account IDs are read above, before this update, because afterwards the details
                ' no longer point at them. The recalculation below must run after the update so
                ' the detached amounts drop out of each account's sum. The accounts leave the note,
                ' so another note can take them.
                G_objService.DB_ExecUpdateSQL("update SvcCheckNoteDetail set AccountID=-1 where SvcCheckNoteDetail.CheckNoteID=" & lMyCheckNoteID, False)
                G_objService.DB_ExecUpdateSQL("update SvcAccount set CheckNoteID=-1 where CheckNoteID=" & lMyCheckNoteID, False)
                Dim oMyAcc As SvcAccount = New SvcAccount
                oMyAcc.SetService(G_objService)
                If aryA IsNot Nothing Then
                    ' Each account that was on the note gets its checked amount recomputed;
                    ' SB_MyVal then Convert.ToInt32 turn the split strings back into IDs.
                    aryA.ToList.ForEach(Function(x) oMyAcc.MakeReCalculateCheckAmount(Convert.ToInt32(G_objService.SB_MyVal(x))))
                End If

                ' Writes status 20 and the extended note text. The method reports True once the
                ' note has loaded.
                Me.SaveToDB()
                bln = True
            Else
                strErrorMsg = "SvcCheckNote加载出错" & MyBase.ErrorMessage
                G_objService.Sys_WriteDebug("AWFinMain.SvcCheckNote.MakeCheckNoteCancel", MyBase.ErrorMessage)
            End If
        Catch ex As Exception
            Throw ex
        End Try
        Return bln
    End Function
#End Region

#Region "生成对账单相关操作"

    '添加费用到对账单
    Public Function AddAccItemToCheckNote(lMyCheckNoteID As Integer, lMyAccountID As Integer) As Boolean
        '检查账单状态

        If Not LoadFromDB(lMyCheckNoteID) Then
            ' Each gate below returns with its own message, so the caller sees which condition
            ' stopped the add.
            strErrorMsg = "数据加载失败!"
            Return False
        End If

        ' Flags are tested in a fixed order and only the value 1 blocks, so the first flag equal
        ' to 1 picks the message.
        If ApplyFlag = 1 Then
            strErrorMsg = "已申请通过,不能新增费用明细!"
            Return False
        End If
        If CheckOverFlag = 1 Then
            strErrorMsg = "已审核通过,不能新增费用明细!"
            Return False
        End If
        If DeleteFlag = 1 Then
            strErrorMsg = "已作废,不能新增费用明细!"
            Return False
        End If
        If PrintFlag = 1 Then
            strErrorMsg = "已打印,不能新增费用明细!"
            Return False
        End If
        If FinishFlag = 1 Then
            strErrorMsg = "已完成,不能新增费用明细!"
            Return False
        End If

        Dim svcFinFee As FinFee = New FinFee
        svcFinFee.SetService(G_objService)
        ' FinFee is located through the account, and its Obj_Acc carries the account fields used
        ' below.
        If Not svcFinFee.LoadFromDBByAccount(lMyAccountID) Then
            strErrorMsg = "费用信息加载失败!" & svcFinFee.ErrorMessage
            Return False
        End If

        ' Unconfirmed accounts are refused here, before any detail is written.
        If svcFinFee.Obj_Acc.ConfirmFlag = 0 Then
            strErrorMsg = "未确认费用，不能新增费用明细"
            Return False
        End If

        ' Type 0 notes refuse an account already marked CheckFlag 1. Other types refuse only
        ' PayFlag 2, so an account with PayFlag 1 can be applied again for its remainder.
        If Me.CheckNoteType = 0 Then
            '应收对账
            If svcFinFee.Obj_Acc.CheckFlag = 1 Then
                strErrorMsg = "费用已经添加到对账单,不能重复使用费用！"
                Return False
            End If
        Else
            '应付申请
            If svcFinFee.Obj_Acc.PayFlag = 2 Then
                strErrorMsg = "费用已全部添加到了付款申请单中,不能重复使用费用！"
                Return False
            End If
        End If
        Dim oCheckNoteDetail As SvcCheckNoteDetail = New SvcCheckNoteDetail
        oCheckNoteDetail.SetService(G_objService)

        oCheckNoteDetail.AccountID = lMyAccountID
        oCheckNoteDetail.CheckNoteID = lMyCheckNoteID
        oCheckNoteDetail.CurrencyType = svcFinFee.Obj_Acc.CurrencyType
        ' The rate converts from the account currency to the note's ChkCurrType, looked up for the
        ' current time and the note's department.
        oCheckNoteDetail.ExchRate = FinFee.GetExchRate(G_objService, Me.ChkCurrType, svcFinFee.Obj_Acc.CurrencyType, Now, Me.DepartmentNo)
        oCheckNoteDetail.MakingDate = Now
        oCheckNoteDetail.MakingPersonNo = G_objService.LG_GetParaStr(101)
        ' Type 0 takes the full fee; other types take only what is left, so total 1000 with 400
        ' already paid adds a line of 600.
        If Me.CheckNoteType = 0 Then
            oCheckNoteDetail.FeeAmount = svcFinFee.Obj_Acc.TotalFeeAmount
        Else
            oCheckNoteDetail.FeeAmount = svcFinFee.Obj_Acc.TotalFeeAmount - svcFinFee.Obj_Acc.PaidAmount
        End If

        If Not oCheckNoteDetail.SaveToDB Then
            strErrorMsg = "明细数据保存失败！"
            Return False
        End If

        '自动确认处理
        If svcFinFee.Obj_Acc.ConfirmFlag = 0 Then
            svcFinFee.Obj_Acc.ConfirmFlag = 1
            svcFinFee.Obj_Acc.ConfirmDate = Now
            svcFinFee.Obj_Acc.ConfirmPersonNo = G_objService.LG_GetParaStr(101)
            If Not svcFinFee.SaveToDB Then
                strErrorMsg = "费用自动确认失败！"
                Return False
            End If
        End If
        If Me.CheckNoteType = 0 Then
            ' The UPDATE…FROM join reaches the account only through the detail just saved, so it
            ' must run after that save. It copies the note's CheckNoteCode and CheckNoteFlowCode
            ' into FeeChkCode and CHKNumber, marks the account confirmed, and doubles quotes in
            ' the parameter-101 string.
            G_objService.DB_ExecUpdateSQL("update SvcAccount set FeeChkCode= SvcCheckNote.CheckNoteCode,CHKNumber=SvcCheckNote.CheckNoteFlowCode,ConfirmFlag=1,ConfirmPersonNo='" & Replace(G_objService.LG_GetParaStr(101), "'", "''") & "',ConfirmDate='" & Format(Now, "yyyy-MM-dd HH:mm:ss") & "' from SvcCheckNote,SvcCheckNoteDetail ,SvcAccount where SvcCheckNote.CheckNoteID =SvcCheckNoteDetail.CheckNoteID and SvcAccount.AccountID =SvcCheckNoteDetail.AccountID and CheckNoteType=0 and SvcAccount.AccountID=" & lMyAccountID, False)

        Else
            ' Non-zero note types write the same codes into the FeeAPACode and APANumber columns
            ' instead.
            G_objService.DB_ExecUpdateSQL("update SvcAccount set FeeAPACode= SvcCheckNote.CheckNoteCode,APANumber=SvcCheckNote.CheckNoteFlowCode from SvcCheckNote,SvcCheckNoteDetail ,SvcAccount where SvcCheckNote.CheckNoteID =SvcCheckNoteDetail.CheckNoteID and SvcAccount.AccountID =SvcCheckNoteDetail.AccountID and CheckNoteType=" & Me.CheckNoteType & " and SvcAccount.AccountID=" & lMyAccountID, False)
        End If
        SysAccLog.CheckNoteLog(G_objService, Me.CheckNoteID, "添加费用明细 费用ID" & oCheckNoteDetail.AccountID)

        ' The account is recomputed before the note so that its flags reflect every detail row,
        ' including the one just added.
        If Not RecalculateAccount(lMyCheckNoteID, lMyAccountID, Me.CheckNoteType) Then
            Return False
        End If

        ' RecalculateCheckNote reloads this instance and returns False without saving if any state
        ' flag is 1.
        If Not RecalculateCheckNote(lMyCheckNoteID) Then
            G_objService.Sys_WriteDebug("收付标志修改错误！", lMyCheckNoteID)
            Return False
        End If

        Return True

    End Function


    '删除费用明细
    Public Function DeleteAccItemFromCheckNote(lMyCheckNoteID As Integer, lMyCheckNoteDetailID As Integer) As Boolean
        '检查账单状态

        If Not LoadFromDB(lMyCheckNoteID) Then
            strErrorMsg = "数据加载失败!"
            Return False
        End If

        If ApplyFlag = 1 Then
            strErrorMsg = "已申请通过,不能移除费用明细!"
            Return False
        End If
        If CheckOverFlag = 1 Then
            strErrorMsg = "已审核通过,不能移除费用明细!"
            Return False
        End If
        If DeleteFlag = 1 Then
            strErrorMsg = "已作废,不能移除费用明细!"
            Return False
        End If
        If PrintFlag = 1 Then
            strErrorMsg = "已打印,不能移除费用明细!"
            Return False
        End If
        If FinishFlag = 1 Then
            strErrorMsg = "已完成,不能移除费用明细!"
            Return False
        End If

        Dim oAccSvc As SvcCheckNoteDetail = New SvcCheckNoteDetail
        oAccSvc.SetService(G_objService)

        Dim lAccountID As Integer = -1
        ' The detail is loaded first to learn which account it belongs to, since that ID is needed
        ' after the row is deleted.
        If Not oAccSvc.LoadFromDB(lMyCheckNoteDetailID) Then
            strErrorMsg = "明细数据加载失败！"
            Return False
        Else
            lAccountID = oAccSvc.AccountID
        End If

        '检查是否处于不允许删除费用的状态
        Dim svcAcc As SvcAccount = New SvcAccount
        svcAcc.SetService(G_objService)
        If Not svcAcc.LoadFromDB(lAccountID) Then
            strErrorMsg = svcAcc.ErrorMessage
            Return False
        End If

        ' The account-state checks below apply only to type 0 notes; other types skip straight to
        ' the delete.
        If Me.CheckNoteType = 0 Then
            '开票以后不能删除费用
            If svcAcc.InvoID > 0 And Me.InnerType = 170 Then
                strErrorMsg = "已开票不允许移除费用"
                Return False
            End If
            '如果是应收费用检查是否已锁费
            If Me.ChkCdtDbtType = 1 Then
                ' 1900-01-01 serves as the empty date in this class (RecalculateAccount writes it
                ' when clearing CheckDate), so any later LockFeeDate counts as locked.
                If svcAcc.LockFeeDate > CDate("1900-01-01") Then
                    strErrorMsg = "已锁费不允许移除费用"
                    Return False
                End If
            End If

            If svcAcc.OverFlag = 1 Then
                strErrorMsg = "已销账不允许移除费用"
                Return False
            End If
            If svcAcc.FinOverFlag = 1 Then
                strErrorMsg = "已过账不允许移除费用"
                Return False
            End If
        End If

        ' Deleting before the recalculation below means the removed amount is no longer in the
        ' account's detail sum.
        If Not oAccSvc.Delete(lMyCheckNoteDetailID) Then
            strErrorMsg = oAccSvc.ErrorMessage
            Return False
        End If
        If Me.CheckNoteType = 0 Then
            ' Clears the codes that AddAccItemToCheckNote copied into the account, choosing the
            ' column pair by note type.
            G_objService.DB_ExecUpdateSQL("update SvcAccount set FeeChkCode='',CHKNumber='' where  SvcAccount.AccountID=" & lAccountID, False)
        Else
            G_objService.DB_ExecUpdateSQL("update SvcAccount set FeeAPACode= '',APANumber='' where SvcAccount.AccountID=" & lAccountID, False)
        End If

        SysAccLog.CheckNoteLog(G_objService, Me.CheckNoteID, "移除费用明细 费用ID" & lAccountID)

        ' Same order as when adding: account flags first, then the note totals.
        If Not RecalculateAccount(lMyCheckNoteID, lAccountID, Me.CheckNoteType) Then
            Return False
        End If
        If Not RecalculateCheckNote(lMyCheckNoteID) Then
            Return False
        End If

        Return True
    End Function

    '重新计算账单金额
    Public Function RecalculateCheckNote(lMyCheckNoteID As Integer, Optional lChangeDirectFlag As Integer = 0) As Boolean

        '检查账单状态

        If Not LoadFromDB(lMyCheckNoteID) Then
            strErrorMsg = "数据加载失败!"
            Return False
        End If
        ' Once any state flag is 1 the method returns False with no message and leaves the stored
        ' totals as they are.
        If ApplyFlag = 1 Then Return False
        If CheckOverFlag = 1 Then Return False
        If DeleteFlag = 1 Then Return False
        If PrintFlag = 1 Then Return False
        If FinishFlag = 1 Then Return False

        Dim strSql As String = ""

        ' Each detail gives its raw FeeAmount, the rate-weighted fee (NULL becomes 0) and its
        ' account's CreditDebitType.
        strSql = strSql & " Select SvcCheckNoteDetail.FeeAmount,isnull(SvcCheckNoteDetail.FeeAmount*SvcCheckNoteDetail.ExchRate,0) as fee,SvcAccount.CreditDebitType  from SvcCheckNoteDetail "
        strSql = strSql & " inner join SvcAccount on SvcAccount.AccountID = SvcCheckNoteDetail.AccountID "
        strSql = strSql & " where SvcCheckNoteDetail.CheckNoteID=" & lMyCheckNoteID

        Dim dt As DataTable = G_objService.DB_ExecSelectSQLTable(strSql, False)

        ' The rate-weighted sums: ChkTotalCreditRMB over rows of type 0, ChkTotalDebitRMB over
        ' rows of type 1.
        ChkTotalCreditRMB = (From r In dt Where r("CreditDebitType") = 0 Select r.Field(Of Decimal)("fee")).Sum
        ChkTotalDebitRMB = (From r In dt Where r("CreditDebitType") = 1 Select r.Field(Of Decimal)("fee")).Sum

        ' The raw, unweighted sums: dDebitAmount collects type 0 rows and dCreditAmount type 1
        ' rows, the reverse pairing of the names above.
        Dim dDebitAmount As Decimal = (From r In dt Where r("CreditDebitType") = 0 Select r.Field(Of Decimal)("FeeAmount")).Sum
        Dim dCreditAmount As Decimal = (From r In dt Where r("CreditDebitType") = 1 Select r.Field(Of Decimal)("FeeAmount")).Sum

        If Me.CheckNoteType = 0 Then
            ' When both weighted sides are non-zero, the larger side sets the direction: Credit
            ' 800 and Debit 300 give type 0 and an amount of 500. Equal sides give 0, which is not
            ' above 0, so type 1.
            If Val(ChkTotalCreditRMB) <> 0 And Val(ChkTotalDebitRMB) <> 0 Then
                If ChkTotalCreditRMB - ChkTotalDebitRMB > 0 Then
                    ChkCdtDbtType = 0
                Else
                    ChkCdtDbtType = 1
                End If
                ' ChkCurrType 0 uses the rate-weighted difference; any other currency type uses
                ' the difference of the raw amounts.
                If Me.ChkCurrType = 0 Then
                    ChkTotalAmount = Math.Abs(ChkTotalCreditRMB - ChkTotalDebitRMB)
                Else
                    ChkTotalAmount = Math.Abs(dDebitAmount - dCreditAmount)
                End If
            Else
                ' With only one non-zero side, the first row's CreditDebitType fixes the
                ' direction. With no rows at all, ChkCdtDbtType and ChkTotalAmount keep their
                ' loaded values.
                If dt.Rows.Count > 0 Then
                    If Val(dt.Rows(0)("CreditDebitType").ToString) = 0 Then
                        ChkCdtDbtType = 0
                        If Me.ChkCurrType = 0 Then
                            ChkTotalAmount = Math.Abs(ChkTotalCreditRMB)
                        Else
                            ChkTotalAmount = Math.Abs(dDebitAmount)
                        End If
                    Else
                        ChkCdtDbtType = 1
                        If Me.ChkCurrType = 0 Then
                            ChkTotalAmount = Math.Abs(ChkTotalDebitRMB)
                        Else
                            ChkTotalAmount = Math.Abs(dCreditAmount)
                        End If
                    End If
                End If
            End If
        Else
            ' Non-zero note types always use direction 0 and store the signed weighted difference
            ' without taking the absolute value.
            ChkCdtDbtType = 0
            ChkTotalAmount = ChkTotalCreditRMB - ChkTotalDebitRMB
        End If

        If Not SaveToDB() Then
            strErrorMsg = "信息保存失败！"
            Return False
        Else
            Return True
        End If

    End Function

    '重新计算费用的对账/付款申请状态
    Public Function RecalculateAccount(lMyCheckNoteID As Integer, lMyAccountID As Integer, Optional lMyCheckNoteType As Integer = 0) As Boolean
        Dim svcAcc As SvcAccount = New SvcAccount
        svcAcc.SetService(G_objService)

        ' Non-positive IDs, such as details detached to −1, are accepted as done without loading
        ' anything.
        If lMyAccountID <= 0 Then
            Return True
        End If

        If Not svcAcc.LoadFromDB(lMyAccountID) Then
            strErrorMsg = "费用数据加载失败！"
            Return False
        End If

        Dim strSql As String = ""
        ' Filters sit in the ON clauses, so the sum and count cover this account's details on
        ' notes of the requested type only. The aggregate yields one row even when nothing
        ' matches.
        strSql = strSql & " select isnull(sum(SvcCheckNoteDetail.FeeAmount),0) as FeeAmount,isnull(count(SvcCheckNoteDetail.CheckNoteDetailID),0) as cNoteDetail  from SvcCheckNoteDetail "
        strSql = strSql & " inner join SvcCheckNote on SvcCheckNote.CheckNoteID =SvcCheckNoteDetail.CheckNoteID "
        strSql = strSql & " and SvcCheckNote.CheckNoteType =" & lMyCheckNoteType
        strSql = strSql & " inner join SvcAccount on SvcAccount.AccountID = SvcCheckNoteDetail.AccountID "
        strSql = strSql & " and SvcAccount.AccountID =" & lMyAccountID

        Dim dAmount As Decimal = 0
        Dim lDetailCount As Integer = 0
        Dim dt As DataTable = G_objService.DB_ExecSelectSQLTable(strSql, False)
        If dt IsNot Nothing Then
            If dt.Rows.Count > 0 Then
                dAmount = G_objService.SB_MyVal(dt.Rows(0)("FeeAmount"))
                lDetailCount = G_objService.SB_MyVal(dt.Rows(0)("cNoteDetail"))
            End If
        End If

        If lMyCheckNoteType = 0 Then
            '对账金额等于费用金额时标记为已对账
            If dAmount = svcAcc.TotalFeeAmount Then
                svcAcc.CheckFlag = 1
                svcAcc.CheckPersonNo = G_objService.LG_GetParaStr(101)
                svcAcc.CheckDate = Now
                If svcAcc.ConfirmFlag = 0 Then
                    svcAcc.ConfirmFlag = 1
                    svcAcc.ConfirmDate = Now
                    svcAcc.ConfirmPersonNo = G_objService.LG_GetParaStr(101)
                End If
            Else
                svcAcc.CheckFlag = 0
                svcAcc.CheckPersonNo = ""
                svcAcc.CheckDate = CDate("1900-01-01")
            End If
            ' With no details and a zero total, the sum 0 equals the total 0 and would count as
            ' checked; this resets it to unchecked.
            If lDetailCount = 0 And svcAcc.TotalFeeAmount = 0 Then
                svcAcc.CheckFlag = 0
                svcAcc.CheckPersonNo = ""
                svcAcc.CheckDate = CDate("1900-01-01")
            End If
        Else
            '付款申请金额
            svcAcc.PaidAmount = dAmount
            If svcAcc.PaidAmount <> 0 Then
                If svcAcc.PaidAmount = svcAcc.TotalFeeAmount Then
                    svcAcc.PayFlag = 2
                Else
                    svcAcc.PayFlag = 1
                End If
            Else
                svcAcc.PayFlag = 0
            End If
            svcAcc.PayPersonNo = G_objService.LG_GetParaStr(101)
            svcAcc.PayDate = Now
        End If

        If Not svcAcc.SaveToDB Then
            strErrorMsg = svcAcc.ErrorMessage
            Return False
        Else
            Return True
        End If
    End Function


    ''' <summary>
    ''' 将其他类型对账单和应收对账单进行关联
    ''' </summary>
    ''' <param name="lMyChkNotID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function JumpChkPayMent(lMyChkNotID As Integer) As Integer
        ' Returns the ID of a type 1 note that already shares an account with the given type 0
        ' note, or builds one. The result is −1 when the source does not load or the new note does
        ' not save, and 0 when its totals cannot be recalculated.
        Dim AccNote As SvcCheckNote = New SvcCheckNote
        AccNote.SetService(G_objService)

        Dim AccPayment As SvcCheckNote = New SvcCheckNote
        AccPayment.SetService(G_objService)

        Dim lid As Integer = -1
        Dim strSql As String = ""
        ' Top 1 over type 1 notes whose details use any account found on the given note's type 0
        ' details; if the given note is not type 0 the inner list is empty and nothing matches.
        strSql = "select Top 1 SvcCheckNote.CheckNoteID  from SvcCheckNote"
        strSql = strSql & "  inner join SvcCheckNoteDetail on SvcCheckNote.CheckNoteID=SvcCheckNoteDetail.CheckNoteID"
        strSql = strSql & "  And SvcCheckNote.CheckNoteType=1"
        strSql = strSql & "  And  SvcCheckNoteDetail. AccountID in("

        strSql = strSql & " select SvcCheckNoteDetail.AccountID from SvcCheckNote "
        strSql = strSql & " inner join SvcCheckNoteDetail on SvcCheckNote.CheckNoteID=SvcCheckNoteDetail.CheckNoteID"
        strSql = strSql & "  And SvcCheckNote.CheckNoteType=0 and SvcCheckNoteDetail. CheckNoteID =" & lMyChkNotID
        strSql = strSql & " )"
        Dim prs As Recordset = G_objService.DB_ExecSelectSQL(strSql, False)
        If Not prs.EOF Then
            lid = G_objService.SB_MyVal(prs.Fields("CheckNoteID").Value)
        Else

            If AccNote.LoadFromDB(lMyChkNotID) Then
                ' FlowNo(1) yields an APA-prefixed flow code for the new note.
                AccPayment.CheckNoteFlowCode = AccPayment.FlowNo(1)
                AccPayment.CheckObjectNo = AccNote.CheckObjectNo
                AccPayment.CheckNoteType = 1
                AccPayment.CheckContactNo = AccNote.CheckContactNo
                AccPayment.CheckContactTel = AccNote.CheckContactTel
                AccPayment.CheckContactEmail = AccNote.CheckContactEmail
                AccPayment.MakingDate = Now

                AccPayment.MakingPersonNo = G_objService.LG_GetParaStr(101)
                If AccPayment.SaveToDB Then
                    ' Reads the order fee IDs behind the source note's accounts; the call runs on
                    ' AccPayment but looks up lMyChkNotID.
                    Dim sfids As String = AccPayment.GetFeeIDsByAccChkID(lMyChkNotID)
                    If sfids <> "" Then
                        Dim nlen As Integer = G_objService.SB_SeperateGetCount(sfids, ",")
                        For l = 1 To nlen
                            Dim lfeeid As Integer = G_objService.SB_SeperateGetItem(sfids, l, ",")
                            Dim feeobj As FinFee = New FinFee
                            feeobj.SetService(G_objService)
                            ' Fees that fail to load are passed over, and the loop goes on with
                            ' the next ID.
                            If feeobj.LoadFromDB(lfeeid) Then
                                Dim oDet As SvcCheckNoteDetail = New SvcCheckNoteDetail
                                oDet.SetService(G_objService)
                                ''添加单条明细
                                oDet.ClearData(False)
                                oDet.ObjStatus = SysObjStatusConstants.sysOSAdd
                                oDet.AccountID = feeobj.Obj_Acc.AccountID
                                oDet.CheckNoteID = AccPayment.CheckNoteID
                                oDet.CurrencyType = feeobj.Obj_Acc.CurrencyType
                                ' Lines on this note use rate 1 and the account's full total.
                                oDet.ExchRate = 1
                                oDet.MakingDate = Now
                                oDet.MakingPersonNo = G_objService.LG_GetParaStr(101)
                                oDet.FeeAmount = feeobj.Obj_Acc.TotalFeeAmount
                                If oDet.SaveToDB Then
                                    ' After the line is saved, the account gets the new note's
                                    ' flow code and a PaidAmount equal to its total.
                                    ' RecalculateAccount with type 1 then sets PaidAmount from the
                                    ' sum of type 1 details and derives PayFlag from it.
                                    feeobj.Obj_Acc.APANumber = AccPayment.CheckNoteFlowCode
                                    feeobj.Obj_Acc.PaidAmount = feeobj.Obj_Acc.TotalFeeAmount
                                    feeobj.SaveToDB()
                                    AccPayment.RecalculateAccount(AccPayment.CheckNoteID, feeobj.Obj_Acc.AccountID, 1)

                                End If

                            End If

                        Next

                        If Not AccPayment.RecalculateCheckNote(AccPayment.CheckNoteID) Then
                            G_objService.Sys_WriteDebug("收付标志修改错误！", AccPayment.CheckNoteID)
                            Return 0
                        End If
                    End If
                    ' The new ID is returned even when the source note yielded no fee IDs and the
                    ' note was left without lines.
                    lid = AccPayment.CheckNoteID
                End If
            End If


        End If

        Return lid


    End Function

    ''' <summary>
    ''' 获取对账单的费用ID
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetFeeIDsByAccChkID(lAccChkID As Integer) As String
        Dim strRet As String = ""
        Dim strSql As String = ""
        Dim dt As DataTable
        ' The note filter sits in the inner join's ON clause; details whose account has no order
        ' fee drop out, and an account with several fees contributes each of them.
        strSql = "select SvcOrderFee.OrderFeeID  from SvcCheckNoteDetail"
        strSql = strSql & " inner join SvcOrderFee on SvcOrderFee.AccountID=SvcCheckNoteDetail.AccountID"
        strSql = strSql & " And  SvcCheckNoteDetail.CheckNoteID=" & lAccChkID
        dt = G_objService.DB_ExecSelectSQLTable(strSql, False)
        Dim str As String = ""
        For i As Integer = 0 To dt.Rows.Count - 1
            str = str & G_objService.SB_MyTrim(dt.Rows(i)("OrderFeeID")) & ","
        Next
        ' Rows 3 and 8 give "3,8"; with no rows the result is "".
        If str.Length > 0 Then
            str = Left(str, str.Length - 1)

        End If
        Return str
    End Function


#End Region

#Region "一般操作"

    ''' <summary>
    ''' 修改提交标志
    ''' </summary>
    ''' <param name="lMyCheckNoteID"></param>
    ''' <param name="lMyApplyFlag"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ChangeApplyFlag(lMyCheckNoteID As Integer, lMyApplyFlag As Integer) As Boolean
        '检查账单 提交标志修改无其他条件限制
        If Not LoadFromDB(lMyCheckNoteID) Then
            strErrorMsg = "信息加载失败！"
            Return False
        End If
        ' The parameter-101 string is matched against EmployeeNo with quotes doubled; only the
        ' first matching row is inspected.
        Dim sql As String = " select UserGroupNo from SysSetUserGroup where EmployeeNo ='" & Replace(G_objService.LG_GetParaStr(101), "'", "''") & "' "
        Dim rs As Recordset = G_objService.DB_ExecSelectSQL(sql, False)
        If Not rs.EOF Then
            ' A UserGroupNo of 38 is refused. Users with no group row pass, and no note-state flag
            ' is checked before the change.
            If G_objService.SB_MyVal(rs.Fields("UserGroupNo").Value) = 38 Then
                strErrorMsg = "对不起，你的权限只读无法操作哦，喵~"
                Return False
            End If
        End If
        Me.ApplyFlag = lMyApplyFlag
        Me.ApplyDate = Now
        Me.ApplyPersonNo = G_objService.LG_GetParaStr(101)
        If Not Me.SaveToDB Then
            strErrorMsg = "信息保存失败！"
            Return False
        Else
            ' Any flag value other than 0 is logged as Y.
            SysAccLog.CheckNoteLog(G_objService, lMyCheckNoteID, "将提交标志修改为" & IIf(lMyApplyFlag = 0, "N", "Y"))
            Return True
        End If
    End Function

    ''' <summary>
    ''' 修改审核标志
    ''' </summary>
    ''' <param name="lMyCheckNoteID"></param>
    ''' <param name="lMyCheckOverFlag"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ChangrCheckOverFlag(lMyCheckNoteID As Integer, lMyCheckOverFlag As Integer) As Boolean
        '检查账单 提交标志修改无其他条件限制
        If Not LoadFromDB(lMyCheckNoteID) Then
            strErrorMsg = "信息加载失败！"
            Return False
        End If
        ' Same group lookup and refusal rule as ChangeApplyFlag.
        Dim sql As String = " select UserGroupNo from SysSetUserGroup where EmployeeNo ='" & Replace(G_objService.LG_GetParaStr(101), "'", "''") & "' "
        Dim rs As Recordset = G_objService.DB_ExecSelectSQL(sql, False)
        If Not rs.EOF Then
            If G_objService.SB_MyVal(rs.Fields("UserGroupNo").Value) = 38 Then
                strErrorMsg = "对不起，你的权限只读无法操作哦，喵~"
                Return False
            End If
        End If
        Me.CheckOverFlag = lMyCheckOverFlag
        Me.CheckOverDate = Now
        Me.CheckOverPersonNo = G_objService.LG_GetParaStr(101)
        If Not Me.SaveToDB Then
            strErrorMsg = "信息保存失败！"
            Return False
        Else
            ' Any flag value other than 0 is logged as Y.
            SysAccLog.CheckNoteLog(G_objService, lMyCheckNoteID, "将审核标志修改为" & IIf(lMyCheckOverFlag = 0, "N", "Y"))
            Return True
        End If
    End Function

    ''' <summary>
    ''' 修改完成标志
    ''' </summary>
    ''' <param name="lMyCheckNoteID"></param>
    ''' <param name="lMyFinishFlag"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ChangeFinishFlag(lMyCheckNoteID As Integer, lMyFinishFlag As Integer) As Boolean
        '检查账单 提交标志修改无其他条件限制
        If Not LoadFromDB(lMyCheckNoteID) Then
            strErrorMsg = "信息加载失败！"
            Return False
        End If

        ' No group check here. Saving also resets CheckStatus to 0, which lets the MakeAddAcc
        ' status checks pass again.
        Me.FinishFlag = lMyFinishFlag
        Me.FinishDate = Now
        Me.FinishPersonNo = G_objService.LG_GetParaStr(101)
        Me.CheckStatus = 0
        If Not Me.SaveToDB Then
            strErrorMsg = "信息保存失败！"
            Return False
        End If

        '更新费用对账标志
        Dim sSql As String = "select distinct AccountID from SvcCheckNoteDetail,SvcCheckNote where SvcCheckNote.CheckNoteID =SvcCheckNoteDetail.CheckNoteID and CheckNoteType =0 and  SvcCheckNoteDetail.CheckNoteID =" & lMyCheckNoteID
        Dim dt As DataTable = G_objService.DB_ExecSelectSQLTable(sSql, False)

        If dt IsNot Nothing Then
            For i As Integer = 0 To dt.Rows.Count - 1
                Dim oAcc As SvcAccount = New SvcAccount
                oAcc.SetService(G_objService)
                If oAcc.LoadFromDB(G_objService.SB_MyVal(dt.Rows(i)("AccountID").ToString)) Then
                    oAcc.CheckFlag = lMyFinishFlag
                    oAcc.CheckPersonNo = G_objService.LG_GetParaStr(101)
                    oAcc.CheckDate = Now
                    ' Each account is logged only when its own save succeeds; a failed save is
                    ' passed over and the loop continues.
                    If oAcc.SaveToDB Then
                        SysAccLog.AccountLog(G_objService, G_objService.SB_MyVal(dt.Rows(i)("AccountID").ToString), "将费用对账标志修改为" & IIf(lMyFinishFlag = 0, "N", "Y"))
                    End If
                End If
            Next
        End If

        '更新费用申请付款标志
        sSql = "select distinct AccountID from SvcCheckNoteDetail,SvcCheckNote where SvcCheckNote.CheckNoteID =SvcCheckNoteDetail.CheckNoteID and CheckNoteType =1 and  SvcCheckNoteDetail.CheckNoteID =" & lMyCheckNoteID
        dt = G_objService.DB_ExecSelectSQLTable(sSql, False)

        If dt IsNot Nothing Then
            For i As Integer = 0 To dt.Rows.Count - 1
                Dim oAcc As SvcAccount = New SvcAccount
                oAcc.SetService(G_objService)
                If oAcc.LoadFromDB(G_objService.SB_MyVal(dt.Rows(i)("AccountID").ToString)) Then
                    oAcc.PayFlag = lMyFinishFlag
                    oAcc.PayPersonNo = G_objService.LG_GetParaStr(101)
                    oAcc.PayDate = Now
                    If oAcc.SaveToDB Then
                        SysAccLog.AccountLog(G_objService, G_objService.SB_MyVal(dt.Rows(i)("AccountID").ToString), "将费用申请标志修改为" & IIf(lMyFinishFlag = 0, "N", "Y"))
                    End If
                End If
            Next
        End If

        SysAccLog.CheckNoteLog(G_objService, lMyCheckNoteID, "将完成标志修改为" & IIf(lMyFinishFlag = 0, "N", "Y"))
        Return True

    End Function

    ''' <summary>
    ''' 修改实际付款标志
    ''' </summary>
    ''' <param name="lMyCheckNoteID"></param>
    ''' <param name="lMyPrintFlag"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ChangePrintFlag(lMyCheckNoteID As Integer, lMyPrintFlag As Integer) As Boolean
        '检查账单 提交标志修改无其他条件限制
        If Not LoadFromDB(lMyCheckNoteID) Then
            strErrorMsg = "信息加载失败！"
            Return False
        End If

        ' Only the print fields change; no detail or account row is touched.
        Me.PrintFlag = lMyPrintFlag
        Me.PrintDate = Now
        Me.PrintPersonNo = G_objService.LG_GetParaStr(101)

        If Not Me.SaveToDB Then
            strErrorMsg = "信息保存失败！"
            Return False
        End If

        SysAccLog.CheckNoteLog(G_objService, lMyCheckNoteID, "将打印标志修改为" & IIf(lMyPrintFlag = 0, "N", "Y"))
        Return True
    End Function

    ''' <summary>
    ''' 删除账单前做校验
    ''' </summary>
    ''' <param name="lMyCheckNoteID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function DeleteCheckNote(lMyCheckNoteID As Integer) As Boolean
        If Not LoadFromDB(lMyCheckNoteID) Then
            strErrorMsg = "信息加载失败！"
            Return False
        End If
        Dim sql As String
        sql = "select CheckNoteID from SvcCheckNoteDetail  where CheckNoteID=" & lMyCheckNoteID
        Dim oRs As Recordset = G_objService.DB_ExecSelectSQL(sql, False)
        ' A note with any detail row is refused, so details must be removed one by one before the
        ' note itself can go.
        If Not oRs.EOF Then
            strErrorMsg = "请先移除对账明细后，再删除对账单！"
            Return False
        End If
        sql = " select UserGroupNo,EmployeeNo from SysSetUserGroup where EmployeeNo ='" & Replace(G_objService.LG_GetParaStr(101), "'", "''") & "'"
        Dim rs As Recordset = G_objService.DB_ExecSelectSQL(sql, False)
        If Not rs.EOF Then '对于可以删除对账单的权限，要求其不能是自己的组的角色
            ' Among users with a group row, the note's maker is always refused, and other users
            ' are let through only for groups 001 or 039. Users without a group row skip this
            ' check.
            If Trim(Me.MakingPersonNo) <> Trim(G_objService.LG_GetParaStr(101)) Then
                If G_objService.SB_MyTrim(rs.Fields("UserGroupNo").Value) = "001" Or G_objService.SB_MyTrim(rs.Fields("UserGroupNo").Value) = "039" Then
                    '1.001客户部员工:权限唯独	2.039客服接单岗
                Else
                    strErrorMsg = "对不起，你的权限无法操作~"
                    Return False
                End If

            Else
                strErrorMsg = "对不起，你的权限无法操作~"
                Return False
            End If

        End If

        ' Delete runs only after both checks have passed.
        If Not Me.Delete(lMyCheckNoteID) Then
            strErrorMsg = MyBase.ErrorMessage
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' 修改作废标志
    ''' </summary>
    ''' <param name="lMyCheckNoteID"></param>
    ''' <param name="lMyDeleteFlag"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ChangeDeleteFlag(lMyCheckNoteID As Integer, lMyDeleteFlag As Integer) As Boolean

        '检查账单 提交标志修改无其他条件限制
        If Not LoadFromDB(lMyCheckNoteID) Then
            strErrorMsg = "信息加载失败！"
            Return False
        End If
        '加了销账和已打票的限制
        Dim strSql As String = ""

        strSql = "select SvcAccount.AccountID from SvcCheckNoteDetail "
        strSql = strSql & " inner join SvcAccount on SvcCheckNoteDetail.AccountID =SvcAccount.AccountID"
        ' Any attached account with OverFlag of 1 or more, or a non-zero PrintFlag, blocks the
        ' change whichever flag value is requested.
        strSql = strSql & " And (SvcAccount.OverFlag >=1 or SvcAccount.PrintFlag<>0) And  SvcCheckNoteDetail.CheckNoteID =" & lMyCheckNoteID

        Dim dt As DataTable = G_objService.DB_ExecSelectSQLTable(strSql, False)
        If dt IsNot Nothing Then
            If dt.Rows.Count > 0 Then
                strErrorMsg = "所选中单子包含已销账或已开票的费用，不允许作废，如数据问题，请联系财务处理！"
                Return False
            End If
        End If

        ' The flag is saved first; the detach below runs only when the new value is 1.
        Me.DeleteFlag = lMyDeleteFlag
        Me.DeleteDate = Now
        Me.DeletePersonNo = G_objService.LG_GetParaStr(101)
        If Not Me.SaveToDB Then
            strErrorMsg = "信息保存失败！"
            Return False
        End If

        If lMyDeleteFlag = 1 Then
            '删除主表的时候，种子账单已经被新系统迁移数据的，需要先去掉关联
            '已生成的账单进行过 已处理的账单作废
            Dim strAccids As String = " select CheckNoteDetailID,AccountID from SvcCheckNoteDetail where CheckNoteID=" & lMyCheckNoteID
            Dim dt1 As DataTable = G_objService.DB_ExecSelectSQLTable(strAccids, False)

            ' Detail IDs and account IDs are read into dt1 before the updates. Each detail is
            ' detached and then its original account is recomputed, so that account's sum already
            ' excludes the line.
            For Each dr As DataRow In dt1.Rows
                G_objService.DB_ExecUpdateSQL("update SvcCheckNoteDetail set AccountID=-1 where CheckNoteDetailID=" & dr("CheckNoteDetailID"), False)
                If Not RecalculateAccount(lMyCheckNoteID, dr("AccountID"), Me.CheckNoteType) Then
                    Return False
                End If
            Next
            ' Releases the accounts' own link, so their CheckNoteID falls below 1 and the
            ' MakeAddAcc paths can pick them again.
            G_objService.DB_ExecUpdateSQL("update SvcAccount set CheckNoteID=-1 where CheckNoteID=" & lMyCheckNoteID, False)

        End If
        '更新费用对账标志
        Dim sSql As String = "select distinct AccountID from SvcCheckNoteDetail,SvcCheckNote where SvcCheckNote.CheckNoteID =SvcCheckNoteDetail.CheckNoteID and CheckNoteType =0 and  SvcCheckNoteDetail.CheckNoteID =" & lMyCheckNoteID
        dt = G_objService.DB_ExecSelectSQLTable(sSql, False)

        If dt IsNot Nothing Then
            For i As Integer = 0 To dt.Rows.Count - 1
                Dim oAcc As SvcAccount = New SvcAccount
                oAcc.SetService(G_objService)
                If oAcc.LoadFromDB(G_objService.SB_MyVal(dt.Rows(i)("AccountID").ToString)) Then
                    oAcc.CheckFlag = 0
                    If oAcc.SaveToDB Then
                        SysAccLog.AccountLog(G_objService, G_objService.SB_MyVal(dt.Rows(i)("AccountID").ToString), "对账单作废将费用对账标志修改为N")
                    End If
                End If
            Next
        End If

        '更新费用申请付款标志
        sSql = "select distinct AccountID from SvcCheckNoteDetail,SvcCheckNote where SvcCheckNote.CheckNoteID =SvcCheckNoteDetail.CheckNoteID and CheckNoteType =1 and  SvcCheckNoteDetail.CheckNoteID =" & lMyCheckNoteID
        dt = G_objService.DB_ExecSelectSQLTable(sSql, False)

        If dt IsNot Nothing Then
            For i As Integer = 0 To dt.Rows.Count - 1
                Dim oAcc As SvcAccount = New SvcAccount
                oAcc.SetService(G_objService)
                If oAcc.LoadFromDB(G_objService.SB_MyVal(dt.Rows(i)("AccountID").ToString)) Then
                    oAcc.PayFlag = 0
                    If oAcc.SaveToDB Then
                        SysAccLog.AccountLog(G_objService, G_objService.SB_MyVal(dt.Rows(i)("AccountID").ToString), "付款申请单作废将费用申请标志修改为N")
                    End If
                End If
            Next
        End If

        SysAccLog.CheckNoteLog(G_objService, lMyCheckNoteID, "将作废标志修改为" & IIf(lMyDeleteFlag = 0, "N", "Y"))
        Return True
    End Function

    ''' <summary>
    ''' Builds a 12-character flow code: CHK for most types or APA for type 1, then yyMMdd, then a
    ''' three-digit sequence.
    ''' </summary>
    Public Function FlowNo(lMyCheckNoteType As Integer) As String
        ' Initialize export sequence
        Dim strExportSequence As String = "CHK"

        If lMyCheckNoteType = 1 Then
            strExportSequence = "APA"


        End If

        ' Get export sequence
        Try
            ' Generate export sequence
            ' YYMMDD001
            ' Get date string
            strExportSequence = strExportSequence & Format(Now, "yyMMdd")
            ' The sequence is the next index among codes of length 12 that share the same
            ' 9-character prefix, starting from 001. A result longer than 3 characters is taken as
            ' the whole code; otherwise it is appended to the prefix.
            Dim strAffix As String = G_objService.SB_GetNextIndex("SvcCheckNote", "CheckNoteFlowCode", "substring(CheckNoteFlowCode,1,9)='" & strExportSequence & "'and len(CheckNoteFlowCode)=12", "001")
            If strAffix.Length > 3 Then
                strExportSequence = strAffix
            Else
                strExportSequence = strExportSequence & strAffix
            End If

        Catch ex As Exception
            ' Errors are logged under "FlowNo" and rethrown to the caller.
            G_objService.Sys_WriteDebug("FlowNo", ex.Message)
            Throw ex
        End Try

        ' Return result
        Return strExportSequence
    End Function

    ''' <summary>
    ''' 修改对账单本币对账金额
    ''' </summary>
    ''' <param name="lMyCheckNoteDetailID"></param>
    ''' <param name="dMyExchangeRate"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ChangeDetailExchangeRate(lMyCheckNoteDetailID As Integer, dMyExchangeRate As Decimal) As Boolean
        Dim oDetail As SvcCheckNoteDetail = New SvcCheckNoteDetail
        oDetail.SetService(G_objService)

        If Not oDetail.LoadFromDB(lMyCheckNoteDetailID) Then
            strErrorMsg = oDetail.ErrorMessage
            Return False
        End If
        ' The memo records the old and new rate and is written to the note log only after the save
        ' succeeds.
        Dim strMemo As String = "修改费用明细汇率 从" & oDetail.ExchRate & "修改成" & dMyExchangeRate
        oDetail.ExchRate = dMyExchangeRate
        If Not oDetail.SaveToDB Then
            strErrorMsg = oDetail.ErrorMessage
            Return False
        Else
            SysAccLog.CheckNoteLog(G_objService, oDetail.CheckNoteID, strMemo)
            ' There is no state gate before the save, but RecalculateCheckNote returns False when
            ' the note carries a state flag, so the rate is stored while the totals stay as they
            ' were.
            If Not RecalculateCheckNote(oDetail.CheckNoteID) Then
                Return False
            End If
            Return True
        End If
    End Function

    ''' <summary>
    ''' 修改对账单明细金额
    ''' </summary>
    ''' <param name="lMyCheckNoteDetailID"></param>
    ''' <param name="dMyAmount"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ChangeDetailAmount(lMyCheckNoteDetailID As Integer, dMyAmount As Decimal) As Boolean
        Dim oDetail As SvcCheckNoteDetail = New SvcCheckNoteDetail
        oDetail.SetService(G_objService)
        If Not oDetail.LoadFromDB(lMyCheckNoteDetailID) Then
            strErrorMsg = oDetail.ErrorMessage
            Return False
        End If

        Dim svcAcc As SvcAccount = New SvcAccount
        svcAcc.SetService(G_objService)
        If Not svcAcc.LoadFromDB(oDetail.AccountID) Then
            strErrorMsg = "费用数据加载出错！"
            Return False
        End If
        '重新获取未申请部分金额 
        Dim dAmt As Decimal = svcAcc.TotalFeeAmount

        Dim strSql As String = ""
        strSql = strSql & " select isnull(sum(SvcCheckNoteDetail.FeeAmount),0)  from SvcCheckNoteDetail "
        strSql = strSql & " inner join SvcCheckNote  on SvcCheckNote.CheckNoteID =SvcCheckNoteDetail.CheckNoteID "
        ' The current detail is excluded, so its own old amount does not count against the new
        ' one.
        strSql = strSql & " and SvcCheckNoteDetail.CheckNoteDetailID <> " & lMyCheckNoteDetailID
        strSql = strSql & " and SvcCheckNoteDetail.AccountID =" & oDetail.AccountID
        strSql = strSql & " and SvcCheckNote.CheckNoteType =1"

        Dim dt As DataTable = G_objService.DB_ExecSelectSQLTable(strSql, False)
        If dt IsNot Nothing Then
            If dt.Rows.Count > 0 Then
                dAmt = dAmt - dt.Rows(0)(0)
            End If
        End If

        ' The limit is total minus other applications: total 1000 with 300 on other payment notes
        ' allows up to 700, so 750 is refused.
        If dMyAmount > dAmt Then
            '修改后的总额大于未申请过的费用明细
            strErrorMsg = "修改金额不能操作费用金额(去除了其他付款申请单已申请的金额)"
            Return False
        End If

        Dim strMemo As String = "修改费用明细金额 从" & oDetail.FeeAmount & "修改成" & dMyAmount
        oDetail.FeeAmount = dMyAmount
        If Not oDetail.SaveToDB Then
            strErrorMsg = oDetail.ErrorMessage
            Return False
        Else
            SysAccLog.CheckNoteLog(G_objService, oDetail.CheckNoteID, strMemo)
            '重新计算费用申请次数 
            If oDetail.AccountID > 0 Then
                ' The account is always recomputed as type 1, whatever type the detail's note has.
                If Not RecalculateAccount(oDetail.CheckNoteID, oDetail.AccountID, 1) Then
                    Return False
                End If
            End If

            If Not RecalculateCheckNote(oDetail.CheckNoteID) Then
                Return False
            End If
            Return True
        End If

    End Function

    ''' <summary>
    ''' 检查是否有明细和单头明细是否匹配
    ''' </summary>
    ''' <param name="lMyCheckNoteID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CheckItem(lMyCheckNoteID As Integer) As Boolean
        Dim strSql As String = "select COUNT(1) as num from SvcCheckNoteDetail where CheckNoteID =" & lMyCheckNoteID
        Dim dt As DataTable = G_objService.DB_ExecSelectSQLTable(strSql, False)
        ' False for a missing table, no rows, or a count of 0; True only when the note has at
        ' least one detail.
        If dt Is Nothing Then
            Return False
        End If
        If dt.Rows.Count = 0 Then
            Return False
        End If

        If dt.Rows(0)("num") = 0 Then
            Return False
        End If
        Return True
    End Function
#End Region

#Region "特殊业务"

    '整理费用ID列表,只保留数字ID
    Private Function GetSafeIDList(strIDs As String) As String
        Dim strRet As String = ""
        If strIDs Is Nothing Then Return strRet
        ' Keeps only items that parse as integers after trimming spaces and single quotes: "
        ' 12,'15',x,,7" becomes "12,15,7". Nothing usable gives "". Callers splice the result into
        ' IN (…) lists, so only integer text reaches that SQL.
        For Each strItem As String In strIDs.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
            Dim lID As Integer
            If Integer.TryParse(Trim(strItem).Trim("'"c), lID) Then
                strRet = strRet & IIf(strRet = "", "", ",") & lID
            End If
        Next
        Return strRet
    End Function

    '检查费用是否可以生成单子
    Public Function VerifyCheckNote(strFeeIDs As String) As Boolean

        strFeeIDs = GetSafeIDList(strFeeIDs)
        If strFeeIDs.Length < 0 Or strFeeIDs = "" Then
            strErrorMsg = "请选择费用！"
            Return False
        End If

        ' Checks run in order and the first hit wins: unconfirmed, already fully applied for
        ' payment (PayFlag 2), already checked (CheckFlag 1), then mixed groups. Fees without a
        ' matching account drop out of the inner joins and pass every check.
        Dim sql As String = "select SvcAccount.AccountID from SvcOrderFee inner join SvcAccount on SvcOrderFee.AccountID=SvcAccount .AccountID and SvcOrderFee.OrderFeeID  in (" & strFeeIDs & ") and SvcAccount.ConfirmFlag<>1 "
        Dim oRS As Recordset = G_objService.DB_ExecSelectSQL(sql, False)
        If Not oRS.EOF Then
            strErrorMsg = "选中费用必须确认"
            Return False
        End If

        sql = "select SvcAccount.AccountID from SvcOrderFee inner join SvcAccount on SvcOrderFee.AccountID=SvcAccount .AccountID and SvcOrderFee.OrderFeeID  in (" & strFeeIDs & ") and SvcAccount.PayFlag=2 "
        Dim oRS1 As Recordset = G_objService.DB_ExecSelectSQL(sql, False)
        If Not oRS1.EOF Then
            strErrorMsg = "选中的费用,存在已生成付款申请单的费用"
            Return False
        End If

        sql = "select SvcAccount.AccountID from SvcOrderFee inner join SvcAccount on SvcOrderFee.AccountID=SvcAccount .AccountID and SvcOrderFee.OrderFeeID  in (" & strFeeIDs & ") and SvcAccount.CheckFlag=1 "
        Dim oRS2 As Recordset = G_objService.DB_ExecSelectSQL(sql, False)
        If Not oRS2.EOF Then
            strErrorMsg = "选中的费用,存在已生对账单的费用"
            Return False
        End If

        ' Grouping by currency, department and fee object gives one row per distinct combination;
        ' more than one row means the fees cannot share a note.
        sql = "select SvcAccount.CurrencyType,SvcAccount.DepartmentNo,SvcAccount.FeeObjectNo from SvcOrderFee inner join SvcAccount on SvcOrderFee.AccountID=SvcAccount.AccountID and SvcOrderFee.OrderFeeID  in (" & strFeeIDs & ") group by SvcAccount.CurrencyType,SvcAccount.DepartmentNo,SvcAccount.FeeObjectNo"
        Dim oDT As DataTable = G_objService.DB_ExecSelectSQLTable(sql, False)
        If oDT IsNot Nothing Then
            If oDT.Rows.Count > 1 Then
                strErrorMsg = "选中费用的费用对象/币制/分公司必须一致"
                Return False
            End If
        End If
        Return True
    End Function

    Public Function MKAccCheckNote(strFeeIDs As String) As Boolean
        Dim sSql As String = ""
        strFeeIDs = GetSafeIDList(strFeeIDs)
        Me.ClearData(False)
        Me.ObjStatus = SysObjStatusConstants.sysOSAdd
        ' The header is taken from the first grouped row, so fees spanning several combinations
        ' would still get a note built from only that row's values.
        sSql = "select SvcAccount.CurrencyType,SvcAccount.DepartmentNo,SvcAccount.FeeObjectNo from SvcOrderFee inner join SvcAccount on SvcOrderFee.AccountID=SvcAccount.AccountID and SvcOrderFee.OrderFeeID  in (" & strFeeIDs & ") group by SvcAccount.CurrencyType,SvcAccount.DepartmentNo,SvcAccount.FeeObjectNo"
        Dim oDT As DataTable = G_objService.DB_ExecSelectSQLTable(sSql, False)
        If oDT IsNot Nothing Then
            If oDT.Rows.Count = 0 Then
                strErrorMsg = "未找到符合条件的账单!"
                Return False
            End If
            Me.CheckObjectNo = G_objService.SB_MyTrim(oDT.Rows(0)("FeeObjectNo"))
            ' Uses the first contact of the fee object, if any; with no contact the contact fields
            ' keep their cleared values.
            sSql = "select Top 1 MTContact.ContactNo,MTContact.Mobile,MTContact.EMail from MTObject left join MTContact on MTObject.ObjectNo=MTContact.ObjectNo where MTObject.ObjectNo='" & Replace(G_objService.SB_MyTrim(oDT.Rows(0)("FeeObjectNo")), "'", "''") & "'"
            Dim oRs As Recordset = G_objService.DB_ExecSelectSQL(sSql, False)
            If Not oRs.EOF Then
                Me.CheckContactNo = G_objService.SB_MyTrim(oRs.Fields("ContactNo").Value)
                Me.CheckContactTel = G_objService.SB_MyTrim(oRs.Fields("Mobile").Value)
                Me.CheckContactEmail = G_objService.SB_MyTrim(oRs.Fields("EMail").Value)
            End If

            Me.ChkCurrType = G_objService.SB_MyVal(oDT.Rows(0)("CurrencyType"))
            Me.DepartmentNo = G_objService.SB_MyTrim(oDT.Rows(0)("DepartmentNo"))
            ' FlowNo(0) gives the CHK prefix, matching CheckNoteType 0 set below.
            Me.CheckNoteFlowCode = Me.FlowNo(0)
            Me.MakingDate = Now
            Me.CheckNoteType = 0
            Me.MakingPersonNo = G_objService.LG_GetParaStr(101)
            If Me.SaveToDB Then
                sSql = "select SvcAccount.AccountID from SvcOrderFee inner join SvcAccount on SvcOrderFee.AccountID=SvcAccount .AccountID and SvcOrderFee.OrderFeeID  in (" & strFeeIDs & ")"
                Dim oDT1 As DataTable = G_objService.DB_ExecSelectSQLTable(sSql, False)
                If oDT1 IsNot Nothing Then
                    Dim i As Integer
                    For i = 0 To oDT1.Rows.Count - 1
                        ' Each account goes through AddAccItemToCheckNote, which reloads this
                        ' note, applies its gates and recomputes account and note for each line in
                        ' turn.
                        Me.AddAccItemToCheckNote(Me.CheckNoteID, G_objService.SB_MyVal(oDT1.Rows(i)("AccountID")))
                    Next
                End If
            Else
                Return False
            End If
        End If
        Return True
    End Function


#End Region

End Class
