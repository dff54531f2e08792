/*
 * Creates the RecipeDatabase and an ExampleRun database from their schema scripts on the local
 * SQLEXPRESS server when they are missing. It then drives one DatabaseSetup through backup,
 * delete, restore, listing and force-drop of ExampleRun, printing each call's SqlError. Create
 * runs first, so both databases exist before any DatabaseSetup call.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using DbSetup;

namespace DbSetupExample
{
    /// <summary>
    /// Backs up a run's database to ./backups/, deletes it, restores it, lists the databases and
    /// force-drops it, printing each result. Run it in the folder where the SQL stand-in was started.
    /// </summary>
    static class Program
    {
        static void Main()
        {
            string schema = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Schema");
            Create("RecipeDatabase", Path.Combine(schema, "RecipeDatabase.sql"));
            Create("ExampleRun", Path.Combine(schema, "RunDatabase.sql"));
            DatabaseSetup db = new DatabaseSetup(null);
            // The folder keeps a trailing separator because the printed backup path is this folder
            // with "ExampleRun.bak" appended directly.
            string folder = Path.Combine(Environment.CurrentDirectory, "backups") + Path.DirectorySeparatorChar;
            Directory.CreateDirectory(folder);

            Console.WriteLine("backup:      " + db.DatabaseBackup("ExampleRun", folder).SqlError + " -> " + folder + "ExampleRun.bak");
            Console.WriteLine("delete:      " + db.DatabaseDelete("ExampleRun").SqlError);
            Console.WriteLine("restore:     " + db.DatabaseRestore("ExampleRun", folder).SqlError);
            DataTable databases = new DataTable();
            db.GetDatabaseInfo(databases);
            foreach (DataRow row in databases.Rows)
                Console.WriteLine("database:    " + row["DATABASE_NAME"] + " (" + row["DATABASE_SIZE"] + " KB)");
            Console.WriteLine("force-drop:  " + db.DatabaseBatchDelete("ExampleRun").SqlError);
        }

        /// <summary>Creates the database from its schema unless it exists.</summary>
        static void Create(string database, string schemaFile)
        {
            using (SqlConnection connection = new SqlConnection(@"Data Source=.\SQLEXPRESS;Integrated Security=True"))
            {
                connection.Open();
                try
                {
                    new SqlCommand("CREATE DATABASE [" + database + "]", connection).ExecuteNonQuery();
                }
                catch (SqlException ex)
                {
                    // SQL Server error 1801 means the database already exists, so it is left as it
                    // is and its schema script is not run again.
                    if (ex.Number == 1801) return;
                    throw;
                }
                // Switches to the new database so the schema script creates its tables there and
                // not in the connection's default database.
                connection.ChangeDatabase(database);
                new SqlCommand(File.ReadAllText(schemaFile), connection).ExecuteNonQuery();
            }
        }
    }
}
