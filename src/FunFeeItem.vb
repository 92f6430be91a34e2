' Holds one fee line: quantity and price figures, amounts, type codes, rule text, stock day counts
' and organisational numbers, each behind a property. Most setters assign only when the new value
' differs and then call ChangeObjStatus, which moves the private status from unchanged to edited
' and leaves every other status alone. The constructor runs ClearData, which writes defaults
' straight to the fields and resets the status, so a freshly built or cleared item is not marked
' edited. The eight Out IDs are the exception among the setters: they store a new value without
' touching the status.
Option Explicit On
Imports AWSysBase
Public Class FunFeeItem : Inherits SysBaseCargo

    ''' <summary>
    ''' Edit state of the item; within this class only ClearData, which sets it to 0, and
    ''' ChangeObjStatus write it.
    ''' </summary>
    Private lObjStatus As SysObjStatusConstants
    Private bSelect As Boolean
    Private strFeeObjectNo As String
    Private strFeeTypeNo As String
    ''' <summary>
    ''' Quantity, price and amount are stored independently; no setter in this class derives
    ''' FeeAmount from Unit, UnitPrice, DisCount or the fee limits.
    ''' </summary>
    Private cUnit As Decimal
    Private cUnitPrice As Decimal
    Private cFeeAmount As Decimal
    Private lCreditDebitType As SvcCreditDebitConstants
    Private lCurrencyType As SvcCurrencyTypeConstants
    Private lAccountType As SvcAccountTypeConstants
    Private strFeeNote As String
    Private lFeePayType As SvcFeePayTypeConstants
    Private lFeeObjectType As SvcTabFeeObjectConstants
    Private lUnitType As SvcUnitTypeConstants
    Private cDiscount As Decimal
    Private cUnitPriceReal As Decimal
    Private cMinFee As Decimal
    Private cMaxFee As Decimal
    ''' <summary>
    ''' Plain Integer rather than SvcUnitTypeConstants, yet ClearData still seeds it with lUnit, the
    ''' same default as lUnitType.
    ''' </summary>
    Private lUnitType1 As Integer
    Private strClassNo As String
    Private cUnitPriceCC As Decimal
    Private cTaxAmount As Decimal
    ''' <summary>
    ''' Kept as Integer but exposed by PerType as Decimal; the PerType setter does the rounding
    ''' between the two.
    ''' </summary>
    Private lPerType As Integer
    Private strFeeRule As String
    ''' <summary>
    ''' Out1ID through Out8ID default to -1 in ClearData, and changing them does not mark the item
    ''' edited, unlike the other fields.
    ''' </summary>
    Private lOut1ID As Integer
    Private lOut2ID As Integer
    Private lOut3ID As Integer
    Private lOut4ID As Integer
    Private lOut5ID As Integer
    Private lOut6ID As Integer
    Private lOut7ID As Integer
    Private lOut8ID As Integer
    Private lStkFromDayCount As Integer
    Private lStkToDayCount As Integer
    Private lCarType As Integer
    Private lBusinessType As Integer
    Private strDepartmentNo As String
    Private strProfitCenterNo As String

    ''' <summary>
    ''' The base SysBaseCargo constructor runs first; ClearData then sets defaults without going
    ''' through the property setters, so no status change is triggered during construction.
    ''' </summary>
    Sub New()
        ClearData()
    End Sub


    Public Property Selected() As Boolean
        Get
            Return bSelect
        End Get
        Set(ByVal value As Boolean)
            ' Selection counts as an edit: toggling it while the status is unchanged moves the
            ' status to edited.
            If (bSelect <> value) Then
                bSelect = value
                ChangeObjStatus()
            End If
        End Set
    End Property
    Public Property Out1ID() As Integer
        Get
            Return lOut1ID
        End Get
        Set(ByVal value As Integer)
            ' Assigns only on change and never calls ChangeObjStatus, so the status cannot be used
            ' to detect a new Out ID; Out2ID to Out8ID behave the same way.
            If lOut1ID <> value Then
                lOut1ID = value
            End If
        End Set
    End Property
    Public Property Out2ID() As Integer
        Get
            Return lOut2ID
        End Get
        Set(ByVal value As Integer)
            If lOut2ID <> value Then
                lOut2ID = value
            End If
        End Set
    End Property
    Public Property Out3ID() As Integer
        Get
            Return lOut3ID
        End Get
        Set(ByVal value As Integer)
            If lOut3ID <> value Then
                lOut3ID = value
            End If
        End Set
    End Property
    Public Property Out4ID() As Integer
        Get
            Return lOut4ID
        End Get
        Set(ByVal value As Integer)
            If lOut4ID <> value Then
                lOut4ID = value
            End If
        End Set
    End Property
    Public Property Out5ID() As Integer
        Get
            Return lOut5ID
        End Get
        Set(ByVal value As Integer)
            If lOut5ID <> value Then
                lOut5ID = value
            End If
        End Set
    End Property
    Public Property Out6ID() As Integer
        Get
            Return lOut6ID
        End Get
        Set(ByVal value As Integer)
            If lOut6ID <> value Then
                lOut6ID = value
            End If
        End Set
    End Property
    Public Property Out7ID() As Integer
        Get
            Return lOut7ID
        End Get
        Set(ByVal value As Integer)
            If lOut7ID <> value Then
                lOut7ID = value
            End If
        End Set
    End Property
    Public Property Out8ID() As Integer
        Get
            Return lOut8ID
        End Get
        Set(ByVal value As Integer)
            If lOut8ID <> value Then
                lOut8ID = value
            End If
        End Set
    End Property
    Public Property FeeObjectNo() As String
        Get
            Return strFeeObjectNo
        End Get
        Set(ByVal value As String)
            ' The VB string <> operator treats Nothing and an empty string as equal, so setting
            ' Nothing over "" counts as no change and leaves both field and status as they were;
            ' every other string setter here behaves the same.
            If (strFeeObjectNo <> value) Then
                strFeeObjectNo = value
                ChangeObjStatus()
            End If
        End Set
    End Property

    Public Property FeeTypeNo() As String
        Get
            Return strFeeTypeNo
        End Get
        Set(ByVal value As String)
            If (strFeeTypeNo <> value) Then
                strFeeTypeNo = value
                ChangeObjStatus()
            End If
        End Set
    End Property

    Public Property Unit() As Decimal
        Get
            Return cUnit
        End Get
        Set(ByVal value As Decimal)
            ' Decimal comparison is by value, ignoring scale, so setting 1.00 over 1.0 counts as
            ' no change and keeps the old stored scale.
            If cUnit <> value Then
                cUnit = value
                ChangeObjStatus()
            End If
        End Set
    End Property

    Public Property UnitPrice() As Decimal
        Get
            Return cUnitPrice
        End Get
        Set(ByVal value As Decimal)
            If cUnitPrice <> value Then
                cUnitPrice = value
                ChangeObjStatus()
            End If
        End Set
    End Property
    Public Property UnitPriceReal() As Decimal
        Get
            Return cUnitPriceReal
        End Get
        Set(ByVal value As Decimal)
            If cUnitPriceReal <> value Then
                cUnitPriceReal = value
                ChangeObjStatus()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stored exactly as given; nothing in this class recalculates it when Unit, UnitPrice or
    ''' DisCount change.
    ''' </summary>
    Public Property FeeAmount() As Decimal
        Get
            Return cFeeAmount
        End Get
        Set(ByVal value As Decimal)
            If cFeeAmount <> value Then
                cFeeAmount = value
                ChangeObjStatus()
            End If
        End Set
    End Property

    Public Property CreditDebitType() As SvcCreditDebitConstants
        Get
            Return lCreditDebitType
        End Get
        Set(ByVal value As SvcCreditDebitConstants)
            If (lCreditDebitType <> value) Then
                lCreditDebitType = value
                ChangeObjStatus()
            End If
        End Set
    End Property

    Public Property CurrencyType() As SvcCurrencyTypeConstants
        Get
            Return lCurrencyType
        End Get
        Set(ByVal value As SvcCurrencyTypeConstants)
            If (lCurrencyType <> value) Then
                lCurrencyType = value
                ChangeObjStatus()
            End If
        End Set
    End Property

    Public Property AccountType() As SvcAccountTypeConstants
        Get
            Return lAccountType
        End Get
        Set(ByVal value As SvcAccountTypeConstants)
            If (lAccountType <> value) Then
                lAccountType = value
                ChangeObjStatus()
            End If
        End Set
    End Property

    Public Property FeeNote() As String
        Get
            Return strFeeNote
        End Get
        Set(ByVal value As String)
            If (strFeeNote <> value) Then
                strFeeNote = value
                ChangeObjStatus()
            End If
        End Set
    End Property
    Public Property FeeObjectType() As SvcTabFeeObjectConstants
        Get
            Return lFeeObjectType
        End Get
        Set(ByVal value As SvcTabFeeObjectConstants)
            If lFeeObjectType <> value Then
                lFeeObjectType = value
                ChangeObjStatus()
            End If
        End Set
    End Property
    Public Property UnitType() As SvcUnitTypeConstants
        Get
            Return lUnitType
        End Get
        Set(ByVal value As SvcUnitTypeConstants)
            If lUnitType <> value Then
                lUnitType = value
                ChangeObjStatus()
            End If
        End Set
    End Property
    Public Property FeePayType() As SvcFeePayTypeConstants
        Get
            Return lFeePayType
        End Get
        Set(ByVal value As SvcFeePayTypeConstants)
            If lFeePayType <> value Then
                lFeePayType = value
                ChangeObjStatus()
            End If
        End Set
    End Property
    Public Property DisCount() As Decimal
        Get
            Return cDiscount
        End Get
        Set(ByVal value As Decimal)
            If cDiscount <> value Then
                cDiscount = value
                ChangeObjStatus()
            End If
        End Set
    End Property

    ''' <summary>
    ''' MinFee and MaxFee are stored independently; nothing here checks that MinFee does not exceed
    ''' MaxFee or applies either limit to FeeAmount.
    ''' </summary>
    Public Property MinFee() As Decimal
        Get
            Return cMinFee
        End Get
        Set(ByVal value As Decimal)
            If cMinFee <> value Then
                cMinFee = value
                ChangeObjStatus()
            End If
        End Set
    End Property

    Public Property MaxFee() As Decimal
        Get
            Return cMaxFee
        End Get
        Set(ByVal value As Decimal)
            If cMaxFee <> value Then
                cMaxFee = value
                ChangeObjStatus()
            End If
        End Set
    End Property

    Public Property UnitType1() As Integer
        Get
            Return lUnitType1
        End Get
        Set(ByVal value As Integer)
            If lUnitType1 <> value Then
                lUnitType1 = value
                ChangeObjStatus()
            End If
        End Set
    End Property


    Public Property ClassNo() As String
        Get
            Return strClassNo
        End Get
        Set(ByVal value As String)
            If (strClassNo <> value) Then
                strClassNo = value
                ChangeObjStatus()
            End If
        End Set
    End Property

    Public Property UnitPriceCC() As Decimal
        Get
            Return cUnitPriceCC
        End Get
        Set(ByVal value As Decimal)
            If cUnitPriceCC <> value Then
                cUnitPriceCC = value
                ChangeObjStatus()
            End If
        End Set
    End Property
    Public Property TaxAmount() As Decimal
        Get
            Return cTaxAmount
        End Get
        Set(ByVal value As Decimal)
            If cTaxAmount <> value Then
                cTaxAmount = value
                ChangeObjStatus()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Exposes the Integer field as Decimal, so the getter always returns a whole number.
    ''' </summary>
    Public Property PerType() As Decimal
        Get
            PerType = CDec(lPerType)
        End Get
        Set(ByVal value As Decimal)
            ' The comparison widens the stored Integer to Decimal before CInt rounds, so a
            ' fractional value always counts as a change: with 2 stored, setting 2.4 stores
            ' CInt(2.4) = 2, the same value, yet still marks the item edited.
            If lPerType <> value Then
                ' CInt rounds halves to even, so 2.5 becomes 2 and 3.5 becomes 4, and it throws
                ' OverflowException outside the Integer range, which leaves the field and status
                ' as they were.
                lPerType = CInt(value)
                ChangeObjStatus()
            End If
        End Set
    End Property


    Public Property FeeRule() As String
        Get
            Return strFeeRule
        End Get
        Set(ByVal value As String)
            If (strFeeRule <> value) Then
                strFeeRule = value
                ChangeObjStatus()
            End If
        End Set
    End Property
    ''' <summary>
    ''' StkFromDayCount and StkToDayCount are stored separately, with no check that the from count
    ''' stays at or below the to count.
    ''' </summary>
    Public Property StkFromDayCount() As Integer
        Get
            Return lStkFromDayCount
        End Get
        Set(ByVal value As Integer)
            If lStkFromDayCount <> value Then
                lStkFromDayCount = value
                ChangeObjStatus()
            End If
        End Set
    End Property

    Public Property StkToDayCount() As Integer
        Get
            Return lStkToDayCount
        End Get
        Set(ByVal value As Integer)
            If lStkToDayCount <> value Then
                lStkToDayCount = value
                ChangeObjStatus()
            End If
        End Set
    End Property

    Public Property CarType() As Integer
        Get
            Return lCarType
        End Get
        Set(ByVal value As Integer)
            If lCarType <> value Then
                lCarType = value
                ChangeObjStatus()
            End If
        End Set
    End Property

    Public Property BusinessType() As Integer
        Get
            Return lBusinessType
        End Get
        Set(ByVal value As Integer)
            If lBusinessType <> value Then
                lBusinessType = value
                ChangeObjStatus()
            End If
        End Set
    End Property

    Public Property DepartmentNo() As String
        Get
            Return strDepartmentNo
        End Get
        Set(ByVal value As String)
            If (strDepartmentNo <> value) Then
                strDepartmentNo = value
                ChangeObjStatus()
            End If
        End Set
    End Property

    Public Property ProfitCenterNo() As String
        Get
            Return strProfitCenterNo
        End Get
        Set(ByVal value As String)
            If (strProfitCenterNo <> value) Then
                strProfitCenterNo = value
                ChangeObjStatus()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Resets every field to its default, writing the fields directly so ChangeObjStatus is not
    ''' called while it runs.
    ''' </summary>
    Public Sub ClearData(Optional ByRef bCopy As Boolean = False)
        ' The status goes back to 0 whatever it was, so an item edited before a ClearData call no
        ' longer reports that edit.
        lObjStatus = 0
        bSelect = False
        strFeeObjectNo = ""
        strFeeTypeNo = ""
        cUnit = 0
        cUnitPriceReal = 0
        cUnitPrice = 0
        cFeeAmount = 0
        lCreditDebitType = 0
        lCurrencyType = 0
        lAccountType = 0
        strFeeNote = ""
        lFeePayType = 0
        lFeeObjectType = 0
        ' Both unit type fields default to lUnit rather than 0, unlike the other type codes, which
        ' start at 0.
        lUnitType = SvcUnitTypeConstants.lUnit
        cDiscount = 0
        cMinFee = 0
        cMaxFee = 0
        lUnitType1 = SvcUnitTypeConstants.lUnit
        strClassNo = ""
        cUnitPriceCC = 0
        ' The tax amount starts at 1, while every other amount and price starts at 0.
        cTaxAmount = 1
        lPerType = 0
        strFeeRule = ""

        ' The Out IDs start at -1, not 0, so a cleared item has a different value here than a
        ' plain Integer default.
        lOut1ID = -1
        lOut2ID = -1
        lOut3ID = -1
        lOut4ID = -1
        lOut5ID = -1
        lOut6ID = -1
        lOut7ID = -1
        lOut8ID = -1
        lStkFromDayCount = 0
        lStkToDayCount = 0
        lCarType = 0
        lBusinessType = 0
        strDepartmentNo = ""
        strProfitCenterNo = ""
    End Sub

    ''' <summary>
    ''' Only the unchanged status advances, and it advances to edited; blank, new and edited stay as
    ''' they are, and any other value, including whatever 0 from ClearData maps to if it is none of
    ''' these, falls through every case unchanged.
    ''' </summary>
    Private Sub ChangeObjStatus()
        Select Case lObjStatus
            Case SysObjStatusConstants.lBlank
            Case SysObjStatusConstants.lEdited
            Case SysObjStatusConstants.lUnChange
                lObjStatus = SysObjStatusConstants.lEdited
            Case SysObjStatusConstants.lNew
        End Select
    End Sub


End Class
