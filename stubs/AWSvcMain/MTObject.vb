' Stand-in for the maker's AWSvcMain.MTObject: the partner row class AWFMSMainBase.MTObject under
' the name the service library gives it.

Namespace AWSvcMain

    Public Class MTObject
        Inherits AWFMSMainBase.MTObject
    End Class

End Namespace
