' Stand-in for the maker's generated row class AWFMSMainBase.FinVoucher (an accounting voucher).
Namespace AWFMSMainBase

    Public Class FinVoucher
        Inherits StubTableRow

        Public Sub New()
            MyBase.New("FinVoucher", "VoucherID")
        End Sub

        Public Property VoucherID As Integer
        Public Property VOverFlag As Integer
        Public Property VConfirmFlag As Integer

    End Class

End Namespace
