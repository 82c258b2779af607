using System;
using System.IO;
using System.Linq;
using GarveTix.Models;
using Microsoft.Data.Sqlite;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Xunit;

namespace GarveTix.Tests
{
    public class WebJobsTests
    {
        private static JArray Valves()
        {
            return new JArray(Web.Record("V-1", "Valve", "2026-12-01T09:30:00", new JObject { ["Size"] = "Ø100", ["Photo"] = "valve1.jpg", ["Sketch"] = "valve1.jpg" }),
                Web.Record("V-2", "Valve", "2026-12-01T10:30:00", new JObject { ["Size"] = "150", ["Photo"] = "" }),
                Web.Record("P-1", "Pipe", "2026-12-01T11:30:00", new JObject { ["Size"] = "20" }));
        }

        private static void Run(string task, string folder)
        {
            Program.RunDueTasks(Program.CreateTasks(task, 5, new FileInfo(folder + "t.log")), DateTime.Now);
        }

        [Theory]
        [InlineData("ProcessNewDataIntoJson", "JSONExportFolder", "*.json", "FileLastImported.txt", "\"foid\":\"V-1\",\"featclass\":\"Valve\",\"company\":\"Acme\",\"geom\":\"POINT(2010 2010)\",\"jobname\":\"Job1\",\"created\":\"2026-12-01T09:00:00\",\"modified\":\"2026-12-01T09:30:00\",\"json\":{\"Size\":\"Ø100\",\"Photo\":\"valve1.jpg\",\"Sketch\":\"valve1.jpg\"}}", 0)]
        [InlineData("ProcessNewDataIntoCSV", "CSVExportFolder", "*.csv", "CSVLastImported.txt", "V-1,Valve,Acme,POINT(2010 2010),Job1,01/12/2026 09:00:00,01/12/2026 09:30:00,Ø100,valve1.jpg,valve1.jpg", 2)]
        [InlineData("ProcessNewDataIntoJFL", "JFLExportFolder", "*.jfl", "JFLLastImported.txt", "{_CLASS:\"Valve\",_FOID:\"V-1\",_GEOM:\"POINT(2010 2010)\",Size:\"Ø100\",Photo:\"valve1.jpg\",Sketch:\"valve1.jpg\"}", 2)]
        [InlineData("ProcessNewDataIntoESRI", "ESRIExportFolder", "*.jfl", "ESRILastImported.txt", "{_CLASS:\"Valve\",_FOID:\"V-1\",_GEOM:\"POINT(2010 2010)\",Size:\"Ø100\"", 0)]
        [InlineData("ProcessNewDataIntoSqlLite", "ESRIExportFolder", "*.jfl", "SqlLiteLastImported.txt", "{_CLASS:\"Valve\",_FOID:\"V-1\",_GEOM:\"POINT(2010 2010)\",Size:\"Ø100\"", 0)]
        public void A_data_task_writes_the_new_records_of_its_class_and_asks_from_the_last_one_next_time(string task, string folderKey, string pattern, string stampFile, string expected, int downloads)
        {
            using (var web = new Web(Valves()))
            {
                string folder = Settings.NewFolder();
                Settings.Set(folderKey, folder, "FeatClass", "Valve", "DownloadImages", "true", "DownloaderQueue", folder + "queue/", "IntergrationDatabase", folder + "field.db");

                Run(task, folder);
                Run(task, folder);
                Directory.CreateDirectory(folder + "queue");

                string[] files = Directory.GetFiles(folder, pattern);
                Assert.Equal(2, files.Length);
                Assert.Contains(files, f => File.ReadAllText(f).Contains(expected));
                Assert.Equal("01/Dec/2026 10:30:00.0000000", File.ReadAllText(folder + stampFile));
                string[] drfs = Directory.GetFiles(folder + "queue", "*.drf");
                Assert.Equal(downloads, drfs.Length);
                Assert.All(drfs, d => Assert.Equal(web.Url + "/store/Acme/valve1.jpg", JsonConvert.DeserializeObject<DownloadRequest>(File.ReadAllText(d)).Source));
            }
        }

        [Theory]
        [InlineData("ProcessNewDataIntoESRI", "ESRILastImported.txt")]
        [InlineData("ProcessNewDataIntoSqlLite", "SqlLiteLastImported.txt")]
        public void A_record_that_fails_is_asked_for_again_next_time(string task, string stampFile)
        {
            JArray records = Valves();
            records[1]["json"] = null;
            using (new Web(records))
            {
                string folder = Settings.NewFolder();
                Settings.Set("ESRIExportFolder", folder, "FeatClass", "Valve", "IntergrationDatabase", folder + "field.db");

                Run(task, folder);

                Assert.Equal("01/Dec/2026 09:30:00.0000000", File.ReadAllText(folder + stampFile));
            }
        }

        [Fact]
        public void ProcessNewDataIntoSqlLite_loads_the_records_into_the_SQLite_file()
        {
            using (new Web(Valves()))
            {
                string folder = Settings.NewFolder();
                Settings.Set("ESRIExportFolder", folder, "FeatClass", "Valve", "IntergrationDatabase", folder + "field.db");

                Run("ProcessNewDataIntoSqlLite", folder);

                using (var con = new SqliteConnection("Data Source=" + folder + "field.db"))
                {
                    con.Open();
                    var cmd = con.CreateCommand();
                    cmd.CommandText = "SELECT group_concat(_FOID || ':' || Size) FROM (SELECT * FROM Valve ORDER BY _FOID)";
                    Assert.Equal("V-1:Ø100,V-2:150", cmd.ExecuteScalar());
                }
            }
        }
    }
}
