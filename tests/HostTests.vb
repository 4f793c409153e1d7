Imports CQG
Imports Xunit

Public Class HostTests
    <Fact>
    Public Sub OnlyTheMainOrderReachesTheHostAndACancelLiquidatesTheRest()
        Dim cel As New CQGCEL
        ' The trade at 104 closes 3 contracts in tier 1 and 1 in tier 2, which leaves 10 − 4 = 6
        ' open. The host only sees the main order, which is fully filled with 0 remaining.
        Dim algorithm As SB_AlgorithmicOrder = Started(cel, eOrderSide.osdBuy, 100, "Liquidate On Cancel=True")
        cel.Trade(Symbol, 104, 4)
        With algorithm.Parameters
            Assert.Equal({10, 0, 6}, {.FilledQuantity, .RemainingQuantity, algorithm.LiquidationQuantity})
        End With
        algorithm.CancelExecution()
        Dim liquidation As CQGOrder = cel.Orders.Last()
        Assert.Equal(eOrderType.otMarket, liquidation.Type)
        Assert.Equal(eOrderSide.osdSell, liquidation.Side)
        Assert.Equal(6, liquidation.Quantity)
    End Sub

    <Fact>
    Public Sub OnlyScalingOffsetTakesNoneAndOtherPricesMeetTheBaseCheck()
        Dim check As New SB_WorkingOrders
        Dim algorithm As SB_AlgorithmicOrder = NewAlgorithm(New CQGCEL, eOrderSide.osdBuy)
        ' Scaling Offset is the only property that takes "NONE". "0" fails the price > 0 check,
        ' and "2.5" passes it.
        Dim scalingOffset = algorithm.Properties(1), stopLoss = algorithm.Properties(2)
        Assert.True(check.SetPropertyValue(scalingOffset, "NONE"))
        Assert.False(check.SetPropertyValue(stopLoss, "NONE"))
        Assert.False(check.SetPropertyValue(scalingOffset, "0"))
        Assert.True(check.SetPropertyValue(stopLoss, "2.5"))
        Assert.Equal({"NONE", "2.5"}, {scalingOffset.Value, stopLoss.Value})
    End Sub
End Class
