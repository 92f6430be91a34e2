' Gives FunJournaling, a subclass of SvcHBill, a public parameterless constructor that only runs
' the base constructor.
Imports System.Data.SqlClient
Imports System.Data.SqlTypes

Imports AWSysPrevlige
Imports AWSysBase
Imports AWSysBase.dm3

Imports Newtonsoft.Json
Imports Newtonsoft.Json.Serialization

Imports AWFMSMainBase
Imports AWFMSMain

''' <summary>
''' 一般单据服务
''' </summary>
Partial Public Class FunJournaling
    Inherits SvcHBill

    Public Sub New()
        ' Adds no setup of its own, so a new instance starts with whatever state SvcHBill's
        ' constructor sets.
        MyBase.New()
    End Sub

End Class
