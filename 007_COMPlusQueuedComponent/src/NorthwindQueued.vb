' Implements the queued interface as a transactional COM+ component that marks an order shipped
' through a stored procedure. COM+ calls Construct with the configured construction string, or the
' attribute's default, before OrderShipped runs, and that string becomes the connection string.
' Failures are logged to the Application event log and rethrown.
Imports System.Data
Imports System.Data.SqlClient
Imports System.XML
Imports System.EnterpriseServices

<Transaction(TransactionOption.Required), _
ConstructionEnabled(Default:="data source=dbserver.example;initial catalog=Northwind;integrated security=SSPI;persist security info=False;workstation id=dbserver.example;packet size=4096")> _
Public Class NorthwindQueued
     Inherits ServicedComponent
     Implements ILazyDataBaseAccess

    Private c_sConnectionString As String

    Protected Overrides Sub Construct(ByVal s As String)

        c_sConnectionString = s

    End Sub

    ''' <summary>
    ''' AutoComplete votes to commit when the method returns normally, so no explicit completion
    ''' call is needed.
    ''' </summary>
    <AutoComplete(True)> _
    Public Sub OrderShipped(ByVal orderID As Integer) _
        Implements ILazyDataBaseAccess.OrderShipped

        Try

            Dim command As New SqlCommand
            Dim connection As New SqlConnection(c_sConnectionString)
            connection.Open()

            With command

                .CommandText = "SetOrderShipped"
                .CommandType = CommandType.StoredProcedure
                ' Sends orderID as a 4-byte Int input; the source-column and row-version arguments
                ' only matter for DataAdapter updates.
                .Parameters.Add(New SqlParameter( _
                    "@OrderID", SqlDbType.Int, _
                    4, _
                    ParameterDirection.Input, _
                    False, _
                    0, 0, _
                    "", _
                    DataRowVersion.Current, _
                    orderID))

                .Connection = connection

            End With

            ' Using disposes the already-open connection after execution, closing it even if
            ' ExecuteNonQuery throws.
            Using connection
                command.ExecuteNonQuery()
            End Using

        Catch ex As Exception

            ' Errors are written to the Application log and rethrown, so that the call votes to abort.
            Dim eventlog As New System.Diagnostics.EventLog("Application")
            eventlog.Source = "COMPlusQueuedComponent"
            eventlog.WriteEntry(ex.Message)
            Throw

        End Try

    End Sub

End Class
