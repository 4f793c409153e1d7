' Stand-in for the host program that loads algorithmic orders (namespace CQGAlgorithmicOrderBuilder),
' which can't be had here: it hands an algorithm its trading API, parameters and custom properties,
' places and cancels its orders and passes their events on.
Imports System.Globalization
Imports System.IO
Imports System.Xml.Serialization
Imports CQG

Namespace Global.CQGAlgorithmicOrderBuilder
    Public Class CQGAlgorithmicOrder
        Private ReadOnly m_Instruments As New Dictionary(Of String, CQGInstrument)

        Public WithEvents CEL As CQGCEL
        Public ReadOnly Property Parameters As New CQGAlgorithmicOrderParameters
        Public ReadOnly Property CustomProperties As AlgorithmicOrderProperties
        Public ReadOnly Property Properties As AlgorithmicOrderProperty()
        Public Property ID As String
        Public Property UENamePrefix As String
        Public Property LiquidateOnCancel As Boolean
        ' What a cancel with LiquidateOnCancel closes with a market order.
        Public Property LiquidationQuantity As Integer
        Public Property IsFinal As Boolean
        ' The orders whose events reach OrderChanged.
        Public ReadOnly Property OrderGUIDs As New List(Of String)

        ' Reads the custom properties from <class name>.xml beside the algorithm's assembly.
        Public Sub New()
            Dim file As String = Path.Combine(Path.GetDirectoryName(Me.GetType().Assembly.Location), Me.GetType().Name & ".xml")
            Using reader As New StreamReader(file)
                CustomProperties = CType(New XmlSerializer(GetType(AlgorithmicOrderProperties)).Deserialize(reader), AlgorithmicOrderProperties)
            End Using
            Properties = CustomProperties.AlgoOrderProperty
        End Sub

        Private Sub CEL_InstrumentSubscribed(ByVal symbol As String, ByVal instrument As CQGInstrument) Handles CEL.InstrumentSubscribed
            InstrumentSubscribed(symbol, instrument)
        End Sub

        Private Sub CEL_OrderChanged(ByVal change_type As eChangeType, ByVal cqg_order As CQGOrder, ByVal old_properties As CQGOrderProperties, ByVal cqg_fill As CQGFill, ByVal cqg_error As CQGError) Handles CEL.OrderChanged
            If OrderGUIDs.Contains(cqg_order.GUID) Then OrderChanged(change_type, cqg_order, old_properties, cqg_fill, cqg_error)
        End Sub

        Protected Sub Log(ByVal message As String)
            Trace.WriteLine(message)
        End Sub

        Protected Function GetInstrumentByName(ByVal name As String) As CQGInstrument
            Dim instrument As CQGInstrument = Nothing
            m_Instruments.TryGetValue(name, instrument)
            Return instrument
        End Function

        Protected Sub CreateAndPlaceOrder(ByVal type As eOrderType, ByVal instrumentName As String, ByVal quantity As Integer, ByVal side As eOrderSide, ByVal limitPrice As Double, ByVal stopPrice As Double, ByVal ueName As String, ByRef order As CQGOrder, ByVal tags As Dictionary(Of String, String), ByVal duration As eOrderDuration)
            order = CEL.PlaceOrder(type, GetInstrumentByName(instrumentName), quantity, side, limitPrice, stopPrice, ueName, tags)
            OrderGUIDs.Add(order.GUID)
        End Sub

        Protected Sub CancelOrder(ByVal order As CQGOrder)
            order.Cancel()
        End Sub

        Public Overridable Sub StartExecution()
        End Sub

        Public Overridable Sub StopExecution()
            IsFinal = True
        End Sub

        Public Overridable Sub AlgorithmicOrderPropertiesDefined()
        End Sub

        Public Overridable Sub InstrumentSubscribed(ByVal cqg_symbol As String, ByVal cqg_instrument As CQGInstrument)
            m_Instruments(cqg_instrument.FullName) = cqg_instrument
        End Sub

        Public Overridable Sub OrderChanged(ByVal change_type As eChangeType, ByVal cqg_order As CQGOrder, ByVal old_properties As CQGOrderProperties, ByVal cqg_fill As CQGFill, ByVal cqg_error As CQGError)
            If cqg_fill IsNot Nothing Then SetFilledQuantity(cqg_fill)
            UpdateParameters(cqg_order)
            If cqg_order.IsFinal Then SetFinalizedQuantity(cqg_order)
        End Sub

        Public Overridable Sub SetFilledQuantity(ByVal cqgFill As CQGFill)
            Parameters.FilledQuantity += cqgFill.Quantity(0)
        End Sub

        Protected Overridable Sub UpdateParameters(ByVal cqg_order As CQGOrder)
            Parameters.RemainingQuantity = cqg_order.RemainingQuantity
        End Sub

        Public Overridable Sub SetFinalizedQuantity(ByVal cqgOrder As CQGOrder)
            Parameters.RemainingQuantity = 0
        End Sub

        ' The user's cancel: the working orders go, the algorithm stops, and with LiquidateOnCancel the
        ' open quantity is closed by a market order that the algorithm does not track.
        Public Sub CancelExecution()
            For Each order As CQGOrder In CEL.Orders.FindAll(Function(o) OrderGUIDs.Contains(o.GUID))
                If order.CanBeCanceled Then CancelOrder(order)
            Next
            StopExecution()
            If LiquidateOnCancel AndAlso LiquidationQuantity > 0 Then
                CEL.PlaceOrder(eOrderType.otMarket, GetInstrumentByName(Parameters.InstrumentName), LiquidationQuantity, GetOppositeOrderSide(Parameters.Side), Double.NaN, Double.NaN, UENamePrefix & "LIQ" & ID, Nothing)
            End If
        End Sub
    End Class

    Public Class CQGAlgorithmicOrderParameters
        Public InstrumentName As String
        Public Side As eOrderSide
        Public Quantity As Integer
        Public Type As eOrderType
        Public Price As Double
        Public StopLimitPrice As Double
        Public FilledQuantity As Integer
        Public RemainingQuantity As Integer
    End Class

    Public Class AlgorithmicOrderProperties
        <XmlElement> Public AlgoOrderProperty As AlgorithmicOrderProperty()
    End Class

    Public Class AlgorithmicOrderProperty
        <XmlAttribute> Public Name As String
        <XmlAttribute> Public Value As String
        <XmlAttribute> Public Unit As String
        <XmlAttribute> Public IsPrice As Boolean
    End Class

    ' The grid where the user types property values.
    Public Class CQGWorkingOrders
        ' A price property's text must pass ValidatePrice (as NaN when it is no number) to be taken.
        Public Function SetPropertyValue(ByVal aoProperty As AlgorithmicOrderProperty, ByVal text As String) As Boolean
            If aoProperty.IsPrice Then
                Dim price As Double
                If Not Double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, price) Then price = Double.NaN
                If Not ValidatePrice(aoProperty, text, price) Then Return False
            End If
            aoProperty.Value = text
            Return True
        End Function

        Protected Overridable Function ValidatePrice(ByRef aoProperty As AlgorithmicOrderProperty, ByRef formattedPrice As String, ByVal price As Double) As Boolean
            Return price > 0
        End Function
    End Class

    Public Class AlgorithmicOrderPrice
        Private ReadOnly m_Value As Double

        Public Sub New(ByVal text As String, ByVal isOffset As Boolean)
            m_Value = Double.Parse(text, CultureInfo.InvariantCulture)
        End Sub

        ' The value rounded to the instrument's tick size.
        Public Function GetCorrectPrice(ByVal instrument As CQGInstrument, ByVal side As eOrderSide) As Double
            Return Math.Round(m_Value / instrument.TickSize) * instrument.TickSize
        End Function
    End Class

    Public Enum eAlgorithmicOrderContractsCountType
        acctAbsolute
        acctRelative
    End Enum

    ' A count of contracts: absolute ("3") or a percentage ("30%").
    Public Class AlgorithmicOrderContractsCount
        Public ReadOnly Type As eAlgorithmicOrderContractsCountType
        Public ReadOnly Value As Double

        Public Sub New(ByVal value As Object)
            Dim text As String = CStr(value).Trim()
            If text.EndsWith("%") Then
                Type = eAlgorithmicOrderContractsCountType.acctRelative
                text = text.TrimEnd("%"c)
            End If
            Me.Value = Double.Parse(text, CultureInfo.InvariantCulture)
        End Sub
    End Class

    Public Class CQGAlgorithmicOrderException
        Inherits Exception

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Enum eLogLevel
        llError
    End Enum

    Public Enum eMessageAccessibilityLevel
        malUserAndLog
    End Enum

    ' The host's main window: here its messages go to the console.
    Public Class frmMain
        Public Shared Sub ProcessMessage(ByVal message As String, ByVal level As eLogLevel, ByVal accessibility As eMessageAccessibilityLevel, ByVal code As Integer)
            Console.WriteLine("{0}: {1}", level, message)
        End Sub
    End Class

    Public Module AlgorithmicOrderHelpers
        Public Function TypedIIf(Of T)(ByVal condition As Boolean, ByVal truePart As T, ByVal falsePart As T) As T
            Return If(condition, truePart, falsePart)
        End Function

        ' The enum value named prefix & value, in any case.
        Public Function ToEnum(Of T As Structure)(ByVal value As String, ByVal prefix As String) As T
            Return CType([Enum].Parse(GetType(T), prefix & value, True), T)
        End Function

        Public Function GetOppositeOrderSide(ByVal side As eOrderSide) As eOrderSide
            Select Case side
                Case eOrderSide.osdBuy
                    Return eOrderSide.osdSell
                Case eOrderSide.osdSell
                    Return eOrderSide.osdBuy
            End Select
            Return eOrderSide.osdUndefined
        End Function

        Public Function GetAlgorithmicOrderNumberFormat() As String
            Return "000"
        End Function

        Public Sub SetOrderProperty(ByVal orderProperty As CQGOrderProperty, ByVal value As Object)
            orderProperty.Value = value
        End Sub
    End Module
End Namespace
