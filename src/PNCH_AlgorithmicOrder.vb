' Places one order for the configured instrument or strategy, then re-prices it whenever the
' opposite best quote comes within an offset of the working price, until a number of attempts is
' used up, after which it cancels the order and stops. Parameters and custom properties are loaded
' first, then StartExecution resolves the offset and places the order, or
' StrategyDefinitionResolved places it for synthetic strategies. Quote events from
' InstrumentChanged and InstrumentIsSubscribed go through ModifyByQuotePrice. OrderChanged pulls
' the order back to the working price, either at once or on the timer. All steps share m_Order,
' m_WorkingPrice, m_PriceResetRequired and m_CqgQuote.
Imports CQG
Imports CQGAlgorithmicOrderBuilder
Imports CQGAlgorithmicOrderBuilder.modAlgorithmicOrderHelper

Public Class PNCH_AlgorithmicOrder
    Inherits CQGAlgorithmicOrderBuilder.CQGAlgorithmicOrder

#Region "Independent from strategy code variables"
    ''' <summary>
    ''' Runs only when a time interval is configured; each tick retries moving the order back to the
    ''' working price.
    ''' </summary>
    Private WithEvents m_Timer As New Windows.Forms.Timer
    Private m_Order As CQGOrder = Nothing
#End Region

#Region "Dependent on strategy"
    ''' <summary>
    ''' Offset from the custom property, converted to a price for the instrument; quotes within this
    ''' distance of the working price trigger a move.
    ''' </summary>
    Private m_OffsetInCurrency As Double = 0
    Private m_IsSyntheticStrategy As Boolean
    ''' <summary>
    ''' Distance from the stop price down to the limit price, kept so a stop-limit order keeps the
    ''' same spread when it is moved.
    ''' </summary>
    Private m_StopLimitPricesDiff As Double = 0
    Private m_WorkingPrice As Double = 0
    Private m_StrategyOrderPlaced As Boolean = False
    Private m_PriceResetRequired As Boolean = False
    ''' <summary>
    ''' Built in AlgorithmicOrderPropertiesDefined, so properties must be defined before
    ''' StartExecution or InstrumentSubscribed uses it.
    ''' </summary>
    Private m_AOOffset As AlgorithmicOrderPrice
    Private m_AOTimeInterval As Integer = 0
    Private m_AONumberOfAttempts As Integer = 0
    Private m_CqgQuote As CQGQuote = Nothing
#End Region

    '/ Execution entry point
    Public Overrides Sub StartExecution()
        MyBase.StartExecution()

        Dim cqg_instrument As CQGInstrument
        ' If the instrument is not yet known, a subscription is requested and the offset is
        ' computed later in InstrumentSubscribed.
        cqg_instrument = GetInstrumentByName(Parameters.InstrumentName)
        If cqg_instrument Is Nothing Then
            CEL.NewInstrument(Parameters.InstrumentName)
        Else
            m_OffsetInCurrency = m_AOOffset.GetCorrectPrice(cqg_instrument, eOrderSide.osdUndefined)
        End If

        '/ For some special strategy types (for example, 'Calendar'), the strategy definition is not cached.
        '/ In such case we create an order in the StrategyDefinitionResolved callback.
        '/ In other cases we should create an order now, since the strategy definition is already cached.
        If StrategyOK() Then
            PlaceOrder()
            m_StrategyOrderPlaced = True
        End If
    End Sub

    '/ Execution stop point
    Public Overrides Sub StopExecution()
        ' The timer is set to Nothing, so prepareModifyOrder checks it for Nothing after a stop.
        m_Order = Nothing
        If m_Timer IsNot Nothing Then
            m_Timer.Stop()
            RemoveHandler m_Timer.Tick, AddressOf m_Timer_Tick
            m_Timer.Dispose()
            m_Timer = Nothing
        End If

        MyBase.StopExecution()
    End Sub

    Public Overrides Sub AlgorithmicOrderParametersDefined()
        MyBase.AlgorithmicOrderParametersDefined()

        m_IsSyntheticStrategy = IsSyntheticStrategyExpression(Parameters.InstrumentName)

        m_WorkingPrice = Parameters.Price

        If (Parameters.Type = eOrderType.otStopLimit) Then
            ' Example: Price 100 and StopLimitPrice 99 give 1, so moving to 101 yields stop 101
            ' and limit 100.
            m_StopLimitPricesDiff = Parameters.Price - Parameters.StopLimitPrice
        End If
    End Sub

    Public Overrides Sub AlgorithmicOrderPropertiesDefined()
        '/ Loading custom order properties (interface value)
        m_AOOffset = New AlgorithmicOrderPrice(Properties(0).Value.ToString, True)
        m_AOTimeInterval = Properties(1).Value
        If m_AOTimeInterval > 0 Then
            m_Timer.Interval = m_AOTimeInterval
        End If
        m_AONumberOfAttempts = Properties(2).Value
    End Sub

    Public Overrides Sub InstrumentSubscribed(ByVal cqg_symbol As String, ByVal cqg_instrument As CQG.CQGInstrument)
        MyBase.InstrumentSubscribed(cqg_symbol, cqg_instrument)

        If cqg_instrument.FullName = Parameters.InstrumentName Then
            m_OffsetInCurrency = m_AOOffset.GetCorrectPrice(cqg_instrument, eOrderSide.osdUndefined)
            InstrumentIsSubscribed()
        End If
    End Sub

    Public Overrides Sub InstrumentChanged(ByVal cqg_instrument As CQG.CQGInstrument, ByVal cqg_quotes As CQG.CQGQuotes)
        Dim instrument As CQGInstrument = GetInstrumentByName(Parameters.InstrumentName)

        If (m_Order IsNot Nothing) AndAlso (instrument IsNot Nothing) Then
            If (cqg_instrument.FullName = instrument.FullName) Then
                ' Quotes are acted on only during a trading session; a buy tracks the ask and a
                ' sell tracks the bid.
                If (instrument.Sessions.IsTimeInSession(CEL.Environment.LineTime)) Then
                    Dim quote As CQGQuote = Nothing
                    If (m_Order.Side = eOrderSide.osdBuy) Then
                        quote = cqg_quotes.Item(eQuoteType.qtAsk)
                    ElseIf m_Order.Side = eOrderSide.osdSell Then
                        quote = cqg_quotes.Item(eQuoteType.qtBid)
                    End If
                    ModifyByQuotePrice(quote)
                End If
            End If
        End If
    End Sub

    Public Overrides Sub StrategyDefinitionResolved(ByVal cqg_strategy_definition As CQG.CQGStrategyDefinition)
        MyBase.StrategyDefinitionResolved(cqg_strategy_definition)

        If m_IsSyntheticStrategy AndAlso (cqg_strategy_definition.RequestString = Parameters.InstrumentName) Then
            ' m_StrategyOrderPlaced keeps this from placing a second order when StartExecution
            ' already placed one.
            If (Not m_IsSyntheticStrategy OrElse Not m_StrategyOrderPlaced) Then
                PlaceOrder()
                m_StrategyOrderPlaced = True
            End If
        End If
    End Sub

    Public Overrides Sub OrderChanged(ByVal cqg_order As CQG.CQGOrder)
        MyBase.OrderChanged(cqg_order)

        If cqg_order Is m_Order Then
            prepareModifyOrder()
        End If
    End Sub

    Private Sub cancelOrderAndStopExecution()
        CancelOrder(m_Order)
        StopExecution()
    End Sub

    '/ You could place a non-synthetic order immediately or after the respective strategy was resolved.
    Private Function StrategyOK() As Boolean
        ' A non-synthetic instrument is always ready; a synthetic one is ready only once its
        ' strategy definition is cached.
        Return Not m_IsSyntheticStrategy OrElse Not GetStrategyDefinitionByInstrumentName(Parameters.InstrumentName) Is Nothing
    End Function

    Private Sub m_Timer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles m_Timer.Tick
        ' ModifyOrder returns False while the order is not working, so the timer keeps ticking and
        ' the flag records that a reset is still due.
        m_PriceResetRequired = Not ModifyOrder(Double.NaN)
        If (Not m_PriceResetRequired AndAlso m_AOTimeInterval > 0) Then
            m_Timer.Stop()
        End If
    End Sub

    Private Sub PlaceOrder()
        If StrategyOK() Then
            Try
                Dim limitPrice As Double = Double.NaN
                Dim stopPrice As Double = Double.NaN
                GetOrderPrices(m_WorkingPrice, limitPrice, stopPrice)
                ' The order name joins the prefix, this algorithmic order's ID and the number 1 in
                ' the configured number format. A failure is logged rather than raised.
                CreateAndPlaceOrder(Parameters.Type, Parameters.InstrumentName, Parameters.Quantity, Parameters.Side, limitPrice, stopPrice, UENamePrefix & ID & 1.ToString(GetAlgorithmicOrderNumberFormat), m_Order, Nothing, eOrderDuration.odUndefined)
            Catch ex As Exception
                frmMain.ProcessMessage(ex.Message, modConstantsAndEnums.eLogLevel.llError, modConstantsAndEnums.eMessageAccessibilityLevel.malDebug, 100)
            End Try
        End If
    End Sub

    '/ The limit and/or stop price that the order type takes for the price
    Private Sub GetOrderPrices(ByVal price As Double, ByRef limitPrice As Double, ByRef stopPrice As Double)
        Select Case Parameters.Type
            Case eOrderType.otLimit
                limitPrice = price
            Case eOrderType.otStop
                stopPrice = price
            Case eOrderType.otStopLimit
                ' Parameters.Price plays the stop role; the limit trails it by the fixed
                ' difference.
                limitPrice = price - m_StopLimitPricesDiff
                stopPrice = price
        End Select
    End Sub

    '/ Moves m_Order to the price (Double.NaN: the working price). False while it can take no change.
    Private Function ModifyOrder(ByVal price As Double) As Boolean
        If (m_Order Is Nothing) OrElse (m_Order.State <> eOrderStatus.osWorking) Then
            Return False
        End If
        Dim limitPrice As Double = Double.NaN
        Dim stopPrice As Double = Double.NaN
        GetOrderPrices(If(Double.IsNaN(price), m_WorkingPrice, price), limitPrice, stopPrice)
        ' Equals is used because it treats two NaN values as equal, which = never does, so an
        ' unused price does not force a needless modify.
        If Not (limitPrice.Equals(m_Order.LimitPrice) AndAlso stopPrice.Equals(m_Order.StopPrice)) Then
            CEL.ModifyOrder(m_Order, limitPrice, stopPrice)
        End If
        Return True
    End Function

    Private Sub prepareModifyOrder()
        ' With an interval, an order change first starts the timer; a later change after a failed
        ' tick stops it and resets at once. Without an interval, the reset happens immediately.
        If (m_AOTimeInterval > 0) Then
            If (Not m_Timer Is Nothing) Then
                If (m_PriceResetRequired) Then
                    m_Timer.Stop()
                    ModifyOrder(Double.NaN)
                    m_PriceResetRequired = False
                Else
                    m_Timer.Start()
                End If
            End If
        Else
            ModifyOrder(Double.NaN)
        End If
        ' Retries a quote that earlier arrived while the order could not be modified.
        If (m_CqgQuote IsNot Nothing) Then
            ModifyByQuotePrice(m_CqgQuote)
        End If
    End Sub

    Private Sub ModifyByQuotePrice(ByVal cqg_quote As CQG.CQGQuote)
        If Not Me.IsFinal() AndAlso Not cqg_quote Is Nothing Then
            If cqg_quote.IsValid Then
                ' For a buy with working price 100 and offset 0.5, an ask of 100.25 passes (0.5 >=
                ' 0.25) and the order moves to 100.25; an ask of 100.75 does not.
                If (cqg_quote.Type = eQuoteType.qtAsk AndAlso m_OffsetInCurrency >= cqg_quote.Price - m_WorkingPrice) OrElse (cqg_quote.Type = eQuoteType.qtBid AndAlso m_OffsetInCurrency >= m_WorkingPrice - cqg_quote.Price) Then
                    ' Each successful move uses one attempt. When none remain, the next triggering
                    ' quote cancels the order and stops execution, so with 2 attempts the third
                    ' trigger cancels.
                    If (m_AONumberOfAttempts - 1 < 0) Then
                        cancelOrderAndStopExecution()
                        Return
                    End If
                    If (ModifyOrder(cqg_quote.Price)) Then
                        m_AONumberOfAttempts -= 1
                    Else
                        ' The order is not working yet, so the quote is kept for
                        ' prepareModifyOrder to retry on the next order change.
                        m_CqgQuote = cqg_quote
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub InstrumentIsSubscribed()
        Dim instrument As CQGInstrument = GetInstrumentByName(Parameters.InstrumentName)
        ' Same check as InstrumentChanged, but it reads the instrument's current best ask or bid
        ' right after subscription, so a quote already within the offset is handled without
        ' waiting for a change.
        If (m_Order IsNot Nothing) AndAlso (instrument IsNot Nothing) AndAlso instrument.Sessions.IsTimeInSession(CEL.Environment.LineTime) Then
            Dim quote As CQGQuote = Nothing
            If (m_Order.Side = eOrderSide.osdBuy) Then
                quote = instrument.Ask
            ElseIf m_Order.Side = eOrderSide.osdSell Then
                quote = instrument.Bid
            End If
            ModifyByQuotePrice(quote)
        End If
    End Sub

End Class
