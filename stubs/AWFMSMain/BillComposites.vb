' Stand-ins for the maker's composite bill readers AWFMSMain.SvcCBPartBill (a house bill with its
' order bill and parts) and AWFMSMain.SvcCBWholeBill (an order bill with its own parts, and the
' summed quantities of its house bills in Obj_SubQty).
Imports AWFMSMainBase
Imports AWSysBase

Namespace AWFMSMain

    Public MustInherit Class SvcCBBill
        Inherits SysBaseCargo

        Public ReadOnly Property Obj_OrderBill As New SvcOrderBill
        Public ReadOnly Property Obj_Customer As New SvcCustomer
        Public ReadOnly Property Obj_Custom As New SvcCustom
        Public ReadOnly Property Obj_Sea As New SvcSea
        Public ReadOnly Property Obj_Quantity As New SvcQuantity

        Public Function SetService(objSvc As SysServer) As Boolean
            If Not objSvc.DB_IsConnect Then Return False
            G_objService = objSvc
            For Each part As StubTableRow In {Obj_OrderBill, Obj_Customer, Obj_Custom, Obj_Sea, Obj_Quantity}
                part.SetService(objSvc)
            Next
            Return True
        End Function

    End Class

    Public Class SvcCBPartBill
        Inherits SvcCBBill

        Public ReadOnly Property Obj_HBill As New SvcHBill

        Public Overloads Function SetService(objSvc As SysServer) As Boolean
            Return MyBase.SetService(objSvc) AndAlso Obj_HBill.SetService(objSvc)
        End Function

        ''' <summary>False when the house bill is missing; missing parts stay cleared.</summary>
        Public Function LoadFromDB(lHBillID As Integer) As Boolean
            If Not Obj_HBill.LoadFromDB(lHBillID) Then Return False
            Obj_OrderBill.LoadFromDB(Obj_HBill.OrderBillID)
            Obj_Customer.LoadByHBill(lHBillID)
            Obj_Custom.LoadByHBill(lHBillID)
            Obj_Sea.LoadByHBill(lHBillID)
            Obj_Quantity.LoadByHBill(lHBillID)
            Return True
        End Function

    End Class

    Public Class SvcCBWholeBill
        Inherits SvcCBBill

        Public ReadOnly Property Obj_SubQty As New SvcQuantity

        ''' <summary>False when the order bill is missing; missing parts stay cleared.</summary>
        Public Function LoadFromDB(lOrderBillID As Integer) As Boolean
            If Not Obj_OrderBill.LoadFromDB(lOrderBillID) Then Return False
            Obj_Customer.LoadByOrderBill(lOrderBillID)
            Obj_Custom.LoadByOrderBill(lOrderBillID)
            Obj_Sea.LoadByOrderBill(lOrderBillID)
            Obj_Quantity.LoadByOrderBill(lOrderBillID)
            Dim tab As DataTable = SysServer.QueryTable("select ifnull(sum(WeightCount),0), ifnull(sum(VolumnCount),0), ifnull(sum(FeeWeightCount),0), ifnull(sum(QuantityCount),0) " &
                                                         "from SvcQuantity where OrderBillID=@p0 and HBillID>0", {lOrderBillID})
            Obj_SubQty.WeightCount = CDec(tab.Rows(0)(0))
            Obj_SubQty.VolumnCount = CDec(tab.Rows(0)(1))
            Obj_SubQty.FeeWeightCount = CDec(tab.Rows(0)(2))
            Obj_SubQty.QuantityCount = CDec(tab.Rows(0)(3))
            Return True
        End Function

    End Class

End Namespace
