' Declares SvcOrderProfitMonth as the base class's type with nothing added.
Imports AWSysBase.SysConst
Imports AWSysBase

Public Class SvcOrderProfitMonth
    Inherits AWFMSMainBase.SvcOrderProfitMonth



End Class
