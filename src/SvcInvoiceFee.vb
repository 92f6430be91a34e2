''' <summary>
''' 账单费用.
''' </summary>
Public Class SvcInvoiceFee
    Inherits AWFMSMainBase.SvcInvoiceFee

End Class
