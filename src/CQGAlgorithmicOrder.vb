Namespace Global.CQGAlgorithmicOrderBuilder
Public Class CQGAlgorithmicOrderException
    Inherits Exception

    Public Sub New(format As String, ParamArray args() As Object)
        ' String.Format throws FormatException if format refers to an argument index that args
        ' does not have.
        MyBase.New(String.Format(format, args))
    End Sub
End Class

Public Class AlgorithmicOrderParameters
    Public Property InstrumentName As String
    Public Property Price As Double
    Public Property Quantity As Integer
    Public Property Side As eOrderSide
    Public Property DurationType As eOrderDuration

    ''' <summary>
    ''' Shallow copy; every property is a string or a value type, so later edits to the original in
    ''' the property grid do not reach a running order's copy.
    ''' </summary>
    Public Function Copy() As AlgorithmicOrderParameters
        Return MemberwiseClone()
    End Function
End Class

Public Class AlgorithmicOrderProperty
    Public Property Name As String
    Public Property Value As Object

    Public Sub New(name As String, value As Object)
        Me.Name = name
        Me.Value = value
    End Sub
End Class

''' <summary>
''' frmMain prepares each instance in this order: ID, CEL and Parameters set, Properties filled,
''' both Defined callbacks run, then StartExecution, whose log line reads Parameters and
''' GetInitialOrderType.
''' </summary>
Public MustInherit Class CQGAlgorithmicOrder
    Public ID As Integer
    Public CEL As CQGCEL
    Public Parameters As AlgorithmicOrderParameters
    Public ReadOnly Properties As New List(Of AlgorithmicOrderProperty)
    Public IsFinal As Boolean
    ''' <summary>
    ''' Orders this instance placed; OnOrderChanged uses it to ignore events for orders that other
    ''' algorithmic orders placed through the same CEL.
    ''' </summary>
    Private ReadOnly m_Orders As New List(Of CQGOrder)
    ''' <summary>
    ''' Every Handles m_CEL clause is live only while this holds the CEL: StartExecution sets it and
    ''' StopExecution clears it, so a stopped order receives no subscription, book or order events,
    ''' though the CEL field stays set.
    ''' </summary>
    Private WithEvents m_CEL As CQGCEL

    Public Overridable Sub StartExecution()
        m_CEL = CEL
        Log($"started: {GetInitialOrderType()} {Parameters.Side} {Parameters.Quantity} {Parameters.InstrumentName} at {Parameters.Price}.")
    End Sub

    Public Overridable Sub StopExecution()
        m_CEL = Nothing
        IsFinal = True
        Log("stopped.")
    End Sub

    Public Overridable Sub AlgorithmicOrderParametersDefined()
    End Sub

    Public MustOverride Sub AlgorithmicOrderPropertiesDefined()

    Public Overridable Sub InstrumentSubscribed(cqg_symbol As String, cqg_instrument As CQGInstrument) Handles m_CEL.InstrumentSubscribed
        Log($"subscribed to {cqg_symbol}.")
    End Sub

    Public Overridable Sub InstrumentDOMChanged(cqg_instrument As CQGInstrument, prev_asks As CQGDOMQuotes, prev_bids As CQGDOMQuotes) Handles m_CEL.InstrumentDOMChanged
    End Sub

    Public Overridable Sub OrderChanged(change_type As eChangeType, cqg_order As CQGOrder, old_properties As CQGOrderProperties, cqg_fill As CQGFill, cqg_error As CQGError)
        Log($"order {cqg_order.UEName} {change_type}, remaining {cqg_order.RemainingQuantity}.")
    End Sub

    Protected MustOverride Function GetInitialOrderType() As eOrderType

    Protected Function GetInstrumentByName(name As String) As CQGInstrument
        Return CEL.Instruments(name)
    End Function

    Protected Sub CreateAndPlaceOrder(orderType As eOrderType, instrumentName As String, quantity As Integer, side As eOrderSide, price As Double, stopPrice As Double, ueName As String, ByRef order As CQGOrder, account As CQGAccount, duration As eOrderDuration)
        order = CEL.CreateOrder(orderType, GetInstrumentByName(instrumentName), account, quantity, side, price, stopPrice, ueName)
        order.DurationType = duration
        ' Added before Place so that any OrderChanged raised while Place runs already passes the
        ' filter in OnOrderChanged.
        m_Orders.Add(order)
        order.Place()
    End Sub

    Private Sub OnOrderChanged(change_type, cqg_order, old_properties, cqg_fill, cqg_error) Handles m_CEL.OrderChanged
        If m_Orders.Contains(cqg_order) Then OrderChanged(change_type, cqg_order, old_properties, cqg_fill, cqg_error)
    End Sub

    Private Sub Log(message As String)
        ' Prefixes AO and the ID, so ID 1 stopping logs "AO1 stopped.", and always at llInfo.
        My.Forms.frmMain.ProcessMessage($"AO{ID} {message}", eLogLevel.llInfo, eMessageAccessibilityLevel.malAll, 0)
    End Sub
End Class
End Namespace
