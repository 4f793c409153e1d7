' Stand-in for the trading API (namespace CQG) and the exchange behind it, which can't be had here.
' Orders placed through CQGCEL work until Trade, the market's part, fills them or they are cancelled.
Namespace Global.CQG
    Public Enum eOrderType
        otMarket
        otLimit
        otStop
        otStopLimit
    End Enum

    Public Enum eOrderSide
        osdUndefined
        osdBuy
        osdSell
    End Enum

    Public Enum eOrderDuration
        odUndefined
    End Enum

    Public Enum eChangeType
        ctChanged
    End Enum

    Public Enum eOrderEvent
        oePlaced
        oeFill
        oeAckCan
        oeRejCan
    End Enum

    Public Enum eOrderProperty
        opQuantity
        opStopPrice
    End Enum

    Public Class CQGCEL
        Public Event InstrumentSubscribed(ByVal symbol As String, ByVal instrument As CQGInstrument)
        Public Event OrderChanged(ByVal change_type As eChangeType, ByVal cqg_order As CQGOrder, ByVal old_properties As CQGOrderProperties, ByVal cqg_fill As CQGFill, ByVal cqg_error As CQGError)

        ' The tick size of every instrument subscribed from now on.
        Public TickSize As Double = 0.25
        Public ReadOnly Property Orders As New CQGOrders

        Public Sub NewInstrument(ByVal symbol As String)
            RaiseEvent InstrumentSubscribed(symbol, New CQGInstrument With {.FullName = symbol, .TickSize = TickSize})
        End Sub

        ' Called by the host stand-in: the order works from now on.
        Friend Function PlaceOrder(ByVal type As eOrderType, ByVal instrument As CQGInstrument, ByVal quantity As Integer, ByVal side As eOrderSide, ByVal limitPrice As Double, ByVal stopPrice As Double, ByVal ueName As String, ByVal tags As Dictionary(Of String, String)) As CQGOrder
            Dim order As New CQGOrder(Me, tags) With {.OriginalOrderID = CStr(Orders.Count + 1), .UEName = ueName, .Instrument = instrument,
                .Type = type, .Side = side, .Quantity = quantity, .RemainingQuantity = quantity, .LimitPrice = limitPrice, .StopPrice = stopPrice}
            Orders.Add(order)
            Return order
        End Function

        ' The market: a trade of quantity at price fills the symbol's working orders that it meets, in the
        ' order they were placed. Orders placed while it is handed out wait for the next trade.
        Public Sub Trade(ByVal symbol As String, ByVal price As Double, ByVal quantity As Integer)
            For Each order As CQGOrder In Orders.ToArray()
                If quantity <= 0 Then Exit For
                If order.IsFinal OrElse order.Instrument.FullName <> symbol OrElse Not order.IsMetBy(price) Then Continue For
                Dim filled As Integer = Math.Min(quantity, order.RemainingQuantity)
                quantity -= filled
                order.RemainingQuantity -= filled
                order.LastEvent = eOrderEvent.oeFill
                RaiseOrderChanged(order, New CQGFill(order, price, filled))
            Next
        End Sub

        Friend Sub RaiseOrderChanged(ByVal order As CQGOrder, ByVal fill As CQGFill)
            ' Handlers get an empty CQGOrderProperties and Nothing for the error in this stub,
            ' whereas the real API passes the order's previous property values and any error.
            RaiseEvent OrderChanged(eChangeType.ctChanged, order, New CQGOrderProperties, fill, Nothing)
        End Sub
    End Class

    Public Class CQGInstrument
        Public Property FullName As String
        Public Property TickSize As Double
    End Class

    Public Class CQGOrder
        Private ReadOnly m_CEL As CQGCEL
        Private ReadOnly m_Tags As Dictionary(Of String, String)
        Private m_StopTouched As Boolean

        Friend Sub New(ByVal cel As CQGCEL, ByVal tags As Dictionary(Of String, String))
            m_CEL = cel
            m_Tags = If(tags, New Dictionary(Of String, String))
        End Sub

        ' The value of the tag, or Nothing where the order has none.
        Default Public ReadOnly Property Item(ByVal tagName As String) As String
            Get
                Dim value As String = Nothing
                m_Tags.TryGetValue(tagName, value)
                Return value
            End Get
        End Property

        Public ReadOnly Property GUID As String = System.Guid.NewGuid().ToString()
        Public Property OriginalOrderID As String
        Public Property UEName As String
        Public Property Instrument As CQGInstrument
        Public Property Type As eOrderType
        Public Property Side As eOrderSide
        Public Property Quantity As Integer
        Public Property RemainingQuantity As Integer
        Public Property LimitPrice As Double
        Public Property StopPrice As Double
        Public Property LastEvent As eOrderEvent = eOrderEvent.oePlaced

        Public ReadOnly Property IsFinal As Boolean
            Get
                Return RemainingQuantity <= 0 OrElse LastEvent = eOrderEvent.oeAckCan
            End Get
        End Property

        Public ReadOnly Property CanBeModified As Boolean
            Get
                Return Not IsFinal
            End Get
        End Property

        Public ReadOnly Property CanBeCanceled As Boolean
            Get
                Return Not IsFinal
            End Get
        End Property

        Public Function PrepareModify() As CQGOrderModify
            Return New CQGOrderModify
        End Function

        ''' <summary>
        ''' This stub applies the new stop price or quantity at once and raises no OrderChanged,
        ''' whereas the real API sends the change as a request and reports its outcome later through
        ''' OrderChanged.
        ''' </summary>
        Public Sub Modify(ByVal modify As CQGOrderModify)
            For Each change As KeyValuePair(Of eOrderProperty, CQGOrderProperty) In modify.Changes
                If change.Key = eOrderProperty.opStopPrice Then
                    StopPrice = CDbl(change.Value.Value)
                Else
                    Dim filled As Integer = Quantity - RemainingQuantity
                    Quantity = CInt(change.Value.Value)
                    RemainingQuantity = Quantity - filled
                End If
            Next
        End Sub

        Public Sub Cancel()
            If IsFinal Then Exit Sub
            LastEvent = eOrderEvent.oeAckCan
            ' Here the cancel takes effect and OrderChanged is raised inside this call, whereas
            ' the real API only sends a cancel request and reports the acknowledgement later
            ' through OrderChanged.
            m_CEL.RaiseOrderChanged(Me, Nothing)
        End Sub

        ' Whether a trade at price fills this order; a stop-limit works as a limit once its stop is touched.
        Friend Function IsMetBy(ByVal price As Double) As Boolean
            Dim buy As Boolean = Side = eOrderSide.osdBuy
            Dim limitMet As Boolean = If(buy, price <= LimitPrice, price >= LimitPrice)
            Dim stopMet As Boolean = If(buy, price >= StopPrice, price <= StopPrice)
            Select Case Type
                Case eOrderType.otMarket
                    Return True
                Case eOrderType.otLimit
                    Return limitMet
                Case eOrderType.otStop
                    Return stopMet
            End Select
            m_StopTouched = m_StopTouched OrElse stopMet
            Return m_StopTouched AndAlso limitMet
        End Function
    End Class

    Public Class CQGOrders
        Inherits List(Of CQGOrder)

        ' The orders whose tag, as text, equals value; an absent tag equals Nothing.
        Public Function SelectByTag(ByVal name As String, ByVal value As Object) As CQGOrders
            Dim text As String = If(value Is Nothing, Nothing, CStr(value))
            Dim found As New CQGOrders
            found.AddRange(FindAll(Function(order) String.Equals(order(name), text)))
            Return found
        End Function
    End Class

    Public Class CQGFill
        Private ReadOnly m_Price As Double
        Private ReadOnly m_Quantity As Integer

        Friend Sub New(ByVal order As CQGOrder, ByVal price As Double, ByVal quantity As Integer)
            Me.Order = order
            m_Price = price
            m_Quantity = quantity
        End Sub

        Public ReadOnly Property Order As CQGOrder

        ' A fill has one part: index 0.
        Default Public ReadOnly Property Price(ByVal index As Integer) As Double
            Get
                Return m_Price
            End Get
        End Property

        Public ReadOnly Property Quantity(ByVal index As Integer) As Integer
            Get
                Return m_Quantity
            End Get
        End Property
    End Class

    Public Class CQGOrderModify
        Friend ReadOnly Changes As New Dictionary(Of eOrderProperty, CQGOrderProperty)

        Public ReadOnly Property Properties(ByVal name As eOrderProperty) As CQGOrderProperty
            Get
                If Not Changes.ContainsKey(name) Then Changes(name) = New CQGOrderProperty
                Return Changes(name)
            End Get
        End Property
    End Class

    Public Class CQGOrderProperty
        Public Property Value As Object
    End Class

    Public Class CQGOrderProperties
    End Class

    Public Class CQGError
    End Class
End Namespace
