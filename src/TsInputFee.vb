''' <summary>
''' Adds no members; all behaviour comes from AWFMSMainBase.TsInputFee.
''' </summary>
Public Class TsInputFee
    Inherits AWFMSMainBase.TsInputFee

End Class
