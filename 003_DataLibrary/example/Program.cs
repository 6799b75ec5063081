using System;
using System.Data;
using DataLibrary;

// Reads the three kinds of product list through one DataService and prints their rows.
class Program
{
	static void Main()
	{
		DataService service = new DataService();
		Print(service.allProducts, "all products");
		Print(service[1], "category 1");
		Print(service["an"], "names containing \"an\"");
	}

	static void Print(DataSet data, string title)
	{
		DataTable table = data.Tables[0];
		Console.WriteLine(title + " (table \"" + table.TableName + "\", " + table.Rows.Count + " rows):");
		foreach (DataRow row in table.Rows)
			Console.WriteLine("  " + string.Join(" | ", row.ItemArray));
	}
}
