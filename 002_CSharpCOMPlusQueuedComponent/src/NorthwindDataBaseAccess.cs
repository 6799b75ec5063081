/*
 * Records that a Northwind order has shipped, through a queued COM+ component. Before any method
 * call, COM+ passes the construction string to Construct, which stores it as the connection
 * string. OrderShipped then opens a connection and runs the SetOrderShipped stored procedure for
 * the given order ID. This all happens inside a required transaction.
 */
namespace CSharpCOMPlusQueuedComponent 
{	
	using System;
	using System.EnterpriseServices;
	using System.Data.SqlClient;
	using System.Diagnostics;

	/// <summary>
	/// Queuing records calls and replays them later, so members return nothing and take only input
	/// parameters.
	/// </summary>
	[ InterfaceQueuing ]
	public interface ILazyDataBaseAccess
	{
		void OrderShipped( int orderID );
	}

	[ ConstructionEnabled ( Default = "data source=sqlserver.example;initial catalog=Northwind;integrated security=SSPI;persist security info=False;workstation id=sqlserver.example;packet size=4096" ) ]
	[ Transaction( TransactionOption.Required ) ]
	public class NorthwindDataBaseAccess : ServicedComponent, ILazyDataBaseAccess 
	{
		string c_sConnectionString;
		public NorthwindDataBaseAccess()
		{
		}

		/// <summary>
		/// AutoComplete commits the transaction when the method returns normally and aborts it if
		/// an exception escapes.
		/// </summary>
		[ AutoComplete ]
		void ILazyDataBaseAccess.OrderShipped( int orderID )
		{	
			try
			{	
				SqlCommand oCommand = new SqlCommand();
				SqlConnection oCnn = new SqlConnection( c_sConnectionString );
				oCnn.Open();

	
				oCommand.CommandText = "SetOrderShipped";
				oCommand.CommandType = System.Data.CommandType.StoredProcedure;
				oCommand.Parameters.Add( new SqlParameter(
					"@OrderID", 
					System.Data.SqlDbType.Int, 
					4, 
					System.Data.ParameterDirection.Input, 
					true, 
					((System.Byte)(0)), 
					((System.Byte)(0)), 
					"", 
					System.Data.DataRowVersion.Current, 
					orderID ) );
				oCommand.Connection = oCnn;
				using ( oCnn )
					oCommand.ExecuteNonQuery();
			}
			catch( Exception e )
			{
 				EventLog oEventLog = new EventLog( "Application" );
				oEventLog.Source = "COMPlusQueuedComponent";
				oEventLog.WriteEntry( e.Message );
				// Rethrowing after logging lets the exception escape, so AutoComplete aborts the
				// transaction.
				throw;
			}
		}

		/// <summary>
		/// Receives the ConstructionEnabled string, which is the default above unless an
		/// administrator sets another.
		/// </summary>
		protected override void Construct( string s )
		{
			c_sConnectionString = s;
		}
	}
}
