' Runs the jobs of DataBaseAccess on the database that App.config names and prints the results.
Module Program

    Sub Main()
        Using access As New DataBaseAccess()
            Dim first As DataSet = access.GetEmployees()
            Print("Employees", first)
            ' Is compares references, so True means the second GetEmployees returned the same
            ' DataSet object instead of a new one.
            Console.WriteLine("Second call returns the kept DataSet: " & (access.GetEmployees() Is first))

            access.UpdateEmployee(1, "Davolio", "Nancy", "Sales Manager", "Ms.", New DateTime(1948, 12, 8), New DateTime(1992, 5, 1), _
                "507 - 20th Ave. E.", "Seattle", "WA", "98122", "USA", "(206) 555-9857", "5467", 2, "nancy.bmp", 2100D)
            access.AddEmployee("Example", "Eve", "Trainee", "Ms.", New DateTime(1990, 1, 2), DateTime.Today, _
                "1 Main St.", "Seattle", "WA", "98101", "USA", "(206) 555-0100", "1234", 2, "eve.bmp", 1500D)
            Dim changed As DataSet = access.GetEmployees()
            ' The update and the insert change the employees, so GetEmployees is expected to hand
            ' back a different DataSet here.
            Console.WriteLine("After UpdateEmployee and AddEmployee a new DataSet: " & (changed IsNot first))
            Print("Employees", changed)

            access.ChangeEmployeesSalary(100D)
            Print("After an increase of 100", access.GetEmployees())
            ' The 6000 increase is tried first under the thread's default principal, and the
            ' ApplicationException it raises is printed by its message.
            Try
                access.ChangeEmployeesSalary(6000D)
            Catch e As ApplicationException
                Console.WriteLine("An increase of 6000 without the role: " & e.Message)
            End Try
            ' The same 6000 increase is repeated after giving the current thread a principal in
            ' the HumanResourcesManager role.
            Thread.CurrentPrincipal = New GenericPrincipal(New GenericIdentity("manager"), New String() {"HumanResourcesManager"})
            access.ChangeEmployeesSalary(6000D)
            Print("After an increase of 6000 by a HumanResourcesManager", access.GetEmployees())
        End Using
    End Sub

    Private Sub Print(ByVal title As String, ByVal data As DataSet)
        Console.WriteLine(title & ":")
        ' The table must be named Employees and have EmployeeID, FirstName, LastName, Title and
        ' Salary columns, or the indexer throws.
        For Each row As DataRow In data.Tables("Employees").Rows
            Console.WriteLine("  {0} {1} {2}, {3}: {4}", row("EmployeeID"), row("FirstName"), row("LastName"), row("Title"), row("Salary"))
        Next
    End Sub

End Module
