' Runs a bracket order: it places one main order and, as that order fills, splits the filled
' quantity across the configured target tiers. For each piece it places a pair of opposite-side
' child orders, a profit-target limit and a stop-loss. AlgorithmicOrderPropertiesDefined parses
' the properties into m_AOTiers. StartExecution or InstrumentSubscribed then places the main order
' and starts a 500 ms timer. OrderChanged adds main fills to m_QuantityToBePlaced and handles
' child fills: it queues the opposite leg for cancel, matches its quantity, or moves stops in
' scaling mode. Each timer tick cancels the queued orders and places new leg pairs, and child
' orders are tied together by main GUID, tier, leg name and chunk tags.
Imports CQGAlgorithmicOrderBuilder

Partial Public Class SB_AlgorithmicOrder : Inherits CQGAlgorithmicOrder
    Protected Friend Structure StopLossLeg
        ''' <summary>
        ''' Each member carries the numeric value of the matching CQG order type.
        ''' </summary>
        Public Enum eStopLossOrderTypes
            slotMarket = CQG.eOrderType.otMarket
            slotStop = CQG.eOrderType.otStop
            slotStopLimit = CQG.eOrderType.otStopLimit
        End Enum

        Public OrderType As eStopLossOrderTypes
        Public Price As AlgorithmicOrderPrice

        ''' <summary>
        ''' Stop-limit maps to a stop-limit order, while both market and stop map to a plain stop
        ''' order.
        ''' </summary>
        Friend Function OrderRealType() As CQG.eOrderType
            Return TypedIIf(Me.OrderType = eStopLossOrderTypes.slotStopLimit, CQG.eOrderType.otStopLimit, CQG.eOrderType.otStop)
        End Function
    End Structure

    ''' <summary>
    ''' Holds the parsed bracket setup, and the default property lets callers write m_AOTiers(i) to
    ''' read or replace the i-th TargetLegs entry as a TargetLeg.
    ''' </summary>
    Protected Friend Class BracketLegs
        Friend ScalingMode As Boolean
        Friend ScalingOffset As AlgorithmicOrderPrice
        Friend StopLossLeg As StopLossLeg
        Friend TargetLegs As New ArrayList

        Protected Friend Default Property TargetLeg(ByVal index As Integer) As TargetLeg
            Get
                Return DirectCast(TargetLegs(index), TargetLeg)
            End Get
            Set(ByVal value As TargetLeg)
                TargetLegs(index) = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Drives order placement and queued cancels every 500 ms once PlaceMainOrder starts it, and
    ''' StopExecution stops it and sets it to Nothing.
    ''' </summary>
    Private WithEvents m_Timer As New Timer
    ''' <summary>
    ''' Filled by OrderChanged when a leg fills completely and drained by m_Timer_Tick, which
    ''' removes an order only after it could be cancelled.
    ''' </summary>
    Private m_OrdersToBeCancel As New ArrayList
    Private m_AOTiers As BracketLegs

    Private m_MainOrder As CQG.CQGOrder
    ''' <summary>
    ''' Price of the most recent main-order fill; every leg pair placed on the next tick is priced
    ''' from it, even for quantity from earlier fills.
    ''' </summary>
    Private m_MainOrderFillPrice As Double
    ''' <summary>
    ''' Increments once per profit-target placement, so a target and the stop placed right after it
    ''' share the same chunk number.
    ''' </summary>
    Private m_ChunkNum As Integer
    ''' <summary>
    ''' Main-order filled quantity not yet handed out to tiers; OrderChanged adds to it and
    ''' m_Timer_Tick subtracts from it.
    ''' </summary>
    Private m_QuantityToBePlaced As UInteger
    ''' <summary>
    ''' Time of the last placement or modify per child-order GUID, used for the 300 ms throttle; it
    ''' is created on the first main fill, before any leg is placed.
    ''' </summary>
    Private m_LastModifiedTimestamps As Dictionary(Of String, DateTime)

    Public Overrides Sub StartExecution()
        Call MyBase.StartExecution()
        ' If the instrument is not subscribed yet, the main order waits for InstrumentSubscribed
        ' to fire for it.
        If Me.GetInstrumentByName(Me.Parameters.InstrumentName) Is Nothing Then
            Me.CEL.NewInstrument(Me.Parameters.InstrumentName)
        Else
            PlaceMainOrder()
        End If
    End Sub

    Public Overrides Sub StopExecution()
        Call MyBase.StopExecution()
        ' The Nothing check guards a second StopExecution call, since the first one clears the
        ' field.
        If m_Timer IsNot Nothing Then
            m_Timer.Stop()
            m_Timer = Nothing
        End If
    End Sub

    Public Overrides Sub AlgorithmicOrderPropertiesDefined()
        With Me.Properties(eCustomOrderProperties.copLiquidateOnCancel)
            Me.LiquidateOnCancel = CBool(.Value)
        End With

        m_AOTiers = New BracketLegs
        With m_AOTiers
            'Scaling
            Dim val As String = Me.Properties(eCustomOrderProperties.copScalingOffset).Value
            ' A blank value, or one equal to NO_SCALING_OFFSET after upper-casing, turns scaling
            ' off and leaves ScalingOffset unset.
            .ScalingMode = (Not String.IsNullOrWhiteSpace(val)) AndAlso (val.ToUpper <> NO_SCALING_OFFSET)
            If .ScalingMode Then
                .ScalingOffset = New AlgorithmicOrderPrice(val, True)
            End If

            'Stop Loss
            .StopLossLeg.OrderType = ToEnum(Of StopLossLeg.eStopLossOrderTypes)(Me.CustomProperties.AlgoOrderProperty(eCustomOrderProperties.copStopLoss).Unit, "slot")
            val = Me.Properties(eCustomOrderProperties.copStopLoss).Value
            .StopLossLeg.Price = New AlgorithmicOrderPrice(val, True)


            ' collecting Target legs:
            Dim lTierCount As Byte = (Me.CustomProperties.AlgoOrderProperty.Length - eCustomOrderProperties.copTargetOrder1) / 2  'number of tiers: two properties each, after the first three
            Dim lOrderSize As UInteger
            Dim lTotalPercent As UInteger
            Dim Leg As TargetLeg
            Dim Quantity As AlgorithmicOrderContractsCount
            Dim lRemainder As Double
            Dim IsContractsCountRelative As New List(Of Boolean)

            For LegNum As Byte = 1 To lTierCount
                Leg = New TargetLeg
                ' The per-tier property is found by joining the constant name prefix with the tier
                ' number.
                With Me.CustomProperties.AlgoOrderProperty(ToEnum(Of eCustomOrderProperties)(COP_TARGET_ORDER & LegNum, Nothing))
                    Leg.OrderType = ToEnum(Of TargetLeg.eTargetOrderTypes)(.Unit, "tot")
                End With
                With Me.Properties(ToEnum(Of eCustomOrderProperties)(COP_TARGET_ORDER & LegNum, Nothing))
                    val = .Value
                    Leg.Price = New AlgorithmicOrderPrice(val, True)
                End With

                With Me.Properties(ToEnum(Of eCustomOrderProperties)(COP_TIER_QUANTITY & LegNum, Nothing))
                    val = .Value
                    Quantity = New AlgorithmicOrderContractsCount(val)
                    Leg.Quantity = Quantity
                    IsContractsCountRelative.Add(Quantity.Type = eAlgorithmicOrderContractsCountType.acctRelative)
                    ' Relative quantities are percentages of Parameters.Quantity, and the
                    ' fractional part is carried into the next tier so rounding loss is not
                    ' dropped.
                    If Quantity.Type = eAlgorithmicOrderContractsCountType.acctRelative Then
                        ' calculating delta
                        Dim lAmount As Double = Quantity.Value * Me.Parameters.Quantity / 100 + lRemainder
                        ' Worked example: quantity 10 with 33/33/34 percent gives 3.3→3 (carry
                        ' 0.3), 3.6→3 (carry 0.6), 4.0→4, for a total of 10; EPSILON keeps a value
                        ' like 3.9999999 from flooring to 3.
                        Leg.RemainingQuantity = CUInt(Math.Floor(lAmount + EPSILON))
                        lRemainder = (lAmount - Leg.RemainingQuantity)
                        lTotalPercent += CUInt(Quantity.Value)
                    Else
                        ' Absolute counts are used as given, with no carry.
                        Leg.RemainingQuantity = CUInt(Quantity.Value)
                    End If
                End With

                lOrderSize += Leg.RemainingQuantity
                .TargetLegs.Add(Leg)
            Next LegNum

            ' Throws for mixed absolute and relative tiers, and also when there are no tiers,
            ' since Distinct.Count is then 0; this keeps the (0) index below in range.
            If (IsContractsCountRelative.Distinct.Count <> 1) Then
                Throw New CQGAlgorithmicOrderException("All tiers contract count should be either absolute or relative, but not mixed.")
            End If
            If (IsContractsCountRelative(0)) AndAlso (lTotalPercent <> 100) Then
                Throw New CQGAlgorithmicOrderException(String.Format("Sum of the target legs percents was {0}% instead of 100%.", lTotalPercent))
            End If

            ' For absolute tiers this is the check that the sizes add up to the main quantity.
            If (lOrderSize <> Me.Parameters.Quantity) Then
                Throw New CQGAlgorithmicOrderException(String.Format("Sum of the target legs quantities is not equal to main order quantity. Expected: {0}, Actual: {1}", Me.Parameters.Quantity, lOrderSize))
            End If
        End With
    End Sub

    Public Overrides Sub InstrumentSubscribed(ByVal cqg_symbol As String, ByVal cqg_instrument As CQG.CQGInstrument)
        Call MyBase.InstrumentSubscribed(cqg_symbol, cqg_instrument)

        ' Only the subscription for this order's own instrument triggers the main order.
        If cqg_instrument.FullName = Me.Parameters.InstrumentName Then
            PlaceMainOrder()
        End If
    End Sub

    Public Overrides Sub OrderChanged(ByVal change_type As CQG.eChangeType, ByVal cqg_order As CQG.CQGOrder, ByVal old_properties As CQG.CQGOrderProperties, ByVal cqg_fill As CQG.CQGFill, ByVal cqg_error As CQG.CQGError)
        Call MyBase.OrderChanged(change_type, cqg_order, old_properties, cqg_fill, cqg_error)

        ' Runs first, so once every order is final the event ends execution and does no further
        ' work.
        If CheckIsFinished(cqg_order) Then
            Exit Sub
        End If

        ' After this returns False, the event is treated as a fill and cqg_fill is indexed without
        ' further checks.
        If ProcessNoneFillEvent(cqg_order, cqg_fill) Then
            Exit Sub
        End If

        If isMainOrder(cqg_order) Then
            ' Created lazily on the first main fill, which comes before any leg placement adds an
            ' entry.
            If m_LastModifiedTimestamps Is Nothing Then
                m_LastModifiedTimestamps = New Dictionary(Of String, DateTime)
            End If
            ' The fill is only recorded here; the timer tick later splits m_QuantityToBePlaced
            ' into tier leg pairs.
            m_QuantityToBePlaced += CUInt(cqg_fill.Quantity(0)) 'adding quantity to be filled by TP and SL 
            ' Main fills add to the position to be liquidated, and child fills subtract from it
            ' below.
            Me.LiquidationQuantity += CUInt(cqg_fill.Quantity(0))
            m_MainOrder = cqg_order
            m_MainOrderFillPrice = cqg_fill(0)
            Log(String.Format("Main order changed: order id: {0}, quantity to place: {1}", cqg_order.OriginalOrderID, m_QuantityToBePlaced))

        Else
            Me.LiquidationQuantity -= cqg_fill.Quantity(0) 'remiving filled quantity of TP and SL from liquidation quantity
            Dim cqgOppositeOrder As CQG.CQGOrder = GetOppositeOrder(cqg_order)
            ' A remaining quantity below 1 means this leg is fully filled, so its partner in the
            ' same tier and chunk is no longer needed.
            If cqg_order.RemainingQuantity < 1 Then
                ' remember that we should cancel the opposite order
                If cqgOppositeOrder IsNot Nothing Then           'remembering the orders to be cancelled
                    m_OrdersToBeCancel.Add(cqgOppositeOrder)
                End If

                'we need to modify SL order
                If LEG_NAME_PROFIT = CStr(cqg_order(LEG_NAME_TAG)) Then
                    With m_AOTiers
                        If .ScalingMode Then
                            Dim SLOrders As CQG.CQGOrders = GetAllChildOrders(cqg_order(MAIN_ORDER_GUID_TAG)).SelectByTag(LEG_NAME_TAG, LEG_NAME_LOSS)
                            If (SLOrders Is Nothing) Then
                                Exit Sub
                            End If

                            Dim AOInstrument As CQG.CQGInstrument = Me.GetInstrumentByName(Me.Parameters.InstrumentName)
                            If (AOInstrument Is Nothing) Then
                                Exit Sub
                            End If

                            ' The profit leg's side is the opposite of the main order. For a long
                            ' position the target is a sell, so with a fill at 101.00 and an
                            ' offset of 0.50 the new stop is 100.50.
                            Dim lNewStopPrice As Double = cqg_fill(0) + CInt(IIf(cqg_order.Side = CQG.eOrderSide.osdBuy, 1, -1)) * .ScalingOffset.GetCorrectPrice(AOInstrument, CQG.eOrderSide.osdUndefined)
                            For Each SLOrder As CQG.CQGOrder In SLOrders
                                ' The stop-loss of the filled target's own tier is skipped because
                                ' it is already queued for cancel.
                                If CInt(SLOrder(TIER_NO)) <> CInt(cqg_order(TIER_NO)) Then

                                    ' need to modify SL
                                    If SLOrder.CanBeModified Then
                                        Dim cOrderModify As CQG.CQGOrderModify = SLOrder.PrepareModify()
                                        SetOrderProperty(cOrderModify.Properties(CQG.eOrderProperty.opStopPrice), lNewStopPrice)
                                        SLOrder.Modify(cOrderModify)
                                        ' Recording the modify time holds off the quantity-sync
                                        ' modify on this order for the next 300 ms.
                                        m_LastModifiedTimestamps(SLOrder.GUID) = DateTime.UtcNow
                                    End If
                                End If

                            Next
                        End If
                    End With
                End If
            Else
                If cqgOppositeOrder IsNot Nothing Then
                    If cqgOppositeOrder.CanBeModified Then 'modifying opposite order if it should be modified

                        ' check timestamp
                        If (DateTime.UtcNow.Subtract(m_LastModifiedTimestamps(cqgOppositeOrder.GUID)).TotalMilliseconds >= 300) Then
                            'ok. Let's modify
                            Dim cOrderModify As CQG.CQGOrderModify = cqgOppositeOrder.PrepareModify
                            ' Sets the opposite leg's quantity to this leg's remaining quantity,
                            ' so both sides of the pair cover the same open amount.
                            SetOrderProperty(cOrderModify.Properties(CQG.eOrderProperty.opQuantity), cqg_order.RemainingQuantity)
                            cqgOppositeOrder.Modify(cOrderModify)
                            m_LastModifiedTimestamps(cqgOppositeOrder.GUID) = DateTime.UtcNow
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    Public Overrides Sub SetFinalizedQuantity(ByVal cqgOrder As CQG.CQGOrder)
        ' Child legs are excluded so that their fills and finalization do not count toward the
        ' algorithmic order's own quantities.
        If (cqgOrder IsNot Nothing) AndAlso (isMainOrder(cqgOrder)) Then
            'we need to process only main order here only
            MyBase.SetFinalizedQuantity(cqgOrder)
        End If
    End Sub

    Public Overrides Sub SetFilledQuantity(ByVal cqgFill As CQG.CQGFill)
        If (cqgFill IsNot Nothing) AndAlso (cqgFill.Order IsNot Nothing) AndAlso (isMainOrder(cqgFill.Order)) Then
            'we need to process only main order here only
            MyBase.SetFilledQuantity(cqgFill)
        End If
    End Sub
    Protected Overrides Sub UpdateParameters(ByVal cqg_order As CQG.CQGOrder)
        If isMainOrder(cqg_order) Then
            'main order itself should be taken into account.... 
            'And it's irrelevant if we process 'fill' or "finalized" event, because 'finalized' event is fired accoding 'fill' event.
            'And every child order (profit or loss) should not increase base.Parameters.Quantity and base.Parameters.RemainingQuantity

            MyBase.UpdateParameters(cqg_order)
        End If
    End Sub

#Region " U T I L I T Y"
    Private Function isMainOrder(ByVal cqgOrder As CQG.CQGOrder) As Boolean
        ' Only the main order is placed without a main GUID tag and with the main leg name, while
        ' every leg order carries its parent's GUID.
        Return (String.IsNullOrWhiteSpace(cqgOrder(MAIN_ORDER_GUID_TAG))) _
                    AndAlso (LEG_NAME_MAIN = CStr(cqgOrder(LEG_NAME_TAG)))
    End Function

    ''' <summary>
    ''' True once every tier's RemainingQuantity has been handed out to placed leg orders.
    ''' </summary>
    Private Function areAllLegOrdersPlaced() As Boolean
        For Each cLeg As TargetLeg In m_AOTiers.TargetLegs
            If cLeg.RemainingQuantity > 0 Then
                Return False
            End If
        Next cLeg
        Return True
    End Function

    ''' <summary>
    ''' Any exception during selection returns Nothing instead.
    ''' </summary>
    Private Function GetAllChildOrders(ByVal mainOrderGUID As Object) As CQG.CQGOrders
        Try
            Return (Me.CEL.Orders.SelectByTag(MAIN_ORDER_GUID_TAG, mainOrderGUID))
        Catch
            Return Nothing
        End Try

    End Function

    Private Function GetOppositeOrder(ByVal cqg_order As CQG.CQGOrder) As CQG.CQGOrder
        Try
            ' A loss leg maps to profit and any other leg name maps to loss.
            Dim oppositeLegName As String = TypedIIf(Of String)(LEG_NAME_PROFIT = CStr(cqg_order(LEG_NAME_TAG)), LEG_NAME_LOSS, LEG_NAME_PROFIT)

            ' Filtering on the same main GUID, tier and chunk finds the one partner placed in the
            ' same timer pass.
            Dim cOppositeOrders As CQG.CQGOrders =
                Me.CEL.Orders.
                    SelectByTag(MAIN_ORDER_GUID_TAG, cqg_order(MAIN_ORDER_GUID_TAG)).
                    SelectByTag(TIER_NO, cqg_order(TIER_NO)).
                    SelectByTag(LEG_NAME_TAG, oppositeLegName).
                    SelectByTag(CHUNK_NUM_TAG, cqg_order(CHUNK_NUM_TAG))
            ' Returns the first match; no match or any exception returns Nothing.
            For Each oOrder As CQG.CQGOrder In cOppositeOrders
                Return oOrder
            Next
        Catch
        End Try
        Return Nothing
    End Function
#End Region

    Private Sub m_Timer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles m_Timer.Tick
        Try
            'first - canceling orders which should be cancelled
            Dim order As CQG.CQGOrder = Nothing
            ' Walks backward so RemoveAt does not shift entries not yet visited; orders that
            ' cannot be cancelled yet stay queued for the next tick.
            For OrderIdx As Integer = m_OrdersToBeCancel.Count - 1 To 0 Step -1
                order = DirectCast(m_OrdersToBeCancel(OrderIdx), CQG.CQGOrder)
                If (order IsNot Nothing) AndAlso (order.CanBeCanceled) Then
                    Call Me.CancelOrder(order)
                    m_OrdersToBeCancel.RemoveAt(OrderIdx)
                End If
            Next OrderIdx

            If (m_QuantityToBePlaced = 0) Then Exit Sub


            ' now trying to place an order
            Dim tgt As TargetLeg = Nothing
            Dim lQuantityToPlace As UInteger

            ' Fills tiers in order. With tiers of 3/3/4 and 5 filled, tier 1 gets 3, tier 2 gets 2
            ' (1 left), and tier 3 gets 0 because nothing is left over.
            For i As Integer = 1 To m_AOTiers.TargetLegs.Count
                tgt = m_AOTiers(i - 1)
                lQuantityToPlace = 0
                If tgt.RemainingQuantity = 0 Then
                    'this tier is finished
                    Continue For
                End If

                If (m_QuantityToBePlaced) < tgt.RemainingQuantity Then
                    lQuantityToPlace = m_QuantityToBePlaced
                    tgt.RemainingQuantity -= lQuantityToPlace
                    ' Stores tgt back into the list so the reduced RemainingQuantity persists for
                    ' later ticks and for areAllLegOrdersPlaced.
                    m_AOTiers(i - 1) = tgt
                    m_QuantityToBePlaced = 0
                Else
                    'm_QuantityToBePlaced > =  tgt.RemainingQuantity
                    lQuantityToPlace = tgt.RemainingQuantity
                    m_QuantityToBePlaced -= lQuantityToPlace
                    tgt.RemainingQuantity = 0
                    m_AOTiers(i - 1) = tgt
                End If

                If lQuantityToPlace > 0 Then
                    ' time to place Target and stop Loss orders
                    PlaceLegOrder(m_MainOrder.Side, m_MainOrder.GUID, m_MainOrderFillPrice, i, True, lQuantityToPlace)
                    PlaceLegOrder(m_MainOrder.Side, m_MainOrder.GUID, m_MainOrderFillPrice, i, False, lQuantityToPlace)
                End If


            Next
        Catch ex As Exception
            frmMain.ProcessMessage(ex.Message, eLogLevel.llError, eMessageAccessibilityLevel.malUserAndLog, 100)
        End Try
    End Sub

#Region " O R D E R S   S U B "
    Private Sub PlaceMainOrder()
        Try
            Dim mainOrderPrice As Double = Double.NaN
            Dim mainStopPrice As Double = Double.NaN
            ' Market orders keep both prices NaN, stop orders use only the stop price, and
            ' stop-limit orders use both.
            Select Case Me.Parameters.Type
                Case CQG.eOrderType.otLimit
                    mainOrderPrice = Me.Parameters.Price
                Case CQG.eOrderType.otStop
                    mainStopPrice = Me.Parameters.Price
                Case CQG.eOrderType.otStopLimit
                    mainOrderPrice = Me.Parameters.StopLimitPrice
                    mainStopPrice = Me.Parameters.Price
            End Select

            Dim customTags As New Dictionary(Of String, String)
            ' A main order carries only the leg-name tag, which is what isMainOrder relies on.
            customTags.Add(LEG_NAME_TAG, LEG_NAME_MAIN)

            Dim cqgMainOrder As CQG.CQGOrder = Nothing
            Me.CreateAndPlaceOrder(Me.Parameters.Type, Me.Parameters.InstrumentName, Me.Parameters.Quantity, Me.Parameters.Side, mainOrderPrice, mainStopPrice, Me.UENamePrefix & Me.ID & 1.ToString(GetAlgorithmicOrderNumberFormat()), cqgMainOrder, customTags, CQG.eOrderDuration.odUndefined)
            m_Timer.Interval = 500
            ' Resetting the counters here means a fresh main order starts with no pending quantity
            ' and with chunks numbered from 1.
            m_QuantityToBePlaced = 0
            m_ChunkNum = 0
            m_Timer.Start()
        Catch ex As Exception
            frmMain.ProcessMessage(ex.Message, eLogLevel.llError, eMessageAccessibilityLevel.malUserAndLog, 100)
        End Try
    End Sub

    Private Sub PlaceLegOrder(ByVal mainOrderSide As CQG.eOrderSide, ByVal mainOrderGUID As String, ByVal lastFillPrice As Double, ByVal tierNo As Integer, ByVal isTargetLeg As Boolean, ByVal quantity As UInteger)
        Try
            Log(String.Format("Placing leg order: isTargetLeg: {0}, m_AOTiers exist: {1}, quantity: {2}", isTargetLeg, m_AOTiers IsNot Nothing, quantity))
            ' Exits without placing anything if the properties were never parsed.
            If m_AOTiers Is Nothing Then Exit Sub

            Dim AOInstrument As CQG.CQGInstrument = Me.GetInstrumentByName(Me.Parameters.InstrumentName)
            If AOInstrument Is Nothing Then
                'it seems like instrument is absent
                Log(String.Format("[SB_AlgorithmicOrder.PlaceLegOrder] Warning. Instrument {0} is missing.", Me.Parameters.InstrumentName))
                Exit Sub
            End If

            Dim customTags As New Dictionary(Of String, String)
            customTags.Add(TIER_NO, tierNo)
            customTags.Add(MAIN_ORDER_GUID_TAG, mainOrderGUID)

            With m_AOTiers(tierNo - 1)
                Dim orderType As CQG.eOrderType
                Dim orderPrice As Double = Double.NaN
                Dim orderStopPrice As Double = Double.NaN
                Dim legLetter As Char
                Dim cqgOrder As CQG.CQGOrder

                If isTargetLeg Then
                    'target order
                    customTags.Add(LEG_NAME_TAG, LEG_NAME_PROFIT)
                    orderType = CQG.eOrderType.otLimit
                    ' Example: a buy main filled at 100 with a target offset of 2 gives a sell
                    ' limit at 102, and for a sell main the offset is subtracted.
                    orderPrice = lastFillPrice + CInt(IIf(mainOrderSide = CQG.eOrderSide.osdBuy, 1, -1)) * .Price.GetCorrectPrice(AOInstrument, CQG.eOrderSide.osdUndefined)
                    legLetter = "P"c
                    m_ChunkNum += 1
                Else
                    'stop-loss order 
                    customTags.Add(LEG_NAME_TAG, LEG_NAME_LOSS)
                    orderType = m_AOTiers.StopLossLeg.OrderRealType
                    ' Only a stop-limit gets a limit price, the main fill price, and the other
                    ' types pass 0.
                    orderPrice = CDbl(IIf(CQG.eOrderType.otStopLimit = m_AOTiers.StopLossLeg.OrderRealType, lastFillPrice, 0#))
                    ' The stop goes on the losing side of the fill: below it for a buy main, above
                    ' it for a sell main.
                    orderStopPrice = lastFillPrice + CInt(IIf(mainOrderSide = CQG.eOrderSide.osdBuy, -1, 1)) * m_AOTiers.StopLossLeg.Price.GetCorrectPrice(AOInstrument, CQG.eOrderSide.osdUndefined)
                    legLetter = "L"c
                End If

                customTags.Add(CHUNK_NUM_TAG, m_ChunkNum)

                cqgOrder = Nothing
                ' The order name joins the prefix, the leg letter, the tier, the ID and the chunk,
                ' and the order is placed on the side opposite to the main order.
                Me.CreateAndPlaceOrder(orderType, Me.Parameters.InstrumentName, quantity, GetOppositeOrderSide(mainOrderSide), orderPrice, orderStopPrice, Me.UENamePrefix & legLetter & tierNo & Me.ID & m_ChunkNum.ToString(GetAlgorithmicOrderNumberFormat()), cqgOrder, customTags, CQG.eOrderDuration.odUndefined)
                If (cqgOrder IsNot Nothing) Then
                    ' Add throws if the GUID is already present, and the catch below then logs it.
                    m_LastModifiedTimestamps.Add(cqgOrder.GUID, DateTime.UtcNow)
                End If

            End With

        Catch ex As Exception
            frmMain.ProcessMessage(ex.Message, eLogLevel.llError, eMessageAccessibilityLevel.malUserAndLog, 100)
        End Try
    End Sub
#End Region

    Private Function CheckIsFinished(ByVal cqg_order As CQG.CQGOrder) As Boolean
        ' The completion check runs only for child-order events.
        If Not isMainOrder(cqg_order) Then
            Dim allChildrenFinal As Boolean = True
            For Each childOrder As CQG.CQGOrder In GetAllChildOrders(cqg_order(MAIN_ORDER_GUID_TAG))
                allChildrenFinal = allChildrenFinal And childOrder.IsFinal
            Next

            ' Execution ends only when every child is final, the main order is final, and every
            ' tier's quantity has been placed.
            If allChildrenFinal AndAlso (m_MainOrder IsNot Nothing) AndAlso m_MainOrder.IsFinal AndAlso areAllLegOrdersPlaced() Then
                StopExecution()
                Return True
            End If
        End If
        Return False
    End Function

    Private Function ProcessNoneFillEvent(ByVal cqg_order As CQG.CQGOrder, ByVal cqg_fill As CQG.CQGFill) As Boolean
        ' Fill events always return False so OrderChanged goes on to process them.
        If cqg_order.LastEvent <> CQG.eOrderEvent.oeFill Then
            If CQG.eOrderEvent.oeAckCan = cqg_order.LastEvent Then
                ' An acknowledged cancel drops the order from OrderGUIDs and then goes on to the
                ' final/no-fill check.
                Me.OrderGUIDs.Remove(cqg_order.GUID)
            ElseIf CQG.eOrderEvent.oeRejCan = cqg_order.LastEvent Then
                ' A rejected cancel is cancelled again right away.
                Me.CancelOrder(cqg_order)
                Return True
            End If

            ' Any other non-fill event stops processing if the order is final or carries no fill.
            If Me.IsFinal OrElse (cqg_fill Is Nothing) Then
                Return True
            End If
        End If
        Return False
    End Function
End Class
