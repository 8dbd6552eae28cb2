Imports AlgorithmicOrders
Imports CQG
Imports CQGAlgorithmicOrderBuilder

'/ Plays the host: starts PNCH_AlgorithmicOrder from the arguments, then feeds it quotes from standard input
Public Module Program
    ''' <summary>
    ''' Each input line is either "wait" and a number of milliseconds to pump events, or "ask" or
    ''' "bid" and a price for the instrument named by the first argument; after each line the first
    ''' order's state is printed.
    ''' </summary>
    Sub Main(ByVal args As String())
        Dim cel As New CQGCEL
        Dim algorithmicOrder As PNCH_AlgorithmicOrder = Start(cel, args)
        ' Starting with an empty line makes the first pass deliver the events queued by Start and
        ' print the order as placed; "" splits into one empty word, so no quote is set.
        Dim line As String = ""
        ' ReadLine returns Nothing at the end of input, which ends the loop.
        Do While line IsNot Nothing
            Dim words As String() = line.Split(" "c)
            If words(0) = "wait" Then
                cel.DeliverEvents(words(1))
            ElseIf words.Length > 1 Then
                ' IndexOf maps "ask" to 0 and "bid" to 1, the values of eQuoteType.qtAsk and
                ' qtBid.
                cel.SetQuote(args(0), Array.IndexOf({"ask", "bid"}, words(0)), Val(words(1)))
            End If
            ' SetQuote only queues its change, so events must be delivered here before printing
            ' shows any reaction.
            cel.DeliverEvents()
            PrintOrder(cel)
            line = Console.ReadLine()
        Loop
        algorithmicOrder.StopExecution()
        PrintOrder(cel)
    End Sub

    '/ Defines and starts the order from the arguments that README.md lists, as the host does
    Public Function Start(ByVal cel As CQGCEL, ByVal args As String()) As PNCH_AlgorithmicOrder
        Dim algorithmicOrder As New PNCH_AlgorithmicOrder With {.CEL = cel}
        With algorithmicOrder.Parameters
            .InstrumentName = args(0)
            .Side = If(args(1) = "SELL", eOrderSide.osdSell, eOrderSide.osdBuy)
            ' The index 0, 1 or 2 matches eOrderType otLimit, otStop and otStopLimit.
            .Type = Array.IndexOf({"LMT", "STP", "STPLMT"}, args(2))
            .Quantity = args(3)
            .Price = Val(args(4))
            .StopLimitPrice = Val(args(5))
        End With
        ' Every argument from the seventh on becomes one property, in order, holding its string.
        For Each value As String In args.Skip(6)
            algorithmicOrder.Properties.Add(New AlgorithmicOrderProperty With {.Value = value})
        Next
        algorithmicOrder.AlgorithmicOrderParametersDefined()
        algorithmicOrder.AlgorithmicOrderPropertiesDefined()
        algorithmicOrder.StartExecution()
        Return algorithmicOrder
    End Function

    Private Sub PrintOrder(ByVal cel As CQGCEL)
        ' Only the first placed order is printed; before any is placed the list is empty and "no
        ' order" is shown.
        Dim order As CQGOrder = cel.Orders.FirstOrDefault()
        Console.WriteLine(If(order Is Nothing, "no order", $"{order.Side} {order.Type} limit {order.LimitPrice} stop {order.StopPrice} {order.State}"))
    End Sub
End Module
