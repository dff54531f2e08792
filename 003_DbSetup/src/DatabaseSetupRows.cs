using System;
using System.Collections;
using System.Data;
using System.Data.SqlClient;
using System.Diagnostics;
using System.Reflection;

namespace DbSetup
{
    /// <summary>
    /// The connection settings and the row reads and writes that the loop dialogs use. Loops'
    /// OPCServerTagXX properties are stored in the columns OPCServerTagIDXX. Only the
    /// RecipeDatabase's tables carry RecipeID; a run's database has none.
    /// </summary>
    public partial class DatabaseSetup
    {
        /// <summary>"Data Source=..." from the RecipeDatabase connection setting.</summary>
        private string dataSource;
        /// <summary>The rest of that setting, without its data source and database.</summary>
        private string cs;
        private NbsEventLogger.NBSEventLogger eventLogger;
        private StackTrace sTrace = new StackTrace();

        /// <summary>
        /// A logger passed in is shared with the caller; null makes this instance create its own.
        /// </summary>
        public DatabaseSetup(QuavovexEventLogger.QUAVOVEXEventLogger logger)
        {
            SqlConnectionStringBuilder builder = new SqlConnectionStringBuilder(Properties.Settings.Default.RecipeDatabaseConnectionString);
            dataSource = "Data Source=" + builder.DataSource;
            builder.Remove("Data Source");
            builder.Remove("Initial Catalog");
            cs = builder.ConnectionString;
            if (logger == null)
                eventLogger = new NbsEventLogger.NBSEventLogger(Assembly.GetExecutingAssembly().GetName().Name + ".log", "DbSetup");
            else
                eventLogger = logger;
        }

        /// <summary>
        /// Fills arrayList with one Recipe for each row of the table.
        /// </summary>
        public SqlInformation GetDb(ArrayList arrayList, string databaseName, string tableName)
        {
            DataTable dataTable = new DataTable();
            SqlInformation returnvalue = GetDb(dataTable, databaseName, tableName);
            foreach (DataRow row in dataTable.Rows)
            {
                Recipe recipe = new Recipe();
                recipe.RecipeID = Convert.ToDecimal(row["RecipeID"]);
                recipe.RecipeName = Convert.ToString(row["RecipeName"]);
                recipe.UsedInBatch = Convert.ToBoolean(row["UsedInBatch"]);
                arrayList.Add(recipe);
            }
            return returnvalue;
        }

        /// <summary>
        /// Fills dataTable with the rows of the table that belong to the recipe.
        /// </summary>
        public SqlInformation GetDb(int recipeID, DataTable dataTable, string databaseName, string tableName)
        {
            SqlCommand myCommand = new SqlCommand("SELECT * FROM [" + EscapeIdentifier(tableName) + "] WHERE RecipeID = @RecipeID");
            myCommand.Parameters.AddWithValue("@RecipeID", recipeID);
            return RunCommand(myCommand, databaseName, dataTable);
        }

        /// <summary>
        /// Fills dataTable with all rows of the table.
        /// </summary>
        public SqlInformation GetDb(DataTable dataTable, string databaseName, string tableName)
        {
            return RunCommand(new SqlCommand("SELECT * FROM [" + EscapeIdentifier(tableName) + "]"), databaseName, dataTable);
        }

        /// <summary>
        /// Fills dataTable from a run's database. The Loops table's inactive loops are left out
        /// unless includeInactive is true.
        /// </summary>
        public SqlInformation GetDb(bool includeInactive, DataTable dataTable, string databaseName, string tableName)
        {
            string queryStr = "SELECT * FROM [" + EscapeIdentifier(tableName) + "]";
            if (!includeInactive && tableName == "Loops")
                queryStr += " WHERE InActive = 0";
            return RunCommand(new SqlCommand(queryStr), databaseName, dataTable);
        }

        public SqlInformation AddDb(Loops loop, string databaseName, string tableName)
        {
            SqlCommand myCommand = LoopCommand(loop, databaseName);
            string columns = "UserName, LoopName, AliasName, EquipmentID, InitialSetpoint, OPCServerTagIDSP, OPCServerTagIDPV, OPCServerTagIDOUT, OPCServerTagIDMODE, OPCServerTagIDUNITS, InActive, LoopShutdownable, LoopShutdown";
            if (myCommand.Parameters.Contains("@RecipeID"))
                columns += ", RecipeID";
            myCommand.CommandText = "INSERT INTO [" + EscapeIdentifier(tableName) + "] (" + columns + ") VALUES (@" + columns.Replace(", ", ", @") + ")";
            return RunCommand(myCommand, databaseName, null);
        }

        public SqlInformation AddDb(Equipment equipment, string databaseName, string tableName)
        {
            string columns = "EquipmentName, OPCServer, Description";
            SqlCommand myCommand = new SqlCommand();
            myCommand.Parameters.AddWithValue("@EquipmentName", equipment.EquipmentName ?? "");
            myCommand.Parameters.AddWithValue("@OPCServer", equipment.OPCServerName ?? "");
            myCommand.Parameters.AddWithValue("@Description", equipment.Description ?? "");
            if (databaseName == "RecipeDatabase")
            {
                columns += ", RecipeID";
                myCommand.Parameters.AddWithValue("@RecipeID", equipment.RecipeID);
            }
            myCommand.CommandText = "INSERT INTO [" + EscapeIdentifier(tableName) + "] (" + columns + ") VALUES (@" + columns.Replace(", ", ", @") + ")";
            return RunCommand(myCommand, databaseName, null);
        }

        /// <summary>
        /// Writes every column of the loop to its row, found by LoopID.
        /// </summary>
        public SqlInformation UpdateDb(Loops loop, string databaseName, string tableName)
        {
            SqlCommand myCommand = LoopCommand(loop, databaseName);
            string queryStr = "";
            foreach (SqlParameter parameter in myCommand.Parameters)
                queryStr += (queryStr == "" ? "" : ", ") + parameter.ParameterName.Substring(1) + " = " + parameter.ParameterName;
            myCommand.CommandText = "UPDATE [" + EscapeIdentifier(tableName) + "] SET " + queryStr + " WHERE LoopID = @LoopID";
            myCommand.Parameters.AddWithValue("@LoopID", loop.LoopID);
            return RunCommand(myCommand, databaseName, null);
        }

        /// <summary>
        /// Deletes the loop's row. A loop that another table still references is kept, and the
        /// server's message is returned in ExceptionMessage.
        /// </summary>
        public SqlInformation DeleteDb(Loops loop, string databaseName, string tableName)
        {
            SqlCommand myCommand = new SqlCommand("DELETE FROM [" + EscapeIdentifier(tableName) + "] WHERE LoopID = @LoopID");
            myCommand.Parameters.AddWithValue("@LoopID", loop.LoopID);
            return RunCommand(myCommand, databaseName, null);
        }

        /// <summary>
        /// A command holding the loop's columns as parameters, RecipeID only for the
        /// RecipeDatabase. A missing text is stored as "".
        /// </summary>
        private SqlCommand LoopCommand(Loops loop, string databaseName)
        {
            SqlCommand myCommand = new SqlCommand();
            myCommand.Parameters.AddWithValue("@UserName", loop.UserName ?? "");
            myCommand.Parameters.AddWithValue("@LoopName", loop.LoopName ?? "");
            myCommand.Parameters.AddWithValue("@AliasName", loop.AliasName ?? "");
            myCommand.Parameters.AddWithValue("@EquipmentID", (object)loop.EquipmentID ?? DBNull.Value);
            myCommand.Parameters.AddWithValue("@InitialSetpoint", (object)loop.InitialSetpoint ?? DBNull.Value);
            myCommand.Parameters.AddWithValue("@OPCServerTagIDSP", loop.OPCServerTagSP ?? "");
            myCommand.Parameters.AddWithValue("@OPCServerTagIDPV", loop.OPCServerTagPV ?? "");
            myCommand.Parameters.AddWithValue("@OPCServerTagIDOUT", loop.OPCServerTagOUT ?? "");
            myCommand.Parameters.AddWithValue("@OPCServerTagIDMODE", loop.OPCServerTagMODE ?? "");
            myCommand.Parameters.AddWithValue("@OPCServerTagIDUNITS", loop.OPCServerTagUNITS ?? "");
            myCommand.Parameters.AddWithValue("@InActive", loop.InActive);
            myCommand.Parameters.AddWithValue("@LoopShutdownable", loop.LoopShutdownable);
            myCommand.Parameters.AddWithValue("@LoopShutdown", loop.LoopShutdown);
            if (databaseName == "RecipeDatabase")
                myCommand.Parameters.AddWithValue("@RecipeID", loop.RecipeID);
            return myCommand;
        }

        /// <summary>
        /// Runs the command on the database: fills dataTable when one is given, else executes it.
        /// Errors are logged and returned, as the other methods here do.
        /// </summary>
        private SqlInformation RunCommand(SqlCommand myCommand, string databaseName, DataTable dataTable)
        {
            SqlInformation returnvalue = new SqlInformation();
            SqlConnection conn = new SqlConnection(dataSource + ";database=" + databaseName + "; " + cs);
            try
            {
                myCommand.Connection = conn;
                myCommand.CommandTimeout = 1000;
                conn.Open();
                if (dataTable == null)
                    returnvalue.NumberofRowsEffected = myCommand.ExecuteNonQuery();
                else
                    returnvalue.NumberofRowsEffected = new SqlDataAdapter(myCommand).Fill(dataTable);
                returnvalue.SqlError = SqlInformation.SqlExceptionType.Success;
                return returnvalue;
            }
            catch (SqlException ex)
            {
                eventLogger.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Error, NbsEventLogger.NBSEventLogger.LogTargets.LogFile, " " + sTrace.GetFrame(1).GetMethod() + " Databasesetup  Database Name is " + databaseName + " -  Error Number " + ex.Number.ToString() + " " + ex.ToString());
                returnvalue.SqlError = getExceptiondetails(ex.Number);
                returnvalue.ExceptionMessage = ex.Message;
                return returnvalue;
            }
            catch (Exception generalexception)
            {
                eventLogger.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Error, NbsEventLogger.NBSEventLogger.LogTargets.LogFile, " " + sTrace.GetFrame(1).GetMethod() + " Databasesetup  Database Name is " + databaseName + " -  " + generalexception.ToString());
                returnvalue.ExceptionMessage = generalexception.Message;
                returnvalue.SqlError = SqlInformation.SqlExceptionType.Others;
                return returnvalue;
            }
            finally
            {
                if (conn.State == ConnectionState.Open)
                    conn.Close();
            }
        }
    }
}
