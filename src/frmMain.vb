''' <summary>
''' Window that builds and tracks algorithmic orders: the grid edits the next order's properties,
''' the property grid edits its parameters, and the buttons start or stop orders. Start copies both
''' into a new DTSL_AlgorithmicOrder, numbers it one past the count so far, runs its two Defined
''' callbacks and then StartExecution. Stop ends every order not yet final. Orders log back through
''' ProcessMessage, which appends one line per message to the list.
''' </summary>
Public Class frmMain
    Inherits Form

    Public ReadOnly CEL As New CQGCEL
    Public ReadOnly NextParameters As New AlgorithmicOrderParameters With {.InstrumentName = "F.US.EP", .Quantity = 1, .Price = 100}
    Public ReadOnly NextProperties As New ComponentModel.BindingList(Of AlgorithmicOrderProperty) From {
        New AlgorithmicOrderProperty("Order type", "otLimit"),
        New AlgorithmicOrderProperty("Tick offset", 4),
        New AlgorithmicOrderProperty("Volume threshold", 10)}
    Public ReadOnly AlgorithmicOrders As New List(Of CQGAlgorithmicOrder)
    Private ReadOnly lstMessages As New ListBox With {.Dock = DockStyle.Fill}
    Private WithEvents btnStart As New Button With {.Text = "Start", .Dock = DockStyle.Bottom}
    Private WithEvents btnStop As New Button With {.Text = "Stop", .Dock = DockStyle.Bottom}

    <STAThread> Shared Sub Main()
        Application.Run(My.Forms.frmMain)
    End Sub

    Public Sub New()
        Text = "Algorithmic Orders"
        Size = New Drawing.Size(800, 500)
        Controls.AddRange({lstMessages, New DataGridView With {.Dock = DockStyle.Top, .DataSource = NextProperties},
            New PropertyGrid With {.Dock = DockStyle.Left, .SelectedObject = NextParameters}, btnStop, btnStart})
    End Sub

    Public Sub StartAlgorithmicOrder() Handles btnStart.Click
        ' IDs start at 1 and are never reused, because the list only grows.
        Dim ao As New DTSL_AlgorithmicOrder With {.ID = AlgorithmicOrders.Count + 1, .CEL = CEL, .Parameters = NextParameters.Copy}
        ' New property objects, so editing the grid afterwards leaves this order's values
        ' unchanged.
        ao.Properties.AddRange(NextProperties.Select(Function(p) New AlgorithmicOrderProperty(p.Name, p.Value)))
        AlgorithmicOrders.Add(ao)
        ao.AlgorithmicOrderParametersDefined()
        ao.AlgorithmicOrderPropertiesDefined()
        ao.StartExecution()
    End Sub

    Public Sub StopAlgorithmicOrders() Handles btnStop.Click
        ' IsFinal orders are skipped, so an order that already ended is not stopped or logged a
        ' second time.
        AlgorithmicOrders.FindAll(Function(ao) Not ao.IsFinal).ForEach(Sub(ao) ao.StopExecution())
    End Sub

    Public Sub ProcessMessage(message As String, level As eLogLevel, accessibility As eMessageAccessibilityLevel, code As Integer)
        lstMessages.Items.Add($"{Date.Now:T} {level} {code} {message}")
    End Sub
End Class
