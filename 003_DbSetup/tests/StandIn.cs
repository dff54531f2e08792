using System;
using System.Configuration;
using System.Data.SqlClient;
using System.Diagnostics;
using System.IO;
using System.Text.RegularExpressions;

namespace DbSetupTests
{
    /// <summary>
    /// Starts the SQL Server stand-in (stubs/sqlserver/start.sh) on port 14331 with a fresh data
    /// folder and the RecipeDatabase, and stops it after the tests. The tests run in the stand-in's
    /// root folder, where the Windows paths of backups land for both sides. DbSetup's connection
    /// setting is pointed at it here: Mono reads no config file for settings in the test's domain.
    /// </summary>
    public class StandIn : IDisposable
    {
        public const string Port = "14331";
        private readonly int pid;

        public StandIn()
        {
            string root = Path.Combine(Path.GetTempPath(), "dbsetup-tests-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(root);
            Environment.CurrentDirectory = root;
            string dir = AppDomain.CurrentDomain.BaseDirectory;
            while (!File.Exists(Path.Combine(dir, "stubs", "sqlserver", "start.sh")))
                dir = Path.GetDirectoryName(dir);
            ProcessStartInfo info = new ProcessStartInfo("bash", "\"" + Path.Combine(dir, "stubs", "sqlserver", "start.sh") + "\" " + Port + " SQLEXPRESS");
            info.UseShellExecute = false;
            info.RedirectStandardOutput = true;
            info.WorkingDirectory = root;
            info.EnvironmentVariables["SQLSTANDIN_DATA"] = Path.Combine(root, "data");
            info.EnvironmentVariables["SQLSTANDIN_BROWSER_PORT"] = "0";
            using (Process process = Process.Start(info))
            {
                Match started = Regex.Match(process.StandardOutput.ReadToEnd(), @"pid (\d+)");
                process.WaitForExit();
                if (started.Success)
                    pid = int.Parse(started.Groups[1].Value);
            }
            ApplicationSettingsBase settings = (ApplicationSettingsBase)typeof(DbSetup.DatabaseSetup).Assembly.GetType("DbSetup.Properties.Settings").GetProperty("Default").GetValue(null);
            settings["RecipeDatabaseConnectionString"] = "Data Source=127.0.0.1," + Port + ";Initial Catalog=RecipeDatabase;Integrated Security=True";
            try
            {
                Execute("master", "CREATE DATABASE RecipeDatabase");
                Execute("RecipeDatabase", Schema("RecipeDatabase"));
            }
            catch (SqlException ex)
            {
                if (ex.Number != 1801) throw;
            }
        }

        public static string Schema(string name)
        {
            return File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Schema", name + ".sql"));
        }

        public static void Execute(string database, string sql)
        {
            using (SqlConnection connection = new SqlConnection("Data Source=127.0.0.1," + Port + ";Integrated Security=True;database=" + database))
            {
                connection.Open();
                new SqlCommand(sql, connection).ExecuteNonQuery();
            }
        }

        public void Dispose()
        {
            if (pid > 0)
                Process.GetProcessById(pid).Kill();
        }
    }
}
