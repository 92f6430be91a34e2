' Stand-ins for the maker's generated one-table row classes AWFMSMainBase.SvcInvoice (an invoice
' header, real or pre-invoice), SvcInvoiceFee (a print line), SvcInvoiceDtl (a detail row of a
' large invoice) and SvcInvoAcc (an account linked to an invoice). Each property is the column of
' the same name.
Imports System.ComponentModel

Namespace AWFMSMainBase

    Public Class SvcInvoice
        Inherits StubTableRow

        Public Sub New()
            MyBase.New("SvcInvoice", "InvoiceID")
        End Sub

        Public Property InvoiceID As Integer
        Public Property InvoiceCode As String
        Public Property AccountCode As String
        Public Property AccountCodeName As String
        Public Property OldAccountCode As String
        Public Property OldAccountCodeName As String
        <DefaultValue(-1)> Public Property OldInvoID As Integer
        <DefaultValue(-1)> Public Property HBillID As Integer
        Public Property ChkNoteFlowCode As String
        Public Property CreditDebitType As Integer
        Public Property InvoiceType As Integer
        Public Property CurrencyType As Integer
        Public Property TaxRate As Integer
        Public Property InnerType As Integer
        Public Property InteriorInvoiceType As Integer
        Public Property InvoiceSpecies As Integer
        Public Property Cumulativesum As Integer
        Public Property InvoModeFlag As Integer
        Public Property AccountType As Integer
        Public Property SendType As Integer
        Public Property AccountObjectNo As String
        Public Property OverObject As String
        Public Property ObjectName As String
        Public Property DepartmentNo As String
        Public Property KPDepartmentNo As String
        Public Property TotalFeeAmount As Decimal
        Public Property TotalTaxAmount As Decimal
        Public Property OverFeeAmount As Decimal
        Public Property USDExchangeRate As Decimal
        Public Property InvoiceNote As String
        Public Property ConNote As String
        Public Property MakingDate As Date
        Public Property MakingPersonNo As String
        Public Property LatestDate As Date
        Public Property LatestPersonNo As String
        Public Property ApplyFlag As Integer
        Public Property ApplyDate As Date
        Public Property ApplyPersonNo As String
        Public Property PrintFlag As Integer
        Public Property PrintDate As Date
        Public Property PrintPersonNo As String
        Public Property DeleteFlag As Integer
        Public Property DeleteDate As Date
        Public Property DeletePersonNo As String
        Public Property ReceiveFlag As Integer
        Public Property ReceiveDate As Date
        Public Property ReceivePersonNo As String
        Public Property TransFlag As Integer
        Public Property TransDate As Date
        Public Property TransPersonNo As String
        Public Property FirstSHFlag As Integer
        Public Property FirstSHPersonNo As String
        Public Property FirstSHTime As Date
        Public Property SecondSHFlag As Integer
        Public Property SecondSHPersonNo As String
        Public Property SecondSHTime As Date
        Public Property BusinessSHFlag As Integer
        Public Property BusinessSHPersonNo As String
        Public Property BusinessSHTime As Date
        Public Property InvoiceDate As Date
        Public Property RefFlag As Integer
        Public Property RedFlag As Integer
        Public Property RedDate As Date
        Public Property RedPersonNo As String
        Public Property SubRedFlag As Integer
        Public Property SubRedDate As Date
        Public Property SubRedNote As String
        Public Property SubRedPersonNo As String
        Public Property SubRedType As Integer
        Public Property VessleName As String
        Public Property Voyage As String
        Public Property VoyageDate As Date
        Public Property DRCode As String
        Public Property LoadingPortName As String
        Public Property DeliveryPortName As String
        Public Property InvoSales As String
        Public Property InvoHBLCode As String
        Public Property JOBNO As String
        Public Property TaxCode As String
        Public Property TaxAddress As String
        Public Property RMBBankCode As String
        Public Property RMBBankName As String
        Public Property USDTaxCode As String
        Public Property USDEMail3 As String
        Public Property USDBankName As String
        Public Property USDBankCode As String
        Public Property ISTMSFlag As Integer
        Public Property ISWMSFlag As Integer
        Public Property ISFMSFlag As Integer
        Public Property InvoiceIssuedPsnName As String
        Public Property InvoiceCheckedPsnName As String
        Public Property InvoiceCashPsnName As String
        Public Property AnnexNum As Integer

    End Class

    Public Class SvcInvoiceFee
        Inherits StubTableRow

        Public Sub New()
            MyBase.New("SvcInvoiceFee", "InvoiceFeeID")
        End Sub

        Public Property InvoiceFeeID As Integer
        <DefaultValue(-1)> Public Property InvoiceID As Integer
        Public Property CreditDebitType As Integer
        Public Property PrintFeeName As String
        Public Property FeeTypeNo As String
        Public Property BLCode As String
        Public Property FeeNote As String
        Public Property FeeAmount As Decimal
        Public Property PrintAmount As Decimal
        Public Property UnitPrice As Decimal
        Public Property Unit As Decimal
        Public Property TaxAmount As Decimal
        Public Property TaxName As Integer
        Public Property UnitType As Integer
        Public Property UnitTypeName As String
        Public Property LatestDate As Date
        Public Property LatestPersonNo As String
        Public Property MakingDate As Date
        Public Property MakingPersonNo As String

    End Class

    Public Class SvcInvoiceDtl
        Inherits StubTableRow

        Public Sub New()
            MyBase.New("SvcInvoiceDtl", "InvoiceDtlID")
        End Sub

        Public Property InvoiceDtlID As Integer
        <DefaultValue(-1)> Public Property InvoiceID As Integer
        Public Property InvoiceDtlFlowNo As String
        Public Property DtlCurrencyType As Integer
        Public Property DtlFeeAmount As Decimal
        Public Property DtlFeeTypeName As String
        Public Property FPDM As String
        Public Property FPHM As String
        Public Property YFPDM As String
        Public Property YFPHM As String

    End Class

    Public Class SvcInvoAcc
        Inherits StubTableRow

        Public Sub New()
            MyBase.New("SvcInvoAcc", "InvoAccID")
        End Sub

        Public Property InvoAccID As Integer
        <DefaultValue(-1)> Public Property AccountID As Integer
        <DefaultValue(-1)> Public Property InvoiceID As Integer

    End Class

End Namespace
