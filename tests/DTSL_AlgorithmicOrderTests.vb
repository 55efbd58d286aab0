Imports CQG
Imports Xunit

Public Class DTSL_AlgorithmicOrderTests
    Private ReadOnly Form As New frmMain

    ''' <summary>
    ''' Sets or, with volume 0, removes the single level at price 100 on the bid (B) or ask (A) side
    ''' of F.US.EP.
    ''' </summary>
    Private Sub Quote(side As String, volume As Integer)
        Form.CEL.ApplyLine($"F.US.EP 0.25 {side} 100 {volume}")
    End Sub

    ''' <summary>
    ''' Item 0 of NextProperties is "Order type".
    ''' </summary>
    Private Sub Start(orderType As String)
        Form.NextProperties(0).Value = orderType
        Form.StartAlgorithmicOrder()
    End Sub

    <Fact>
    Sub PlacesOneOrderOnceTheVolumeFallsBelowTheThreshold()
        ' xUnit makes a new class instance per test, so each test has its own form and CEL and its
        ' first order gets ID 1.
        Quote("B", 12)
        Quote("A", 5)
        Start("otStopLimit")
        ' A bid volume of 10 equals the threshold, so nothing is placed yet.
        Quote("B", 10)
        Assert.Empty(Form.CEL.Orders)
        Quote("B", 0)
        Quote("A", 3)
        Assert.Equal("AO1_001", Assert.Single(Form.CEL.Orders).UEName)
    End Sub

    <Theory>
    <InlineData("otStop", eOrderSide.osdBuy, -1)>
    <InlineData("otStopLimit", eOrderSide.osdBuy, 99)>
    <InlineData("otStopLimit", eOrderSide.osdSell, 101)>
    Sub PlacesAtOnceAtThePricesOfItsType(orderType As String, side As eOrderSide, limitPrice As Double)
        Form.NextParameters.Side = side
        Quote("B", 5)
        Start(orderType)
        ' -1 means the otStop order carries no limit price.
        Assert.Equal(limitPrice, Assert.Single(Form.CEL.Orders).LimitPrice)
        Assert.Equal(100, Form.CEL.Orders(0).StopPrice)
    End Sub

    <Fact>
    Sub EndsWhenFilled()
        Quote("B", 5)
        Start("otLimit")
        ' An ask at 100 matches the resting order's price, so it fills at once and the algorithmic
        ' order ends.
        Quote("A", 3)
        Assert.True(Form.AlgorithmicOrders(0).IsFinal)
    End Sub

    <Fact>
    Sub RefusesMarketOrders()
        Quote("B", 5)
        Start("otMarket")
        Assert.True(Form.AlgorithmicOrders(0).IsFinal)
        Assert.Empty(Form.CEL.Orders)
    End Sub

    <Fact>
    Sub PlacesNothingOnceStopped()
        Start("otLimit")
        Form.StopAlgorithmicOrders()
        Quote("B", 5)
        Assert.Empty(Form.CEL.Orders)
    End Sub
End Class
