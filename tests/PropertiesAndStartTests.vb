Imports CQG
Imports CQGAlgorithmicOrderBuilder
Imports Xunit

''' <summary>
''' Tests how the algorithmic order builder turns tier settings into leg quantities, refuses tier
''' settings that don't add up to the order quantity, and places exactly one main order on start
''' with the configured type, side and prices. Each test builds its own CQGCEL, so orders from one
''' test never show up in another.
''' </summary>
Public Class PropertiesAndStartTests
    <Fact>
    Public Sub RelativeTiersSplitTheOrderQuantityCarryingTheRemainder()
        Dim cel As New CQGCEL
        Started(cel, eOrderSide.osdBuy, 100, "Tier Quantity 1=33%", "Tier Quantity 2=33%", "Tier Quantity 3=34%")
        ' The tiers must total 10: 33% truncates to 3 for tiers 1 and 2, and tier 3 takes the
        ' remaining 4.
        Assert.Equal({3, 3, 4}, {1, 2, 3}.Select(Function(tier) Leg(cel, "P", tier).Quantity))
    End Sub

    <Fact>
    Public Sub TiersThatDoNotMakeTheOrderQuantityAreRefused()
        ' Returns the message of the exception that AlgorithmicOrderPropertiesDefined throws, so
        ' each case can check the reason for the refusal.
        Dim refusal = Function(a As String, b As String, c As String) Assert.Throws(Of CQGAlgorithmicOrderException)(
            Sub() NewAlgorithm(New CQGCEL, eOrderSide.osdBuy, "Tier Quantity 1=" & a, "Tier Quantity 2=" & b, "Tier Quantity 3=" & c).AlgorithmicOrderPropertiesDefined()).Message
        Assert.Contains("mixed", refusal("3", "30%", "70%"))
        ' Three tiers of 30% only reach 90%.
        Assert.Contains("was 90%", refusal("30%", "30%", "30%"))
        ' Absolute tiers of 3 add up to 9, one short of the order quantity of 10.
        Assert.Contains("Expected: 10, Actual: 9", refusal("3", "3", "3"))
    End Sub

    <Fact>
    Public Sub StartSubscribesTheInstrumentThenPlacesTheMainOrder()
        Dim cel As New CQGCEL
        Dim algorithm As SB_AlgorithmicOrder = NewAlgorithm(cel, eOrderSide.osdSell)
        With algorithm.Parameters
            .Type = eOrderType.otStopLimit
            .Price = 99
            .StopLimitPrice = 98.5
        End With
        algorithm.AlgorithmicOrderPropertiesDefined()
        algorithm.StartExecution()

        Dim main As CQGOrder = Assert.Single(cel.Orders)
        Assert.Equal(Symbol, main.Instrument.FullName)
        Assert.Equal(eOrderType.otStopLimit, main.Type)
        Assert.Equal(eOrderSide.osdSell, main.Side)
        Assert.Equal(10, main.Quantity)
        ' For a stop-limit order, StopLimitPrice becomes the limit price and Price becomes the
        ' stop price.
        Assert.Equal(98.5, main.LimitPrice)
        Assert.Equal(99.0, main.StopPrice)

        ' A later instrument event must not place another main order.
        cel.NewInstrument("NQ")
        Assert.Single(cel.Orders)
    End Sub
End Class
