' Stand-in for the CQG API and the market and order servers behind it.
Public Enum eOrderType
    otUndefined
    otMarket
    otLimit
    otStop
    otStopLimit
End Enum

Public Enum eOrderSide
    osdBuy
    osdSell
End Enum

Public Enum eOrderDuration
    odDay
End Enum

Public Enum eChangeType
    ctAdded
    ctChanged
End Enum

Public Class CQGQuote
    Public Price As Double
    Public Volume As Integer
End Class

Public Class CQGDOMQuotes
    Inherits List(Of CQGQuote)

    Public Function ItemByPrice(price As Double, exact As Boolean) As CQGQuote
        Return Find(Function(quote) quote.Price = price)
    End Function
End Class

Public Class CQGInstrument
    Public FullName As String
    Public TickSize As Double
    Public DOMBids As New CQGDOMQuotes
    Public DOMAsks As New CQGDOMQuotes
End Class

Public Class CQGOrder
    Friend CEL As CQGCEL
    Friend Instrument As CQGInstrument
    Public GUID As String = System.Guid.NewGuid.ToString
    Public UEName As String
    Public Side As eOrderSide
    Public RemainingQuantity As Integer
    Public LimitPrice As Double
    Public StopPrice As Double
    Public DurationType As eOrderDuration
    Public IsFinal As Boolean

    Public Sub Place()
        CEL.Place(Me)
    End Sub
End Class

Public Class CQGOrderProperties
End Class

Public Class CQGFill
End Class

Public Class CQGError
End Class

Public Class CQGAccount
End Class

Public Class CQGCEL
    Public Event InstrumentSubscribed(symbol As String, instrument As CQGInstrument)
    Public Event InstrumentDOMChanged(instrument As CQGInstrument, prevAsks As CQGDOMQuotes, prevBids As CQGDOMQuotes)
    Public Event OrderChanged(changeType As eChangeType, order As CQGOrder, oldProperties As CQGOrderProperties, fill As CQGFill, cqgError As CQGError)

    Private ReadOnly m_Market As New Dictionary(Of String, CQGInstrument)
    Public ReadOnly Instruments As New Hashtable
    Public ReadOnly Orders As New List(Of CQGOrder)
    Private ReadOnly m_Lines As String() = IO.File.ReadAllLines(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "market.txt"))
    Private m_NextLine As Integer
    Private WithEvents m_Timer As New Windows.Forms.Timer With {.Interval = 1000, .Enabled = True}

    Private Sub m_Timer_Tick() Handles m_Timer.Tick
        ApplyLine(m_Lines(m_NextLine Mod m_Lines.Length))
        m_NextLine += 1
    End Sub

    Public Sub ApplyLine(line As String)
        Dim fields = line.Split(" "c), price = Val(fields(3))
        If Not m_Market.ContainsKey(fields(0)) Then m_Market(fields(0)) = New CQGInstrument With {.FullName = fields(0), .TickSize = Val(fields(1))}
        Dim instrument = m_Market(fields(0)), quotes = If(fields(2) = "B", instrument.DOMBids, instrument.DOMAsks)
        quotes.RemoveAll(Function(quote) quote.Price = price)
        If fields(4) > 0 Then quotes.Add(New CQGQuote With {.Price = price, .Volume = fields(4)})
        If Instruments.ContainsKey(fields(0)) Then RaiseEvent InstrumentDOMChanged(instrument, Nothing, Nothing)
        FillOrders()
    End Sub

    Public Sub NewInstrument(symbol As String)
        If m_Market.ContainsKey(symbol) Then Instruments(symbol) = m_Market(symbol) : RaiseEvent InstrumentSubscribed(symbol, m_Market(symbol))
    End Sub

    Public Function CreateOrder(type As eOrderType, instrument As CQGInstrument, account As CQGAccount, quantity As Integer, side As eOrderSide, limitPrice As Double, stopPrice As Double, ueName As String) As CQGOrder
        Return New CQGOrder With {.CEL = Me, .Instrument = instrument, .RemainingQuantity = quantity, .Side = side, .LimitPrice = limitPrice, .StopPrice = stopPrice, .UEName = ueName}
    End Function

    Friend Sub Place(order As CQGOrder)
        Orders.Add(order)
        RaiseEvent OrderChanged(eChangeType.ctAdded, order, Nothing, Nothing, Nothing)
        FillOrders()
    End Sub

    ''' <summary>
    ''' Here an order counts as filled in full as soon as the opposite side of its book has a level
    ''' at exactly its limit price, or its stop price when the limit is -1, whatever that level's
    ''' volume; in the real API, fills are reported by the order servers.
    ''' </summary>
    Private Sub FillOrders()
        For Each order In Orders.FindAll(Function(o) Not o.IsFinal AndAlso If(o.Side = eOrderSide.osdBuy, o.Instrument.DOMAsks, o.Instrument.DOMBids).ItemByPrice(If(o.LimitPrice = -1, o.StopPrice, o.LimitPrice), True) IsNot Nothing)
            order.RemainingQuantity = 0
            order.IsFinal = True
            RaiseEvent OrderChanged(eChangeType.ctChanged, order, Nothing, New CQGFill, Nothing)
        Next
    End Sub
End Class
