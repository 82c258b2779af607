using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using DAL;
using Newtonsoft.Json.Linq;

namespace GarveTix.Tests
{
    /// <summary>
    /// The integration database on the local PostgreSQL, through the SQL Server stand-in.
    /// </summary>
    public static class Db
    {
        public const string Connection = "Host=127.0.0.1;Username=garvetix;Password=garvetix;Database=garvetix";

        public static SQLServerHandler Handler()
        {
            Settings.Set("IntegrationProvider", "SqlServerStandIn", "IntergrationDatabase", Connection);
            return new SQLServerHandler { ConnectionString = Connection };
        }

        /// <summary>
        /// Creates the shipped tables anew.
        /// </summary>
        public static SQLServerHandler Fresh()
        {
            SQLServerHandler db = Handler();
            db.ExecuteSQLReturnBool("DROP TABLE IF EXISTS [NewMeterReading], [TotalStationReading]");
            if (!db.ExecuteSQLReturnBool(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Sql", "Integration.sql"))))
                throw new InvalidOperationException("Sql/Integration.sql failed");
            return db;
        }

        public static JArray Rows(SQLServerHandler db, string sql)
        {
            string json = db.ExecuteSQLReturnJson(sql);
            return json == "" ? new JArray() : JArray.Parse(json);
        }
    }

    /// <summary>
    /// The integration web server stand-in, started in-process on a free port with a fresh data
    /// folder, and the settings that point the tasks at it.
    /// </summary>
    public sealed class Web : IDisposable
    {
        public readonly string Folder = Settings.NewFolder();
        public readonly string Url;
        private readonly IntegrationServer.Server server;

        public Web(JArray records)
        {
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            int port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            Url = "http://127.0.0.1:" + port;
            File.WriteAllText(Folder + "account.json", "{\"username\":\"u\",\"password\":\"p&+1\"}");
            File.WriteAllText(Folder + "records.json", records.ToString());
            server = new IntegrationServer.Server(port, Folder);
            server.Start();
            Settings.Set("IntegrationServer", Url, "PortalServer", Url, "FileStoreServer", Url, "Username", "u", "Password", "p&+1", "Company", "Acme");
        }

        public static JObject Record(string foid, string featClass, string modified, JObject json)
        {
            return new JObject { ["foid"] = foid, ["featclass"] = featClass, ["company"] = "Acme", ["geom"] = "POINT(2010 2010)", ["jobname"] = "Job1",
                ["created"] = "2026-12-01T09:00:00", ["modified"] = modified, ["json"] = json };
        }

        public string Uploaded(string name)
        {
            return Path.Combine(Folder, "uploads", name);
        }

        public void Dispose()
        {
            server.Stop();
        }
    }
}
