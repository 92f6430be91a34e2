' Manages bank cash records and their detail rows: it recomputes the occupied and used amounts,
' deletes records, and reconciles bank records against check notes. Detail rows with VoucherID<=0
' count as occupied and rows with VoucherID>0 count as used. ChangeOccany and RecalculateBankCash
' load the header into this instance, set its amount fields and call SaveToDB. DeleteBank and
' ChangeOccany write an audit entry through FinBancashLog. MakeFinBankCashCheck works only through
' SQL updates and does not touch the loaded instance state.
Imports AWSysBase
Imports System.Data.SqlClient
Imports System.Text
Imports AWFMSMainBase
''' <summary>
''' Extends FinBankCash, so LoadFromDB, SaveToDB, Delete and the amount properties act on this
''' instance's own bank cash record.
''' </summary>
Public Class FinBank
    Inherits FinBankCash

    ''' <summary>
    ''' Returns False and sets ErrorMessage when the record cannot be loaded, or when the occupied
    ''' total would exceed what remains after the used amount.
    ''' </summary>
    Public Function ChangeOccany(lMyBankCashID As Integer) As Boolean
        ' SUM yields NULL when no unvouchered rows exist; its ToString is empty and Val turns that
        ' into 0.
        Dim strMySQL As String = " select  sum(FeeAmount) moneys from  FinBankCashDtl where VoucherID<=0 and  BankCashID=" & lMyBankCashID
        Dim dt As DataTable = G_objService.DB_ExecSelectSQLTable(strMySQL)
        Dim occupyprice As Decimal = Decimal.Zero
        If dt IsNot Nothing Then
            If dt.Rows.Count > 0 Then
                occupyprice = Val(dt.Rows(0)(0).ToString())
            End If
        End If

        ' A separate instance is loaded for the balance check, so the comparison reads the stored
        ' BankAmount and OverFeeAmount before anything on Me is changed.
        Dim myfinbank As New FinBankCash
        myfinbank.SetService(G_objService)
        myfinbank.LoadFromDB(lMyBankCashID)
        Dim remainderprice As Decimal = Decimal.Zero

        ' Remainder rounded to two decimals, e.g. BankAmount 1000, OverFeeAmount 600 and occupied
        ' 450 give -50.00, which takes the rejection branch.
        remainderprice = Format(Val((myfinbank.BankAmount - myfinbank.OverFeeAmount - System.Convert.ToDouble(occupyprice))), "0.00")

        ' On rejection, only the newest unvouchered detail row (latest MakingDate) has its
        ' FeeAmount zeroed, and OccupyAmount on the header is left unchanged.
        If remainderprice < 0 Then
            G_objService.DB_ExecUpdateSQL("update FinBankCashDtl" _
                                          &
                                          " set FeeAmount=0 where VoucherID<=0 and  BankCashdtlID in" _
                                          &
                                          " (select   top 1 BankCashdtlID  from FinBankCashDtl where VoucherID<=0 and BankCashID=" & lMyBankCashID & " order by MakingDate desc)", False)
            ErrorMessage = "请注意，已经清空占用金额，您的占用金额已经操作流水最大金额。"
            Return False
        End If

        Me.SetService(G_objService)
        ' OccupyAmount is saved only after the remainder check passes, and the log entry records
        ' the new occupied total.
        If Me.LoadFromDB(lMyBankCashID) Then
            Me.OccupyAmount = occupyprice


            Me.SaveToDB()
            FinBancashLog(G_objService, lMyBankCashID, "使用银行流水金额，修改占用为" & occupyprice)
        Else
            ErrorMessage = "流水单加载失败，请联系管理员！"
            Return False
        End If
        Return True
    End Function

    '重新计算银行流水总金额
    Public Function RecalculateBankCash(lMyBankCashID As Integer) As Boolean
        ' Rebuilds both derived totals on the header from the detail rows, so the header matches
        ' FinBankCashDtl whatever earlier edits left behind.
        If Me.LoadFromDB(lMyBankCashID) = False Then
            ErrorMessage = "数据加载出错！"
            Return False
        End If
        Dim decFeeAmount As Decimal = Decimal.Zero
        Dim strMySQL As String = ""
        '/已使用的/
        strMySQL = strMySQL & "select  FeeAmount  from  FinBankCashDtl where voucherID >0 and  BankCashID  = " & lMyBankCashID
        Dim dt As DataTable = G_objService.DB_ExecSelectSQLTable(strMySQL)
        If dt IsNot Nothing Then
            ' Sum over an empty table is 0, so a record with no vouchered rows gets OverFeeAmount
            ' 0.
            decFeeAmount = dt.AsEnumerable().Sum(Function(r) r.Field(Of Decimal)("FeeAmount"))
        End If


        '/已占用的----代表已经做过了的从FinBankCashDtl 流水中字段FeeAmount  ---/

        Dim caozmo As Decimal = Decimal.Zero
        ' Same occupied-amount query as in ChangeOccany, but without the remainder check.
        strMySQL = " select  sum(FeeAmount) moneys from  FinBankCashDtl where VoucherID<=0 and  BankCashID=" & lMyBankCashID
        dt = G_objService.DB_ExecSelectSQLTable(strMySQL)
        caozmo = Decimal.Zero
        If dt IsNot Nothing Then
            If dt.Rows.Count > 0 Then
                caozmo = Val(dt.Rows(0)(0).ToString())
            End If
        End If

        Me.OverFeeAmount = decFeeAmount
        Me.OccupyAmount = caozmo
        If Me.SaveToDB() = False Then
            ErrorMessage = "数据保存失败！"
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Writes one SysAccLog entry tied to the bank cash ID through Out5ID, stamped with the current
    ''' time and the operator from service parameter 101.
    ''' </summary>
    Public Sub FinBancashLog(G_objService As SysServer, lMyBankCashID As Integer, strMyLogMsg As String)
        Dim oLog As New AWFMSMainBase.SysAccLog
        oLog.SetService(G_objService)
        oLog.ClearData()
        oLog.ObjStatus = AWSysBase.SysConst.SysObjStatusConstants.SysObjStatusDefault
        oLog.Out5ID = lMyBankCashID
        oLog.OperateDate = Now
        oLog.OperatePersonNo = G_objService.LG_GetParaStr(101)
        oLog.OperateNote = strMyLogMsg
        oLog.SaveToDB()
    End Sub
    ''' <summary>
    ''' Refuses deletion once any amount has been marked as used, so vouchered records stay in
    ''' place.
    ''' </summary>
    Public Function DeleteBank(lMyBankCashID As Integer) As Boolean
        If Me.LoadFromDB(lMyBankCashID) = False Then
            ErrorMessage = "数据加载出错！"
            Return False
        End If

        If Val(Me.OverFeeAmount) <> 0 Then
            ErrorMessage = "该销账单已使用，无法删除，请注意！"
            Return False
        End If

        ' Detail rows are removed before the header, so no details are left pointing at a deleted
        ' BankCashID.
        Dim strMySQL As String = "delete FinBankCashDtl where BankCashID=" & lMyBankCashID
        G_objService.DB_ExecUpdateSQL(strMySQL)

        Me.Delete(lMyBankCashID)
        FinBancashLog(G_objService, lMyBankCashID, "删除银行流水，ID为" & lMyBankCashID)
        Return True
    End Function
    ''' <summary>
    ''' Both ID arguments are comma-separated integer lists placed directly into IN clauses. On
    ''' success every listed bank record is marked fully used and the related check notes get
    ''' FinishFlag 1 and CheckStatus equal to lMyType.
    ''' </summary>
    Public Function MakeFinBankCashCheck(strFinBankID As String, strCheckNoteDetailID As String, lMyType As Integer) As Boolean
        '1 是与对账单总金额相同进行销账，2是明细金额销账，3是其他销账
        If Not IsIdList(strFinBankID) OrElse Not IsIdList(strCheckNoteDetailID) Then
            ErrorMessage = "参数不正确！"
            Return False
        End If
        '现场金额总数为0不允许操作
        Dim strMySQL As String = ""
        Dim tab As DataTable = Nothing
        Dim dcFinBankAmount As Decimal
        ' ISNULL makes the query return a single row even when no IDs match, so a missing or zero
        ' total ends in the <=0 branch, which returns False without an ErrorMessage.
        strMySQL = "Select ISNULL(SUM(BankAmount),0) BankAmount From FinBankCash Where BankCashID In (" & strFinBankID & ")"
        tab = G_objService.DB_ExecSelectSQLTable(strMySQL)
        If tab.Rows.Count > 0 Then
            dcFinBankAmount = G_objService.SB_MyVal(tab.Rows(0)("BankAmount"))
            If dcFinBankAmount <= 0 Then
                Return False
            End If
        Else
            Return False
        End If

        '得到CheckNote的相关金额
        Dim tabCheckNote As DataTable = Nothing
        Dim dcChkDetailAmount As Decimal = 0, dcCheckNoteAmount As Decimal = 0
        Dim strCheckNoteIDs As String = ""
        strMySQL = ""
        strMySQL += vbCrLf & "Select "
        strMySQL += vbCrLf & vbTab & "SUM(SvcCheckNoteDetail.FeeAmount) FeeAmount "
        ' Within one CheckNoteID group, ChkTotalAmount is the same on every joined row, so
        ' SUM(distinct) counts the note total once instead of once per detail.
        strMySQL += vbCrLf & vbTab & ",SUM(distinct SvcCheckNote.ChkTotalAmount) ChkTotalAmount "
        strMySQL += vbCrLf & vbTab & ",SvcCheckNote.CheckNoteID "
        strMySQL += vbCrLf & "From"
        strMySQL += vbCrLf & vbTab & "SvcCheckNoteDetail "
        strMySQL += vbCrLf & vbTab & "Inner Join SvcCheckNote On SvcCheckNoteDetail.CheckNoteID = SvcCheckNote.CheckNoteID"
        ' The join to SvcAccount drops details whose AccountID has no account row, so their
        ' FeeAmount is not counted.
        strMySQL += vbCrLf & vbTab & "Inner Join SvcAccount On SvcCheckNoteDetail.AccountID = SvcAccount.AccountID"
        strMySQL += vbCrLf & "Where"
        strMySQL += vbCrLf & vbTab & "SvcCheckNoteDetail.CheckNoteDetailID In (" & strCheckNoteDetailID & ")"
        strMySQL += vbCrLf & "Group By "
        strMySQL += vbCrLf & vbTab & "SvcCheckNote.CheckNoteID "
        tabCheckNote = G_objService.DB_ExecSelectSQLTable(strMySQL)
        If tabCheckNote.Rows.Count > 0 Then
            ' Totals are accumulated across all check notes touched. For example, bank totals of
            ' 1000 and 500 give 1500, and notes totalling 900 and 600 give dcCheckNoteAmount 1500,
            ' so type 1 passes.
            For index As Integer = 0 To tabCheckNote.Rows.Count - 1
                If index = 0 Then
                    strCheckNoteIDs = G_objService.SB_MyTrim(tabCheckNote.Rows(index)("CheckNoteID"))
                    dcChkDetailAmount = G_objService.SB_MyVal(tabCheckNote.Rows(index)("FeeAmount"))
                    dcCheckNoteAmount = G_objService.SB_MyVal(tabCheckNote.Rows(index)("ChkTotalAmount"))
                Else
                    strCheckNoteIDs += "," & G_objService.SB_MyTrim(tabCheckNote.Rows(index)("CheckNoteID"))
                    dcChkDetailAmount += G_objService.SB_MyVal(tabCheckNote.Rows(index)("FeeAmount"))
                    dcCheckNoteAmount += G_objService.SB_MyVal(tabCheckNote.Rows(index)("ChkTotalAmount"))
                End If
            Next

            Dim strMyUpSQL As String = ""
            Select Case lMyType
                Case 1
                    If dcFinBankAmount <> dcCheckNoteAmount Then
                        ErrorMessage = "现场总金额(" & dcFinBankAmount & ")与对账单总金额(" & dcCheckNoteAmount & ")不一致，不允许操作完成！"
                        Return False
                    Else
                        ' Both statements go in one batch, and its result is returned as the
                        ' method's result.
                        strMyUpSQL = "Update FinBankCash Set OverFeeAmount = BankAmount Where BankCashID In (" & strFinBankID & ");"
                        strMyUpSQL += "Update SvcCheckNote Set FinishFlag=1,CheckStatus =1 Where CheckNoteID In (" & strCheckNoteIDs & ");"
                        Return G_objService.DB_ExecUpdateSQL(strMyUpSQL)
                    End If
                Case 2
                    If dcFinBankAmount <> dcChkDetailAmount Then
                        ErrorMessage = "现场总金额(" & dcFinBankAmount & ")与对账单明细总金额(" & dcChkDetailAmount & ")不一致，不允许操作完成！"
                        Return False
                    Else
                        '更新FinBankCash.OverFeeAmount,SvcCheckNote.FinishFlag=1
                        strMyUpSQL = "Update FinBankCash Set OverFeeAmount = BankAmount Where BankCashID In (" & strFinBankID & ");"
                        strMyUpSQL += "Update SvcCheckNote Set FinishFlag=1, CheckStatus =2 Where CheckNoteID In (" & strCheckNoteIDs & ");"

                        Return G_objService.DB_ExecUpdateSQL(strMyUpSQL)
                    End If
                ' Type 3 skips any amount comparison and settles the records unconditionally.
                Case 3
                    '更新FinBankCash.OverFeeAmount,SvcCheckNote.CheckStatus = 3
                    strMyUpSQL = "Update FinBankCash Set OverFeeAmount = BankAmount Where BankCashID In (" & strFinBankID & ");"
                    strMyUpSQL += "Update SvcCheckNote Set FinishFlag=1,CheckStatus =3 Where CheckNoteID In (" & strCheckNoteIDs & ");"
                    Return G_objService.DB_ExecUpdateSQL(strMyUpSQL)
                Case Else
                    ErrorMessage = "参数不正确！"
                    Return False
            End Select
        End If
        ' Reached only when no selected detail rows matched, and in that case ErrorMessage is not
        ' set.
        Return False
    End Function

    ''' <summary>
    ''' Accepts only non-empty lists whose comma-separated parts each parse as a Long after
    ''' trimming. For example, "3, 7" passes, while "3;7", "3,,7" and an empty string fail.
    ''' </summary>
    Private Function IsIdList(strIDs As String) As Boolean
        If String.IsNullOrEmpty(strIDs) Then Return False
        For Each strPart As String In strIDs.Split(","c)
            Dim lValue As Long
            If Not Long.TryParse(strPart.Trim(), lValue) Then Return False
        Next
        Return True
    End Function


End Class
