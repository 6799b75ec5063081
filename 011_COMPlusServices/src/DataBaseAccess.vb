Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.EnterpriseServices
Imports System.Runtime.InteropServices

''' <summary>
''' A pooled, transactional COM+ serviced component that reads, inserts and updates employee rows
''' through stored procedures on a SQL Server database. The connection string comes from the
''' construction string passed to Construct, and every data method opens its own connection through
''' GetConnection and disposes it with a Using block. GetEmployees keeps a DataSet, and the change
''' timestamp read when it was built, in instance fields; these outlive a single call because the
''' object is pooled. A later call hands back the kept DataSet only while the database's timestamp
''' still matches. CanBePooled runs the same timestamp check, so an object whose kept DataSet is out
''' of date is not returned to the pool. ChangeEmployeesSalary votes on the transaction itself
''' through ContextUtil, while the other public methods rely on AutoComplete.
''' </summary>
<JustInTimeActivation(True), Transaction(TransactionOption.Required), ConstructionEnabled(Default := "data source=sqlhost.example;initial catalog=Northwind;integrated security=SSPI;persist security info=False;workstation id=sqlhost.example;packet size=4096"), ObjectPooling(True, MinPoolSize:=2, MaxPoolSize:=10, CreationTimeout:=20000)> Public Class DataBaseAccess
	Inherits ServicedComponent
    Dim c_dtLastChanged As DateTime 'Used to check pooled dataset DateTime
	''' <summary>
	''' Holds the DataSet last built by BuildEmployeesDataSet; GetEmployees returns this same
	''' instance, not a copy, while c_dtLastChanged still matches the database.
	''' </summary>
	Dim c_oPooledDataSet As DataSet

	''' <summary>
	''' Set only in Construct; GetConnection builds every connection from it.
	''' </summary>
	Dim c_sConnectionString As String

	Public Sub New()
		MyBase.New()
	End Sub

    ''' <summary>
    ''' Three cases. With no kept DataSet, it builds one. If the database timestamp equals the one
    ''' stored at build time, it returns the kept DataSet. Otherwise it rebuilds. Every call after
    ''' the first costs at least one round trip to read the timestamp, even when the kept DataSet is
    ''' returned.
    ''' </summary>
    <AutoComplete(True)> _
    Public Function GetEmployees() As DataSet
        'I am purposly getting the same dataset in this example
        If c_oPooledDataSet Is Nothing Then
            WriteToLog("Pooled Dataset is Null")
            Return BuildEmployeesDataSet()
        ElseIf GetLastTimeEmployeeChanged() = c_dtLastChanged Then
            WriteToLog("Got Pooled DataSet")
            Return c_oPooledDataSet
        Else
            WriteToLog("Pooled Dataset is out of date")
            Return BuildEmployeesDataSet()
        End If
    End Function

    Private Function BuildEmployeesDataSet() As DataSet
        Dim Cmd As New SqlCommand
        Dim Adapter As New SqlDataAdapter

        ' The field is replaced before Fill runs, so it stops referring to the previous DataSet
        ' even if Fill throws.
        c_oPooledDataSet = New DataSet

        With Cmd
            .CommandText = "GetEmployees"
            .CommandType = CommandType.StoredProcedure
            .Connection = Me.GetConnection
        End With

        With Adapter
            .SelectCommand = Cmd
            ' Fill uses the connection that GetConnection already opened, and Using disposes it
            ' once Fill returns or throws.
            Using Cmd.Connection
                .Fill(c_oPooledDataSet, "Employees")
            End Using
        End With

        ' The timestamp is read after Fill, on a second connection; both GetEmployees and
        ' CanBePooled compare against this stored value.
        c_dtLastChanged = Me.GetLastTimeEmployeeChanged

        Return c_oPooledDataSet
    End Function

    ''' <summary>
    ''' Runs a procedure that returns one value, and CDate converts the first column of the first
    ''' row it returns; each call opens and disposes its own connection.
    ''' </summary>
    Private Function GetLastTimeEmployeeChanged() As DateTime
        Dim Cmd As New SqlCommand

        With Cmd
            .CommandText = "TimeStampLastEmployeeChange"
            .CommandType = CommandType.StoredProcedure
            .Connection = Me.GetConnection
        End With

        Using Cmd.Connection
            ' Returning inside Using still disposes the connection before control leaves the
            ' function.
            Return CDate(Cmd.ExecuteScalar)
        End Using
    End Function

    <AutoComplete(True)> _
    Public Sub UpdateEmployee(ByVal employeeID As Integer, ByVal lastName As String, ByVal firstName As String, ByVal title As String, ByVal titleOfCourtesy As String, _
    ByVal birthDate As DateTime, ByVal hireDate As DateTime, ByVal address As String, ByVal city As String, ByVal region As String, ByVal postalCode As String, _
    ByVal country As String, ByVal homePhone As String, ByVal extension As String, ByVal reportsTo As Integer, ByVal photoPath As String, ByVal salary As Decimal)
        Dim Cmd As New SqlCommand

        With Cmd
            .CommandText = "UpdateEmployee"
            .CommandType = CommandType.StoredProcedure

            ' Every parameter uses the full constructor: input direction, not nullable, no source
            ' column, and precision and scale of 0 except for Salary; the names and sizes must
            ' match the UpdateEmployee procedure's declaration.
            .Parameters.Add(New SqlParameter("@EmployeeID", SqlDbType.Int, 4, ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "", DataRowVersion.Current, employeeID))
            .Parameters.Add(New SqlParameter("@LastName", SqlDbType.NVarChar, 20, ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "", DataRowVersion.Current, lastName))
            .Parameters.Add(New SqlParameter("@FirstName", SqlDbType.NVarChar, 10, ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "", DataRowVersion.Current, firstName))
            .Parameters.Add(New SqlParameter("@Title", SqlDbType.NVarChar, 30, ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "", DataRowVersion.Current, title))
            ' The parameter name is spelled as the procedure expects it, so it must not be changed
            ' on this side alone.
            .Parameters.Add(New SqlParameter("@TitleOfCortesy", SqlDbType.NVarChar, 25, ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "", DataRowVersion.Current, titleOfCourtesy))
            .Parameters.Add(New SqlParameter("@BirthDate", SqlDbType.DateTime, 8, ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "", DataRowVersion.Current, birthDate))
            .Parameters.Add(New SqlParameter("@HireDate", SqlDbType.DateTime, 8, ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "", DataRowVersion.Current, hireDate))
            .Parameters.Add(New SqlParameter("@Address", SqlDbType.NVarChar, 60, ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "", DataRowVersion.Current, address))
            .Parameters.Add(New SqlParameter("@City", SqlDbType.NVarChar, 15, ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "", DataRowVersion.Current, city))
            .Parameters.Add(New SqlParameter("@Region", SqlDbType.NVarChar, 15, ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "", DataRowVersion.Current, region))
            .Parameters.Add(New SqlParameter("@PostalCode", SqlDbType.NVarChar, 10, ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "", DataRowVersion.Current, postalCode))
            .Parameters.Add(New SqlParameter("@Country", SqlDbType.NVarChar, 15, ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "", DataRowVersion.Current, country))
            .Parameters.Add(New SqlParameter("@HomePhone", SqlDbType.NVarChar, 24, ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "", DataRowVersion.Current, homePhone))
            .Parameters.Add(New SqlParameter("@Extension", SqlDbType.NVarChar, 4, ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "", DataRowVersion.Current, extension))
            .Parameters.Add(New SqlParameter("@ReportsTo", SqlDbType.Int, 4, ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "", DataRowVersion.Current, reportsTo))
            .Parameters.Add(New SqlParameter("@PhotoPath", SqlDbType.NVarChar, 255, ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "", DataRowVersion.Current, photoPath))
            ' Salary is sent as Money with precision 19 and scale 4.
            .Parameters.Add(New SqlParameter("@Salary", SqlDbType.Money, 8, ParameterDirection.Input, False, CType(19, Byte), CType(4, Byte), "", DataRowVersion.Current, salary))

            ' The connection is attached last; GetConnection returns it already open, so
            ' ExecuteNonQuery needs no Open call.
            .Connection = Me.GetConnection
        End With

        Using Cmd.Connection
            Cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Same parameter list and order as UpdateEmployee without employeeID; it calls InsertEmployee,
    ''' and AutoComplete commits the vote unless an exception escapes.
    ''' </summary>
    <AutoComplete(True)> _
    Public Sub AddEmployee(ByVal lastName As String, ByVal firstName As String, ByVal title As String, ByVal titleOfCourtesy As String, _
    ByVal birthDate As DateTime, ByVal hireDate As DateTime, ByVal address As String, ByVal city As String, ByVal region As String, ByVal postalCode As String, _
    ByVal country As String, ByVal homePhone As String, ByVal extension As String, ByVal reportsTo As Integer, ByVal photoPath As String, ByVal salary As Decimal)
        Dim Cmd As New SqlCommand

        With Cmd
            .CommandText = "InsertEmployee"
            .CommandType = CommandType.StoredProcedure

            ' Names, types and sizes repeat those in UpdateEmployee, so a change to a column width
            ' must be made in both methods.
            .Parameters.Add(New SqlParameter("@LastName", SqlDbType.NVarChar, 20, ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "", DataRowVersion.Current, lastName))
            .Parameters.Add(New SqlParameter("@FirstName", SqlDbType.NVarChar, 10, ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "", DataRowVersion.Current, firstName))
            .Parameters.Add(New SqlParameter("@Title", SqlDbType.NVarChar, 30, ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "", DataRowVersion.Current, title))
            .Parameters.Add(New SqlParameter("@TitleOfCortesy", SqlDbType.NVarChar, 25, ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "", DataRowVersion.Current, titleOfCourtesy))
            .Parameters.Add(New SqlParameter("@BirthDate", SqlDbType.DateTime, 8, ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "", DataRowVersion.Current, birthDate))
            .Parameters.Add(New SqlParameter("@HireDate", SqlDbType.DateTime, 8, ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "", DataRowVersion.Current, hireDate))
            .Parameters.Add(New SqlParameter("@Address", SqlDbType.NVarChar, 60, ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "", DataRowVersion.Current, address))
            .Parameters.Add(New SqlParameter("@City", SqlDbType.NVarChar, 15, ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "", DataRowVersion.Current, city))
            .Parameters.Add(New SqlParameter("@Region", SqlDbType.NVarChar, 15, ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "", DataRowVersion.Current, region))
            .Parameters.Add(New SqlParameter("@PostalCode", SqlDbType.NVarChar, 10, ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "", DataRowVersion.Current, postalCode))
            .Parameters.Add(New SqlParameter("@Country", SqlDbType.NVarChar, 15, ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "", DataRowVersion.Current, country))
            .Parameters.Add(New SqlParameter("@HomePhone", SqlDbType.NVarChar, 24, ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "", DataRowVersion.Current, homePhone))
            .Parameters.Add(New SqlParameter("@Extension", SqlDbType.NVarChar, 4, ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "", DataRowVersion.Current, extension))
            .Parameters.Add(New SqlParameter("@ReportsTo", SqlDbType.Int, 4, ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "", DataRowVersion.Current, reportsTo))
            .Parameters.Add(New SqlParameter("@PhotoPath", SqlDbType.NVarChar, 255, ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "", DataRowVersion.Current, photoPath))
            .Parameters.Add(New SqlParameter("@Salary", SqlDbType.Money, 8, ParameterDirection.Input, False, CType(19, Byte), CType(4, Byte), "", DataRowVersion.Current, salary))

            .Connection = Me.GetConnection
        End With

        Using Cmd.Connection
            Cmd.ExecuteNonQuery()
        End Using
    End Sub

    'No transaction attribute with the base class is really just descriptive of what is already happening
    Public Sub ChangeEmployeesSalary(ByVal increase As Decimal)
        'This is to show the role atribute in action
        If increase > 5000 Then
            ' Only increases above 5000 need the HumanResourcesManager role. For example, 6000
            ' from a caller outside the role aborts and throws, while exactly 5000 takes the
            ' regular path with no role check.
            If ContextUtil.IsCallerInRole("HumanResourcesManager") Then
                Try
                    'Try the business logic
                    CallChangeEmployeesSalaryProc(increase)
                    ' SetComplete votes to commit only after the procedure ran without error.
                    ContextUtil.SetComplete()
                Catch
                    'What ever the exception, clean up...
                    ContextUtil.SetAbort()
                    ' A bare Throw rethrows the caught exception after the abort vote.
                    Throw
                End Try
            Else
                'The non HR manager is trying to change salaries too much
                ContextUtil.SetAbort()
                ' The abort vote comes before the throw, so the transaction cannot commit even if
                ' the caller catches the exception.
                Throw New ApplicationException("Increase is beyond what non Human resource manager can change.")
            End If
        Else
            'This is a regular call
            Try
                'Try the business logic
                CallChangeEmployeesSalaryProc(increase)
                ' Same commit and abort voting as the role-checked path, for increases of 5000 or
                ' less.
                ContextUtil.SetComplete()
            Catch ex As Exception
                'What ever the exception, clean up...
                ContextUtil.SetAbort()
                Throw ex
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Sends one Money parameter to the ChangeEmployeesSalary procedure; the role rule applied
    ''' before this call is enforced only in ChangeEmployeesSalary.
    ''' </summary>
    Private Sub CallChangeEmployeesSalaryProc(ByVal increase As Decimal)
        Dim Cmd As New SqlCommand

        With Cmd
            .CommandText = "ChangeEmployeesSalary"
            .CommandType = CommandType.StoredProcedure

            ' Same Money precision and scale as Salary in the insert and update methods.
            .Parameters.Add(New SqlParameter("@Increase", SqlDbType.Money, 8, ParameterDirection.Input, False, CType(19, Byte), CType(4, Byte), "", DataRowVersion.Current, increase))

            .Connection = Me.GetConnection
        End With

        Using Cmd.Connection
            Cmd.ExecuteNonQuery()
        End Using
    End Sub

	''' <summary>
	''' COM+ calls this with the construction string, which is the Default in the class attribute
	''' unless it is changed in the catalog; it runs before any data method, which all depend on
	''' c_sConnectionString.
	''' </summary>
	Protected Overrides Sub Construct(ByVal s As String)
		'get [constructon string] info from the admin catalog utility
		c_sConnectionString = s
	End Sub

	Protected Overrides Sub Activate()
		' Opening and closing a connection at once makes a bad connection string or an unreachable
		' server fail activation, and GetConnection logs the error.
		Me.GetConnection().Close()
	End Sub

	Protected Overrides Sub Deactivate()
	End Sub

	''' <summary>
	''' Runs on deactivation and costs one timestamp query each time. If the data changed since the
	''' DataSet was last built, the object is discarded rather than pooled, so pooled objects never
	''' carry out-of-date data into the pool.
	''' </summary>
	Protected Overrides Function CanBePooled() As Boolean
        If GetLastTimeEmployeeChanged() = c_dtLastChanged Then
            Return True
        Else
		    Return False
        End If
	End Function

	''' <summary>
	''' Creates a new EventLog object on every call and writes the message to the Application log
	''' under the given source name.
	''' </summary>
	Private Sub WriteToLog(ByVal sMessage As String)
		'Create an instance of an EventLog
		Dim oEventLog As System.Diagnostics.EventLog = New System.Diagnostics.EventLog("Application")
		'Set the Source of the Event Log, to be an application name
		oEventLog.Source = "COMPlusServices.NortwindDataBaseAccess"
		' If writing the entry throws, that exception replaces whatever error was being logged.
		oEventLog.WriteEntry(sMessage)
	End Sub

	''' <summary>
	''' Returns an open connection that the caller owns and must dispose; each caller here does so
	''' with a Using block.
	''' </summary>
	Private Function GetConnection() As SqlConnection
		Try
			Dim oSqlConnection As New SqlConnection(c_sConnectionString)
			oSqlConnection.Open()
			Return oSqlConnection
		Catch ex As Exception
			' The message gets " In GetConnection" appended so the log shows where the failure
			' happened, then the original exception is rethrown unchanged.
			WriteToLog(ex.Message & " In GetConnection")
			Throw
		End Try
	End Function
End Class
