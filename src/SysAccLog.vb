' Writes one operation-log entry per call. Each helper creates a fresh AWFMSMainBase.SysAccLog,
' binds it to the caller's service, clears it, marks it as new and saves it at once. The helpers
' differ only in which link IDs they fill: invoice, check note, account, account plus HBillID, or
' account plus OrderBillID. The time comes from the local clock through Now(), and the operator
' comes from service parameter 101, so the service passed in must already carry that parameter.
Imports AWSysBase

Public Class SysAccLog
    ''' <summary>
    ''' The base type is written with its namespace because, inside this class, the bare name
    ''' SysAccLog would refer to this class itself. ObjStatus is set after ClearData, so the entry
    ''' is saved as a new record.
    ''' </summary>
    Public Shared Sub InvoiceLog(ByVal G_objService As SysServer, ByVal lMyInvoiceID As Integer, ByVal strMyLogMsg As String)
        Dim objLog As New AWFMSMainBase.SysAccLog
        objLog.SetService(G_objService)
        objLog.ClearData()
        objLog.ObjStatus = SysConst.SysObjStatusConstants.NEW_OBJ
        objLog.InvoiceID = lMyInvoiceID
        objLog.OperateDate = Now()
        objLog.OperatePersonNo = G_objService.LG_GetParaStr(101)
        objLog.OperateNote = strMyLogMsg
        objLog.SaveToDB()
    End Sub
'核销单
    Public Shared Sub CheckNoteLog(ByVal G_objService As SysServer, ByVal lMyCheckNoteID As Integer, ByVal strMyLogMsg As String)
        ' Same steps as InvoiceLog, but the entry is linked by CheckNoteID.
        Dim objLog As New AWFMSMainBase.SysAccLog
        objLog.SetService(G_objService)
        objLog.ClearData()
        objLog.ObjStatus = SysConst.SysObjStatusConstants.NEW_OBJ
        objLog.CheckNoteID = lMyCheckNoteID
        objLog.OperateDate = Now()
        objLog.OperatePersonNo = G_objService.LG_GetParaStr(101)
        objLog.OperateNote = strMyLogMsg
        objLog.SaveToDB()
    End Sub
    Public Shared Sub AccountLog(ByVal G_objService As SysServer, ByVal lMyAccountID As Integer, ByVal strMyLogMsg As String)
        Dim objLog As New AWFMSMainBase.SysAccLog
        objLog.SetService(G_objService)
        objLog.ClearData()
        objLog.ObjStatus = SysConst.SysObjStatusConstants.NEW_OBJ
        objLog.AccountID = lMyAccountID
        objLog.OperateDate = Now()
        objLog.OperatePersonNo = G_objService.LG_GetParaStr(101)
        objLog.OperateNote = strMyLogMsg
        objLog.SaveToDB()
    End Sub

    ''' <summary>
    ''' This overload of AccountLog also stores an HBillID, so one entry ties an account to a bill.
    ''' </summary>
    Public Shared Sub AccountLog(ByVal G_objService As SysServer, ByVal lMyAccountID As Integer, ByVal lMyHBillID As Integer, ByVal strMyLogMsg As String)
        Dim objLog As New AWFMSMainBase.SysAccLog
        objLog.SetService(G_objService)
        objLog.ClearData()
        objLog.ObjStatus = SysConst.SysObjStatusConstants.NEW_OBJ
        objLog.HBillID = lMyHBillID
        objLog.AccountID = lMyAccountID
        objLog.OperateDate = Now()
        objLog.OperatePersonNo = G_objService.LG_GetParaStr(101)
        objLog.OperateNote = strMyLogMsg
        objLog.SaveToDB()
    End Sub

    ''' <summary>
    ''' Same pattern as the four-argument AccountLog, with OrderBillID in place of HBillID.
    ''' </summary>
    Public Shared Sub OblAccountLog(ByVal G_objService As SysServer, ByVal lMyAccountID As Integer, ByVal lMyOrderBillID As Integer, ByVal strMyLogMsg As String)
        Dim objLog As New AWFMSMainBase.SysAccLog
        objLog.SetService(G_objService)
        objLog.ClearData()
        objLog.ObjStatus = SysConst.SysObjStatusConstants.NEW_OBJ
        objLog.OrderBillID = lMyOrderBillID
        objLog.AccountID = lMyAccountID
        objLog.OperateDate = Now()
        objLog.OperatePersonNo = G_objService.LG_GetParaStr(101)
        objLog.OperateNote = strMyLogMsg
        objLog.SaveToDB()
    End Sub
End Class
