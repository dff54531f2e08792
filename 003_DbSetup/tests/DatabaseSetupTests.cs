/*
 * xUnit tests of DatabaseSetup against the SQL Server that the StandIn fixture starts once for the
 * class. Each test that needs a run database makes a fresh one with NewRun, built through
 * StandIn.Execute from the RunDatabase schema, so tests share only the RecipeDatabase and no run
 * rows. Databases and Rows wrap listing and reading, and they fail the test at once unless those
 * calls report Success. The facts check backup and restore, delete, batch delete, the loop and
 * equipment round trip with a foreign-key refusal, and the inactive-loop filter.
 */
using System;
using System.Collections;
using System.Data;
using System.IO;
using System.Linq;
using DbSetup;
using Xunit;

namespace DbSetupTests
{
    public class DatabaseSetupTests : IClassFixture<StandIn>
    {
        private const SqlInformation.SqlExceptionType Success = SqlInformation.SqlExceptionType.Success;
        private readonly DatabaseSetup db = new DatabaseSetup(null);

        private static string NewRun()
        {
            // Eight hex digits of a new GUID give each run an eleven-character name that another
            // test will not reuse.
            string name = "Run" + Guid.NewGuid().ToString("N").Substring(0, 8);
            // Built through StandIn rather than DatabaseSetup, so a failing call under test cannot
            // break the setup.
            StandIn.Execute("master", "CREATE DATABASE [" + name + "]");
            StandIn.Execute(name, StandIn.Schema("RunDatabase"));
            return name;
        }

        private string[] Databases()
        {
            DataTable dataTable = new DataTable();
            Assert.Equal(Success, db.GetDatabaseInfo(dataTable).SqlError);
            return dataTable.Rows.Cast<DataRow>().Select(row => (string)row["DATABASE_NAME"]).ToArray();
        }

        private DataTable Rows(string database, string table)
        {
            DataTable dataTable = new DataTable();
            Assert.Equal(Success, db.GetDb(dataTable, database, table).SqlError);
            return dataTable;
        }

        [Fact]
        public void BackupThenRestoreBringsTheRowsBack()
        {
            string run = NewRun();
            // The folder ends in "/" because the test looks for the backup as folder + run +
            // ".bak", joined without a separator.
            string folder = Path.Combine(Environment.CurrentDirectory, "backups") + "/";
            Directory.CreateDirectory(folder);
            db.AddDb(new Equipment { EquipmentName = "Ctrl_1", OPCServerName = "Quavovex.UC.1" }, run, "Equipment");
            Assert.Equal(Success, db.DatabaseBackup(run, folder).SqlError);
            Assert.True(File.Exists(folder + run + ".bak"));

            // Added after the backup, so the restore below must take it away again and leave only
            // Ctrl_1.
            db.AddDb(new Equipment { EquipmentName = "Ctrl_2", OPCServerName = "Quavovex.UC.1" }, run, "Equipment");
            Assert.Equal(Success, db.DatabaseRestore(run, folder).SqlError);
            Assert.Equal(new[] { "Ctrl_1" }, Rows(run, "Equipment").Rows.Cast<DataRow>().Select(row => (string)row["EquipmentName"]));

            // Restoring after a delete must bring back the whole database, not only overwrite an
            // existing one.
            Assert.Equal(Success, db.DatabaseDelete(run).SqlError);
            Assert.Equal(Success, db.DatabaseRestore(run, folder).SqlError);
            Assert.Equal(1, Rows(run, "Equipment").Rows.Count);
            // A database with no .bak file in the folder must fail and come back as Others.
            Assert.Equal(SqlInformation.SqlExceptionType.Others, db.DatabaseRestore("Missing" + run, folder).SqlError);
        }

        [Fact]
        public void DeleteTakesTheDatabaseOffTheList()
        {
            string run = NewRun();
            Assert.Contains(run, Databases());
            Assert.Equal(Success, db.DatabaseDelete(run).SqlError);
            Assert.DoesNotContain(run, Databases());
        }

        [Fact]
        public void BatchDeleteDropsARunDatabase()
        {
            string run = NewRun();
            Assert.Equal(Success, db.DatabaseBatchDelete(run).SqlError);
            Assert.DoesNotContain(run, Databases());
            // A second force-drop of the database that is already gone must report an error
            // message.
            Assert.NotNull(db.DatabaseBatchDelete(run).ExceptionMessage);
        }

        [Fact]
        public void LoopAndEquipmentRoundTripAndAReferencedLoopStays()
        {
            string recipeName = "Recipe" + Guid.NewGuid().ToString("N").Substring(0, 8);
            // A unique name lets Single pick this recipe out of any others that the shared
            // RecipeDatabase already holds.
            StandIn.Execute("RecipeDatabase", "INSERT INTO Recipe (RecipeName) VALUES ('" + recipeName + "')");
            ArrayList recipes = new ArrayList();
            Assert.Equal(Success, db.GetDb(recipes, "RecipeDatabase", "Recipe").SqlError);
            // RecipeID comes back as a decimal, and the int is what GetDb by recipe takes.
            int recipeID = (int)recipes.Cast<Recipe>().Single(recipe => recipe.RecipeName == recipeName).RecipeID;

            Assert.Equal(1, db.AddDb(new Equipment { EquipmentName = "Ctrl_3", OPCServerName = "Quavovex.UC.1", RecipeID = recipeID }, "RecipeDatabase", "Equipment").NumberofRowsEffected);
            DataTable equipment = new DataTable();
            db.GetDb(recipeID, equipment, "RecipeDatabase", "Equipment");
            Assert.Equal("Quavovex.UC.1", equipment.Rows[0]["OPCServer"]);

            Loops loop = new Loops { LoopName = "Temp", OPCServerTagPV = "Ctrl_3.Temp.PV", EquipmentID = Convert.ToDecimal(equipment.Rows[0]["EquipmentID"]), RecipeID = recipeID, InitialSetpoint = 37.5f };
            Assert.Equal(Success, db.AddDb(loop, "RecipeDatabase", "Loops").SqlError);
            DataTable loops = new DataTable();
            db.GetDb(recipeID, loops, "RecipeDatabase", "Loops");
            Assert.Equal("Ctrl_3.Temp.PV", loops.Rows[0]["OPCServerTagIDPV"]);
            // Assert.Equal compares boxed values here, so it holds only if the column comes back
            // as a float equal to 37.5, which binary represents exactly.
            Assert.Equal(37.5f, loops.Rows[0]["InitialSetpoint"]);

            loop.LoopID = Convert.ToDecimal(loops.Rows[0]["LoopID"]);
            loop.AliasName = "Temp_C3";
            // UpdateDb writes every column, so the loop still carries its EquipmentID and
            // RecipeID, and exactly one row must change.
            Assert.Equal(1, db.UpdateDb(loop, "RecipeDatabase", "Loops").NumberofRowsEffected);
            loops = new DataTable();
            db.GetDb(recipeID, loops, "RecipeDatabase", "Loops");
            Assert.Equal("Temp_C3", loops.Rows[0]["AliasName"]);

            // A Program row that names the loop in LoopID1 makes the delete conflict with a
            // foreign key, as the next asserts expect.
            StandIn.Execute("RecipeDatabase", "INSERT INTO Program (ProgramViewName, LoopID1, RecipeID) VALUES ('View', " + loop.LoopID + ", " + recipeID + ")");
            SqlInformation refused = db.DeleteDb(loop, "RecipeDatabase", "Loops");
            Assert.NotNull(refused.ExceptionMessage);
            Assert.Equal(SqlInformation.SqlExceptionType.ForeignKeyViolation, refused.SqlError);
            StandIn.Execute("RecipeDatabase", "DELETE FROM Program WHERE LoopID1 = " + loop.LoopID);
            // With the reference gone, the delete succeeds, which shows as no ExceptionMessage.
            Assert.Null(db.DeleteDb(loop, "RecipeDatabase", "Loops").ExceptionMessage);
            loops = new DataTable();
            db.GetDb(recipeID, loops, "RecipeDatabase", "Loops");
            Assert.Equal(0, loops.Rows.Count);
        }

        [Fact]
        public void GetDbFalseLeavesOutAnInactiveLoop()
        {
            string run = NewRun();
            db.AddDb(new Equipment { EquipmentName = "Ctrl_4", OPCServerName = "Quavovex.UC.1" }, run, "Equipment");
            decimal equipmentID = Convert.ToDecimal(Rows(run, "Equipment").Rows[0]["EquipmentID"]);
            db.AddDb(new Loops { LoopName = "Temp", EquipmentID = equipmentID }, run, "Loops");
            db.AddDb(new Loops { LoopName = "pH", EquipmentID = equipmentID }, run, "Loops");
            // Rows[1] is taken to be the second inserted loop, pH, and the update changes only
            // InActive from the inserted values.
            Loops removed = new Loops { LoopID = Convert.ToDecimal(Rows(run, "Loops").Rows[1]["LoopID"]), LoopName = "pH", EquipmentID = equipmentID, InActive = true };
            db.UpdateDb(removed, run, "Loops");

            DataTable active = new DataTable(), all = new DataTable();
            // false drops the inactive pH loop from the Loops table, and true returns both loops.
            db.GetDb(false, active, run, "Loops");
            db.GetDb(true, all, run, "Loops");
            Assert.Equal(new[] { "Temp" }, active.Rows.Cast<DataRow>().Select(row => (string)row["LoopName"]));
            Assert.Equal(2, all.Rows.Count);
        }
    }
}
