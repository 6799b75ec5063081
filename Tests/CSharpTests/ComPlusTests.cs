/*
 * xUnit tests that run both Northwind components against a database at localhost. The queued
 * component must write an order's ShippedDate. The services component must keep its employee
 * DataSet, release every connection, update and add employees, and allow large salary increases
 * only to one role. Two subclasses override Construct so that a component uses another connection
 * string. Each run leaves its changes in the database: added employees, a new title for employee 3
 * and higher salaries.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Diagnostics;
using System.Linq;
using System.Security.Principal;
using System.Threading;
using CSharpCOMPlusQueuedComponent;
using CSharpCOMPlusServices;
using Xunit;

// Need the SQL Server stand-in (bash stubs/start); App.config holds the construction strings.
public class CSharpCOMPlusQueuedComponentTests
{
	class WithoutServer : CSharpCOMPlusQueuedComponent.NorthwindDataBaseAccess
	{
		/// <summary>
		/// The configured string is ignored in favour of port 1 with a two-second timeout, so the
		/// component cannot reach the database and fails quickly.
		/// </summary>
		protected override void Construct(string s) { base.Construct("data source=localhost,1;user id=sa;connect timeout=2"); }
	}

	[Fact]
	public void OrderShippedSetsTheShippedDate()
	{
		ILazyDataBaseAccess access = new CSharpCOMPlusQueuedComponent.NorthwindDataBaseAccess();
		access.OrderShipped(10278);
		using (var connection = new SqlConnection("data source=localhost;initial catalog=Northwind;user id=sa"))
		{
			var command = new SqlCommand("SELECT ShippedDate FROM Orders WHERE OrderID = 10278", connection);
			connection.Open();
			// Passes only when the stored ShippedDate lies within five minutes of DateTime.UtcNow
			// either way, so a date left by an earlier run fails.
			Assert.InRange((DateTime)command.ExecuteScalar(), DateTime.UtcNow.AddMinutes(-5), DateTime.UtcNow.AddMinutes(5));
		}
	}

	[Fact]
	public void OrderShippedWithoutAServerWritesToTheApplicationLogAndThrows()
	{
		var log = new EventLog("Application");
		// The count is taken first so that only entries written during the call are searched; when
		// there is no Application log, the search starts at the first entry.
		int before = EventLog.Exists("Application") ? log.Entries.Count : 0;
		Assert.Throws<SqlException>(() => ((ILazyDataBaseAccess)new WithoutServer()).OrderShipped(10278));
		Assert.Contains(log.Entries.Cast<EventLogEntry>().Skip(before), e => e.Source == "COMPlusQueuedComponent");
	}
}

public class CSharpCOMPlusServicesTests
{
	// One pooled connection: a call that leaves its connection open makes the next one wait for it and fail.
	class OnOneConnection : CSharpCOMPlusServices.NorthwindDataBaseAccess
	{
		/// <summary>
		/// With max pool size=1 there is one connection, and connect timeout=2 bounds how long a
		/// call waits for a connection that was never returned.
		/// </summary>
		protected override void Construct(string s) { base.Construct("data source=localhost;initial catalog=Northwind;user id=sa;max pool size=1;connect timeout=2"); }

		/// <summary>
		/// Calls Construct again on a component that already exists, moving it to port 1 so that
		/// its next call cannot reach the database.
		/// </summary>
		public void LoseTheServer() { base.Construct("data source=localhost,1;user id=sa;connect timeout=2"); }
	}

	/// <summary>
	/// Writes employee 3's full record; callers vary only the title, so every other field always
	/// ends up as given here.
	/// </summary>
	static void Update(CSharpCOMPlusServices.NorthwindDataBaseAccess access, string title) =>
		access.UpdateEmployee(3, "Leverling", "Janet", title, "Ms.", new DateTime(1963, 8, 30), new DateTime(1992, 4, 1),
			"722 Moss Bay Blvd.", "Kirkland", "WA", "98033", "USA", "(206) 555-3412", "3355", 2, "janet.bmp", 2500);

	static DataRow[] Employees(CSharpCOMPlusServices.NorthwindDataBaseAccess access) =>
		access.GetEmployees().Tables["Employees"].Rows.Cast<DataRow>().ToArray();

	/// <summary>
	/// Each Salary is cast to decimal, so a null Salary in any row would make the sum throw.
	/// </summary>
	static decimal Salaries(CSharpCOMPlusServices.NorthwindDataBaseAccess access) => Employees(access).Sum(r => (decimal)r["Salary"]);

	[Fact]
	public void GetEmployeesKeepsItsDataSetWhileEmployeesStayUnchanged()
	{
		using (var access = new CSharpCOMPlusServices.NorthwindDataBaseAccess())
		{
			var first = access.GetEmployees();
			// Same compares references, so the second call must return the very same DataSet
			// object and not an equal copy.
			Assert.Same(first, access.GetEmployees());
			Update(access, "Sales Representative");
			var changed = access.GetEmployees();
			// After UpdateEmployee the next read must give a new DataSet, and that new one is then
			// kept in its turn.
			Assert.NotSame(first, changed);
			Assert.Same(changed, access.GetEmployees());
		}
	}

	[Fact]
	public void EachCallReleasesItsConnection()
	{
		using (var access = new OnOneConnection())
		{
			access.GetEmployees();
			access.GetEmployees();
			Update(access, "Sales Representative");
			access.AddEmployee("Pooled", "Eve", "Trainee", "Ms.", new DateTime(1990, 1, 2), new DateTime(2020, 3, 4),
				"1 Main St.", "Seattle", "WA", "98101", "USA", "(206) 555-0100", "1234", 2, "eve.bmp", 1500);
			// An increase of 0 changes no salary, but it still uses the single connection once
			// more; the final Employees read is the sixth use.
			access.ChangeEmployeesSalary(0);
			Assert.Contains(Employees(access), r => (string)r["LastName"] == "Pooled");
		}
	}

	[Fact]
	public void UpdateEmployeeAndAddEmployeeChangeTheEmployees()
	{
		using (var access = new CSharpCOMPlusServices.NorthwindDataBaseAccess())
		{
			// The random ten-character suffix makes the name unique to this run, so Single finds
			// exactly one added row even when earlier runs left theirs.
			string name = "Test" + Guid.NewGuid().ToString("N").Substring(0, 10);
			Update(access, name);
			access.AddEmployee(name, "Eve", "Trainee", "Ms.", new DateTime(1990, 1, 2), new DateTime(2020, 3, 4),
				"1 Main St.", "Seattle", "WA", "98101", "USA", "(206) 555-0100", "1234", 2, "eve.bmp", 1500);
			var employees = Employees(access);
			Assert.Equal(name, employees.Single(r => (int)r["EmployeeID"] == 3)["Title"]);
			var added = employees.Single(r => (string)r["LastName"] == name);
			// Salary is compared as 1500m because boxed values are equal only when they have the
			// same type; an int 1500 would not match the decimal.
			Assert.Equal(new object[] { "Eve", "Ms.", new DateTime(2020, 3, 4), 1500m },
				new[] { added["FirstName"], added["TitleOfCourtesy"], added["HireDate"], added["Salary"] });
		}
	}

	[Fact]
	public void ChangeEmployeesSalaryAbove5000NeedsTheHumanResourcesManagerRole()
	{
		// Thread.CurrentPrincipal is saved here and restored in finally, because the test replaces
		// it and later tests on this thread would otherwise run as the manager.
		var principal = Thread.CurrentPrincipal;
		using (var access = new CSharpCOMPlusServices.NorthwindDataBaseAccess())
		try
		{
			int count = Employees(access).Length;
			decimal salaries = Salaries(access);
			access.ChangeEmployeesSalary(5000);
			// With count employees the total rises by 5000 × count; for example, 9 employees add
			// 45000.
			Assert.Equal(salaries + 5000 * count, Salaries(access));

			Thread.CurrentPrincipal = new GenericPrincipal(new GenericIdentity("clerk"), new string[0]);
			// The clerk has no roles, so 6000 is refused and the total stays as it was after the
			// 5000 step.
			Assert.Throws<ApplicationException>(() => access.ChangeEmployeesSalary(6000));
			Assert.Equal(salaries + 5000 * count, Salaries(access));

			Thread.CurrentPrincipal = new GenericPrincipal(new GenericIdentity("manager"), new[] { "HumanResourcesManager" });
			access.ChangeEmployeesSalary(6000);
			// Both increases are now in: 5000 + 6000 = 11000 for each employee.
			Assert.Equal(salaries + 11000 * count, Salaries(access));

			var lost = new OnOneConnection();
			lost.LoseTheServer();
			// With the manager role still set, the call on the component moved to port 1 must end
			// in SqlException.
			Assert.Throws<SqlException>(() => lost.ChangeEmployeesSalary(6000));
		}
		finally
		{
			Thread.CurrentPrincipal = principal;
		}
	}
}
