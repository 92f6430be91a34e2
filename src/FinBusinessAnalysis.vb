Imports Fennoza.AWSysCore
Imports Fennoza.AWSysPrevlige


Partial Public Class FinBusinessAnalysis
    Inherits AWFMSMainBase.SvcHBill


#Region "入账"
#End Region

End Class
