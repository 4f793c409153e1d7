Imports AlgorithmicOrders
Imports CQG

' Joins an algorithm to the trading API as the host does; the example's message loop runs its timer.
Friend Module Harness
    Friend Const Symbol As String = "ES"

    ' A market order for 10 with the default properties, changed by settings "Name=value [unit]".
    Friend Function NewAlgorithm(ByVal cel As CQGCEL, ByVal side As eOrderSide, ParamArray settings As String()) As SB_AlgorithmicOrder
        Dim algorithm As New SB_AlgorithmicOrder With {.ID = "1", .UENamePrefix = "T", .CEL = cel}
        With algorithm.Parameters
            .InstrumentName = Symbol
            .Side = side
            .Quantity = 10
            .Type = eOrderType.otMarket
        End With
        For Each setting As String In settings
            Dim name As String = setting.Split("="c)(0)
            Dim value As String() = setting.Split("="c)(1).Split(" "c)
            Dim aoProperty = Array.Find(algorithm.Properties, Function(p) p.Name = name)
            aoProperty.Value = value(0)
            If value.Length > 1 Then aoProperty.Unit = value(1)
        Next
        Return algorithm
    End Function

    ' Defines the properties, starts, and fills the main order in full at the price.
    Friend Function Started(ByVal cel As CQGCEL, ByVal side As eOrderSide, ByVal price As Double, ParamArray settings As String()) As SB_AlgorithmicOrder
        Dim algorithm As SB_AlgorithmicOrder = NewAlgorithm(cel, side, settings)
        algorithm.AlgorithmicOrderPropertiesDefined()
        algorithm.StartExecution()
        cel.Trade(Symbol, price, 10)
        Pump()
        Return algorithm
    End Function

    ' Long enough for a timer tick and for the 300 ms after it.
    Friend Sub Pump(Optional ByVal milliseconds As Integer = 1200)
        Example.Program.PumpMessages(milliseconds)
    End Sub

    ' The legs of a tier, by kind: "P" target, "L" stop-loss.
    Friend Function Legs(ByVal cel As CQGCEL, ByVal kind As String, ByVal tier As Integer) As List(Of CQGOrder)
        Return cel.Orders.FindAll(Function(o) o.UEName.StartsWith("T" & kind & tier))
    End Function

    Friend Function Leg(ByVal cel As CQGCEL, ByVal kind As String, ByVal tier As Integer) As CQGOrder
        Return Legs(cel, kind, tier).Single()
    End Function
End Module
