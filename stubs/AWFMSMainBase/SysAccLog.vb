' Stand-in for the maker's AWFMSMainBase.SysAccLog: one row of the operation log table SysAccLog.
Namespace AWFMSMainBase

    Public Class SysAccLog
        Inherits StubTableRow

        Public Sub New()
            MyBase.New("SysAccLog", "SysAccLogID")
        End Sub

        Public Property SysAccLogID As Integer
        Public Property AccLogType As Integer
        Public Property AccountID As Integer
        Public Property InvoiceID As Integer
        Public Property CheckNoteID As Integer
        Public Property HBillID As Integer
        Public Property OrderBillID As Integer
        Public Property VoucherID As Integer
        Public Property WMSOutPreMainID As Integer
        Public Property B2CExpressID As Integer
        Public Property Out5ID As Integer
        Public Property OperateDate As Date
        Public Property OperatePersonNo As String
        Public Property OperateNote As String

    End Class

End Namespace

' The maker's privilege library carries the same log row as Fennoza.AWSysPrevlige.SysAccLog; it is
' the one row class above under that name.
Namespace Fennoza.AWSysPrevlige

    Public Class SysAccLog
        Inherits AWFMSMainBase.SysAccLog
    End Class

End Namespace
