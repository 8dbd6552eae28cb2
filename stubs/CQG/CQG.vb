'/ Small working replacement for the trading API, not the real one: an in-memory market that raises its
'/ events later, from DeliverEvents, never inside the call that caused them.
Public Enum eOrderSide
    osdUndefined
    osdBuy
    osdSell
End Enum

Public Enum eOrderType
    otLimit
    otStop
    otStopLimit
End Enum

Public Enum eOrderStatus
    osWorking
    osInTransit
    osCanceled
End Enum

Public Enum eQuoteType
    qtAsk
    qtBid
End Enum

Public Enum eOrderDuration
    odUndefined
End Enum

Public Class CQGEnvironment
    Public Function LineTime() As Date
        ' LineTime returns this machine's local clock here, whereas the trading API gives the time
        ' of its data line.
        Return Date.Now
    End Function
End Class

Public Class CQGSessions
    '/ Open all day unless the close is set
    Public Closes As TimeSpan = TimeSpan.FromDays(1)

    Public Function IsTimeInSession(ByVal time As Date) As Boolean
        Return time.TimeOfDay < Closes
    End Function
End Class

Public Class CQGQuote
    Public Type As eQuoteType
    Public Price As Double
    Public IsValid As Boolean
End Class

Public Class CQGQuotes
    Inherits Dictionary(Of eQuoteType, CQGQuote)
End Class

Public Class CQGInstrument
    Public FullName As String
    Public TickSize As Double = 0.01
    Public ReadOnly Sessions As New CQGSessions
    Public ReadOnly Ask As New CQGQuote With {.Type = eQuoteType.qtAsk}
    Public ReadOnly Bid As New CQGQuote With {.Type = eQuoteType.qtBid}
    Public ReadOnly Quotes As New CQGQuotes From {{eQuoteType.qtAsk, Ask}, {eQuoteType.qtBid, Bid}}
End Class

Public Class CQGStrategyDefinition
    Public RequestString As String
End Class

Public Class CQGOrder
    Public Type As eOrderType
    Public Side As eOrderSide
    Public LimitPrice As Double
    Public StopPrice As Double
    Public State As eOrderStatus
End Class

Public Class CQGCEL
    Public Event InstrumentSubscribed(ByVal cqg_symbol As String, ByVal cqg_instrument As CQGInstrument)
    Public Event InstrumentChanged(ByVal cqg_instrument As CQGInstrument, ByVal cqg_quotes As CQGQuotes)
    Public Event StrategyDefinitionResolved(ByVal cqg_strategy_definition As CQGStrategyDefinition)
    Public Event OrderChanged(ByVal cqg_order As CQGOrder)

    Public ReadOnly Environment As New CQGEnvironment
    Public ReadOnly Subscribed As New Dictionary(Of String, CQGInstrument)
    Public ReadOnly Resolved As New Dictionary(Of String, CQGStrategyDefinition)
    Public ReadOnly Orders As New List(Of CQGOrder)
    Private ReadOnly m_Market As New Dictionary(Of String, CQGInstrument)
    Private ReadOnly m_Events As New Queue(Of Action)

    '/ Pumps the message loop for at least that long, and until every event raised is delivered
    Public Sub DeliverEvents(Optional ByVal milliseconds As Integer = 0)
        Dim until As Date = Date.Now.AddMilliseconds(milliseconds)
        Do
            Windows.Forms.Application.DoEvents()
            Threading.Thread.Sleep(1)
            If m_Events.Count > 0 Then
                m_Events.Dequeue().Invoke()
            End If
        Loop While m_Events.Count > 0 OrElse Date.Now < until
    End Sub

    Public Sub NewInstrument(ByVal name As String)
        Raise(Sub()
                  Subscribed(name) = MarketInstrument(name)
                  RaiseEvent InstrumentSubscribed(name, Subscribed(name))
              End Sub)
    End Sub

    Public Sub ResolveStrategy(ByVal expression As String)
        Raise(Sub()
                  Resolved(expression) = New CQGStrategyDefinition With {.RequestString = expression}
                  RaiseEvent StrategyDefinitionResolved(Resolved(expression))
              End Sub)
    End Sub

    '/ The market: sets the instrument's bid or ask
    Public Sub SetQuote(ByVal name As String, ByVal type As eQuoteType, ByVal price As Double)
        Raise(Sub()
                  Dim instrument As CQGInstrument = MarketInstrument(name)
                  instrument.Quotes(type).Price = price
                  instrument.Quotes(type).IsValid = True
                  If Subscribed.ContainsKey(name) Then
                      RaiseEvent InstrumentChanged(instrument, instrument.Quotes)
                  End If
              End Sub)
    End Sub

    Public Function PlaceOrder(ByVal type As eOrderType, ByVal quantity As Integer, ByVal side As eOrderSide, ByVal limitPrice As Double, ByVal stopPrice As Double) As CQGOrder
        If quantity < 1 OrElse (type <> eOrderType.otStop AndAlso Double.IsNaN(limitPrice)) OrElse (type <> eOrderType.otLimit AndAlso Double.IsNaN(stopPrice)) Then
            Throw New ArgumentException("An order needs a quantity of at least 1 and the prices of its type")
        End If
        Dim order As New CQGOrder With {.Type = type, .Side = side, .LimitPrice = limitPrice, .StopPrice = stopPrice}
        Orders.Add(order)
        Send(order, eOrderStatus.osWorking)
        Return order
    End Function

    Public Sub ModifyOrder(ByVal order As CQGOrder, ByVal limitPrice As Double, ByVal stopPrice As Double)
        Send(order, eOrderStatus.osWorking)
        order.LimitPrice = limitPrice
        order.StopPrice = stopPrice
    End Sub

    Public Sub CancelOrder(ByVal order As CQGOrder)
        Send(order, eOrderStatus.osCanceled)
    End Sub

    '/ Sends a request on a working order, confirmed later by OrderChanged
    Private Sub Send(ByVal order As CQGOrder, ByVal confirmedState As eOrderStatus)
        If order.State <> eOrderStatus.osWorking Then
            Throw New InvalidOperationException("The order takes no request now")
        End If
        order.State = eOrderStatus.osInTransit
        Raise(Sub()
                  order.State = confirmedState
                  RaiseEvent OrderChanged(order)
              End Sub)
    End Sub

    Private Function MarketInstrument(ByVal name As String) As CQGInstrument
        If Not m_Market.ContainsKey(name) Then
            m_Market(name) = New CQGInstrument With {.FullName = name}
        End If
        Return m_Market(name)
    End Function

    Private Sub Raise(ByVal eventRaiser As Action)
        m_Events.Enqueue(eventRaiser)
    End Sub
End Class
