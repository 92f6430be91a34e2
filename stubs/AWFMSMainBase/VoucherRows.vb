' Stand-ins for the maker's generated one-table row classes AWFMSMainBase.FinVoucher (an accounting
' voucher), FinVoucherFee (a voucher line), SysAccOverLog (an account settled on a voucher) and
' FinMonthlyCloseDetail (a month-close balance row), FinTsVoucherMain and FinTsVoucherItem (a
' voucher template and its items), and FinBase with the line's project states.
' Each property is the column of the same name.
Imports System.ComponentModel

Namespace AWFMSMainBase

    Public Class FinVoucher
        Inherits StubTableRow

        Public Sub New()
            MyBase.New("FinVoucher", "VoucherID")
        End Sub

        Public Property VoucherID As Integer
        Public Property VoucherCode As String
        Public Property VoucherType As Integer
        Public Property VoucherFinType As Integer
        Public Property VoucherDate As Date
        Public Property DepartmentNo As String
        Public Property SectionNo As String
        Public Property VoucherNote As String
        Public Property VoucherObjNo As String
        Public Property VoucherBankNo As String
        Public Property VCdtDbtType As Integer
        Public Property VInitFeeAmount As Decimal
        Public Property VInitCurrType As Integer
        Public Property USDExchangRate As Decimal
        Public Property VBankFeeAmount As Decimal
        Public Property VBankFeeCurrType As Integer
        Public Property PrePayAmount As Decimal
        Public Property VPayMakeAmount As Decimal
        Public Property VPayMakeCreditAmount As Decimal
        Public Property VOverFeeAmount As Decimal
        Public Property VOverFlag As Integer
        Public Property VOverDate As Date
        Public Property VOverPersonNo As String
        Public Property VConfirmFlag As Integer
        Public Property VConfirmDate As Date
        Public Property VConfirmPersonNo As String
        Public Property TransFlag As Integer
        Public Property TransDate As Date
        Public Property TransPersonNo As String
        Public Property MakingDate As Date
        Public Property MakingPersonNo As String

    End Class

    Public Class FinVoucherFee
        Inherits StubTableRow

        Public Sub New()
            MyBase.New("FinVoucherFee", "VoucherFeeID")
        End Sub

        Public Property VoucherFeeID As Integer
        <DefaultValue(-1)> Public Property VoucherID As Integer
        Public Property FinFeeTypeNo As String
        Public Property FeeTypeName As String
        Public Property FeeNote As String
        Public Property FeeAmount As Decimal
        Public Property VouFeeAmount As Decimal
        Public Property CurrencyType As Integer
        Public Property VouExchRate As Decimal
        Public Property CreditDebitType As Integer
        Public Property VouDebitFee As Decimal
        Public Property VouCreditFee As Decimal
        Public Property VouFromType As Integer
        Public Property VouDepartmentNo As String
        Public Property VouSessionNo As String
        Public Property VouUserNo As String
        Public Property VouCostCenterNo As String
        Public Property VouObjectNo As String
        Public Property FinItemProjectType As Integer
        Public Property MakingDate As Date
        Public Property MakingPersonNo As String
        Public Property LatestDate As Date
        Public Property LatestPersonNo As String

    End Class

    Public Class SysAccOverLog
        Inherits StubTableRow

        Public Sub New()
            MyBase.New("SysAccOverLog", "AccOverLogID")
        End Sub

        Public Property AccOverLogID As Integer
        <DefaultValue(-1)> Public Property AccountID As Integer
        <DefaultValue(-1)> Public Property VoucherID As Integer
        Public Property AccOverType As Integer
        Public Property OPOverDate As Date
        Public Property OverFee As Decimal
        Public Property OverCurrType As Integer
        Public Property OverPayType As Integer
        Public Property PayAmount As Decimal
        Public Property PayCurrencyType As Integer
        Public Property MakingDate As Date
        Public Property MakingPersonNo As String

    End Class

    Public Class FinMonthlyCloseDetail
        Inherits StubTableRow

        Public Sub New()
            MyBase.New("FinMonthlyCloseDetail", "MonthlyCloseDetailID")
        End Sub

        Public Property MonthlyCloseDetailID As Integer
        Public Property CloseYear As String
        Public Property CloseMonth As String
        Public Property CloseFinItem As String
        Public Property CloseFinItemName As String
        Public Property CloseFinItemDRType As Integer
        Public Property CloseCurrency As Integer
        Public Property CloseInitOrgAmt As Decimal
        Public Property CloseInitRate As Decimal
        Public Property CloseInitAmt As Decimal
        Public Property CloseDRGenOrgAmt As Decimal
        Public Property CloseDRGenAmt As Decimal
        Public Property CloseCRGenOrgAmt As Decimal
        Public Property CloseCRGenAmt As Decimal
        Public Property CloseFinOrgAmt As Decimal
        Public Property CloseFinRate As Decimal
        Public Property CloseFinAmt As Decimal
        Public Property CloseDepartment As String
        Public Property CloseSession As String
        Public Property CloseUser As String
        Public Property CloseCostCenter As String
        Public Property CloseObject As String
        Public Property FinItemProjectType As Integer

    End Class

    Public Class FinTsVoucherMain
        Inherits StubTableRow

        Public Sub New()
            MyBase.New("FinTsVoucherMain", "VoucherMainID")
        End Sub

        Public Property VoucherMainID As Integer
        Public Property VoucherMainName As String
        Public Property VoucherFinType As Integer
        Public Property VCdtDbtType As Integer

    End Class

    Public Class FinTsVoucherItem
        Inherits StubTableRow

        Public Sub New()
            MyBase.New("FinTsVoucherItem", "VoucherItemID")
        End Sub

        Public Property VoucherItemID As Integer
        <DefaultValue(-1)> Public Property VoucherMainID As Integer
        Public Property ItemOrderIdx As Integer
        Public Property ItemCdtDbtType As Integer
        Public Property ItemCacuType As Integer
        Public Property ItemFeeTypeNo As String
        Public Property ItemFeeNote As String
        Public Property ItemBankNo As String
        <DefaultValue(-1)> Public Property ItemAccType As Integer
        <DefaultValue(-1)> Public Property ItemCurrency As Integer
        <DefaultValue(-1)> Public Property ItemAccCdtDbtType As Integer
        <DefaultValue(-1)> Public Property AccInnerType As Integer
        Public Property CostCenterNo As String
        Public Property ItemACCFeeTypeNo As String
        Public Property SumByBillTo As Integer
        Public Property SumByCostcenter As Integer
        Public Property SumByStdCurr As Integer

    End Class

    Public Class FinBase

        ''' <summary>The project state of a voucher line; fipOK (0): its project auxiliary is filled in correctly.</summary>
        Public Enum FinItemProjectTypeEnum
            fipOK = 0
        End Enum

    End Class

End Namespace
