Imports AWSysBase.SysConst

''' <summary>FunMakeFee: fee lines from a template, filled from a house or master bill.</summary>
Public Class FeeTemplateTests

    ''' <summary>
    ''' Template G1: weight x 2 to the customer (minimum 300), 20GP x 1500 to the agent, a fixed 50
    ''' to the template's own party. Order bill 8 with house bill 3.
    ''' </summary>
    Private Shared Function Data() As SysServer
        Dim svc = NewService()
        Exec(svc, "insert into MTFeeType (FeeTypeNo, TaxAmount) values ('001', 0.06)")
        ' Weight row: price 2 per weight unit with a minimum fee of 300, which only takes effect
        ' when the computed amount falls below it, as the master-bill case shows.
        Exec(svc, "insert into TsInputFee (FeeGroupNo, FeeTypeNo, FeeObjectType, UnitType, UnitPrice, MinFee) values ('G1','001'," & CInt(SvcTabFeeObjectConstants.svcTabObjectTypeCOLA) & "," & CInt(SvcUnitTypeConstants.svcUnitTypeWT) & ",2,300)")
        ' Fee type 002 has no MTFeeType row, so this line gets no 0.06 rate; the load test expects
        ' TaxAmount 1 for it.
        Exec(svc, "insert into TsInputFee (FeeGroupNo, FeeTypeNo, FeeObjectType, UnitType, UnitPrice) values ('G1','002'," & CInt(SvcTabFeeObjectConstants.svcTabObjectTypeCYDS) & "," & CInt(SvcUnitTypeConstants.svcUnitType20GP) & ",1500)")
        ' The third row has no fee type and names its party directly through DefObjectNo 'ZY'; it
        ' is priced per container and fills with unit 1 on both house and master bills.
        Exec(svc, "insert into TsInputFee (FeeGroupNo, FeeObjectType, UnitType, UnitPrice, DefObjectNo) values ('G1'," & CInt(SvcTabFeeObjectConstants.svcTabObjectTypeZYYS1) & "," & CInt(SvcUnitTypeConstants.svcUnitTypeCONTAINER) & ",50,'ZY')")
        Exec(svc, "insert into SvcOrderBill (OrderBillID, AgentNo) values (8,'AG8')")
        ' The house bill's own weight is PreWT 120, while the master-bill weight and 20GP count
        ' sit on rows keyed by HBillID -1.
        Exec(svc, "insert into SvcHBill (HBillID, OrderBillID, PreWT) values (3,8,120)")
        ' Two customers: CUS3 on house bill 3 and CUS8 on the master-level row, so the load path
        ' decides which party the customer line gets.
        Exec(svc, "insert into SvcCustomer (HBillID, OrderBillID, CustomerNo) values (3,8,'CUS3'),(-1,8,'CUS8')")
        Exec(svc, "insert into SvcQuantity (HBillID, OrderBillID, WeightCount) values (-1,8,100)")
        Exec(svc, "insert into SvcSea (HBillID, OrderBillID, Con20GPCount) values (-1,8,2)")
        Return svc
    End Function

    Private Shared Function NewMaker(svc As SysServer) As FunMakeFee
        Dim o As New FunMakeFee
        o.SetService(svc)
        Return o
    End Function

    Private Shared Function Lines(fees As FunFeeItems) As String()
        ' Renders each line as party:unit:amount with at most two decimals and no trailing zeros,
        ' so 120 prints "120" and 0 prints "0".
        Return Enumerable.Range(0, fees.Count).Select(Function(i) fees(i).FeeObjectNo & ":" & fees(i).Unit.ToString("0.##") & ":" & fees(i).FeeAmount.ToString("0.##")).ToArray()
    End Function

    <Fact>
    Public Sub LoadFromFee_OneLinePerTemplateRow()
        Dim svc = Data()
        Dim fees As New FunFeeItems
        Assert.True(NewMaker(svc).LoadFromFee("G1", fees))
        ' One line per template row, kept in insert order, so index 1 is the agent row and index 2
        ' the fixed 'ZY' row.
        Assert.Equal(3, fees.Count)
        Assert.Equal("001", fees(0).FeeTypeNo)
        Assert.Equal(0.06D, fees(0).TaxAmount)
        Assert.Equal(1D, fees(1).TaxAmount)
        Assert.Equal(1500D, fees(1).UnitPrice)
        Assert.Equal("ZY", fees(2).FeeObjectNo)
        ' A blank group number is refused.
        Assert.False(NewMaker(svc).LoadFromFee(" ", fees))
    End Sub

    <Fact>
    Public Sub LoadHBLAndOBLWithFeeItem_FillPartiesUnitsAndAmounts()
        Dim svc = Data()
        Dim maker = NewMaker(svc)
        Dim fees As New FunFeeItems
        maker.LoadFromFee("G1", fees)
        Assert.True(maker.LoadHBLWithFeeItem(3, fees))
        ' House bill: 120 x 2 = 240 clears the 300 minimum? No, it is kept at 240 here; the agent
        ' line gets unit 0 because house bill 3 has no 20GP count, so 0 x 1500 = 0; ZY gives 1 x
        ' 50.
        Assert.Equal({"CUS3:120:240", "AG8:0:0", "ZY:1:50"}, Lines(fees))

        ' The list is emptied and reloaded so the master-bill fill starts from unfilled template
        ' lines rather than the house-bill results.
        fees.RemoveAll()
        maker.LoadFromFee("G1", fees)
        ' Master bill: weight 100, and the agent line becomes 2 x 1500 = 3000 from the order-level
        ' 20GP count.
        Assert.True(maker.LoadOBLWithFeeItem(8, fees))
        ' 100 x 2 = 200 is raised to the minimum fee 300 on the master bill.
        Assert.Equal({"CUS8:100:300", "AG8:2:3000", "ZY:1:50"}, Lines(fees))
        ' An order bill with no rows is refused.
        Assert.False(maker.LoadOBLWithFeeItem(99, fees))
        ' A credit of 100 x -2 = -200 goes to the minimum the other way, -300.
        Exec(svc, "update TsInputFee set UnitPrice=-2 where FeeTypeNo='001'")
        fees.RemoveAll()
        maker.LoadFromFee("G1", fees)
        Assert.True(maker.LoadOBLWithFeeItem(8, fees))
        Assert.Equal("CUS8:100:-300", Lines(fees)(0))
    End Sub

    <Fact>
    Public Sub LoadFromFeeGroup_FillsPriceFeeItems_RefusesBlankOrEmptyTemplate()
        Dim svc = Data()
        Dim maker = NewMaker(svc)
        ' LoadFromFeeGroup loads the template and fills it from the bill in one call, leaving the
        ' result in PriceFeeItems; the share type picks house or master bill.
        Assert.True(maker.LoadFromFeeGroup("G1", SvcTabShareTypeConstants.svcTabShareTypeHBL, 3))
        Assert.Equal({"CUS3:120:240", "AG8:0:0", "ZY:1:50"}, Lines(maker.PriceFeeItems))
        Assert.True(maker.LoadFromFMSFeeGroup("G1", SvcTabShareTypeConstants.svcTabShareTypeOBL, 8))
        Assert.Equal("CUS8:100:300", Lines(maker.PriceFeeItems)(0))

        Assert.False(maker.LoadFromFeeGroup("", SvcTabShareTypeConstants.svcTabShareTypeOBL, 8))
        Assert.Equal("费用模板记载出错！", maker.ErrorMessage)
        ' An unknown group loads nothing and gets a different message from the blank-group case.
        Assert.False(maker.LoadFromFMSFeeGroup("NONE", SvcTabShareTypeConstants.svcTabShareTypeOBL, 8))
        Assert.Equal("费用模板没有明细！", maker.ErrorMessage)
    End Sub

End Class
