' Keeps an ordered, index-addressed list of FunFeeItem objects in an ArrayList, with add, insert,
' remove and clear passing straight through to it.
Option Strict On
Option Explicit On
Imports AWSysBase
''' <summary>
''' 收费项集合
''' </summary>
Public Class FunFeeItems : Inherits SysBaseCargo


    Private oFeeItems As ArrayList
    Sub New()
        oFeeItems = New ArrayList
    End Sub

    ''' <summary>
    ''' 获取收费项总数
    ''' </summary>
    Public ReadOnly Property Count() As Integer
        Get
            Return CInt(oFeeItems.Count)
        End Get
    End Property

    Public Default ReadOnly Property Item(ByVal lKey As Integer) As FunFeeItem
        Get
            ' Option Strict On requires the cast; an index below 0 or at or beyond Count throws
            ' ArgumentOutOfRangeException.
            Return CType(oFeeItems.Item(lKey), FunFeeItem)
        End Get
    End Property

    Public Sub Add(ByRef Item As FunFeeItem)
        oFeeItems.Add(Item)
    End Sub
    Public Sub Remove(ByVal lKey As Integer)
        oFeeItems.RemoveAt(lKey)
    End Sub
    Public Sub RemoveAll()
        oFeeItems.Clear()
    End Sub
    Public Sub Insert(ByVal index As Integer, ByRef Item As FunFeeItem)
        oFeeItems.Insert(index, Item)
    End Sub
End Class
