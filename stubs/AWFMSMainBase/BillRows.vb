' Stand-ins for the maker's generated row classes of a shipment: AWFMSMainBase.SvcHBill (house
' bill), SvcOrderBill (order / master bill), and the parts the bill readers of AWFMSMain take
' with them: SvcCustomer, SvcCustom (customs), SvcSea (containers), SvcQuantity (weights and
' counts). A part belongs to a house bill (HBillID), or to the whole order bill (HBillID -1).
Imports System.ComponentModel

Namespace AWFMSMainBase

    Public Class SvcHBill
        Inherits StubTableRow

        Public Sub New()
            MyBase.New("SvcHBill", "HBillID")
        End Sub

        Public Property HBillID As Integer
        <DefaultValue(-1)> Public Property OrderBillID As Integer
        Public Property WearHouseNo As String
        Public Property PreWT As Decimal
        Public Property PreVol As Decimal
        Public Property PreQty As Decimal
        Public Property StatusHBillType As Integer
        Public Property AirSeaType As Integer
        Public Property ImExType As Integer
        Public Property MBLCloseFlag As Integer
        Public Property DeleteFlag As Integer
        Public Property MakingDate As Date
        Public Property FinancialOKflag As Integer
        Public Property FinancialOKDate As Date
        Public Property FinancialOKPerSonNo As String

    End Class

    Public Class SvcOrderBill
        Inherits StubTableRow

        Public Sub New()
            MyBase.New("SvcOrderBill", "OrderBillID")
        End Sub

        Public Property OrderBillID As Integer
        Public Property AgentNo As String
        Public Property CarrierNo As String
        Public Property BookingAgentNo As String
        Public Property WearHouseNo As String
        Public Property StatusOrderBillType As Integer

    End Class

    ''' <summary>Common body of the bill parts: found by the house bill, or by the order bill alone.</summary>
    Public MustInherit Class SvcBillPart
        Inherits StubTableRow

        Protected Sub New(strTable As String, strKey As String)
            MyBase.New(strTable, strKey)
        End Sub

        <DefaultValue(-1)> Public Property HBillID As Integer
        <DefaultValue(-1)> Public Property OrderBillID As Integer

        Public Function LoadByHBill(lHBillID As Integer) As Boolean
            Return LoadWhere("HBillID=@p0", {lHBillID})
        End Function

        Public Function LoadByOrderBill(lOrderBillID As Integer) As Boolean
            Return LoadWhere("OrderBillID=@p0 and HBillID<=0", {lOrderBillID})
        End Function

    End Class

    Public Class SvcCustomer
        Inherits SvcBillPart

        Public Sub New()
            MyBase.New("SvcCustomer", "CustomerID")
        End Sub

        Public Property CustomerID As Integer
        Public Property CustomerNo As String

    End Class

    Public Class SvcCustom
        Inherits SvcBillPart

        Public Sub New()
            MyBase.New("SvcCustom", "CustomID")
        End Sub

        Public Property CustomID As Integer
        Public Property CustomAgentNo As String

    End Class

    Public Class SvcSea
        Inherits SvcBillPart

        Public Sub New()
            MyBase.New("SvcSea", "SeaID")
        End Sub

        Public Property SeaID As Integer
        Public Property ConWTCount As Decimal
        Public Property Con20GPCount As Decimal
        Public Property Con40GPCount As Decimal
        Public Property Con40HCCount As Decimal

    End Class

    Public Class SvcQuantity
        Inherits SvcBillPart

        Public Sub New()
            MyBase.New("SvcQuantity", "QuantityID")
        End Sub

        Public Property QuantityID As Integer
        Public Property WeightCount As Decimal
        Public Property VolumnCount As Decimal
        Public Property FeeWeightCount As Decimal
        Public Property QuantityCount As Decimal

    End Class

End Namespace
