/*
 * Runs SQL Server maintenance (backup, restore, drop and listing of databases) by building T-SQL
 * text and executing it on a new SqlConnection for each call, built from the dataSource and cs
 * strings. Backup and restore stage the .bak file in a fixed SQL Express backup folder under
 * Program Files, copy it to or from the caller's folder, and delete the staged file once the work
 * succeeds. Restore first calls GetDatabaseInfo to choose between replacing an existing database
 * and creating a new one. Each method reports through a SqlInformation object whose SqlError holds
 * Success or a category that getExceptiondetails picks from the SQL error number. Failures are
 * also written to the log file through eventLogger.
 */
using System;
using System.Windows.Forms;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using Microsoft.SqlServer.Management.Common;
using Microsoft.SqlServer.Management.Smo;
using Microsoft.SqlServer;
using System.Globalization;

namespace DbSetup
{
    public partial class DatabaseSetup
    {
        /// <summary>
        /// Makes a name safe to place between square brackets by doubling every closing bracket, so
        /// it stays one identifier. For example, "a]b" becomes "a]]b" and is written as [a]]b].
        /// Null is returned unchanged.
        /// </summary>
        private static string EscapeIdentifier(string name)
        {
            return name == null ? name : name.Replace("]", "]]");
        }

        /// <summary>
        /// Doubles each single quote so a value can sit inside a quoted T-SQL literal, or a
        /// DataTable.Select filter, as one string. For example, "O'Brien" becomes 'O''Brien'. Null
        /// is returned unchanged.
        /// </summary>
        private static string EscapeLiteral(string value)
        {
            return value == null ? value : value.Replace("'", "''");
        }

        /// <summary>
        /// Maps a SqlException.Number to a SqlExceptionType by testing single numbers and ranges in
        /// turn; the first match wins. For example, 4062 falls in 4060 to 4064 and gives
        /// CouldNotOpenDB, 2627 gives UniqueConstriantViolation, and a number outside every test
        /// gives Others.
        /// </summary>
        private SqlInformation.SqlExceptionType getExceptiondetails(int number)
        {
            try
            {
                if (number == 547)
                {
                    return SqlInformation.SqlExceptionType.ForeignKeyViolation;
                }
                else if (number >= 4060 && number <= 4064)
                {
                    return SqlInformation.SqlExceptionType.CouldNotOpenDB;
                }
                else if (number >= 18450 && number <= 18461)
                {
                    return SqlInformation.SqlExceptionType.LoginFailed;
                }
                else if (number == 18482 || number == 18483 || number == 18485)
                {
                    return SqlInformation.SqlExceptionType.CouldNotConnectToServer;
                }
                else if (number == 2601)
                {
                    return SqlInformation.SqlExceptionType.PrimaryKeyViolation;
                }
                else if (number == 2627)
                {
                    return SqlInformation.SqlExceptionType.UniqueConstriantViolation;
                }
                else if (number == 1801)
                {
                    return SqlInformation.SqlExceptionType.DatabaseAlreadyExists;
                }
                else if (number >= 2520 && number <= 2525)
                {
                    return SqlInformation.SqlExceptionType.CouldNotFindDB;
                }
                else
                {
                    return SqlInformation.SqlExceptionType.Others;
                }
            }
            catch (Exception generalexception)
            {
                eventLogger.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Error, NbsEventLogger.NBSEventLogger.LogTargets.LogFile, " " + sTrace.GetFrame(1).GetMethod() + "Databasesetup.GetExceptiondetails  - " + generalexception.ToString());
                return SqlInformation.SqlExceptionType.Others;
            }
        }

        /// <summary>
        /// Backs databaseName up to a .bak file in the server's backup folder, copies that file to
        /// path, and deletes the staged file. The result holds Success, or the mapped SQL error and
        /// its message. Failures raised inside the try come back in the result instead of being
        /// thrown.
        /// </summary>
        public SqlInformation DatabaseBackup(string databaseName, string path)
        {
            string queryStr;
            SqlInformation returnvalue = new SqlInformation();
            // No database is named in this connection string, so it opens in the database that
            // dataSource and cs give.
            SqlConnection conn = new SqlConnection(dataSource + "; " + cs);
            SqlCommand myCommand;
            try
            {
                // INIT overwrites the backup sets of any file of that name, such as one that an
                // earlier failed copy left behind, and STATS = 10 has the server report progress
                // every ten percent.
                queryStr = "BACKUP DATABASE [" + EscapeIdentifier(databaseName) + "] TO  DISK = N'c:\\Program Files\\Microsoft SQL Server\\MSSQL10.SQLEXPRESS\\MSSQL\\backup\\" + EscapeLiteral(databaseName) + ".bak' WITH NOFORMAT, INIT,  NAME = N'" + EscapeLiteral(databaseName) + "-Full Database Backup', SKIP, NOREWIND, NOUNLOAD,  STATS = 10";
                myCommand = new SqlCommand(queryStr, conn);
                // CommandTimeout is in seconds, so a long backup can run for about 16 minutes
                // before the client gives up.
                myCommand.CommandTimeout = 1000;   
                conn.Open();
                returnvalue.NumberofRowsEffected = myCommand.ExecuteNonQuery();
                eventLogger.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Information, NbsEventLogger.NBSEventLogger.LogTargets.LogFile, " " + sTrace.GetFrame(1).GetMethod() + "  Database :" + databaseName + " Backedup successfully" );
                conn.Close();
                // SqlError is set to Success before the file steps run. If the copy or the delete
                // then throws, the general catch replaces it with Others and returns that step's
                // message.
                returnvalue.SqlError = SqlInformation.SqlExceptionType.Success;

                // The destination is built by plain concatenation, so path must end with a
                // separator. For example, path "D:\\Saves\\" and name "Plant1" give
                // "D:\\Saves\\Plant1.bak". The BACKUP statement writes the file on the server's
                // machine, and this copy reads it as a local path, so the two steps meet only when
                // the server runs on this machine. An existing destination file is overwritten.
                File.Copy(@"c:\Program Files\Microsoft SQL Server\MSSQL10.SQLEXPRESS\MSSQL\backup\" + databaseName + ".bak", path + databaseName + ".bak", true);
                // Only the copy at path is left once this runs.
                File.Delete(@"c:\Program Files\Microsoft SQL Server\MSSQL10.SQLEXPRESS\MSSQL\backup\" + databaseName + ".bak");

                return returnvalue;
            }
            catch (SqlException ex)
            {
                eventLogger.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Error, NbsEventLogger.NBSEventLogger.LogTargets.LogFile, " " + sTrace.GetFrame(1).GetMethod() + " Databasesetup.databasebackup  Database Name is " + databaseName + " -  Error Number " + ex.Number.ToString() + " " + ex.ToString());
                returnvalue.SqlError = getExceptiondetails(ex.Number);
                returnvalue.ExceptionMessage = ex.Message;
                if (conn.State == ConnectionState.Open)
                    conn.Close();
                return returnvalue;
            }
            catch (Exception generalexception)
            {
                eventLogger.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Error, NbsEventLogger.NBSEventLogger.LogTargets.LogFile, " " + sTrace.GetFrame(1).GetMethod() + " Databasesetup.databasebackup  Database Name is " + databaseName + " -  " + generalexception.ToString());
                returnvalue.ExceptionMessage = generalexception.Message;
                returnvalue.SqlError = SqlInformation.SqlExceptionType.Others;
                if (conn.State == ConnectionState.Open)
                    conn.Close();
                return returnvalue;
            }
            finally
            {
                if (conn.State == ConnectionState.Open)
                    conn.Close();
            }
        }

        /// <summary>
        /// Restores databaseName from path + databaseName + ".bak" through the same staging folder
        /// that DatabaseBackup uses, then sets the database back to multi user. The result reports
        /// Success or the mapped error, in the same form as DatabaseBackup.
        /// </summary>
        public SqlInformation DatabaseRestore(string databaseName, string path)
        {
            string queryStr;
            SqlInformation returnvalue = new SqlInformation();
            SqlConnection conn = new SqlConnection(dataSource + ";database= master; " + cs);
            DataTable dataTable;
            DataRow[] dRow;   
            SqlCommand myCommand;
            SqlCommand myCommand1;
            SqlCommand myCommand2;
            try
            {
                // The backup is staged first. If the source file is missing, the general catch
                // returns Others before any SQL runs.
                File.Copy(path + databaseName + ".bak", @"c:\Program Files\Microsoft SQL Server\MSSQL10.SQLEXPRESS\MSSQL\backup\" + databaseName + ".bak", true);
                dataTable = new DataTable();
                // The SqlInformation that GetDatabaseInfo returns is not checked here. If the
                // listing fails, dataTable stays empty and the restore takes the new-database form
                // below.
                GetDatabaseInfo(dataTable);
                // The name is quoted with EscapeLiteral because Select takes a filter expression
                // that uses the same doubled-quote rule. The DATABASE_NAME column comes from
                // sp_databases.
                dRow = dataTable.Select("DATABASE_NAME = '" + EscapeLiteral(databaseName) + "'");
                // An existing database is first set to SINGLE_USER WITH ROLLBACK IMMEDIATE, which
                // rolls back and disconnects other sessions; WITH REPLACE then lets the restore
                // overwrite it. Otherwise the RESTORE creates the database from backup set 1 and
                // moves the logical file <name>_Log to C:\BioCommand\Database. For example,
                // "Plant1" gets Plant1_1.ldf there, while its other files keep the locations
                // stored in the backup.
                if (dRow.Length > 0)
                    queryStr = "Use Master Alter Database [" + EscapeIdentifier(databaseName) + "] SET SINGLE_USER With ROLLBACK IMMEDIATE RESTORE DATABASE [" + EscapeIdentifier(databaseName) + "] FROM DISK = 'c:\\Program Files\\Microsoft SQL Server\\MSSQL10.SQLEXPRESS\\MSSQL\\backup\\" + EscapeLiteral(databaseName) + ".bak' WITH REPLACE";
                else
                queryStr = "RESTORE DATABASE [" + EscapeIdentifier(databaseName) + "] FROM  DISK = N'C:\\Program Files\\Microsoft SQL Server\\MSSQL10.SQLEXPRESS\\MSSQL\\Backup\\"+
                    EscapeLiteral(databaseName)+".bak' "+
                "WITH  FILE = 1,  "+
                "MOVE N'"+EscapeLiteral(databaseName)+"_Log' TO N'C:\\BioCommand\\Database\\"+EscapeLiteral(databaseName)+"_1.ldf',  " +
                "NOUNLOAD,  STATS = 10"; 
                myCommand = new SqlCommand(queryStr, conn);
                myCommand.CommandTimeout = 1000;   
                conn.Open();
                returnvalue.NumberofRowsEffected = myCommand.ExecuteNonQuery();
                eventLogger.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Information, NbsEventLogger.NBSEventLogger.LogTargets.LogFile, " " + sTrace.GetFrame(1).GetMethod() + "  Database :" + databaseName +" Restored successfully" );
                // The connection is closed and reopened on the same object before the second
                // statement.
                conn.Close();
                // This undoes the SINGLE_USER of the replace form. For a newly created database it
                // sets the mode the database already has.
                queryStr = "Use Master Alter Database [" + EscapeIdentifier(databaseName)+"] SET MULTI_USER with NO_WAIT";
                myCommand1 = new SqlCommand(queryStr, conn);
                myCommand1.CommandTimeout = 1000;
                conn.Open();
                returnvalue.NumberofRowsEffected = myCommand1.ExecuteNonQuery();
                conn.Close();
                returnvalue.SqlError = SqlInformation.SqlExceptionType.Success;

                // The staged copy is removed only after both statements succeed. On an error it
                // stays in the backup folder, and the next call overwrites it.
                File.Delete(@"c:\Program Files\Microsoft SQL Server\MSSQL10.SQLEXPRESS\MSSQL\backup\" + databaseName + ".bak");
              
                return returnvalue;
            }
            catch (SqlException ex)
            {
                eventLogger.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Error, NbsEventLogger.NBSEventLogger.LogTargets.LogFile, " " + sTrace.GetFrame(1).GetMethod() + " Databasesetup.databasebackup  Database Name is " + databaseName + " -  Error Number " + ex.Number.ToString() + " " + ex.ToString());
                returnvalue.SqlError = getExceptiondetails(ex.Number);
                returnvalue.ExceptionMessage = ex.Message;
                // The database is set back to multi user only if the connection is still open. A
                // database that a failed restore never made can't be altered: that error is
                // dropped, and the restore's own error is returned.
                if (conn.State == ConnectionState.Open)
                {
                    queryStr = "Use Master Alter Database [" + EscapeIdentifier(databaseName) + "] SET MULTI_USER with NO_WAIT";
                    myCommand2 = new SqlCommand(queryStr, conn);
                    myCommand2.CommandTimeout = 1000;
                    try
                    {
                        myCommand2.ExecuteNonQuery();
                    }
                    catch (SqlException)
                    {
                    }
                    conn.Close();
                }
                return returnvalue;
            }
            catch (Exception generalexception)
            {
                eventLogger.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Error, NbsEventLogger.NBSEventLogger.LogTargets.LogFile, " " + sTrace.GetFrame(1).GetMethod() + " Databasesetup.databasebackup  Database Name is " + databaseName + " -  " + generalexception.ToString());
                returnvalue.ExceptionMessage = generalexception.Message;
                returnvalue.SqlError = SqlInformation.SqlExceptionType.Others;
                if (conn.State == ConnectionState.Open)
                    conn.Close();
                return returnvalue;
            }
            finally
            {
                if (conn.State == ConnectionState.Open)
                    conn.Close();
            }
        }

        /// <summary>
        /// Drops databaseName after deleting its backup history in msdb, then removes a matching
        /// .ldf file if one exists. Other sessions are not disconnected first, so a drop that is
        /// blocked by a database in use comes back as a SqlException mapped into the result.
        /// </summary>
        public SqlInformation DatabaseDelete(string databaseName)
        {
            string queryStr;

            SqlInformation returnvalue = new SqlInformation();
            SqlConnection conn = new SqlConnection(dataSource + ";database=master; " + cs);
            // ClearPool discards the pooled connections that share this connection string, so Open
            // below makes a new physical connection.
            SqlConnection.ClearPool(conn);
            SqlCommand myCommand;
            try
            {
                conn.Open();
                // Both statements run in one batch from master. The history is deleted before the
                // DROP, because that step needs the database name only and does not need the
                // database to exist.
                queryStr = "USE [master] EXEC msdb.dbo.sp_delete_database_backuphistory @database_name = N'" + EscapeLiteral(databaseName) + "' DROP DATABASE [" + EscapeIdentifier(databaseName) + "]";
                myCommand = new SqlCommand(queryStr, conn);
                myCommand.CommandTimeout = 1000;
                returnvalue.NumberofRowsEffected = myCommand.ExecuteNonQuery();
                eventLogger.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Information, NbsEventLogger.NBSEventLogger.LogTargets.LogFile, " " + sTrace.GetFrame(1).GetMethod() + "  Database :" + databaseName + " deleted successfully" );
                conn.Close();
                returnvalue.SqlError = SqlInformation.SqlExceptionType.Success;
                // The file name is the database name followed directly by "log.ldf". For example,
                // "Plant1" gives C:\BioCommand\Database\Plant1log.ldf. A missing file is skipped,
                // and a failed delete reaches the general catch with SqlError already set to
                // Success there replaced by Others.
                if (File.Exists(@"C:\BioCommand\Database\" + databaseName + "log.ldf"))
                    File.Delete(@"C:\BioCommand\Database\" + databaseName + "log.ldf");
                return returnvalue;
            }
            catch (SqlException ex)
            {
                eventLogger.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Error, NbsEventLogger.NBSEventLogger.LogTargets.LogFile, " " + sTrace.GetFrame(1).GetMethod() + " Databasesetup.DatabaseDelete  Database Name is " + databaseName + " -  Error Number " + ex.Number.ToString() + " " + ex.ToString());
                returnvalue.SqlError = getExceptiondetails(ex.Number);
                returnvalue.ExceptionMessage = ex.Message;
                if (conn.State == ConnectionState.Open)
                    conn.Close();
                return returnvalue;
            }
            catch (Exception generalexception)
            {
                eventLogger.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Error, NbsEventLogger.NBSEventLogger.LogTargets.LogFile, " " + sTrace.GetFrame(1).GetMethod() + " Databasesetup.DatabaseDelete  Database Name is " + databaseName + " -  " + generalexception.ToString());

                returnvalue.ExceptionMessage = generalexception.Message;
                returnvalue.SqlError = SqlInformation.SqlExceptionType.Others;
                if (conn.State == ConnectionState.Open)
                    conn.Close();
                return returnvalue;
            }
            finally
            {
                if (conn.State == ConnectionState.Open)
                    conn.Close();
            }
        }

        /// <summary>
        /// Drops databaseName after forcing it to SINGLE_USER WITH ROLLBACK IMMEDIATE, which rolls
        /// back and disconnects other sessions so they cannot block the DROP. Unlike
        /// DatabaseDelete, this leaves the msdb backup history and the files on disk untouched. The
        /// result reports Success or the mapped error.
        /// </summary>
        public SqlInformation DatabaseBatchDelete(string databaseName)
        {
            string queryStr;
            SqlInformation returnvalue = new SqlInformation();
            SqlConnection conn = new SqlConnection(dataSource + ";database=master; " + cs);
            SqlConnection.ClearPool(conn);
            SqlCommand myCommand;
            try
            {
                conn.Open();
                queryStr = "Use Master Alter Database [" + EscapeIdentifier(databaseName) + "] SET SINGLE_USER With ROLLBACK IMMEDIATE DROP DATABASE [" + EscapeIdentifier(databaseName) + "]";
                myCommand = new SqlCommand(queryStr, conn);
                myCommand.CommandTimeout = 1000;
                returnvalue.NumberofRowsEffected = myCommand.ExecuteNonQuery();
                eventLogger.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Information, NbsEventLogger.NBSEventLogger.LogTargets.LogFile, " " + sTrace.GetFrame(1).GetMethod() + "User deleted Database :" + databaseName);
                conn.Close();
                returnvalue.SqlError = SqlInformation.SqlExceptionType.Success;
                return returnvalue;
            }
            catch (SqlException ex)
            {
                eventLogger.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Error, NbsEventLogger.NBSEventLogger.LogTargets.LogFile, " " + sTrace.GetFrame(1).GetMethod() + " Databasesetup.DatabaseBatchDelete  Database Name is " + databaseName + " -  Error Number " + ex.Number.ToString() + " " + ex.ToString());
                returnvalue.SqlError = getExceptiondetails(ex.Number);
                returnvalue.ExceptionMessage = ex.Message;
                if (conn.State == ConnectionState.Open)
                    conn.Close();
                return returnvalue;
            }
            catch (Exception generalexception)
            {
                eventLogger.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Error, NbsEventLogger.NBSEventLogger.LogTargets.LogFile, " " + sTrace.GetFrame(1).GetMethod() + " Databasesetup.DatabaseBatchDelete  Database Name is " + databaseName + " -  " + generalexception.ToString());
                returnvalue.ExceptionMessage = generalexception.Message;
                returnvalue.SqlError = SqlInformation.SqlExceptionType.Others;
                if (conn.State == ConnectionState.Open)
                    conn.Close();
                return returnvalue;
            }
            finally
            {
                if (conn.State == ConnectionState.Open)
                    conn.Close();
            }
        }

        /// <summary>
        /// Fills the caller's dataTable with the rows from sp_databases, one per database on the
        /// server. DatabaseRestore reads the DATABASE_NAME column of those rows.
        /// NumberofRowsEffected holds the number of rows added.
        /// </summary>
        public SqlInformation GetDatabaseInfo(DataTable dataTable)
        {
            SqlInformation returnvalue = new SqlInformation();
            // sp_databases lists every database on the server, so the database named here only
            // decides where the connection opens.
            SqlConnection myConnection = new SqlConnection(dataSource + ";" + cs + ";database=RecipeDatabase");

            try
            {
                SqlDataAdapter sda;
                try
                {
                    sda = new SqlDataAdapter("exec sp_databases", myConnection);
                    sda.SelectCommand.CommandTimeout = 1000;
                    // The invariant culture keeps string comparisons in later Select filters from
                    // depending on the machine's culture settings.
                    dataTable.Locale = CultureInfo.InvariantCulture;
                    // Fill opens the closed connection itself and closes it again. It appends
                    // rows, so a table that already holds rows keeps them.
                    returnvalue.NumberofRowsEffected = sda.Fill(dataTable);
                    myConnection.Close();
                    returnvalue.SqlError = SqlInformation.SqlExceptionType.Success;
                    return returnvalue;
                }
                catch (SqlException ex)
                {
                    // Only when the full message matches this exact English text are all
                    // connection pools emptied and the fill run once more on a new physical
                    // connection; any other SqlException is logged and mapped. An exception thrown
                    // by this second fill is not caught here. It leaves the method after the
                    // finally block has closed the connection.
                    if (ex.Message == "A transport-level error has occurred when sending the request to the server. (provider: Shared Memory Provider, error: 0 - No process is on the other end of the pipe.)")
                    {
                        SqlConnection.ClearAllPools();
                        sda = new SqlDataAdapter("exec sp_databases", myConnection);
                        sda.SelectCommand.CommandTimeout = 1000;
                        dataTable.Locale = CultureInfo.InvariantCulture;
                        returnvalue.NumberofRowsEffected = sda.Fill(dataTable);
                        myConnection.Close();
                        returnvalue.SqlError = SqlInformation.SqlExceptionType.Success;
                        return returnvalue;


                    }
                    else
                    {
                        eventLogger.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Error, NbsEventLogger.NBSEventLogger.LogTargets.LogFile, " " + sTrace.GetFrame(1).GetMethod() + ex.ToString());
                        returnvalue.SqlError = getExceptiondetails(ex.Number);
                        returnvalue.ExceptionMessage = ex.Message;
                        if (myConnection.State == ConnectionState.Open)
                            myConnection.Close();
                        return returnvalue;
                    }
                }
                catch (Exception generalexception)
                {
                    eventLogger.LogEvent(NbsEventLogger.NBSEventLogger.LogType.Error, NbsEventLogger.NBSEventLogger.LogTargets.LogFile, " " + sTrace.GetFrame(1).GetMethod() + generalexception.ToString());
                    returnvalue.SqlError = SqlInformation.SqlExceptionType.Others;
                    returnvalue.ExceptionMessage = generalexception.Message;
                    if (myConnection.State == ConnectionState.Open)
                        myConnection.Close();
                    return returnvalue;
                }
            }
            finally
            {
                if (myConnection.State == ConnectionState.Open)
                    myConnection.Close();
            }
        }

    }

    public partial class DatabaseSetup
    {
        /// <summary>
        /// The members are backed by int and numbered 0 to 20 in the order written, from Equipment
        /// = 0 to Email = 20. Inserting a member before the end shifts the number of every later
        /// member.
        /// </summary>
        public enum DatabaseTables : int
        {
            Equipment,
            Loops,
            Trend,
            Alarm,
            Program,
            Synoptic,
            Recipe,
            Batch,
            Security,
            SecurityVariables,
            BatchView,
            AlarmLog,
            DataLog,
            EFT,
            EventLog,
            GlobalVariables,
            StaticVariables,
            RunningBatches,
            UserDefinedEventLog,
            BCVersion,
            Email
        }
    }
}
