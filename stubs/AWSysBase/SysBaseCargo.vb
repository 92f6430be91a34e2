' Stand-in for the maker's AWSysBase.SysBaseCargo, the base of every row class: it holds the
' service that SetService hands in.
Namespace AWSysBase

    Public Class SysBaseCargo

        Public G_objService As SysServer

    End Class

End Namespace
