' Marks an order shipped through ILazyDataBaseAccess, then reads the order's ShippedDate back.
Module Program

    Sub Main(ByVal args As String())
        ' Without an argument order 10365 is used, and a non-numeric argument makes Integer.Parse
        ' throw before any database call.
        Dim orderID As Integer = If(args.Length > 0, Integer.Parse(args(0)), 10365)
        Dim access As ILazyDataBaseAccess = New NorthwindQueued()
        access.OrderShipped(orderID)

        ' The appSettings key is the full type name of NorthwindQueued.
        Dim connectionString As String = ConfigurationManager.AppSettings(GetType(NorthwindQueued).FullName)
        Using connection As New SqlConnection(connectionString)
            Dim command As New SqlCommand("SELECT ShippedDate FROM Orders WHERE OrderID = @OrderID", connection)
            command.Parameters.AddWithValue("@OrderID", orderID)
            connection.Open()
            Console.WriteLine("Order " & orderID & " shipped on " & command.ExecuteScalar())
        End Using
    End Sub

End Module
