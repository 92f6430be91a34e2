''' <summary>
''' Writes financial operation log entries in two ways. GetAccLogSQL only returns an INSERT
''' statement for SysAccLog, with the time and operator taken from the service, and leaves running
''' it to the caller. G_MakeLogFin fills a SysAccLog object and saves it immediately. SysLogType
''' lists the numeric log types, and G_MakeLogFin takes one directly.
''' </summary>
Module modSysLog
    Public Function GetAccLogSQL(G_objService As AWSysBase.SysServer, lInvoID As Integer, lLogType As Integer,
                          ByVal strNote As String, ByVal strInvoiceCode As String, strCallCode As String,
                          ByVal strCheckCode As String, strSubAccountCode As String, cOverFeeAmount As Decimal,
                          ByVal lAccountPayType As Integer, ByVal strBankNo As String, ByVal strFeeTypeNo As String) As String

        Dim strSQL As String

        strSQL = "Insert Into SysAccLog ("
        strSQL = strSQL & "AccLogType,"
        strSQL = strSQL & "AccountID,"
        strSQL = strSQL & "OperateDate,"
        strSQL = strSQL & "OperatePersonNo,"
        strSQL = strSQL & "InvoiceCode,"
        strSQL = strSQL & "CallCode,"
        strSQL = strSQL & "CheckCode,"
        strSQL = strSQL & "SubAccountCode,"
        strSQL = strSQL & "OverFeeAmount,"
        strSQL = strSQL & "OperateNote,"
        strSQL = strSQL & "BankNo,"
        strSQL = strSQL & "AccountPayType,"
        strSQL = strSQL & "FeeTypeNo"

        strSQL = strSQL & ") Values("
        ' Values must follow the column order above, where OperateNote comes after OverFeeAmount
        ' even though strNote is the first text parameter. Numbers are written unquoted, and
        ' caller text passes through SB_FormatSQLString.
        strSQL = strSQL & lLogType & ","
        strSQL = strSQL & lInvoID & ","
        ' The operation time comes from the service's SB_GetTimeNow and the operator from
        ' LG_GetParaStr(101), not from the caller.
        strSQL = strSQL & "'" & G_objService.SB_GetTimeNow & "',"
        strSQL = strSQL & "'" & G_objService.LG_GetParaStr(101) & "',"
        strSQL = strSQL & "'" & G_objService.SB_FormatSQLString(strInvoiceCode) & "',"
        strSQL = strSQL & "'" & G_objService.SB_FormatSQLString(strCallCode) & "',"
        strSQL = strSQL & "'" & G_objService.SB_FormatSQLString(strCheckCode) & "',"
        strSQL = strSQL & "'" & G_objService.SB_FormatSQLString(strSubAccountCode) & "',"
        strSQL = strSQL & cOverFeeAmount & ","
        strSQL = strSQL & "'" & G_objService.SB_FormatSQLString(strNote) & "',"
        strSQL = strSQL & "'" & G_objService.SB_FormatSQLString(strBankNo) & "',"
        strSQL = strSQL & lAccountPayType & ","
        strSQL = strSQL & "'" & G_objService.SB_FormatSQLString(strFeeTypeNo) & "'"

        strSQL = strSQL & ")"
        Return strSQL
    End Function

    ''' <summary>
    ''' The result of SaveToDB is not checked, so a failed log write is not reported back. This path
    ''' stamps the time with local Now() rather than with the service time used by GetAccLogSQL.
    ''' </summary>
    Public Sub G_MakeLogFin(ByVal G_objService As AWSysBase.SysServer, ByVal lLogType As SysLogType, ByVal strOperateNote As String,
                            ByVal lB2CExpressID As Integer, ByVal lWMSOutPreMainID As Integer, ByVal lOrderBillID As Integer)

        Dim objLog As Fennoza.AWSysPrevlige.SysAccLog
        objLog = New Fennoza.AWSysPrevlige.SysAccLog
        objLog.SetService(G_objService)
        objLog.OperateDate = Now()
        objLog.OperatePersonNo = G_objService.LG_GetParaStr(101)
        objLog.AccLogType = lLogType
        objLog.OperateNote = strOperateNote
        objLog.OrderBillID = lOrderBillID
        objLog.B2CExpressID = lB2CExpressID
        objLog.WMSOutPreMainID = lWMSOutPreMainID
        objLog.SaveToDB()
    End Sub

    ''' <summary>
    ''' The members are assigned as plain integers to AccLogType, so renumbering a member changes
    ''' the meaning of log rows already stored.
    ''' </summary>
    Public Enum SysLogType

        Log_NVOCC_AccCheck = 100
        Log_NVOCC_AccReceive = 101
        Log_NVOCC_AccPrint = 103
        Log_NVOCC_AccOver = 102
        Log_NVOCC_AccCanCel = 104
        Log_NVOCC_AccUpdate = 105
        Log_NVOCC_AccAddFee = 106
        Log_NVOCC_AccEditFlag = 107

        Log_NVOCC_InvoCheck = 200
        Log_NVOCC_InvoReceive = 201
        Log_NVOCC_InvoPrint = 203
        Log_NVOCC_InvoOver = 202
        Log_NVOCC_InvoCanCel = 204

        Log_MT_Maintain = &H44C

        Log_WMS_InPreMain = &H44C   '1100 入库预录
        Log_WMS_InMain = &H4B0      '1200 入库
        Log_WMS_OutPreMain = &H514   '1300 出库预录
        Log_WMS_OutMain = &H578      '1400 正式出库
        Log_WMS_Handle = &H5DC      '1500 装卸
        Log_WMS_OutSale = &H640
        Log_WMS_Pallet = &H6A4
        Log_WMS_MovePallet = &H708
        Log_WMS_Inventory = &H708
        Log_WMS_Process = &H76C
        Log_WMS_StkFeeMake = &H7D0
        Log_WMS_Mortgage = &H834
        Log_WMS_MortRelease = &H835
        Log_WMS_Location = &H9C4
        Log_MMS_InMain = &HFA0
        Log_MMS_OutPreMain = &HFAA
        Log_MMS_OutMain = &HFB4
        Log_B2C_Express = &HBB8
    End Enum

End Module
