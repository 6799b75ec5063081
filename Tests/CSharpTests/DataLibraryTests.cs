/*
 * Reads products through DataService's three ways of asking for them. The tests check names,
 * categories and empty results, and check that an instance returns the same DataSet when a request
 * is repeated.
 */
using System.Data;
using System.Linq;
using DataLibrary;
using Xunit;

// Needs the SQL Server stand-in with database/Northwind.sql (bash stubs/start).
public class DataLibraryTests
{
	static string[] Names(DataSet data, string table) =>
		data.Tables[table].Rows.Cast<DataRow>().Select(r => (string)r["ProductName"]).ToArray();

	[Fact]
	public void AllProductsAreTheProductsByCategoryView()
	{
		var names = Names(new DataService().allProducts, "Products by Category");
		Assert.Contains("Chai", names);
		Assert.Contains("Pavlova", names);
		// Guarana Fantastica is in category 1 in the next test, yet it must be missing here, so
		// the view leaves out at least one product.
		Assert.DoesNotContain("Guarana Fantastica", names);
	}

	[Fact]
	public void ACategoryGivesItsProductsAndAnUnknownOneAnEmptyTable()
	{
		var service = new DataService();
		var products = service[1].Tables["Products"].Rows.Cast<DataRow>();
		Assert.Equal(new[] { "Chai", "Chang", "Guarana Fantastica" }, products.Select(r => (string)r["ProductName"]).OrderBy(n => n));
		Assert.All(products, r => Assert.Equal(1, r["CategoryID"]));
		Assert.Empty(service[99].Tables["Products"].Rows);
	}

	[Fact]
	public void ASearchGivesTheProductsWhoseNameContainsTheText()
	{
		var names = Names(new DataService()["an"], "Products");
		// Exactly five names contain "an"; the names are lowercased first, so a match in any case
		// counts, as in Chang.
		Assert.Equal(5, names.Length);
		Assert.All(names, n => Assert.Contains("an", n.ToLowerInvariant()));
		Assert.Empty(new DataService()["no such product"].Tables["Products"].Rows);
	}

	[Fact]
	public void EachInstanceKeepsItsResults()
	{
		var service = new DataService();
		Assert.Same(service.allProducts, service.allProducts);
		Assert.Same(service[2], service[2]);
		Assert.Same(service["Chef"], service["Chef"]);
		// Results are kept for each instance separately, so a new DataService reads its own
		// DataSet.
		Assert.NotSame(service.allProducts, new DataService().allProducts);
	}
}
