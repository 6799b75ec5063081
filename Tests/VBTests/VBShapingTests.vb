' Need the SQL Server stand-in (bash stubs/start) and a display (xvfb-run): each test clicks a
' button of the form and reads its text box, with the order dates left out.
Public Class VBShapingTests

    ''' <summary>
    ''' Expected lines for ALFKI without their order dates, shared by the aggregate and parameter
    ''' tests.
    ''' </summary>
    Private Shared ReadOnly Alfreds As String() = {
        "Customer #ALFKI-Alfreds Futterkiste Orders",
        "  10643 for 498.4:",
        "    Product 1 Qty 15 Unit Price $18.0000",
        "    Product 3 Qty 21 Unit Price $10.0000",
        "    Product 19 Qty 2 Unit Price $9.2000",
        "  10692 for 349:",
        "    Product 16 Qty 20 Unit Price $17.4500",
        "  10702 for 127.5:",
        "    Product 3 Qty 6 Unit Price $10.0000",
        "    Product 24 Qty 15 Unit Price $4.5000"}

    ''' <summary>
    ''' Each call builds a fresh form, clicks the named button and returns the non-empty lines of
    ''' txtResults with the order dates removed.
    ''' </summary>
    Private Shared Function Click(ByVal button As String) As String()
        Using form As New VBShaping.Form1()
            Dim boxes As Integer = 0
            ' A box means that the button failed: it is closed, so that the test goes on, and counted.
            Using watch As New System.Windows.Forms.Timer() With {.Interval = 200}
                ' A Windows Forms timer ticks only while a message loop runs, such as the loop of
                ' a modal box, so it can close a box that would otherwise block PerformClick.
                AddHandler watch.Tick, Sub()
                                           ' ToArray copies the list first, because closing a form
                                           ' changes Application.OpenForms during the loop.
                                           For Each open As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f IsNot form).ToArray()
                                               boxes += 1
                                               open.Close()
                                           Next
                                       End Sub
                watch.Start()
                form.Show()
                CType(form.Controls(button), Button).PerformClick()
            End Using
            ' Any closed box means the click reported a failure, so the test fails even though
            ' PerformClick returned.
            Assert.Equal(0, boxes)
            Return form.Controls("txtResults").Text.Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries) _
                .Select(Function(line) Regex.Replace(line, " on .*?( for |$)", "$1")).ToArray()
        End Using
    End Function

    <Fact>
    Public Sub SimpleShapeListsEachCustomerWithItsOrders()
        Assert.Equal(New String() {
            "Customer #ALFKI-Alfreds Futterkiste Orders", "  10643", "  10692", "  10702",
            "Customer #ANATR-Ana Trujillo Emparedados y helados Orders", "  10308",
            "Customer #ANTON-Antonio Moreno Taqueria Orders", "  10365",
            "Customer #BERGS-Berglunds snabbkop Orders", "  10278"}, Click("butSimple"))
    End Sub

    <Fact>
    Public Sub AggregateShapeSumsEachOrdersLines()
        Dim lines As String() = Click("butAggregate")
        ' Only the first and last customers' lines are compared, and the count of "Customer #"
        ' lines checks that there are four customers in all.
        Assert.Equal(Alfreds, lines.Take(Alfreds.Length))
        Assert.Equal(New String() {
            "Customer #BERGS-Berglunds snabbkop Orders", "  10278 for 438.9:",
            "    Product 1 Qty 16 Unit Price $14.4000", "    Product 16 Qty 15 Unit Price $13.9000"}, lines.Skip(lines.Length - 4))
        Assert.Equal(4, lines.Count(Function(line) line.StartsWith("Customer #")))
    End Sub

    <Fact>
    Public Sub ParameterShapeShowsOnlyTheOrdersOfALFKI()
        ' ALFKI keeps its orders, while the other three customers show only their heading lines.
        Assert.Equal(Alfreds.Concat(New String() {
            "Customer #ANATR-Ana Trujillo Emparedados y helados Orders",
            "Customer #ANTON-Antonio Moreno Taqueria Orders",
            "Customer #BERGS-Berglunds snabbkop Orders"}), Click("butParameter"))
    End Sub

End Class
