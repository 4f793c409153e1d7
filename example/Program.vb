' The host's part: creates the trading API, the algorithm and the price check, and runs them from
' commands typed on standard input (see README.md).
Imports System.Globalization
Imports System.Windows.Forms
Imports AlgorithmicOrders
Imports CQG
Imports CQGAlgorithmicOrderBuilder

Public Module Program
    Private ReadOnly Invariant As CultureInfo = CultureInfo.InvariantCulture

    Sub Main()
        Dim cel As New CQGCEL
        Dim algorithm As New SB_AlgorithmicOrder With {.ID = "1", .UENamePrefix = "SB", .CEL = cel}
        Dim priceCheck As New SB_WorkingOrders
        ' Input is read until ReadLine returns Nothing at end of input. Each line is echoed, then
        ' handled either as a property assignment or as a command, and is followed by a pump and a
        ' state print.
        Dim line As String = Console.ReadLine()
        Do While line IsNot Nothing
            Console.WriteLine("> " & line)
            Dim words As String() = line.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            Try
                ' Any line with an '=' is an assignment, even one that starts with a command word.
                ' The name is the trimmed text before the first '=', so names with spaces work.
                ' For example, "Stop Loss=3 StopLimit" gives the name "Stop Loss", the value "3"
                ' and the unit "StopLimit".
                If line.Contains("=") Then
                    Dim name As String = line.Substring(0, line.IndexOf("="c)).Trim()
                    Dim value As String() = line.Substring(line.IndexOf("="c) + 1).Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                    ' Array.Find gives Nothing when no property has exactly this name, because the
                    ' match is case-sensitive. The OrElse then refuses the line without calling
                    ' the check.
                    Dim aoProperty As AlgorithmicOrderProperty = Array.Find(algorithm.Properties, Function(p) p.Name = name)
                    If aoProperty Is Nothing OrElse Not priceCheck.SetPropertyValue(aoProperty, If(value.Length > 0, value(0), "")) Then
                        Console.WriteLine("refused: " & line)
                    ElseIf value.Length > 1 Then
                        ' The unit is set only after the check has taken the value. A refused line
                        ' therefore changes neither the value nor the unit.
                        aoProperty.Unit = value(1)
                    End If
                ElseIf words.Length > 0 Then
                    RunCommand(words, cel, algorithm)
                End If
            Catch ex As Exception
                Console.WriteLine(ex.Message)
            End Try
            ' The pump runs after every line, refused or not, so the algorithm still gets timer
            ' ticks between commands.
            PumpMessages(700)
            PrintState(cel, algorithm)
            line = Console.ReadLine()
        Loop
    End Sub

    Private Sub RunCommand(ByVal words As String(), ByVal cel As CQGCEL, ByVal algorithm As SB_AlgorithmicOrder)
        ' Command words match in any case, and their arguments are positional. For example, "order
        ' buy 10 ES limit 100" sets Side, Quantity, InstrumentName, Type and Price.
        Select Case words(0).ToLowerInvariant()
            Case "tick"
                cel.TickSize = Double.Parse(words(1), Invariant)
            Case "order"
                With algorithm.Parameters
                    ' ToEnum puts the prefix in front and ignores case, so "buy" gives osdBuy and
                    ' "stoplimit" gives otStopLimit.
                    .Side = ToEnum(Of eOrderSide)(words(1), "osd")
                    .Quantity = Integer.Parse(words(2))
                    .InstrumentName = words(3)
                    .Type = ToEnum(Of eOrderType)(words(4), "ot")
                    ' Price and StopLimitPrice are set only when given. A shorter order line
                    ' leaves their earlier values in place.
                    If words.Length > 5 Then .Price = Double.Parse(words(5), Invariant)
                    If words.Length > 6 Then .StopLimitPrice = Double.Parse(words(6), Invariant)
                End With
            Case "start"
                ' The properties are handed over before execution starts, in the same order the
                ' test harness uses.
                algorithm.AlgorithmicOrderPropertiesDefined()
                algorithm.StartExecution()
            Case "trade"
                ' The trade is always made in the algorithm's own instrument. For example, "trade
                ' 104 4" trades 4 contracts at 104.
                cel.Trade(algorithm.Parameters.InstrumentName, Double.Parse(words(1), Invariant), Integer.Parse(words(2)))
            Case "cancel"
                algorithm.CancelExecution()
            Case Else
                Console.WriteLine("unknown command: " & words(0))
        End Select
    End Sub

    ' The algorithm's timer ticks only while the message loop is pumped.
    Public Sub PumpMessages(ByVal milliseconds As Integer)
        Dim until As DateTime = DateTime.UtcNow.AddMilliseconds(milliseconds)
        Do While DateTime.UtcNow < until
            Application.DoEvents()
            ' The 10 ms sleep keeps the loop from spinning between DoEvents calls.
            Threading.Thread.Sleep(10)
        Loop
    End Sub

    Private Sub PrintState(ByVal cel As CQGCEL, ByVal algorithm As SB_AlgorithmicOrder)
        For Each order As CQGOrder In cel.Orders
            ' An order is cancelled when it is final and its last event is a cancel
            ' acknowledgement; any other final order counts as filled.
            Dim state As String = If(Not order.IsFinal, "working", If(order.LastEvent = eOrderEvent.oeAckCan, "cancelled", "filled"))
            ' Substring(3) strips "osd" from the side ("osdBuy" becomes "Buy"), and Substring(2)
            ' strips "ot" from the type ("otStopLimit" becomes "StopLimit").
            Console.WriteLine(String.Format(Invariant, "  {0,-10} {1,-4} {2,-9} qty {3,3} rem {4,3} limit {5,7} stop {6,7} {7}",
                order.UEName, order.Side.ToString().Substring(3), order.Type.ToString().Substring(2), order.Quantity,
                order.RemainingQuantity, order.LimitPrice, order.StopPrice, state))
        Next
        With algorithm.Parameters
            Console.WriteLine("  filled {0}, remaining {1}, liquidation {2}, final {3}", .FilledQuantity, .RemainingQuantity, algorithm.LiquidationQuantity, algorithm.IsFinal)
        End With
    End Sub
End Module
