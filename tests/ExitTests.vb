Imports CQG
Imports Xunit

Public Class ExitTests
    <Fact>
    Public Sub MainFillPlacesATargetAndAStopLossPerTier()
        Dim cel As New CQGCEL
        ' The main buy order fills at 100 with the default properties. Each tier then needs a sell
        ' limit target at 100 + 2 × tier (102, 104, 106) and a sell stop at 97, both for the same
        ' quantity.
        Started(cel, eOrderSide.osdBuy, 100)
        For tier As Integer = 1 To 3
            Dim target As CQGOrder = Leg(cel, "P", tier), stopLoss As CQGOrder = Leg(cel, "L", tier)
            Assert.Equal({eOrderSide.osdSell, eOrderSide.osdSell}, {target.Side, stopLoss.Side})
            Assert.Equal({eOrderType.otLimit, eOrderType.otStop}, {target.Type, stopLoss.Type})
            Assert.Equal({100.0 + 2 * tier, 97.0}, {target.LimitPrice, stopLoss.StopPrice})
            Assert.Equal(target.Quantity, stopLoss.Quantity)
        Next
    End Sub

    <Fact>
    Public Sub SellLegsLieOnTheOtherSideAndAStopLimitStopLossLimitsAtTheFill()
        Dim cel As New CQGCEL
        ' A sell that fills at 100 puts its targets below the fill: tier 1's target is at 100 − 2
        ' = 98. The StopLimit stop-loss stops at 100 + 3 = 103 and limits at the fill price of
        ' 100.
        Started(cel, eOrderSide.osdSell, 100, "Stop Loss=3 StopLimit")
        Dim target As CQGOrder = Leg(cel, "P", 1), stopLoss As CQGOrder = Leg(cel, "L", 1)
        Assert.Equal({eOrderSide.osdBuy, eOrderSide.osdBuy}, {target.Side, stopLoss.Side})
        Assert.Equal(98.0, target.LimitPrice)
        Assert.Equal(eOrderType.otStopLimit, stopLoss.Type)
        Assert.Equal({100.0, 103.0}, {stopLoss.LimitPrice, stopLoss.StopPrice})
    End Sub

    <Fact>
    Public Sub MainFillsInPartsGoToTheTiersInOrder()
        Dim cel As New CQGCEL
        Dim algorithm As SB_AlgorithmicOrder = NewAlgorithm(cel, eOrderSide.osdBuy)
        algorithm.AlgorithmicOrderPropertiesDefined()
        algorithm.StartExecution()
        ' Two fills before a timer tick: their quantities add up.
        cel.Trade(Symbol, 100, 3)
        ' After these two trades, 5 of the main order's 10 contracts are filled and 5 remain.
        cel.Trade(Symbol, 100, 2)
        Pump()
        ' The rest of the main order, then both targets placed so far: every order is final while
        ' tiers 2 and 3 still wait for their legs, so the algorithm must go on.
        cel.Trade(Symbol, 106, 10)
        Pump()
        Assert.Equal({3}, Legs(cel, "L", 1).Select(Function(o) o.Quantity))
        ' Tier 2 got its first 2 contracts from the fills at 100 and its last one from the fill at
        ' 106. That later leg's target is therefore 106 + 4 = 110, and tier 3's is 106 + 6 = 112.
        Assert.Equal({2, 1}, Legs(cel, "L", 2).Select(Function(o) o.Quantity))
        Assert.Equal({104.0, 110.0}, Legs(cel, "P", 2).Select(Function(o) o.LimitPrice))
        Assert.Equal(112.0, Leg(cel, "P", 3).LimitPrice)
        Assert.False(algorithm.IsFinal)
    End Sub

    <Fact>
    Public Sub AFilledLegCancelsItsOppositeAndAPartFillResizesIt()
        Dim cel As New CQGCEL
        Dim algorithm As SB_AlgorithmicOrder = Started(cel, eOrderSide.osdBuy, 100, "Scaling Offset=none")
        ' The trade fills tier 1's target at 102 (3 contracts) and 1 of tier 2's 3. Tier 1's
        ' stop-loss is cancelled, and tier 2's shrinks to 3 − 1 = 2. With no scaling offset, tier
        ' 3's stop stays at 97.
        cel.Trade(Symbol, 104, 4)
        Pump()
        Assert.Equal(eOrderEvent.oeAckCan, Leg(cel, "L", 1).LastEvent)
        Assert.DoesNotContain(Leg(cel, "L", 1).GUID, algorithm.OrderGUIDs)
        Assert.Equal(2, Leg(cel, "L", 2).Quantity)
        Assert.Equal(97.0, Leg(cel, "L", 3).StopPrice)
        Assert.False(Leg(cel, "L", 3).IsFinal)
    End Sub

    <Fact>
    Public Sub AnOrderIsResizedAtMostOnceIn300Milliseconds()
        Dim cel As New CQGCEL
        ' With 40% of 10, tier 1 has 4 contracts. The first one-contract fill resizes its
        ' stop-loss at once to 3, and the second fill, coming inside 300 ms, leaves it at 3. After
        ' the 400 ms pump, the third fill resizes it straight to 4 − 3 = 1.
        Started(cel, eOrderSide.osdBuy, 100, "Tier Quantity 1=40%", "Tier Quantity 3=30%")
        cel.Trade(Symbol, 102, 1)
        cel.Trade(Symbol, 102, 1)
        Assert.Equal(3, Leg(cel, "L", 1).Quantity)
        Pump(400)
        cel.Trade(Symbol, 102, 1)
        Assert.Equal(1, Leg(cel, "L", 1).Quantity)
    End Sub

    <Fact>
    Public Sub AFilledTargetMovesTheOtherStopLossesWhenScaling()
        Dim cel As New CQGCEL
        Started(cel, eOrderSide.osdBuy, 100, "Scaling Offset=1")
        ' Tier 1's target fills. Tiers 2 and 3 then have their stops moved from 97 to 101, while
        ' tier 1's stop keeps 97.
        cel.Trade(Symbol, 102, 3)
        Assert.Equal({97.0, 101.0, 101.0}, {1, 2, 3}.Select(Function(tier) Leg(cel, "L", tier).StopPrice))
    End Sub

    <Fact>
    Public Sub TheAlgorithmFinishesOnceEveryOrderIsFinal()
        Dim cel As New CQGCEL
        Dim algorithm As SB_AlgorithmicOrder = Started(cel, eOrderSide.osdBuy, 100)
        cel.Trade(Symbol, 106, 10)
        ' Every target has filled at 106, but the algorithm only notices that it is done on a
        ' timer tick, which needs the pump below.
        Assert.False(algorithm.IsFinal)
        Pump()
        Assert.True(algorithm.IsFinal)
        Assert.All(cel.Orders, Sub(order) Assert.True(order.IsFinal))
    End Sub
End Class
