' Stand-ins for the maker's generated one-table row classes AWFMSMainBase.SvcAccount (a billed
' charge), SvcOrderFee (an order fee), SvcOrderProfitMonth (a bill's monthly profit) and
' TsInputFee (a fee template line). Each property is the column of the same name.
Imports System.ComponentModel

Namespace AWFMSMainBase

    Public Class SvcAccount
        Inherits StubTableRow

        Public Sub New()
            MyBase.New("SvcAccount", "AccountID")
        End Sub

        Public Property AccountID As Integer
        Public Property AccountCode As String
        <DefaultValue(-1)> Public Property CheckNoteID As Integer
        Public Property AccountObjectNo As String
        Public Property CreditDebitType As Integer
        Public Property AccountType As Integer
        Public Property CurrencyType As Integer
        Public Property TotalFeeAmount As Decimal
        Public Property TotalTaxAmount As Decimal
        Public Property TaxAmount As Decimal
        Public Property AccExchRate As Decimal
        Public Property ExchangeRate As Decimal
        Public Property CheckAmount As Decimal
        Public Property PaidAmount As Decimal
        Public Property UnitPrice As Decimal
        Public Property Unit As Decimal
        Public Property CheckFlag As Integer
        Public Property CheckDate As Date
        Public Property CheckPersonNo As String
        Public Property ConfirmFlag As Integer
        Public Property ConfirmDate As Date
        Public Property ConfirmPersonNo As String
        Public Property PayFlag As Integer
        Public Property PayDate As Date
        Public Property PayPersonNo As String
        Public Property PrintFlag As Integer
        Public Property PrintDate As Date
        Public Property PrintPersonNo As String
        Public Property InvoiceCode As String
        Public Property OverFlag As Integer
        Public Property OverDate As Date
        Public Property OverPersonNo As String
        Public Property OverFeeAmount As Decimal
        Public Property FinOverDate As Date
        Public Property FinOverPersonNo As String
        Public Property AccFeeCategoryType As Integer
        <DefaultValue(-1)> Public Property OldInvoID As Integer
        <DefaultValue(-1)> Public Property ProfitID As Integer
        Public Property FinOverFlag As Integer
        Public Property FinCloseFlag As Integer
        Public Property RedFlag As Integer
        Public Property RedDate As Date
        Public Property RedPersonNo As String
        Public Property StatementFlag As Integer
        Public Property AccProFlag As Integer
        Public Property SuperChangeFlag As Integer
        Public Property PrintPreFlag As Integer
        ''' <summary>Text, as its callers read it ("-1" or "" when there is no voucher).</summary>
        <DefaultValue("-1")> Public Property AccVoucherID As String
        <DefaultValue(-1)> Public Property InvoID As Integer
        <DefaultValue(-1)> Public Property InvPreID As Integer
        <DefaultValue(-1)> Public Property HBillID As Integer
        <DefaultValue(-1)> Public Property OrderBillID As Integer
        Public Property LockFeeDate As Date
        Public Property CHKNumber As String
        Public Property FeeChkCode As String
        Public Property APANumber As String
        Public Property FeeAPACode As String
        Public Property FeeObjectNo As String
        Public Property FeeTypeNo As String
        Public Property DepartmentNo As String
        Public Property SectionNo As String
        Public Property CostBranchNo As String
        Public Property ExternalAuthority As String
        Public Property AccountNote As String
        Public Property MakingDate As Date
        Public Property MakingPersonNo As String
        Public Property TaxRateType As Integer
        Public Property InnerFeeType As Integer
        Public Property InnerType As Integer
        Public Property AccountPayType As Integer
        Public Property TranseferType As Integer
        Public Property YSFeeChkFlag As Integer

    End Class

    Public Class SvcOrderFee
        Inherits StubTableRow

        Public Sub New()
            MyBase.New("SvcOrderFee", "OrderFeeID")
        End Sub

        Public Property OrderFeeID As Integer
        <DefaultValue(-1)> Public Property AccountID As Integer
        <DefaultValue(-1)> Public Property OrderBillID As Integer
        <DefaultValue(-1)> Public Property HBillID As Integer
        Public Property CreditDebitType As Integer
        Public Property CurrencyType As Integer
        Public Property AccountType As Integer
        Public Property FeeTypeNo As String
        Public Property FeeObjectNo As String
        Public Property ExchangeRate As Decimal
        Public Property FeeAmount As Decimal
        Public Property TaxAmount As Decimal
        Public Property OrderFeeNote As String

    End Class

    Public Class SvcOrderProfitMonth
        Inherits StubTableRow

        Public Sub New()
            MyBase.New("SvcOrderProfitMonth", "OrderProfitMonthID")
        End Sub

        Public Property OrderProfitMonthID As Integer
        <DefaultValue(-1)> Public Property HBillID As Integer
        Public Property ProfitDate As Date
        Public Property Zhangqi As String
        Public Property IncomeRMB As Decimal
        Public Property CostRMB As Decimal
        Public Property MakingDate As Date
        Public Property MakingPersonNo As String

    End Class

    Public Class TsInputFee
        Inherits StubTableRow

        Public Sub New()
            MyBase.New("TsInputFee", "InputFeeID")
        End Sub

        Public Property InputFeeID As Integer
        Public Property FeeGroupNo As String
        Public Property FeeTypeNo As String
        Public Property CreditDebitType As Integer
        Public Property CurrencyType As Integer
        Public Property FeePayType As Integer
        Public Property FeeObjectType As Integer
        Public Property UnitPrice As Decimal
        Public Property UnitType As Integer
        Public Property UnitType1 As Integer
        Public Property MinFee As Decimal
        Public Property MaxFee As Decimal
        Public Property DefObjectNo As String
        Public Property DepartmentNo As String
        Public Property BusinessType As Integer
        Public Property ProfitCenterNo As String
        Public Property UnitPriceCC As Decimal
        Public Property StkFromDayCount As Integer
        Public Property StkToDayCount As Integer

    End Class

End Namespace
