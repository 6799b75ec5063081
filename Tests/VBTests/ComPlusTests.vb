' Need the SQL Server stand-in (bash stubs/start); App.config holds the construction strings.
Public Class COMPlusQueuedComponentTests

    ''' <summary>
    ''' Construct ignores the configured string and passes one that names port 1 with a two-second
    ''' connect timeout, so opening a connection fails quickly.
    ''' </summary>
    Private Class WithoutServer
        Inherits NorthwindQueued

        Protected Overrides Sub Construct(ByVal s As String)
            MyBase.Construct("data source=localhost,1;user id=sa;connect timeout=2")
        End Sub
    End Class

    <Fact>
    Public Sub OrderShippedSetsTheShippedDate()
        Dim access As ILazyDataBaseAccess = New NorthwindQueued()
        ' The check allows five minutes either way around UtcNow, so it expects ShippedDate to be
        ' written in UTC and tolerates some clock skew.
        access.OrderShipped(10365)
        Using connection As New SqlConnection("data source=localhost;initial catalog=Northwind;user id=sa")
            Dim command As New SqlCommand("SELECT ShippedDate FROM Orders WHERE OrderID = 10365", connection)
            connection.Open()
            Assert.InRange(CDate(command.ExecuteScalar()), DateTime.UtcNow.AddMinutes(-5), DateTime.UtcNow.AddMinutes(5))
        End Using
    End Sub

    <Fact>
    Public Sub OrderShippedWithoutAServerWritesToTheApplicationLogAndThrows()
        Dim log As New EventLog("Application")
        ' Entries already in the log are counted so that only entries written by this call are
        ' searched; without the log the count starts at zero.
        Dim before As Integer = If(EventLog.Exists("Application"), log.Entries.Count, 0)
        Assert.Throws(Of SqlException)(Sub() CType(New WithoutServer(), ILazyDataBaseAccess).OrderShipped(10365))
        ' Skip(before) limits the search to the new entries, and the test passes when any one of
        ' them has the source COMPlusQueuedComponent.
        Assert.Contains(log.Entries.Cast(Of EventLogEntry)().Skip(before), Function(e) e.Source = "COMPlusQueuedComponent")
    End Sub

End Class

Public Class COMPlusServicesTests

    ' One pooled connection: a call that leaves its connection open makes the next one wait for it and fail.
    Private Class OnOneConnection
        Inherits DataBaseAccess

        ''' <summary>
        ''' The configured construction string is ignored and the Northwind catalog is named here
        ''' directly.
        ''' </summary>
        Protected Overrides Sub Construct(ByVal s As String)
            MyBase.Construct("data source=localhost;initial catalog=Northwind;user id=sa;max pool size=1;connect timeout=2")
        End Sub

        ''' <summary>
        ''' Calls the base Construct again with an unreachable server, so that later calls on this
        ''' instance are expected to fail with SqlException.
        ''' </summary>
        Public Sub LoseTheServer()
            MyBase.Construct("data source=localhost,1;user id=sa;connect timeout=2")
        End Sub
    End Class

    ''' <summary>
    ''' Rewrites employee 3 with fixed values; the title is the only value that changes between
    ''' callers.
    ''' </summary>
    Private Shared Sub Update(ByVal access As DataBaseAccess, ByVal title As String)
        access.UpdateEmployee(3, "Leverling", "Janet", title, "Ms.", New DateTime(1963, 8, 30), New DateTime(1992, 4, 1), _
            "722 Moss Bay Blvd.", "Kirkland", "WA", "98033", "USA", "(206) 555-3412", "3355", 2, "janet.bmp", 2500D)
    End Sub

    Private Shared Function Employees(ByVal access As DataBaseAccess) As DataRow()
        Return access.GetEmployees().Tables("Employees").Rows.Cast(Of DataRow)().ToArray()
    End Function

    Private Shared Function Salaries(ByVal access As DataBaseAccess) As Decimal
        ' Adds up every Salary; CDec throws on a DBNull salary.
        Return Employees(access).Sum(Function(r) CDec(r("Salary")))
    End Function

    <Fact>
    Public Sub GetEmployeesKeepsItsDataSetWhileEmployeesStayUnchanged()
        Using access As New DataBaseAccess()
            Dim first As DataSet = access.GetEmployees()
            ' Assert.Same checks reference equality: a repeated call with no change in between
            ' must return the kept DataSet, and after an update a new one is kept in its turn.
            Assert.Same(first, access.GetEmployees())
            Update(access, "Sales Representative")
            Dim changed As DataSet = access.GetEmployees()
            Assert.NotSame(first, changed)
            Assert.Same(changed, access.GetEmployees())
        End Using
    End Sub

    <Fact>
    Public Sub EachCallReleasesItsConnection()
        ' GetEmployees twice, then UpdateEmployee, AddEmployee, a zero salary change and a final
        ' read all run on the same single connection.
        Using access As New OnOneConnection()
            access.GetEmployees()
            access.GetEmployees()
            Update(access, "Sales Representative")
            access.AddEmployee("Pooled", "Eve", "Trainee", "Ms.", New DateTime(1990, 1, 2), New DateTime(2020, 3, 4), _
                "1 Main St.", "Seattle", "WA", "98101", "USA", "(206) 555-0100", "1234", 2, "eve.bmp", 1500D)
            access.ChangeEmployeesSalary(0D)
            Assert.Contains(Employees(access), Function(r) CStr(r("LastName")) = "Pooled")
        End Using
    End Sub

    <Fact>
    Public Sub UpdateEmployeeAndAddEmployeeChangeTheEmployees()
        Using access As New DataBaseAccess()
            ' The name is "Test" plus ten hex digits, which makes the title and the added last
            ' name unique across runs so that Single finds exactly one row.
            Dim name As String = "Test" & Guid.NewGuid().ToString("N").Substring(0, 10)
            Update(access, name)
            access.AddEmployee(name, "Eve", "Trainee", "Ms.", New DateTime(1990, 1, 2), New DateTime(2020, 3, 4), _
                "1 Main St.", "Seattle", "WA", "98101", "USA", "(206) 555-0100", "1234", 2, "eve.bmp", 1500D)
            Dim rows As DataRow() = Employees(access)
            Assert.Equal(name, rows.Single(Function(r) CInt(r("EmployeeID")) = 3)("Title"))
            Dim added As DataRow = rows.Single(Function(r) CStr(r("LastName")) = name)
            ' Object arrays let a single assertion check four fields of the added row at once.
            Assert.Equal(New Object() {"Eve", "Ms.", New DateTime(2020, 3, 4), 1500D}, _
                New Object() {added("FirstName"), added("TitleOfCourtesy"), added("HireDate"), added("Salary")})
        End Using
    End Sub

    <Fact>
    Public Sub ChangeEmployeesSalaryAbove5000NeedsTheHumanResourcesManagerRole()
        ' The principal is saved and restored in Finally so that the role changes made below do
        ' not carry over to other tests on this thread.
        Dim principal As IPrincipal = Thread.CurrentPrincipal
        Using access As New DataBaseAccess()
            Try
                Dim count As Integer = Employees(access).Length
                Dim before As Decimal = Salaries(access)
                access.ChangeEmployeesSalary(5000D)
                ' Every employee gains the increase: with 9 employees an increase of 5000 raises
                ' the total by 45000, and an increase of exactly 5000 needs no role.
                Assert.Equal(before + 5000D * count, Salaries(access))

                Thread.CurrentPrincipal = New GenericPrincipal(New GenericIdentity("clerk"), New String() {})
                ' Without the role an increase of 6000 throws, and the total stays at its value
                ' after the 5000 increase, so no salary was changed.
                Assert.Throws(Of ApplicationException)(Sub() access.ChangeEmployeesSalary(6000D))
                Assert.Equal(before + 5000D * count, Salaries(access))

                Thread.CurrentPrincipal = New GenericPrincipal(New GenericIdentity("manager"), New String() {"HumanResourcesManager"})
                access.ChangeEmployeesSalary(6000D)
                ' With the role the 6000 increase goes through, and the total becomes before plus
                ' (5000 + 6000) times count.
                Assert.Equal(before + 11000D * count, Salaries(access))

                Dim lost As New OnOneConnection()
                lost.LoseTheServer()
                ' With the manager principal still set, an unreachable server surfaces as
                ' SqlException rather than ApplicationException.
                Assert.Throws(Of SqlException)(Sub() lost.ChangeEmployeesSalary(6000D))
            Finally
                Thread.CurrentPrincipal = principal
            End Try
        End Using
    End Sub

End Class
