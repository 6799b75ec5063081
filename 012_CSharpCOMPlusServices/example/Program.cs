/*
 * Takes one NorthwindDataBaseAccess through its calls in order. It reads the employees twice and
 * prints whether the same DataSet came back, then updates and adds an employee and prints whether
 * a new DataSet is read. It then raises every salary by 100, and by 6000 first without and then
 * with the HumanResourcesManager role. The using block disposes the component at the end.
 */
using System;
using System.Data;
using System.Security.Principal;
using System.Threading;
using CSharpCOMPlusServices;

// Runs the jobs of NorthwindDataBaseAccess on the database that App.config names and prints the results.
class Program
{
	static void Main()
	{
		using (NorthwindDataBaseAccess access = new NorthwindDataBaseAccess())
		{
			DataSet first = access.GetEmployees();
			Print("Employees", first);
			Console.WriteLine("Second call returns the kept DataSet: " + (access.GetEmployees() == first));

			access.UpdateEmployee(1, "Davolio", "Nancy", "Sales Manager", "Ms.", new DateTime(1948, 12, 8), new DateTime(1992, 5, 1),
				"507 - 20th Ave. E.", "Seattle", "WA", "98122", "USA", "(206) 555-9857", "5467", 2, "nancy.bmp", 2100);
			access.AddEmployee("Example", "Eve", "Trainee", "Ms.", new DateTime(1990, 1, 2), DateTime.Today,
				"1 Main St.", "Seattle", "WA", "98101", "USA", "(206) 555-0100", "1234", 2, "eve.bmp", 1500);
			DataSet changed = access.GetEmployees();
			Console.WriteLine("After UpdateEmployee and AddEmployee a new DataSet: " + (changed != first));
			Print("Employees", changed);

			access.ChangeEmployeesSalary(100);
			Print("After an increase of 100", access.GetEmployees());
			// Only ApplicationException is caught, so any other failure of the refused 6000
			// increase ends the program.
			try
			{
				access.ChangeEmployeesSalary(6000);
			}
			catch (ApplicationException e)
			{
				Console.WriteLine("An increase of 6000 without the role: " + e.Message);
			}
			// The principal stays on this thread for the rest of the run, so every later call is
			// made with the role.
			Thread.CurrentPrincipal = new GenericPrincipal(new GenericIdentity("manager"), new[] { "HumanResourcesManager" });
			access.ChangeEmployeesSalary(6000);
			Print("After an increase of 6000 by a HumanResourcesManager", access.GetEmployees());
		}
	}

	static void Print(string title, DataSet data)
	{
		Console.WriteLine(title + ":");
		foreach (DataRow row in data.Tables["Employees"].Rows)
			Console.WriteLine("  {0} {1} {2}, {3}: {4}", row["EmployeeID"], row["FirstName"], row["LastName"], row["Title"], row["Salary"]);
	}
}
