using System;
using System.IO;
using System.Linq;
using GarveTix.Tasks;
using Newtonsoft.Json.Linq;
using Xunit;

namespace GarveTix.Tests
{
    public class DatabaseTests
    {
        private static readonly global::Tasks.Base.Trigger Every5 = new global::Tasks.Base.Trigger(TimeSpan.FromMinutes(5));

        [Fact]
        public void ProcessNewDataIntoDatabase_creates_the_table_inserts_a_new_foid_and_updates_a_known_one()
        {
            string featClass = "Valve" + Guid.NewGuid().ToString("N").Substring(0, 8);
            var db = Db.Handler();
            using (var web = new Web(new JArray(Web.Record("V-1", featClass, "2026-12-01T09:30:00", new JObject { ["Size"] = "100" }))))
            {
                string folder = Settings.NewFolder();
                Settings.Set("FeatClass", featClass, "ExportFolder", folder);
                new ProcessNewDataIntoDatabase(Every5, new FileInfo(folder + "t.log")).Execute();
                File.WriteAllText(web.Folder + "records.json", new JArray(
                    Web.Record("V-1", featClass, "2026-12-01T10:30:00", new JObject { ["Size"] = "Ø150" }),
                    Web.Record("V-2", featClass, "2026-12-01T11:30:00", new JObject { ["Size"] = "200" })).ToString());

                new ProcessNewDataIntoDatabase(Every5, new FileInfo(folder + "t.log")).Execute();

                var rows = Db.Rows(db, "SELECT [id], [foid], [size], [created], [modified] FROM [" + featClass + "] ORDER BY [id]");
                Assert.Equal(new[] { "1:V-1:Ø150", "2:V-2:200" }, rows.Select(r => r["id"] + ":" + r["foid"] + ":" + r["size"]));
                Assert.Equal(new DateTime(2026, 12, 1, 10, 30, 0), (DateTime)rows[0]["modified"]);
                Assert.Single(Db.Rows(db, "SELECT [LastUpdate] FROM [" + featClass + "_LastUpdate]"));
                Assert.Equal("01/Dec/2026 11:30:00.0000000", File.ReadAllText(folder + "DatabaseLastImported.txt"));
            }
        }

        [Fact]
        public void AssignJobsFromDatabase_sends_the_unscheduled_rows_of_the_company_and_stamps_them()
        {
            var db = Db.Fresh();
            db.ExecuteSQLReturnBool("INSERT INTO [NewMeterReading] ([Company], [MeterNumber], [Address], [Sched]) VALUES ('Acme', 'M-1', '1 High St, Town', NULL), ('Acme', 'M-0', 'Old', GETDATE()), ('Other', 'M-2', 'Low St', NULL)");
            using (var web = new Web(new JArray()))
            {
                string folder = Settings.NewFolder();
                Settings.Set("MasterConsolePath", Settings.NewFolder(), "PortalServer", web.Url + "/api");
                new AssignJobsFromDatabase(Every5, new FileInfo(folder + "t.log")).Execute();
                Assert.Equal(2, Db.Rows(db, "SELECT [id] FROM [NewMeterReading] WHERE [Sched] IS NULL").Count);
                Settings.Set("MasterConsolePath", folder, "PortalServer", web.Url);

                new AssignJobsFromDatabase(Every5, new FileInfo(folder + "t.log")).Execute();

                string csv = Directory.GetFiles(folder + "Tordavel Daldarix/Assignments", "*.csv").Single();
                Assert.Equal(new[] { "id,Company,MeterNumber,Address,Sched", "1,Acme,M-1,\"1 High St, Town\"," }, File.ReadAllLines(csv));
                Assert.Equal(File.ReadAllText(csv), File.ReadAllText(web.Uploaded(Path.GetFileName(csv))));
                Assert.Empty(Db.Rows(db, "SELECT [id] FROM [NewMeterReading] WHERE [Sched] IS NULL"));
            }
        }

        [Fact]
        public void TotalStationMonitor_writes_and_uploads_a_point_per_row_of_its_query()
        {
            var db = Db.Fresh();
            db.ExecuteSQLReturnBool("INSERT INTO [TotalStationReading] VALUES (7, 'SiteA', 3, 'P1', 0.1, 0.2, 0.3, 1000.5, 2000.25, 50, '2026-12-01 10:00', '2026-12-01 11:00'), " +
                "(8, 'SiteA', 4, 'P2', 0, 0, 0, 1010, 2010, 51, '2026-12-01 10:00', '2026-12-01 11:00')");
            using (var web = new Web(new JArray()))
            {
                string folder = Settings.NewFolder();
                Settings.Set("JFLExportFolder", folder, "TotalStationQuery", "TotalStation.sql");

                new TotalStationMonitor(Every5, new FileInfo(folder + "t.log")).Execute();

                string jfl = Directory.GetFiles(folder, "*.jfl").Single();
                string[] lines = File.ReadAllLines(jfl);
                Assert.Equal(3, lines.Length);
                Assert.Contains("_GEOM:\"POINT(2000.25 1000.5 50)\"", lines[1]);
                Assert.Contains("MinLogTime:\"01/Dec/2026 10:00:00\"", lines[1]);
                Assert.Contains("m_StationName:\"P2\"", lines[2]);
                Assert.Equal(File.ReadAllText(jfl), File.ReadAllText(web.Uploaded(Path.GetFileName(jfl))));
            }
        }

        [Fact]
        public void A_failing_statement_gives_false()
        {
            Assert.False(Db.Handler().ExecuteSQLReturnBool("SELECT * FROM [NoSuchTable]"));
        }
    }
}
