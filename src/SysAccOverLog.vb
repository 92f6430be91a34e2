''' <summary>
''' Adds no members; all behaviour comes from AWFMSMainBase.SysAccOverLog.
''' </summary>
Public Class SysAccOverLog
    Inherits AWFMSMainBase.SysAccOverLog


End Class
