Public Class FinTsVoucherItem
    Inherits AWFMSMainBase.FinTsVoucherItem

    Private strErrorMsg As String

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Read-only to callers; only code inside this class can set it. Else the base's message.
    ''' </summary>
    Public ReadOnly Property ErrorMessage As String
        Get
            ' A failure that the base class reports is in MyBase.ErrorMessage.
            Return If(String.IsNullOrEmpty(strErrorMsg), MyBase.ErrorMessage, strErrorMsg)
        End Get
    End Property

End Class
