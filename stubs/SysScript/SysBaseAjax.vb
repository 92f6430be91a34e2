' Stand-in for the maker's Fennoza.SysScript.SysBaseAjax, the reply object of the web pages'
' Ajax calls: named return values that the page reads back.

Namespace Fennoza.SysScript

    Public Class SysBaseAjax

        Private ReadOnly dicRetPara As New Dictionary(Of String, String)

        ''' <summary>Adds (or replaces) a named return value of the reply.</summary>
        Public Sub AddRetPara(strName As String, strValue As String)
            dicRetPara(strName) = strValue
        End Sub

    End Class

End Namespace
