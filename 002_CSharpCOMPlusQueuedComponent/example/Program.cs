/*
 * Marks the order given as the first argument shipped, or order 10702 when there is no argument,
 * and then reads the order back over a separate SqlConnection. An argument that is not a number
 * makes int.Parse throw.
 */
using System;
using System.Configuration;
using System.Data.SqlClient;
using CSharpCOMPlusQueuedComponent;

// Marks an order shipped through ILazyDataBaseAccess, then reads the order's ShippedDate back.
class Program
{
	static void Main(string[] args)
	{
		int orderID = args.Length > 0 ? int.Parse(args[0]) : 10702;
		ILazyDataBaseAccess access = new NorthwindDataBaseAccess();
		access.OrderShipped(orderID);

		// The connection string is the appSettings entry named after the component's full type
		// name.
		string connectionString = ConfigurationManager.AppSettings[typeof(NorthwindDataBaseAccess).FullName];
		using (SqlConnection connection = new SqlConnection(connectionString))
		{
			SqlCommand command = new SqlCommand("SELECT ShippedDate FROM Orders WHERE OrderID = @OrderID", connection);
			command.Parameters.AddWithValue("@OrderID", orderID);
			connection.Open();
			// A null ShippedDate comes back as DBNull, and an unknown order comes back as null;
			// both print as an empty date.
			Console.WriteLine("Order " + orderID + " shipped on " + command.ExecuteScalar());
		}
	}
}
