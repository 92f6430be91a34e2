Imports Fennoza.AWSysCore
Imports Fennoza.AWSysPrevlige


Partial Public Class FinBusinessAnalysis
    Inherits AWFMSMainBase.SvcHBill


#Region "入账"
#End Region

    ''' <summary>The account names, as FinBalanceStatement looks them up on this service.</summary>
    Private Function GET_MTFinItem(ByVal ParamArray arrFinItemNo() As String) As DataTable
        Dim objLookups As New FinBalanceStatement
        objLookups.SetService(G_objService)
        Return objLookups.GET_MTFinItem(arrFinItemNo)
    End Function

End Class
