/*
 * Reads Northwind product data from SQL Server through three read-only accessors and keeps each
 * result for the life of the instance. The property returns every product with its category name.
 * The int indexer returns the products of one category, and the string indexer returns products
 * whose name contains a given text. Each accessor builds its own connection and adapter and fills
 * a new DataSet. It stores that DataSet and returns the same object on later calls without
 * querying again, so callers share and can alter one object per key.
 */
namespace DataLibrary {
	using System.Data;
	using System.Data.Common;
	using System.Data.SqlClient;
	using System.Collections;

	public class DataService {
		/// <summary>
		/// Uses Windows integrated login, and every query in the class goes through this string.
		/// </summary>
		const string connectString = "initial catalog=Northwind;integrated security=SSPI;persist security info=False;workstation id=workstation.example;packet size=4096";
		DataSet products;
		public DataSet allProducts {
			get {
				// If Fill throws, the field stays null and the next call retries. An empty result
				// is still a non-null DataSet and stays cached.
				if (products == null) {
					SqlConnection connectionOne = new SqlConnection();
					connectionOne.ConnectionString = connectString;
					DataSet productsset = new DataSet();
					SqlDataAdapter dataAdapterOne = new SqlDataAdapter();
					dataAdapterOne.SelectCommand = new SqlCommand();
					dataAdapterOne.SelectCommand.CommandText = "SELECT CategoryName, ProductName, QuantityPerUnit, UnitsInStock, Discontinued FROM [Products by Category]";
					dataAdapterOne.SelectCommand.Connection = connectionOne;
					// Fill names its first result table "Table", and this mapping renames it so
					// callers find it as "Products by Category". The column mappings keep the
					// names unchanged.
					dataAdapterOne.TableMappings.AddRange(
						new DataTableMapping[] { new DataTableMapping("Table", "Products by Category", 
																				  new DataColumnMapping[] { new DataColumnMapping("CategoryName", "CategoryName"),
																											new DataColumnMapping("ProductName", "ProductName"),
																											new DataColumnMapping("QuantityPerUnit", "QuantityPerUnit"),
																											new DataColumnMapping("UnitsInStock", "UnitsInStock"),
																											new DataColumnMapping("Discontinued", "Discontinued")})});
					// Fill opens the closed connection itself and closes it again when done.
					dataAdapterOne.Fill(productsset);
					products = productsset;
					connectionOne.Close();
				}
				return products;
			}
		}

		Hashtable productsInCategory = new Hashtable();
		public DataSet this[int category] {
			get {
				// Hashtable yields null for a missing key. Boxed ints compare by value, so
				// category 3 always hits the same entry.
				if (productsInCategory[category] == null) {
					SqlConnection connectionTwo = new SqlConnection();
					connectionTwo.ConnectionString = connectString;
					DataSet productsset = new DataSet();
					SqlDataAdapter dataAdapterTwo = new SqlDataAdapter();
					dataAdapterTwo.SelectCommand = new SqlCommand();
					dataAdapterTwo.SelectCommand.CommandText = "SELECT ProductID, ProductName, SupplierID, CategoryID, QuantityPerUnit, UnitPrice, UnitsInStock, UnitsOnOrder, ReorderLevel, Discontinued FROM Products WHERE (CategoryID = @categoryID)";
					dataAdapterTwo.SelectCommand.Parameters.AddWithValue("@categoryID", category);
					dataAdapterTwo.SelectCommand.Connection = connectionTwo;
					dataAdapterTwo.TableMappings.AddRange(
						new DataTableMapping[] { new DataTableMapping("Table", "Products", 
																				  new DataColumnMapping[] { new DataColumnMapping("ProductID", "ProductID"),
																											new DataColumnMapping("ProductName", "ProductName"),
																											new DataColumnMapping("SupplierID", "SupplierID"),
																											new DataColumnMapping("CategoryID", "CategoryID"),
																											new DataColumnMapping("QuantityPerUnit", "QuantityPerUnit"),
																											new DataColumnMapping("UnitPrice", "UnitPrice"),
																											new DataColumnMapping("UnitsInStock", "UnitsInStock"),
																											new DataColumnMapping("UnitsOnOrder", "UnitsOnOrder"),
																											new DataColumnMapping("ReorderLevel", "ReorderLevel"),
																											new DataColumnMapping("Discontinued", "Discontinued")})});
					dataAdapterTwo.Fill(productsset);
					productsInCategory[category] = productsset;
					connectionTwo.Close();
				}
				return (DataSet)productsInCategory[category];
			}
		}

		Hashtable soughtProducts = new Hashtable();
		public DataSet this[string productName] {
			get {
				// A null productName throws here because Hashtable rejects null keys. Keys are
				// case-sensitive, so "chai" and "Chai" are cached and queried separately.
				if (soughtProducts[productName] == null) {
					SqlConnection connectionTwo = new SqlConnection();
					connectionTwo.ConnectionString = connectString;
					DataSet productsset = new DataSet();
					SqlDataAdapter dataAdapterTwo = new SqlDataAdapter();
					dataAdapterTwo.SelectCommand = new SqlCommand();
					// The pattern wraps the text in wildcards, so "ch" becomes '%ch%' and an empty
					// string matches every non-null name. Any % or _ in the input also acts as a
					// wildcard.
					dataAdapterTwo.SelectCommand.CommandText = "SELECT ProductID, ProductName, SupplierID, CategoryID, QuantityPerUnit, UnitPrice, UnitsInStock, UnitsOnOrder, ReorderLevel, Discontinued FROM Products WHERE (ProductName LIKE N'%' + @productName + N'%')";
					dataAdapterTwo.SelectCommand.Parameters.Add("@productName", SqlDbType.NVarChar).Value = productName;
					dataAdapterTwo.SelectCommand.Connection = connectionTwo;
					dataAdapterTwo.TableMappings.AddRange(
						new DataTableMapping[] { new DataTableMapping("Table", "Products", 
																				  new DataColumnMapping[] { new DataColumnMapping("ProductID", "ProductID"),
																											new DataColumnMapping("ProductName", "ProductName"),
																											new DataColumnMapping("SupplierID", "SupplierID"),
																											new DataColumnMapping("CategoryID", "CategoryID"),
																											new DataColumnMapping("QuantityPerUnit", "QuantityPerUnit"),
																											new DataColumnMapping("UnitPrice", "UnitPrice"),
																											new DataColumnMapping("UnitsInStock", "UnitsInStock"),
																											new DataColumnMapping("UnitsOnOrder", "UnitsOnOrder"),
																											new DataColumnMapping("ReorderLevel", "ReorderLevel"),
																											new DataColumnMapping("Discontinued", "Discontinued")})});
					dataAdapterTwo.Fill(productsset);
					soughtProducts[productName] = productsset;
					connectionTwo.Close();
				}
				return (DataSet)soughtProducts[productName];
			}
		}
	}
}
