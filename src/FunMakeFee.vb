' Builds a list of fee lines from a fee template group and prices each line against a bill.
' LoadFromFeeGroup, or its wrapper LoadFromFMSFeeGroup, first clears the class's oFees collection.
' It then fills the collection through LoadFromFee, which copies each TsInputFee template row of
' the group and adds the fee type's tax amount. For an OBL or HBL key it then passes that same
' collection to LoadOBLWithFeeItem or LoadHBLWithFeeItem, which set each line's object number,
' unit count and amount from the loaded bill. SetService must succeed before any load, because
' every query and bill load goes through G_objService.
Option Strict Off
Option Explicit On

Public Class FunMakeFee
	Inherits AWSysBase.SysBaseCargo

    ''' <summary>
    ''' Only read and written by the ObjStatus property; no other member of this class looks at it.
    ''' </summary>
    Dim lObjStatus As AWSysBase.SysConst.SysObjStatusConstants
    ''' <summary>
    ''' Set only by LoadFromFeeGroup when the template fails to load or has no lines; every other
    ''' False result leaves the previous message in place.
    ''' </summary>
    Dim strErrorMsg As String
    ''' <summary>
    ''' Created in New, cleared and refilled by LoadFromFeeGroup, and exposed by PriceFeeItems. The
    ''' oFees parameters of the Load methods shadow this field, so those methods work on whatever
    ''' collection the caller passes.
    ''' </summary>
    Dim oFees As FunFeeItems

    ''' <summary>
    ''' Stores the service only when its database is connected; on False, whatever service was
    ''' stored before stays in use.
    ''' </summary>
    Public Function SetService(ByRef objSvc As AWSysBase.SysServer) As Boolean

        If objSvc.DB_IsConnect Then
            G_objService = objSvc
            SetService = True
        Else
            SetService = False
        End If

    End Function
    Public Property ObjStatus() As AWSysBase.SysConst.SysObjStatusConstants
        Get
            ObjStatus = lObjStatus
        End Get
        Set(ByVal Value As AWSysBase.SysConst.SysObjStatusConstants)
            If lObjStatus <> Value Then
                lObjStatus = Value
            End If
        End Set
    End Property


    Public ReadOnly Property ErrorMessage() As String
        Get
            ErrorMessage = strErrorMsg
        End Get
    End Property

    Public ReadOnly Property PriceFeeItems() As FunFeeItems
        Get
            PriceFeeItems = oFees
        End Get
    End Property

    Public Sub New()

        ' Creating the collection here means PriceFeeItems never returns Nothing right after
        ' construction.
        oFees = New FunFeeItems

    End Sub

    ''' <summary>
    ''' Gives the same result as LoadFromFeeGroup, including the messages it leaves in ErrorMessage.
    ''' </summary>
    Public Function LoadFromFMSFeeGroup(ByVal strMyFeeGroupNo As String, ByVal lMyTabType As AWSysBase.SysConst.SvcTabShareTypeConstants, ByVal lMyKey As Integer, Optional ByVal lMyLoadType As Integer = 0) As Boolean
        If LoadFromFeeGroup(strMyFeeGroupNo, lMyTabType, lMyKey, lMyLoadType) = False Then Return False
        Return True
    End Function
    ''' <summary>
    ''' Prices fee lines against the house bill with this ID. If the bill fails to load, it returns
    ''' False and leaves the lines untouched; otherwise it rewrites FeeObjectNo, Unit and FeeAmount
    ''' on every line and returns True.
    ''' </summary>
    Public Function LoadHBLWithFeeItem(ByVal lMyHBillID As Integer, ByRef oFees As FunFeeItems) As Boolean
        Dim oHbill As New AWFMSMain.SvcCBPartBill
        Dim i As Integer

        oHbill.SetService(G_objService)
        If oHbill.LoadFromDB(lMyHBillID) = False Then Return False

        For i = 0 To oFees.Count - 1

            ' UNKNOW and ZYYS1 to ZYYS3 have empty branches, so these lines keep the object number
            ' they already hold, such as a template default. Any type not listed at all is set to
            ' an empty string.
            Select Case oFees(i).FeeObjectType
                Case AWSysBase.SysConst.SvcTabFeeObjectConstants.svcTabObjectTypeCOLA
                    oFees(i).FeeObjectNo = oHbill.Obj_Customer.CustomerNo
                Case AWSysBase.SysConst.SvcTabFeeObjectConstants.svcTabObjectTypeCYDS
                    oFees(i).FeeObjectNo = oHbill.Obj_OrderBill.AgentNo
                Case AWSysBase.SysConst.SvcTabFeeObjectConstants.svcTabObjectTypeSPDW
                    oFees(i).FeeObjectNo = oHbill.Obj_OrderBill.CarrierNo
                Case AWSysBase.SysConst.SvcTabFeeObjectConstants.svcTabObjectTypeDCDL
                    oFees(i).FeeObjectNo = oHbill.Obj_OrderBill.BookingAgentNo
                Case AWSysBase.SysConst.SvcTabFeeObjectConstants.svcTabObjectTypeSRDL
                    oFees(i).FeeObjectNo = oHbill.Obj_Custom.CustomAgentNo
                Case AWSysBase.SysConst.SvcTabFeeObjectConstants.svcTabObjectTypeSSDL
                    oFees(i).FeeObjectNo = oHbill.Obj_HBill.WearHouseNo
                Case AWSysBase.SysConst.SvcTabFeeObjectConstants.svcTabObjectTypeUNKNOW
                Case AWSysBase.SysConst.SvcTabFeeObjectConstants.svcTabObjectTypeZYYS1
                Case AWSysBase.SysConst.SvcTabFeeObjectConstants.svcTabObjectTypeZYYS2
                Case AWSysBase.SysConst.SvcTabFeeObjectConstants.svcTabObjectTypeZYYS3
                Case Else
                    oFees(i).FeeObjectNo = ""
            End Select
            ' Unit is taken from the bill according to the unit type. For example, with 20GP,
            ' Con20GPCount 3 and UnitPrice 100, the amount is 300. Transpot gives 0 and therefore
            ' an amount of 0, while CONTAINER, Query, Opr, CW, VW, VQ, SubVOL and any unlisted
            ' type use 1, so the amount equals the unit price.
            Select Case oFees(i).UnitType
                Case AWSysBase.SysConst.SvcUnitTypeConstants.svcUnitTypeWT
                    oFees(i).Unit = oHbill.Obj_HBill.PreWT
                Case AWSysBase.SysConst.SvcUnitTypeConstants.svcUnitTypeVOL
                    oFees(i).Unit = oHbill.Obj_HBill.PreVol
                Case AWSysBase.SysConst.SvcUnitTypeConstants.svcUnitTypeCONWT
                    oFees(i).Unit = oHbill.Obj_Sea.ConWTCount
                Case AWSysBase.SysConst.SvcUnitTypeConstants.svcUnitTypeCONTAINER
                    oFees(i).Unit = 1
                Case AWSysBase.SysConst.SvcUnitTypeConstants.svcUnitTypeCBM
                    oFees(i).Unit = oHbill.Obj_Quantity.FeeWeightCount
                Case AWSysBase.SysConst.SvcUnitTypeConstants.svcUnitTypeTranspot
                    oFees(i).Unit = 0
                Case AWSysBase.SysConst.SvcUnitTypeConstants.svcUnitTypeQTY
                    oFees(i).Unit = oHbill.Obj_Quantity.QuantityCount
                Case AWSysBase.SysConst.SvcUnitTypeConstants.svcUnitTypeQuery
                    oFees(i).Unit = 1
                Case AWSysBase.SysConst.SvcUnitTypeConstants.svcUnitTypeOpr
                    oFees(i).Unit = 1
                Case AWSysBase.SysConst.SvcUnitTypeConstants.svcUnitTypeCW
                    oFees(i).Unit = 1
                Case AWSysBase.SysConst.SvcUnitTypeConstants.svcUnitTypeVW
                    oFees(i).Unit = 1
                Case AWSysBase.SysConst.SvcUnitTypeConstants.svcUnitTypeVQ
                    oFees(i).Unit = 1
                Case AWSysBase.SysConst.SvcUnitTypeConstants.svcUnitTypeSubCW
                    oFees(i).Unit = oHbill.Obj_Quantity.FeeWeightCount
                Case AWSysBase.SysConst.SvcUnitTypeConstants.svcUnitTypeSubWT
                    oFees(i).Unit = oHbill.Obj_HBill.PreWT
                Case AWSysBase.SysConst.SvcUnitTypeConstants.svcUnitTypeSubVOL
                    oFees(i).Unit = 1
                Case AWSysBase.SysConst.SvcUnitTypeConstants.svcUnitTypeSubQty
                    oFees(i).Unit = oHbill.Obj_HBill.PreQty

                Case AWSysBase.SysConst.SvcUnitTypeConstants.svcUnitType20GP
                    oFees(i).Unit = oHbill.Obj_Sea.Con20GPCount
                Case AWSysBase.SysConst.SvcUnitTypeConstants.svcUnitType40GP
                    oFees(i).Unit = oHbill.Obj_Sea.Con40GPCount
                Case AWSysBase.SysConst.SvcUnitTypeConstants.svcUnitType40HC
                    oFees(i).Unit = oHbill.Obj_Sea.Con40HCCount
                Case Else
                    oFees(i).Unit = 1
            End Select
            ' The product Unit * UnitPrice is stored as it is; house bill lines get no MinFee
            ' adjustment.
            oFees(i).FeeAmount = oFees(i).Unit * oFees(i).UnitPrice

        Next i
        Return True

    End Function

    ''' <summary>
    ''' Works like LoadHBLWithFeeItem, but on the whole bill with this ID. WT and VOL come from
    ''' Obj_Quantity, SSDL from Obj_OrderBill, and SubQty from QuantityCount, and amounts are raised
    ''' to MinFee afterwards.
    ''' </summary>
    Public Function LoadOBLWithFeeItem(ByVal lMyOrderBillID As Integer, ByRef oFees As FunFeeItems) As Boolean
        Dim oOBill As New AWFMSMain.SvcCBWholeBill
        Dim i As Integer

        oOBill.SetService(G_objService)
        If oOBill.LoadFromDB(lMyOrderBillID) = False Then Return False
        For i = 0 To oFees.Count - 1
            Select Case oFees(i).FeeObjectType
                Case AWSysBase.SysConst.SvcTabFeeObjectConstants.svcTabObjectTypeCOLA
                    oFees(i).FeeObjectNo = oOBill.Obj_Customer.CustomerNo
                Case AWSysBase.SysConst.SvcTabFeeObjectConstants.svcTabObjectTypeCYDS
                    oFees(i).FeeObjectNo = oOBill.Obj_OrderBill.AgentNo
                Case AWSysBase.SysConst.SvcTabFeeObjectConstants.svcTabObjectTypeSPDW
                    oFees(i).FeeObjectNo = oOBill.Obj_OrderBill.CarrierNo
                Case AWSysBase.SysConst.SvcTabFeeObjectConstants.svcTabObjectTypeDCDL
                    oFees(i).FeeObjectNo = oOBill.Obj_OrderBill.BookingAgentNo
                Case AWSysBase.SysConst.SvcTabFeeObjectConstants.svcTabObjectTypeSRDL
                    oFees(i).FeeObjectNo = oOBill.Obj_Custom.CustomAgentNo
                Case AWSysBase.SysConst.SvcTabFeeObjectConstants.svcTabObjectTypeSSDL
                    oFees(i).FeeObjectNo = oOBill.Obj_OrderBill.WearHouseNo
                Case AWSysBase.SysConst.SvcTabFeeObjectConstants.svcTabObjectTypeUNKNOW
                Case AWSysBase.SysConst.SvcTabFeeObjectConstants.svcTabObjectTypeZYYS1
                Case AWSysBase.SysConst.SvcTabFeeObjectConstants.svcTabObjectTypeZYYS2
                Case AWSysBase.SysConst.SvcTabFeeObjectConstants.svcTabObjectTypeZYYS3
                Case Else
                    oFees(i).FeeObjectNo = ""
            End Select
            Select Case oFees(i).UnitType
                Case AWSysBase.SysConst.SvcUnitTypeConstants.svcUnitTypeWT
                    oFees(i).Unit = oOBill.Obj_Quantity.WeightCount
                Case AWSysBase.SysConst.SvcUnitTypeConstants.svcUnitTypeVOL
                    oFees(i).Unit = oOBill.Obj_Quantity.VolumnCount
                Case AWSysBase.SysConst.SvcUnitTypeConstants.svcUnitTypeCONWT
                    oFees(i).Unit = oOBill.Obj_Sea.ConWTCount
                Case AWSysBase.SysConst.SvcUnitTypeConstants.svcUnitTypeCONTAINER
                    oFees(i).Unit = 1
                Case AWSysBase.SysConst.SvcUnitTypeConstants.svcUnitTypeCBM
                    oFees(i).Unit = oOBill.Obj_Quantity.FeeWeightCount
                Case AWSysBase.SysConst.SvcUnitTypeConstants.svcUnitTypeTranspot
                    oFees(i).Unit = 0
                Case AWSysBase.SysConst.SvcUnitTypeConstants.svcUnitTypeQTY
                    oFees(i).Unit = oOBill.Obj_Quantity.QuantityCount
                Case AWSysBase.SysConst.SvcUnitTypeConstants.svcUnitTypeQuery
                    oFees(i).Unit = 1
                Case AWSysBase.SysConst.SvcUnitTypeConstants.svcUnitTypeOpr
                    oFees(i).Unit = 1
                Case AWSysBase.SysConst.SvcUnitTypeConstants.svcUnitTypeCW
                    oFees(i).Unit = 1
                Case AWSysBase.SysConst.SvcUnitTypeConstants.svcUnitTypeVW
                    oFees(i).Unit = 1
                Case AWSysBase.SysConst.SvcUnitTypeConstants.svcUnitTypeVQ
                    oFees(i).Unit = 1
                Case AWSysBase.SysConst.SvcUnitTypeConstants.svcUnitTypeSubCW
                    oFees(i).Unit = oOBill.Obj_Quantity.FeeWeightCount
                Case AWSysBase.SysConst.SvcUnitTypeConstants.svcUnitTypeSubWT
                    ' SubWT prefers the separate sub-quantity weight. When that weight is 0 or
                    ' less, it falls back to the total weight; for example, sub weight 0 and total
                    ' 120 gives a Unit of 120.
                    If oOBill.Obj_SubQty.WeightCount > 0 Then
                        oFees(i).Unit = oOBill.Obj_SubQty.WeightCount
                    Else
                        oFees(i).Unit = oOBill.Obj_Quantity.WeightCount
                    End If
                Case AWSysBase.SysConst.SvcUnitTypeConstants.svcUnitTypeSubVOL
                    oFees(i).Unit = 1
                Case AWSysBase.SysConst.SvcUnitTypeConstants.svcUnitTypeSubQty
                    oFees(i).Unit = oOBill.Obj_Quantity.QuantityCount

                Case AWSysBase.SysConst.SvcUnitTypeConstants.svcUnitType20GP
                    oFees(i).Unit = oOBill.Obj_Sea.Con20GPCount
                Case AWSysBase.SysConst.SvcUnitTypeConstants.svcUnitType40GP
                    oFees(i).Unit = oOBill.Obj_Sea.Con40GPCount
                Case AWSysBase.SysConst.SvcUnitTypeConstants.svcUnitType40HC
                    oFees(i).Unit = oOBill.Obj_Sea.Con40HCCount
                Case Else
                    oFees(i).Unit = 1


            End Select
            oFees(i).FeeAmount = oFees(i).Unit * oFees(i).UnitPrice
            ' The minimum applies in both directions and keeps the sign. With MinFee 50, an amount
            ' of 30 becomes 50 and -30 becomes -50, while 0, 80 and -80 stay as they are. A MinFee
            ' of 0 or less turns the check off, and MaxFee is not applied here.
            If oFees(i).MinFee > 0 Then
                If 0 < oFees(i).FeeAmount And oFees(i).FeeAmount < oFees(i).MinFee Then oFees(i).FeeAmount = oFees(i).MinFee
                If oFees(i).FeeAmount < 0 And oFees(i).FeeAmount > -oFees(i).MinFee Then oFees(i).FeeAmount = -oFees(i).MinFee
            End If

        Next i
        Return True

    End Function

    ''' <summary>
    ''' Clears oFees before loading, so after a failure the collection is empty or holds only
    ''' unpriced template lines. lMyLoadType is accepted but not used in this method.
    ''' </summary>
    Public Function LoadFromFeeGroup(ByVal strMyFeeGroupNo As String, ByVal lMyTabType As AWSysBase.SysConst.SvcTabShareTypeConstants, ByVal lMyKey As Integer, Optional ByVal lMyLoadType As Integer = 0) As Boolean
        Dim i As Integer

        oFees.RemoveAll()
        If LoadFromFee(strMyFeeGroupNo, oFees) = False Then
            strErrorMsg = "费用模板记载出错！"
            Return False
        End If
        ' LoadFromFee succeeds with no lines when the group has no template rows.
        If oFees.Count <= 0 Then
            strErrorMsg = "费用模板没有明细！"
            Return False
        End If
        i = 0
        ' A negative type or key returns False after the template lines are already loaded, and
        ' sets no error message.
        If lMyTabType < 0 Or lMyKey < 0 Then Return False
        ' Only OBL and HBL keys are priced; any other tab type returns True with the raw template
        ' values. The pricing calls' results are ignored, so a bill that fails to load still gives
        ' True with unpriced lines.
        Select Case lMyTabType
            Case AWSysBase.SysConst.SvcTabShareTypeConstants.svcTabShareTypeOBL
                LoadOBLWithFeeItem(lMyKey, oFees)
            Case AWSysBase.SysConst.SvcTabShareTypeConstants.svcTabShareTypeHBL
                LoadHBLWithFeeItem(lMyKey, oFees)
        End Select
        Return True

    End Function

    ''' <summary>
    ''' Appends one FunFeeItem for each template row of the group to the passed collection and never
    ''' clears it first. A blank or whitespace-only group number, or a select that returns Nothing,
    ''' gives False with nothing added.
    ''' </summary>
    Public Function LoadFromFee(ByVal strFeeGroupNo As String, ByRef oFees As FunFeeItems) As Boolean
        Dim strSQL As String
        Dim objInput As TsInputFee
        Dim it As DataTable

        If strFeeGroupNo.Trim = "" Then
            LoadFromFee = False
            Exit Function
        End If
        objInput = New TsInputFee
        objInput.SetService(G_objService)
        ' Single quotes are doubled so the group number stays inside the SQL literal; for example,
        ' A'B is sent as A''B.
        strSQL = "Select InputFeeID From TsInputFee Where FeeGroupNo='" & Replace(strFeeGroupNo, "'", "''") & "'"
        it = G_objService.DB_ExecSelectSQLTable(strSQL, False)
        If it Is Nothing Then
            LoadFromFee = False
            Exit Function
        End If
        ' A group with no template rows gives no lines, which LoadFromFeeGroup reports.

        For Each y As DataRow In it.Rows
            If objInput.LoadFromDB(y("InputFeeID")) = True Then
                Dim oFeeItem1 As New FunFeeItem
                oFeeItem1.FeeTypeNo = objInput.FeeTypeNo
                oFeeItem1.CreditDebitType = objInput.CreditDebitType
                oFeeItem1.CurrencyType = objInput.CurrencyType
                oFeeItem1.FeePayType = objInput.FeePayType
                ' Tax is looked up only for a non-empty fee type number. If no MTFeeType row
                ' matches, TaxAmount keeps whatever value FunFeeItem starts with.
                If oFeeItem1.FeeTypeNo <> "" Then
                    Dim strMySql1 As String = "select TaxAmount from MTFeeType where FeeTypeNo='" & Replace(oFeeItem1.FeeTypeNo, "'", "''") & "' "
                    Dim rdMy As ADODB.Recordset
                    rdMy = G_objService.DB_ExecSelectSQL(strMySql1, False)
                    If Not rdMy.EOF Then
                        oFeeItem1.TaxAmount = G_objService.SB_MyVal(rdMy.Fields("TaxAmount").Value)
                    End If
                End If
                oFeeItem1.FeeObjectType = objInput.FeeObjectType
                oFeeItem1.UnitPrice = objInput.UnitPrice
                oFeeItem1.UnitType = objInput.UnitType
                oFeeItem1.UnitType1 = objInput.UnitType1
                oFeeItem1.MinFee = objInput.MinFee
                oFeeItem1.MaxFee = objInput.MaxFee
                ' The template's default object number is copied only when it is non-empty.
                ' Pricing keeps it for UNKNOW and ZYYS lines, replaces it for the mapped object
                ' types, and blanks it for any unlisted type.
                If objInput.DefObjectNo.Length > 0 Then oFeeItem1.FeeObjectNo = objInput.DefObjectNo
                oFeeItem1.DepartmentNo = objInput.DepartmentNo
                oFeeItem1.BusinessType = objInput.BusinessType
                oFeeItem1.MinFee = objInput.MinFee
                oFeeItem1.ProfitCenterNo = objInput.ProfitCenterNo
                oFeeItem1.UnitPriceCC = objInput.UnitPriceCC
                oFeeItem1.UnitType = objInput.UnitType
                oFeeItem1.StkFromDayCount = objInput.StkFromDayCount
                oFeeItem1.StkToDayCount = objInput.StkToDayCount
                oFees.Add(oFeeItem1)
            End If
        Next

        ' True even when no rows matched; LoadFromFeeGroup detects that case from the collection's
        ' count.
        Return True
    End Function


End Class
