''' <summary>
''' Extends the base SvcAccount entity with a recalculation of the checked amount, an exchange-rate
''' lookup and shared loaders that build lists of accounts from ID lists. MakeReCalculateCheckAmount
''' loads the account through the base LoadFromDB and sums its SvcCheckNoteDetail fees into
''' CheckAmount. It then sets CheckFlag, CheckDate and CheckPersonNo from that sum and writes the
''' account back with SaveToDB. The shared GetAccByInvPre and GetAccByIds build one OR-chained
''' SELECT and convert the table through SvcCommm.ConvertDataTableToList. Each resulting item is
''' then given the caller's service and marked Old, so a later save updates the row instead of
''' inserting one.
''' </summary>
Public Class SvcAccount
    Inherits AWFMSMainBase.SvcAccount

    ''' <summary>
    ''' Set only by MakeReCalculateCheckAmount and never cleared here, so once set, ErrorMessage
    ''' keeps returning it ahead of any later base-class message.
    ''' </summary>
    Private strErrorMsg As String

    Public Sub New()
        MyBase.New()
    End Sub

    Public ReadOnly Property ErrorMessage() As String
        Get
            ' A failure that the base class reports is in MyBase.ErrorMessage.
            Return If(String.IsNullOrEmpty(strErrorMsg), MyBase.ErrorMessage, strErrorMsg)
        End Get
    End Property

    ''' <summary>
    ''' 重新计算支票金额
    ''' </summary>
    ''' <param name="lMyAccID">支票ID</param>
    ''' <returns></returns>
    Public Overloads Function MakeReCalculateCheckAmount(ByVal lMyAccID As Integer) As Boolean
        Dim bBRC As Boolean = False

        ' A zero or negative ID returns False at once, without any error text.
        If lMyAccID <= 0 Then Return False

        Try

            If LoadFromDB(lMyAccID) Then
                Dim RSTmp As ADODB.Recordset
                Dim strSQL As String

                strSQL = ""

                ' isNull(..., 0) makes the sum 0 when the account has no detail lines, so such an
                ' account goes through the CheckAmount = 0 branch below.
                strSQL = "select isNull(SUM(FeeAmount),0) as Fee from SvcCheckNoteDetail where SvcCheckNoteDetail.AccountID =" & lMyAccID
                RSTmp = G_objService.DB_ExecSelectSQL(strSQL, False)

                '更新到表头的金额
                If RSTmp.EOF = False Then
                    Me.CheckAmount = G_objService.SB_MyVal(RSTmp.Fields("Fee").Value)
                End If

                ' The comparison is exact. With TotalFeeAmount 500, a checked sum of 500 gives
                ' flag 1, 200 gives flag 2 and 0 gives flag 0 with the checker and date reset. The
                ' Else branch takes every nonzero sum other than the total, whether it is below or
                ' above it.
                If Me.CheckAmount = 0 Then
                    Me.CheckFlag = 0
                    Me.CheckDate = "1900-01-01"
                    Me.CheckPersonNo = ""
                ElseIf Me.CheckAmount = Me.TotalFeeAmount Then   '账单的总额与勾选金额相同是为全部勾完,这时将账单状态设置为已核销
                    Me.CheckFlag = 1
                    Me.CheckDate = Now()
                    Me.CheckPersonNo = G_objService.LG_GetParaStr(101)
                Else         '账单的总额小于勾选的金额为部分核销.
                    Me.CheckFlag = 2
                    Me.CheckDate = Now()
                    Me.CheckPersonNo = G_objService.LG_GetParaStr(101)
                End If

                ' A failed save is logged through Sys_WriteDebug together with the base message,
                ' and the function returns False instead of throwing.
                If Not Me.SaveToDB() Then
                    strErrorMsg = "SvcAccount保存出错 " & MyBase.ErrorMessage
                    G_objService.Sys_WriteDebug("AWFinMain.SvcAccount.MakeReCalculate", strErrorMsg)
                Else
                    bBRC = True
                End If
            Else
                strErrorMsg = "SvcAccount加载出错 " & MyBase.ErrorMessage
                G_objService.Sys_WriteDebug("AWFinMain.SvcAccount.MakeReCalculate", strErrorMsg)
            End If
        Catch ex As Exception
            Throw ex
        End Try

        Return (bBRC)
    End Function


    ''' <summary>
    ''' 获取汇率
    ''' </summary>
    ''' <param name="lMyCurrencyType">币种</param>
    ''' <param name="dtMyDate">日期</param>
    ''' <param name="strMyDepartment">部门编号</param>
    ''' <param name="strMyAttSQL">条件</param>
    ''' <returns></returns>
    Public Function MakeGetExchRate(ByVal lMyCurrencyType As Integer, ByVal dtMyDate As DateTime, ByVal strMyDepartment As String, Optional ByVal strMyAttSQL As String = "") As Decimal

        ' Returns 1 when the currency type is 0 or no rate row matches. Otherwise it returns the
        ' latest TsExchRate row dated on or before dtMyDate.
        Dim RSTmp0 As ADODB.Recordset
        Dim strSQL As String
        Dim ExchRate As Decimal
        ExchRate = 1

        ' A blank department is replaced from LG_GetParaStr(100). The department only filters the
        ' query when DB_GetSystemValue(15000) equals 1.
        If strMyDepartment.Trim.Length = 0 Then
            strMyDepartment = G_objService.LG_GetParaStr(100)
        End If

        If lMyCurrencyType = 0 Then
            Return ExchRate
        End If
        strSQL = ""
        strSQL = "select top 1 TsExchRate.ExchRate from TsExchRate "
        ' Rates are read from currency type 0 to the requested type, which fits the early return
        ' that treats type 0 as rate 1.
        strSQL = strSQL & " where TsExchRate.CurrInit=0 and TsExchRate.CurrTo =" & lMyCurrencyType
        strSQL = strSQL & " and TsExchRate.ExchDate <='" & Format(dtMyDate, "yyyy-MM-dd HH:mm:ss") & "'"
        If G_objService.DB_GetSystemValue(15000) = 1 Then
            strSQL = strSQL & " and TsExchRate.DepartmentNo ='" & G_objService.SB_FormatSQLString(strMyDepartment) & "'"
        End If
        ' With rows dated the 1st and the 10th of a month and dtMyDate on the 5th, top 1 with a
        ' descending date order picks the 1st.
        strSQL = strSQL & " order by TsExchRate.ExchDate desc"
        RSTmp0 = G_objService.DB_ExecSelectSQL(strSQL, False)

        If Not RSTmp0.EOF Then
            ExchRate = G_objService.SB_MyVal(RSTmp0.Fields("ExchRate").Value)
        End If
        RSTmp0.Close()

        Return ExchRate
    End Function


    ''' <summary>
    ''' 通过预拼编号获取Account ,采用同一个服务.
    ''' </summary>
    ''' <param name="G_objService"></param>
    ''' <param name="invoiceIds"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetAccByInvPre(G_objService As AWSysBase.SysServer, ByVal invoiceIds As String) As List(Of SvcAccount)
        ' An empty or Nothing string gives an empty list. Split drops empty entries, so "3,,5,"
        ' becomes the two IDs "3" and "5".
        Dim lst = New List(Of SvcAccount)
        If String.IsNullOrEmpty(invoiceIds) Then Return lst

        Return GetAccByInvPre(G_objService, invoiceIds.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries))
    End Function

    ''' <summary>
    ''' 通过预拼编号获取Account ,采用同一个服务.
    ''' </summary>
    ''' <param name="G_objService"></param>
    ''' <param name="invoiceIds"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetAccByInvPre(G_objService As AWSysBase.SysServer, ByVal invoiceIds As String()) As List(Of SvcAccount)
        Dim lst = New List(Of SvcAccount)

        If IsNothing(invoiceIds) OrElse invoiceIds.Length = 0 Then Return lst

        Dim sb1 As New Text.StringBuilder

        ' Rows whose InvPreID is empty are excluded. Each ID adds a quoted, escaped equality test,
        ' so the IDs A and B give "( InvPreID = 'A' Or InvPreID = 'B' )".
        sb1.Append("select * from SvcAccount where InvPreID <> '' and (")

        For Each invid As String In invoiceIds
            sb1.AppendFormat(" InvPreID = '{0}' Or", G_objService.SB_FormatSQLString(invid))
        Next
        ' Removes the two letters of the last "Or". At least one clause exists because an empty
        ' array returned earlier.
        sb1.Remove(sb1.Length - 2, 2)

        sb1.Append(" )")

        lst = AWFMSMain.SvcCommm.ConvertDataTableToList(Of SvcAccount)(G_objService, G_objService.DB_ExecSelectSQLTable(sb1.ToString, False))

        ' The converted items carry no service or state of their own, so each is bound to the
        ' caller's service and marked Old, making its next SaveToDB an update.
        lst.ForEach(
            Sub(item)
                item.SetService(G_objService)
                item.ObjStatus = AWSysBase.SysConst.SysObjStatusConstants.Old
            End Sub)

        Return lst
    End Function

    Public Shared Function GetAccByIds(G_objService As AWSysBase.SysServer, ByVal accIds As String) As List(Of SvcAccount)
        ' Splits the comma list the same way as the string overload of GetAccByInvPre, dropping
        ' empty entries.
        Return GetAccByIds(G_objService, accIds.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries))

    End Function

    ''' <summary>
    ''' 通过编号获取Account ,采用同一个服务.
    ''' </summary>
    ''' <param name="G_objService"></param>
    ''' <param name="accIds"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetAccByIds(G_objService As AWSysBase.SysServer, ByVal accIds As String()) As List(Of SvcAccount)
        Dim lst = New List(Of SvcAccount)

        If IsNothing(accIds) OrElse accIds.Length = 0 Then Return lst

        Dim sb1 As New Text.StringBuilder

        ' Each ID is quoted and escaped as in GetAccByInvPre, and the trailing "Or" is trimmed the
        ' same way.
        sb1.Append("select * from SvcAccount where AccountID <> '' and (")

        For Each invid As String In accIds
            sb1.AppendFormat(" AccountID = '{0}' Or", G_objService.SB_FormatSQLString(invid))
        Next
        sb1.Remove(sb1.Length - 2, 2)

        sb1.Append(")")

        lst = AWFMSMain.SvcCommm.ConvertDataTableToList(Of SvcAccount)(G_objService, G_objService.DB_ExecSelectSQLTable(sb1.ToString, False))

        lst.ForEach(
            Sub(item)
                item.SetService(G_objService)
                item.ObjStatus = AWSysBase.SysConst.SysObjStatusConstants.Old
            End Sub)

        Return lst
    End Function

End Class
