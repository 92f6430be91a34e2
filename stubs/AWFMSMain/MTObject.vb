' Stand-in for the maker's AWFMSMain.MTObject as the invoices call it: a business partner's
' buyer invoicing details (table SvcBillingInfo, one row per currency), and Invoicing, one such row.
Imports AWSysBase

Namespace AWFMSMain

    Public Class Invoicing
        Public Property ObjectNo As String
        Public Property CurrencyType As Integer
        Public Property TaxCode As String
        Public Property TaxAddress As String
        Public Property RMBBankCode As String
        Public Property RMBBankName As String
    End Class

    Public Class MTObject
        Inherits SysBaseCargo

        Public Function SetService(objSvc As SysServer) As Boolean
            If objSvc Is Nothing OrElse Not objSvc.DB_IsConnect Then Return False
            G_objService = objSvc
            Return True
        End Function

        ''' <summary>The invoicing details of the partner, by currency.</summary>
        Public Function GetInvoicing(strObjectNo As String) As List(Of Invoicing)
            Dim tab As DataTable = SysServer.QueryTable("select ObjectNo, CurrencyType, TaxCode, TaxAddress, RMBBankCode, RMBBankName from SvcBillingInfo where ObjectNo=@p0 order by CurrencyType", {strObjectNo})
            Return tab.Rows.Cast(Of DataRow)().Select(Function(r) New Invoicing With {
                .ObjectNo = G_objService.SB_MyTrim(r("ObjectNo")), .CurrencyType = CInt(G_objService.SB_MyVal(r("CurrencyType"))),
                .TaxCode = G_objService.SB_MyTrim(r("TaxCode")), .TaxAddress = G_objService.SB_MyTrim(r("TaxAddress")),
                .RMBBankCode = G_objService.SB_MyTrim(r("RMBBankCode")), .RMBBankName = G_objService.SB_MyTrim(r("RMBBankName"))}).ToList()
        End Function

    End Class

End Namespace
