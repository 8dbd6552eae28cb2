Imports AlgorithmicOrders
Imports CQG
Imports Example
Imports Xunit

'/ Through the example's host part: offset 5 ticks of 0.01, working price 100
Public Class PNCH_AlgorithmicOrderTests
    ''' <summary>
    ''' Instrument EP, buy limit of 1 at 100 with no stop-limit price, then the properties 5 and
    ''' 60000; the trailing space lets a test append the last property, as in BuyLimit &amp; 5.
    ''' </summary>
    Private Const BuyLimit As String = "EP BUY LMT 1 100 0 5 60000 "
    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts with an empty market and no
    ''' orders.
    ''' </summary>
    Private ReadOnly m_Cel As New CQGCEL
    Private m_AlgorithmicOrder As PNCH_AlgorithmicOrder

    Private Function Start(ByVal arguments As String) As CQGOrder
        m_AlgorithmicOrder = Program.Start(m_Cel, arguments.Split(" "c))
        ' LastOrDefault gives Nothing when Start placed no order, as for a strategy whose
        ' definition has not resolved yet.
        Return m_Cel.Orders.LastOrDefault()
    End Function

    Private Sub Quote(ByVal type As eQuoteType, ByVal price As Double)
        m_Cel.SetQuote("EP", type, price)
        m_Cel.DeliverEvents()
    End Sub

    <Theory>
    <InlineData("LMT", 100, Double.NaN)>
    <InlineData("STP", Double.NaN, 100)>
    <InlineData("STPLMT", 99.5, 100)>
    Public Sub StartPlacesTheOrderAtTheWorkingPrice(ByVal type As String, ByVal limitPrice As Double, ByVal stopPrice As Double)
        ' No events are delivered, so this is the order exactly as placed: 100 goes to the price
        ' the type works on, 99.5 is the limit only for STPLMT, and the unused price is NaN.
        Dim order As CQGOrder = Start("EP BUY " & type & " 1 100 99.5 5 0 5")
        Assert.Equal({limitPrice, stopPrice}, {order.LimitPrice, order.StopPrice})
    End Sub

    <Fact>
    Public Sub AnInstrumentSubscribedAtStartGetsTheOffsetAndTheQuote()
        ' This ask is queued before Start, so its InstrumentChanged finds EP not yet subscribed;
        ' the expected 100.03, 3 ticks of 0.01 above 100, can only come from the valid ask held by
        ' the instrument when it subscribes.
        m_Cel.SetQuote("EP", eQuoteType.qtAsk, 100.03)
        Dim order As CQGOrder = Start(BuyLimit & 5)
        m_Cel.DeliverEvents()
        Assert.Equal(100.03, order.LimitPrice)
    End Sub

    <Fact>
    Public Sub AStrategyOrderIsPlacedOnceItsDefinitionResolves()
        ' "EP-NQ" matches the strategy pattern and has no definition yet, so no order exists right
        ' after Start.
        Assert.Null(Start("EP-NQ BUY LMT 1 100 0 5 60000 5"))
        m_Cel.DeliverEvents()
        Start("EP-NQ BUY LMT 1 100 0 5 60000 5")
        m_Cel.ResolveStrategy("EP-NQ")
        m_Cel.DeliverEvents()
        ' Two orders, one per Start, show that resolving the expression again, seen by both
        ' running orders, adds none.
        Assert.Equal(2, m_Cel.Orders.Count)
    End Sub

    <Theory>
    <InlineData("EP BUY LMT 1 100 0 5 60000 5", eQuoteType.qtAsk, 100.03, 100.03, Double.NaN)>
    <InlineData("EP SELL STPLMT 1 100 99.5 5 60000 5", eQuoteType.qtBid, 99.97, 99.47, 99.97)>
    Public Sub TheOrderMovesToTheOppositeQuoteWithinTheOffsetInSession(ByVal arguments As String, ByVal quoteType As eQuoteType, ByVal price As Double, ByVal limitPrice As Double, ByVal stopPrice As Double)
        m_Cel.NewInstrument("EP")
        m_Cel.DeliverEvents()
        Dim order As CQGOrder = Start(arguments)
        Dim sessions As CQGSessions = m_AlgorithmicOrder.GetInstrumentByName("EP").Sessions
        ' A zero close makes every time of day fall outside the session, so this first quote must
        ' leave the order alone.
        sessions.Closes = TimeSpan.Zero
        Quote(quoteType, price)
        sessions.Closes = TimeSpan.FromDays(1)
        ' Mirroring the quote doubles its distance: 100.03 gives 100.06 and 99.97 gives 99.94, 6
        ' ticks from 100 and beyond the 5-tick offset.
        Quote(quoteType, 2 * price - 100)
        Assert.Equal(100, If(Double.IsNaN(order.StopPrice), order.LimitPrice, order.StopPrice))
        Quote(quoteType, price)
        ' Within the offset the price follows the quote: the buy limit to the ask 100.03, the sell
        ' stop to the bid 99.97 with its limit keeping the 0.5 gap at 99.47.
        Assert.Equal({limitPrice, stopPrice}, {order.LimitPrice, order.StopPrice})
    End Sub

    <Fact>
    Public Sub AfterTheAllowedMovesTheNextQuoteCancels()
        ' With one move allowed the first ask moves the order and the second cancels it and ends
        ' the order.
        Dim order As CQGOrder = Start(BuyLimit & 1)
        Quote(eQuoteType.qtAsk, 100.03)
        Quote(eQuoteType.qtAsk, 100.02)
        Assert.Equal({100.03, eOrderStatus.osCanceled, True}, {order.LimitPrice, order.State, m_AlgorithmicOrder.IsFinal()})
    End Sub

    <Theory>
    <InlineData(300, 100.03)>
    <InlineData(0, 100)>
    Public Sub TheOrderReturnsToTheWorkingPriceAfterTheInterval(ByVal interval As Integer, ByVal priceBeforeTheInterval As Double)
        ' With 300 ms the moved price holds until the longer pump below; with 0 it is already back
        ' at 100 when Quote returns.
        Dim order As CQGOrder = Start("EP BUY LMT 1 100 0 5 " & interval & " 5")
        Quote(eQuoteType.qtAsk, 100.03)
        Assert.Equal(priceBeforeTheInterval, order.LimitPrice)
        m_Cel.DeliverEvents(1000)
        Assert.Equal(100, order.LimitPrice)
    End Sub

    <Fact>
    Public Sub AMoveRefusedWhileARequestWaitsIsAppliedOnceConfirmed()
        Dim order As CQGOrder = Start(BuyLimit & 5)
        ' Both asks arrive in one delivery: 100.02 starts a modify, and 100.03 comes while it is
        ' in transit, when the stub's Send would throw, so it must wait for the confirmation.
        m_Cel.SetQuote("EP", eQuoteType.qtAsk, 100.02)
        Quote(eQuoteType.qtAsk, 100.03)
        Assert.Equal(100.03, order.LimitPrice)
    End Sub

    <Fact>
    Public Sub AfterStopExecutionNothingMoves()
        Dim order As CQGOrder = Start("EP BUY LMT 1 100 0 5 300 5")
        Quote(eQuoteType.qtAsk, 100.03)
        ' StopExecution detaches the events, so neither the quote nor the 300 ms interval below
        ' changes the price.
        m_AlgorithmicOrder.StopExecution()
        Quote(eQuoteType.qtAsk, 100.01)
        m_Cel.DeliverEvents(1000)
        Assert.Equal(100.03, order.LimitPrice)
    End Sub

    <Fact>
    Public Sub APlacingErrorIsLoggedAndLeavesNoOrder()
        Dim log As New IO.StringWriter
        ' frmMain.ProcessMessage writes to the console, so the logged error is caught here;
        ' quantity 0 makes PlaceOrder throw ArgumentException.
        Console.SetOut(log)
        Start("EP BUY LMT 0 100 0 5 60000 5")
        ' A quote after the failed placing must not create an order either.
        Quote(eQuoteType.qtAsk, 100.03)
        Assert.StartsWith("llError: An order needs a quantity", log.ToString())
        Assert.Empty(m_Cel.Orders)
    End Sub
End Class
