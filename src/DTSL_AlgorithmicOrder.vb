' Implements an algorithmic order that waits until the depth-of-market volume at a configured
' price drops below a threshold, then places one limit, stop or stop-limit order at that price.
' StartExecution subscribes to the instrument. InstrumentSubscribed and each InstrumentDOMChanged
' look up the quote at the price and call PlaceOrder when its volume is below the threshold.
' AlgorithmicOrderPropertiesDefined sets the order type, tick offset and threshold, and clears the
' stored order GUID that keeps a second order from being placed. OrderChanged stops execution once
' the order has no remaining quantity or is final.
Imports CQG
Imports CQGAlgorithmicOrderBuilder.modAlgorithmicOrderHelper
Imports CQGAlgorithmicOrderBuilder.CQGAlgorithmicOrder
Imports CQGAlgorithmicOrderBuilder.modConstantsAndEnums
Imports CQGAlgorithmicOrderBuilder

Public Class DTSL_AlgorithmicOrder
    Inherits CQGAlgorithmicOrder

    ''' <summary>
    ''' The order type names are cached as strings so that ConvertStringToOrderType can match the
    ''' first property's text in a Select Case.
    ''' </summary>
    Private Shared ReadOnly LIMIT_STR As String = CQG.eOrderType.otLimit.ToString
    Private Shared ReadOnly STOP_STR As String = CQG.eOrderType.otStop.ToString
    Private Shared ReadOnly STOP_LIMIT_STR As String = CQG.eOrderType.otStopLimit.ToString

    Private m_Price As Double
    Private m_AOType As eOrderType
    Private m_AOThreshold As UInteger
    Private m_AOTicks As Integer
    ''' <summary>
    ''' Set only after PlaceOrder succeeds; while it is Nothing, subscription and DOM events may
    ''' still place the order, and once set they do nothing further.
    ''' </summary>
    Private m_OrderGuid As String

    Public Sub New()
    End Sub

    Public Overrides Sub StartExecution()
        MyBase.StartExecution()
        Me.CEL.NewInstrument(Me.Parameters.InstrumentName)
    End Sub

    Public Overrides Sub StopExecution()
        MyBase.StopExecution()
    End Sub

    Public Overrides Sub AlgorithmicOrderParametersDefined()
        MyBase.AlgorithmicOrderParametersDefined()
        Me.m_Price = Me.Parameters.Price
    End Sub

    Public Overrides Sub AlgorithmicOrderPropertiesDefined()
        ' Properties are read by position: 0 is the type text, 1 the tick offset and 2 the volume
        ' threshold. Unmatched text becomes otUndefined, which PlaceOrder rejects.
        Me.m_AOType = ConvertStringToOrderType(Me.Properties.Item(0).Value.ToString)
        Me.m_AOThreshold = CType(Me.Properties.Item(2).Value, UInteger)
        Me.m_AOTicks = CType(Me.Properties.Item(1).Value, Integer)
        Me.m_OrderGuid = Nothing
    End Sub

    Public Overrides Sub InstrumentSubscribed(cqg_symbol As String, cqg_instrument As CQG.CQGInstrument)
        ' Once an order exists, even the base handling is skipped.
        If m_OrderGuid Is Nothing Then
            MyBase.InstrumentSubscribed(cqg_symbol, cqg_instrument)
            If cqg_instrument.FullName = Me.Parameters.InstrumentName Then
                Dim quote As CQGQuote = GetQuote(cqg_instrument, m_Price)
                ' The comparison is strict: with a threshold of 10, a volume of 9 triggers the
                ' order but 10 does not.
                If (quote IsNot Nothing AndAlso quote.Volume < m_AOThreshold) Then PlaceOrder()
            End If
        End If
    End Sub

    Public Overrides Sub InstrumentDOMChanged(cqg_instrument As CQG.CQGInstrument, prev_asks As CQG.CQGDOMQuotes, prev_bids As CQG.CQGDOMQuotes)
        Try
            ' Errors here are logged instead of propagating out of the event handler.
            If Not Me.IsFinal AndAlso cqg_instrument.FullName = Parameters.InstrumentName Then
                Dim quote As CQGQuote = GetQuote(cqg_instrument, m_Price)
                ' No DOM level at the configured price means there is nothing to compare yet.
                If quote Is Nothing Then Exit Sub
                If Me.m_OrderGuid Is Nothing AndAlso quote.Volume < m_AOThreshold Then
                    Me.PlaceOrder()
                End If
            End If
        Catch ex As Exception
            My.Forms.frmMain.ProcessMessage(ex.Message, eLogLevel.llError, eMessageAccessibilityLevel.malAll, 100)
        End Try
    End Sub

    Public Overrides Sub OrderChanged(change_type As CQG.eChangeType, cqg_order As CQGOrder, old_properties As CQGOrderProperties, cqg_fill As CQGFill, cqg_error As CQGError)
        MyBase.OrderChanged(change_type, cqg_order, old_properties, cqg_fill, cqg_error)
        ' Execution ends when the order is fully filled or reaches a final state.
        If cqg_order.RemainingQuantity = 0 OrElse cqg_order.IsFinal Then Me.StopExecution()
    End Sub

    Protected Overrides Function GetInitialOrderType() As eOrderType
        Return m_AOType
    End Function

    Private Sub PlaceOrder()
        Try
            If m_AOType = eOrderType.otMarket OrElse m_AOType = eOrderType.otUndefined Then
                Throw New CQGAlgorithmicOrderException("Market orders are not supported.")
            End If

            If GetInstrumentByName(Me.Parameters.InstrumentName) Is Nothing Then
                Throw New CQGAlgorithmicOrderException("Can not create order. Instrument '{0}' is not subscribed yet.", Me.Parameters.InstrumentName)
            End If

            Dim order As CQGOrder = Nothing
            ' A value of -1 marks a price that is unused for the order type: limit sets only
            ' price, stop sets only stopPrice, and stop-limit sets both.
            Dim price As Double = -1
            Dim stopPrice As Double = -1

            If m_AOType = eOrderType.otLimit Then
                price = m_Price
            End If

            If m_AOType = eOrderType.otStop Then
                stopPrice = m_Price
            End If

            If (m_AOType = eOrderType.otStopLimit) Then
                stopPrice = m_Price
                price = GetLimitPrice()
            End If
            CreateAndPlaceOrder(m_AOType, Me.Parameters.InstrumentName, Me.Parameters.Quantity, Me.Parameters.Side, price, stopPrice, UENamePrefix & ID & _
                1.ToString(GetAlgorithmicOrderNumberFormat), order, Nothing, Me.Parameters.DurationType)
            ' If anything above throws, the GUID stays Nothing, but the catch block stops
            ' execution, so no retry follows.
            m_OrderGuid = order.GUID
        Catch ex As Exception
            Me.StopExecution()
            My.Forms.frmMain.ProcessMessage(ex.Message, eLogLevel.llError, eMessageAccessibilityLevel.malAll, 100)
        End Try
    End Sub

    Private Function GetQuote(cqg_instrument As CQG.CQGInstrument, price As Double) As CQG.CQGQuote
        ' Bids are searched first, so when both sides have a level at the price, the bid quote is
        ' the one used.
        Dim quote As CQGQuote = cqg_instrument.DOMBids.ItemByPrice(price, True)
        If quote Is Nothing Then
            quote = cqg_instrument.DOMAsks.ItemByPrice(price, True)
        End If
        Return quote
    End Function

    Private Function ConvertStringToOrderType(orderTypeStr As String) As eOrderType
        Select Case orderTypeStr
            Case LIMIT_STR
                Return CQG.eOrderType.otLimit
            Case STOP_STR
                Return CQG.eOrderType.otStop
            Case STOP_LIMIT_STR
                Return CQG.eOrderType.otStopLimit
            Case Else
                Return CQG.eOrderType.otUndefined
        End Select
    End Function

    Private Function GetLimitPrice() As Double
        Dim instrument As CQGInstrument = Me.CEL.Instruments(Me.Parameters.InstrumentName)
        ' Returns 0 when the instrument is not in the CEL collection.
        If instrument Is Nothing Then Return 0

        ' A buy limit sits below the stop and a sell limit above it: with price 100, 2 ticks and
        ' tick size 0.25, a buy gets 99.5 and a sell gets 100.5.
        If Me.Parameters.Side = CQG.eOrderSide.osdBuy Then
            Return m_Price - m_AOTicks * instrument.TickSize
        End If
        Return m_Price + m_AOTicks * instrument.TickSize
    End Function

End Class
