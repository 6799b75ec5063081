/*
 * Reads and writes Northwind employee rows through stored procedures and keeps the employee
 * DataSet cached inside each pooled instance between calls. COM+ passes the construction string to
 * Construct, which stores it as the connection string; each database call then opens its own
 * connection through GetConnection and disposes it in a using block. GetEmployees returns the
 * cached set only while the value from TimeStampLastEmployeeChange equals the one saved when the
 * set was built, and otherwise rebuilds it. CanBePooled applies the same timestamp test, so an
 * instance goes back to the pool only while its cache is current. Write methods run under a
 * required transaction and vote through AutoComplete or explicit ContextUtil calls.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.EnterpriseServices;

namespace CSharpCOMPlusServices
{
    /// <summary>
    /// COM+ hands the construction string, starting from this Default, to Construct when an
    /// instance is created; every GetConnection call depends on it.
    /// </summary>
    [ConstructionEnabled(Default = @"data source=(server);initial catalog=Northwind;integrated security=SSPI;persist security info=False;workstation id=workstation.example;packet size=4096")]
    [ObjectPooling(Enabled = true, MinPoolSize = 2, MaxPoolSize = 10, CreationTimeout = 20000)]
    [Transaction(TransactionOption.Required)]
    public class NorthwindDataBaseAccess : System.EnterpriseServices.ServicedComponent
    {
        /// <summary>
        /// Timestamp read right after the cached set was filled; stays DateTime.MinValue until the
        /// first build, and GetEmployees and CanBePooled compare fresh timestamps against it.
        /// </summary>
        DateTime c_dtLastChanged;
        /// <summary>
        /// Lives as long as the pooled instance, so a later client that receives this object can
        /// reuse the set; null until the first GetEmployees call.
        /// </summary>
        DataSet c_oPooledDataSet = null;

        string c_sConnectionString;

        /// <summary>
        /// AutoComplete votes commit when the method returns normally and abort when an exception
        /// leaves it.
        /// </summary>
        [AutoComplete(true)]
        public DataSet GetEmployees()
        {
            // Get employees from Employees table
            if (c_oPooledDataSet == null)
            {
                WriteToLog("Pooled Dataset is Null");
                return BuildEmployeesDataSet();
            }
            else
            {
                // Even a cache hit costs one database round trip to read the current timestamp.
                if (GetLastTimeEmployeeChanged() == c_dtLastChanged)
                {
                    WriteToLog("Got Pooled DataSet");
                    return c_oPooledDataSet;
                }
                else
                {
                    WriteToLog("Pooled Dataset is out of date");
                    return BuildEmployeesDataSet();
                }
            }
        }

        /// <summary>
        /// Assigns the field before filling, so the cached set and the returned set are the same
        /// object.
        /// </summary>
        DataSet BuildEmployeesDataSet()
        {
            // Get the employees and build the dataset.
            // Store DateTime that employees updated last.
            // Store the dataset so it is available in the next call
            SqlCommand oSQLCommand = new SqlCommand();
            SqlDataAdapter oAdapter = new SqlDataAdapter();
            c_oPooledDataSet = new DataSet();
            oSQLCommand.CommandText = "GetEmployees";
            oSQLCommand.CommandType = CommandType.StoredProcedure;
            oSQLCommand.Connection = GetConnection();
            oAdapter.SelectCommand = oSQLCommand;
            // Fill leaves an already open connection open, so this using block is what closes it
            // after the rows are loaded.
            using (oSQLCommand.Connection)
                oAdapter.Fill(c_oPooledDataSet, "Employees");

            // The timestamp is read on a second connection after the fill and becomes the baseline
            // for later staleness checks.
            c_dtLastChanged = GetLastTimeEmployeeChanged();

            return c_oPooledDataSet;
        }

        /// <summary>
        /// Creates and disposes its own EventLog on each call; entries go to the Application log
        /// under the Source set below.
        /// </summary>
        void WriteToLog(string sMessage)
        {
            // Write to the Windows NT Application Log
            using (System.Diagnostics.EventLog oEventLog = new System.Diagnostics.EventLog("Application"))
            {
                oEventLog.Source = "COMPlusServices.NorthwindDataBaseAccess";
                oEventLog.WriteEntry(sMessage);
            }
        }

        /// <summary>
        /// Returns a connection that is already open; the caller owns it and must dispose it, which
        /// every caller here does with a using block.
        /// </summary>
        SqlConnection GetConnection()
        {
            try
            {
                // Uses the connection string that is sent when an object is constructed.
                // See Construct.
                SqlConnection oConnection = new SqlConnection(c_sConnectionString);
                oConnection.Open();
                return oConnection;
            }
            catch (Exception oException)
            {
                // Logs the failure with a suffix naming this method, then passes the exception on,
                // so the caller's operation and its transaction vote fail too.
                WriteToLog(oException.Message + " In GetConnection");
                throw oException;
            }
        }

        /// <summary>
        /// Opens and disposes its own connection, so each call is an independent round trip.
        /// </summary>
        DateTime GetLastTimeEmployeeChanged()
        {
            // Get DateTime from database that employees were last updated.
            // This is used by BuildEmployeesDataSet and CanBePooled.
            SqlCommand oSQLCommand = new SqlCommand();
            oSQLCommand.CommandText = "TimeStampLastEmployeeChange";
            oSQLCommand.CommandType = CommandType.StoredProcedure;
            oSQLCommand.Connection = GetConnection();
            using (oSQLCommand.Connection)
            {
                // The procedure must return a non-null datetime in the first column of the first
                // row; an empty result or NULL makes this cast throw.
                DateTime dt = (DateTime)oSQLCommand.ExecuteScalar();
                return dt;
            }
        }

        /// <summary>
        /// Sends all seventeen fields on every call; each NVarChar size and the money precision and
        /// scale mirror the column types the procedure expects.
        /// </summary>
        [AutoComplete(true)]
        public void UpdateEmployee(int employeeID, string lastName, string firstName, string title, string titleOfCourtesy, DateTime birthDate, DateTime hireDate, string address, string city, string region, string postalCode, string country, string homePhone, string extension, int reportsTo, string photoPath, decimal salary)
        {
            SqlCommand oSQLCommand = new SqlCommand();
            oSQLCommand.CommandText = "UpdateEmployee";
            oSQLCommand.CommandType = CommandType.StoredProcedure;
            // Arguments are name, type, size, direction, isNullable false, precision, scale,
            // source column, row version and value; source column and row version matter only to
            // data adapters, so they are placeholders here.
            oSQLCommand.Parameters.Add(new SqlParameter("@EmployeeID", SqlDbType.Int, 4, ParameterDirection.Input, false, 0, 0, "", DataRowVersion.Current, employeeID));
            oSQLCommand.Parameters.Add(new SqlParameter("@LastName", SqlDbType.NVarChar, 20, ParameterDirection.Input, false, 0, 0, "", DataRowVersion.Current, lastName));
            oSQLCommand.Parameters.Add(new SqlParameter("@FirstName", SqlDbType.NVarChar, 10, ParameterDirection.Input, false, 0, 0, "", DataRowVersion.Current, firstName));
            oSQLCommand.Parameters.Add(new SqlParameter("@Title", SqlDbType.NVarChar, 30, ParameterDirection.Input, false, 0, 0, "", DataRowVersion.Current, title));
            // The parameter name is sent as written, so it must match the procedure's declaration
            // exactly.
            oSQLCommand.Parameters.Add(new SqlParameter("@TitleOfCortesy", SqlDbType.NVarChar, 25, ParameterDirection.Input, false, 0, 0, "", DataRowVersion.Current, titleOfCourtesy));
            oSQLCommand.Parameters.Add(new SqlParameter("@BirthDate", SqlDbType.DateTime, 8, ParameterDirection.Input, false, 0, 0, "", DataRowVersion.Current, birthDate));
            oSQLCommand.Parameters.Add(new SqlParameter("@HireDate", SqlDbType.DateTime, 8, ParameterDirection.Input, false, 0, 0, "", DataRowVersion.Current, hireDate));
            oSQLCommand.Parameters.Add(new SqlParameter("@Address", SqlDbType.NVarChar, 60, ParameterDirection.Input, false, 0, 0, "", DataRowVersion.Current, address));
            oSQLCommand.Parameters.Add(new SqlParameter("@City", SqlDbType.NVarChar, 15, ParameterDirection.Input, false, 0, 0, "", DataRowVersion.Current, city));
            oSQLCommand.Parameters.Add(new SqlParameter("@Region", SqlDbType.NVarChar, 15, ParameterDirection.Input, false, 0, 0, "", DataRowVersion.Current, region));
            oSQLCommand.Parameters.Add(new SqlParameter("@PostalCode", SqlDbType.NVarChar, 10, ParameterDirection.Input, false, 0, 0, "", DataRowVersion.Current, postalCode));
            oSQLCommand.Parameters.Add(new SqlParameter("@Country", SqlDbType.NVarChar, 15, ParameterDirection.Input, false, 0, 0, "", DataRowVersion.Current, country));
            oSQLCommand.Parameters.Add(new SqlParameter("@HomePhone", SqlDbType.NVarChar, 24, ParameterDirection.Input, false, 0, 0, "", DataRowVersion.Current, homePhone));
            oSQLCommand.Parameters.Add(new SqlParameter("@Extension", SqlDbType.NVarChar, 4, ParameterDirection.Input, false, 0, 0, "", DataRowVersion.Current, extension));
            oSQLCommand.Parameters.Add(new SqlParameter("@ReportsTo", SqlDbType.Int, 4, ParameterDirection.Input, false, 0, 0, "", DataRowVersion.Current, reportsTo));
            oSQLCommand.Parameters.Add(new SqlParameter("@PhotoPath", SqlDbType.NVarChar, 255, ParameterDirection.Input, false, 0, 0, "", DataRowVersion.Current, photoPath));
            // Money goes with precision 19 and scale 4, so a salary of 1234.5678 keeps all four
            // decimals.
            oSQLCommand.Parameters.Add(new SqlParameter("@Salary", SqlDbType.Money, 8, ParameterDirection.Input, false, 19, 4, "", DataRowVersion.Current, salary));
            oSQLCommand.Connection = GetConnection();
            using (oSQLCommand.Connection)
                oSQLCommand.ExecuteNonQuery();
        }

        /// <summary>
        /// Same parameter set as UpdateEmployee except EmployeeID, which this method never sends.
        /// </summary>
        [AutoComplete(true)]
        public void AddEmployee(string lastName, string firstName, string title, string titleOfCourtesy, DateTime birthDate, DateTime hireDate, string address, string city, string region, string postalCode, string country, string homePhone, string extension, int reportsTo, string photoPath, decimal salary)
        {
            SqlCommand oSQLCommand = new SqlCommand();
            oSQLCommand.CommandText = "InsertEmployee";
            oSQLCommand.CommandType = CommandType.StoredProcedure;
            oSQLCommand.Parameters.Add(new SqlParameter("@LastName", SqlDbType.NVarChar, 20, ParameterDirection.Input, false, 0, 0, "", DataRowVersion.Current, lastName));
            oSQLCommand.Parameters.Add(new SqlParameter("@FirstName", SqlDbType.NVarChar, 10, ParameterDirection.Input, false, 0, 0, "", DataRowVersion.Current, firstName));
            oSQLCommand.Parameters.Add(new SqlParameter("@Title", SqlDbType.NVarChar, 30, ParameterDirection.Input, false, 0, 0, "", DataRowVersion.Current, title));
            oSQLCommand.Parameters.Add(new SqlParameter("@TitleOfCortesy", SqlDbType.NVarChar, 25, ParameterDirection.Input, false, 0, 0, "", DataRowVersion.Current, titleOfCourtesy));
            oSQLCommand.Parameters.Add(new SqlParameter("@BirthDate", SqlDbType.DateTime, 8, ParameterDirection.Input, false, 0, 0, "", DataRowVersion.Current, birthDate));
            oSQLCommand.Parameters.Add(new SqlParameter("@HireDate", SqlDbType.DateTime, 8, ParameterDirection.Input, false, 0, 0, "", DataRowVersion.Current, hireDate));
            oSQLCommand.Parameters.Add(new SqlParameter("@Address", SqlDbType.NVarChar, 60, ParameterDirection.Input, false, 0, 0, "", DataRowVersion.Current, address));
            oSQLCommand.Parameters.Add(new SqlParameter("@City", SqlDbType.NVarChar, 15, ParameterDirection.Input, false, 0, 0, "", DataRowVersion.Current, city));
            oSQLCommand.Parameters.Add(new SqlParameter("@Region", SqlDbType.NVarChar, 15, ParameterDirection.Input, false, 0, 0, "", DataRowVersion.Current, region));
            oSQLCommand.Parameters.Add(new SqlParameter("@PostalCode", SqlDbType.NVarChar, 10, ParameterDirection.Input, false, 0, 0, "", DataRowVersion.Current, postalCode));
            oSQLCommand.Parameters.Add(new SqlParameter("@Country", SqlDbType.NVarChar, 15, ParameterDirection.Input, false, 0, 0, "", DataRowVersion.Current, country));
            oSQLCommand.Parameters.Add(new SqlParameter("@HomePhone", SqlDbType.NVarChar, 24, ParameterDirection.Input, false, 0, 0, "", DataRowVersion.Current, homePhone));
            oSQLCommand.Parameters.Add(new SqlParameter("@Extension", SqlDbType.NVarChar, 4, ParameterDirection.Input, false, 0, 0, "", DataRowVersion.Current, extension));
            oSQLCommand.Parameters.Add(new SqlParameter("@ReportsTo", SqlDbType.Int, 4, ParameterDirection.Input, false, 0, 0, "", DataRowVersion.Current, reportsTo));
            oSQLCommand.Parameters.Add(new SqlParameter("@PhotoPath", SqlDbType.NVarChar, 255, ParameterDirection.Input, false, 0, 0, "", DataRowVersion.Current, photoPath));
            oSQLCommand.Parameters.Add(new SqlParameter("@Salary", SqlDbType.Money, 8, ParameterDirection.Input, false, 19, 4, "", DataRowVersion.Current, salary));
            oSQLCommand.Connection = GetConnection();
            using (oSQLCommand.Connection)
                oSQLCommand.ExecuteNonQuery();
        }

        /// <summary>
        /// Carries no AutoComplete, so every path votes explicitly through SetComplete or SetAbort.
        /// An increase of exactly 5000 takes the unrestricted branch; 5000.01 requires the role.
        /// </summary>
        public void ChangeEmployeesSalary(decimal increase)
        {
            // Check if attempted increase is too big
            if(increase > 5000)
            { 
                // Check if user is in HumanResourcesManager role
                if(ContextUtil.IsCallerInRole("HumanResourcesManager"))
                {
                    // If then let update happen
                    try
                    {
                        // SetComplete comes only after the procedure succeeds, so a failed update
                        // never votes commit.
                        CallChangeEmployeesSalaryProc(increase);
                        ContextUtil.SetComplete();
                    }
                    catch(Exception)
                    {
                        // Votes abort before rethrowing, so the transaction rolls back even if a
                        // caller catches the exception.
                        ContextUtil.SetAbort();
                        throw;
                    }
                }
                else
                {
                    // If not rollback transaction
                    ContextUtil.SetAbort();
                    // The abort vote is already cast, so the transaction stays doomed even if the
                    // caller catches this exception.
                    throw new ApplicationException("Increase is beyond what non Human resource manager can change.");
                }
            }
            else
            {
                // Anyone can give an increase of 5000 or less
                try
                {
                    // Same success path as the role-checked branch: run the procedure, then vote
                    // commit.
                    CallChangeEmployeesSalaryProc(increase);
                    ContextUtil.SetComplete();
                }
                catch (Exception oException)
                {
                    ContextUtil.SetAbort();
                    // Abort vote first, then the failure goes back to the caller.
                    throw(oException);
                }
            }        
        }
        
        /// <summary>
        /// Runs the procedure on its own connection; the transaction vote is left to
        /// ChangeEmployeesSalary.
        /// </summary>
        void CallChangeEmployeesSalaryProc(decimal increase)
        {
        // Calls the stored procedure to change the employees salary
        SqlCommand oSQLCommand = new SqlCommand();
        oSQLCommand.CommandText = "ChangeEmployeesSalary";
        oSQLCommand.CommandType = CommandType.StoredProcedure;
        // Same money encoding as the salary parameters, precision 19 and scale 4.
        oSQLCommand.Parameters.Add(new SqlParameter("@Increase", SqlDbType.Money, 8, ParameterDirection.Input, false, 19, 4, "", DataRowVersion.Current, increase));
        oSQLCommand.Connection = GetConnection();
        using (oSQLCommand.Connection)
            oSQLCommand.ExecuteNonQuery();
        }

        /// <summary>
        /// Opens and closes a connection on every activation, so a bad connection string or
        /// unreachable server shows up here, logged by GetConnection, before any method runs.
        /// </summary>
        protected override void Activate()
        {
            // Called when object is activated from pool.
            GetConnection().Close();
        }

        /// <summary>
        /// COM+ calls this at deactivation; returning false destroys the instance instead of
        /// pooling it, which drops a stale cached set. Each check costs a database round trip.
        /// </summary>
        protected override bool CanBePooled()
        {
            // The object goes back to the pool only while its cached dataset
            // is still current.
            if (GetLastTimeEmployeeChanged() == c_dtLastChanged)
            {
                return true;
            }
            else
            {
                return false;
            }
        }

        /// <summary>
        /// Does nothing, so the cached DataSet and timestamp survive deactivation for the next
        /// activation.
        /// </summary>
        protected override void Deactivate()
        {
            // Protected method called before an object is deactivated
        }

        /// <summary>
        /// Runs once per created instance, before Activate; a pooled instance keeps this value
        /// across reuse without receiving it again.
        /// </summary>
        protected override void Construct(string s)
        {
            // Protected method called right after an object is constructed.
            c_sConnectionString = s;
        }
    }
}
