' Stand-in for the maker's AWFMSMainBase.MTObject: a business partner (table MTObject), found by
' its object number.

Namespace AWFMSMainBase

    Public Class MTObject
        Inherits StubTableRow

        Public Sub New()
            MyBase.New("MTObject", "MTObjectID")
        End Sub

        Public Property MTObjectID As Integer
        Public Property ObjectNo As String
        Public Property ObjectNameC As String
        Public Property DebitCount As Decimal

        Public Overloads Function LoadFromDB(strObjectNo As String) As Boolean
            Return LoadWhere("ObjectNo=@p0", {strObjectNo})
        End Function

    End Class

End Namespace
