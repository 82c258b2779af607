using System;
using System.IO;
using System.IO.Compression;
using System.Linq;
using GarveTix.Models;
using GarveTix.Tasks;
using Microsoft.Data.Sqlite;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Xunit;

namespace GarveTix.Tests
{
    public class ConsoleAndDownloaderTests
    {
        private static readonly global::Tasks.Base.Trigger Every5 = new global::Tasks.Base.Trigger(TimeSpan.FromMinutes(5));

        [Fact]
        public void ProcessNewDataIntoConsole_does_configs_jfls_requests_photo_moves_and_maps()
        {
            using (var web = new Web(new JArray()))
            {
                string folder = Settings.NewFolder();
                Directory.CreateDirectory(web.Folder + "ConsoleConfigs");
                File.WriteAllText(web.Folder + "ConsoleConfigs/console.cfg", "Layers:\"Valve\"");
                foreach (string sub in new[] { "JFL", "Req", "Photos", "JPGMoveQueue", "Final" }) Directory.CreateDirectory(folder + sub);
                File.WriteAllText(folder + "JFL/a.JFL", "{_CLASS:\"Valve\",_FOID:\"V-1\",Size:\"100\"}");
                File.WriteAllLines(folder + "Req/r.REQ", new[] { "{USER:\"ann\",TASKNAME:\"Valves\"}", "{_CLASS:\"Valve\",_FOID:\"V-1\"}" });
                File.WriteAllText(folder + "Photos/p.jpg", "photo");
                File.WriteAllText(folder + "JPGMoveQueue/m.MVE", "p.jpg," + folder + "Final/p.jpg");
                string maps = Path.Combine(welsaRio.GeneralFunctions.GetTempFolder(), "maps");
                Directory.CreateDirectory(maps);
                File.WriteAllText(Path.Combine(maps, "Streets.JFL"), "{_CLASS:\"Road\",_FOID:\"1\",_GEOM:\"LINESTRING(2000 2000,2050 2050)\"}");
                Settings.Set("CONSOLEExportFolder", folder + "Console/", "JFLExportFolder", folder + "JFL/", "DownloaderLocation", folder + "Photos/",
                    "AssignJobsFolder", folder + "Req/", "IntergrationDatabase", "console.db");

                new ProcessNewDataIntoConsole(Every5, new FileInfo(folder + "t.log")).Execute();

                using (ZipArchive zip = ZipFile.OpenRead(folder + "Console/ConsoleConfigs.zip"))
                    Assert.Equal("console.cfg", zip.Entries.Single().FullName);
                using (var con = new SqliteConnection("Data Source=" + folder + "Console/console.db"))
                {
                    con.Open();
                    var cmd = con.CreateCommand();
                    cmd.CommandText = "SELECT Size FROM Valve WHERE _FOID = 'V-1'";
                    Assert.Equal("100", cmd.ExecuteScalar());
                }
                string uploaded = File.ReadAllText(web.Uploaded("MasterConsoleData/Acme Daldarix/TransferQueue/HTTPOutbox/ann/Valves.JFL"));
                Assert.StartsWith("{Company:\"Acme\", Name:\"Valves\",User:\"ann\"", uploaded);
                Assert.Equal(new[] { "r", "Valves" }, Directory.GetFiles(folder + "Req/Completed").Select(f => Path.GetFileName(f).Split('-')[0]).OrderBy(n => n));
                Assert.Empty(Directory.GetFiles(folder + "Req"));
                Assert.Equal("photo", File.ReadAllText(folder + "Final/p.jpg"));
                Assert.True(File.Exists(folder + "Photos/p.jpg"));
                Assert.True(File.Exists(web.Uploaded("MasterConsoleData/Acme Daldarix/TransferQueue/HTTPOutbox/GlobalSync/Streets.zip")));
                Assert.Empty(Directory.GetFiles(maps));

                new ProcessNewDataIntoConsole(Every5, new FileInfo(folder + "t.log")).Execute();

                Assert.False(File.Exists(folder + "Photos/p.jpg"));
                Assert.False(File.Exists(folder + "JPGMoveQueue/m.MVE"));

                var third = System.Threading.Tasks.Task.Run(() => new ProcessNewDataIntoConsole(Every5, new FileInfo(folder + "t.log")).Execute());
                Assert.True(third.Wait(TimeSpan.FromSeconds(30)), "the third run hangs: a config download's response is left open");
            }
        }

        private static void Request(string queue, string name, DownloadRequest drf)
        {
            File.WriteAllText(queue + name, JsonConvert.SerializeObject(drf));
        }

        private static DownloadRequest Read(string file)
        {
            return JsonConvert.DeserializeObject<DownloadRequest>(File.ReadAllText(file));
        }

        [Fact]
        public void Downloader_fetches_requests_fails_them_at_the_tenth_attempt_and_refuses_destinations_outside()
        {
            using (var web = new Web(new JArray()))
            {
                string folder = Settings.NewFolder(), queue = folder + "queue/";
                Directory.CreateDirectory(web.Folder + "store/Acme");
                File.WriteAllText(web.Folder + "store/Acme/v.jpg", "photo");
                Directory.CreateDirectory(queue);
                Request(queue, "ok.drf", new DownloadRequest { Source = web.Url + "/store/Acme/v.jpg", Destination = "Job1/" });
                Request(queue, "missing.drf", new DownloadRequest { Source = web.Url + "/store/Acme/none.jpg", Destination = "", DownloadAttempts = 8 });
                Request(queue, "outside.drf", new DownloadRequest { Source = web.Url + "/store/Acme/v.jpg", Destination = "../" });
                string broken = "{\"Source\":\"" + web.Url + "/store/Acme/v.jpg\",\"Destination\":\"Job";
                File.WriteAllText(queue + "broken.drf", broken);
                File.WriteAllText(queue + "empty.drf", "");
                Settings.Set("DownloaderQueue", queue, "DownloaderLocation", folder + "Photos/");

                new Downloader(Every5, new FileInfo(folder + "t.log")).Execute();

                Assert.Equal("photo", File.ReadAllText(folder + "Photos/Job1/v.jpg"));
                Assert.True(File.Exists(queue + "Completed/ok.drf"));
                Assert.Equal(9, Read(queue + "missing.drf").DownloadAttempts);
                Assert.Contains("outside the downloader location", Read(queue + "outside.drf").LastError);
                Assert.False(File.Exists(folder + "v.jpg"));
                Assert.Equal(broken, File.ReadAllText(queue + "broken.drf"));

                new Downloader(Every5, new FileInfo(folder + "t.log")).Execute();

                Assert.False(File.Exists(queue + "missing.drf"));
                Assert.Equal(0, Read(queue + "Failed/missing.drf").DownloadAttempts);
            }
        }

        [Fact]
        public void Downloader_skips_the_batch_while_paused()
        {
            string folder = Settings.NewFolder(), queue = folder + "queue/";
            Directory.CreateDirectory(queue);
            Request(queue, "a.drf", new DownloadRequest { Source = "http://127.0.0.1:1/none.jpg", Destination = "" });
            File.WriteAllText(queue + "~pause.txt", "");
            Settings.Set("DownloaderQueue", queue, "DownloaderLocation", folder + "Photos/");

            new Downloader(Every5, new FileInfo(folder + "t.log")).Execute();

            Assert.Equal(0, Read(queue + "a.drf").DownloadAttempts);
        }
    }
}
