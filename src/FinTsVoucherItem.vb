Public Class FinTsVoucherItem
    Inherits AWFMSMainBase.FinTsVoucherItem

    Private strErrorMsg As String

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Read-only to callers; only code inside this class can set it.
    ''' </summary>
    Public ReadOnly Property ErrorMessage As String
        Get
            Return strErrorMsg
        End Get
    End Property

End Class
