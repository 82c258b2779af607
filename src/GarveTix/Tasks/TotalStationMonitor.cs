/*
 * Runs each configured SQL query through SQLServerHandler, which returns the rows as JSON text,
 * then builds a .jfl text from one header record and one asset record per row. Each text is
 * written to JFLExportFolder and posted, base64-encoded, to the integration server. Queries run in
 * list order and share only configuration. An exception in any step ends the whole run, but files
 * and uploads from earlier queries remain.
 */
using System;
using System.Text;
using Tasks.Base;
using System.IO;
using DAL;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.Configuration;
using System.Net;
using System.Collections.Specialized;
using System.Diagnostics;

namespace GarveTix.Tasks
{
    /// <summary>
    /// Runs each configured query against the integration database, then writes the rows as a .jfl
    /// file and uploads it to the integration server.
    /// </summary>
    public class TotalStationMonitor : TaskBase
    {        
        /// <summary>
        /// The upload path, which starts with a slash, is joined to this value by plain
        /// concatenation.
        /// </summary>
        readonly string integrationServer = ConfigurationManager.AppSettings["IntegrationServer"];
        /// <summary>
        /// Used as the connection string for each query's handler.
        /// </summary>
        readonly string intergrationDatabase = ConfigurationManager.AppSettings["IntergrationDatabase"];        
        public TotalStationMonitor(Trigger trigger, FileInfo logFile)
            : base("TotalStation Monitoring", "Performs TotalStation monitoring.", trigger, logFile)
        {
            Log.Info("Performs the TotalStation monitoring.");
            Log.Debug(String.Format("Parameter 'trigger' is '{0}'", trigger.ToString()));
        }
        public override void Execute()
        {
            Log.Info("Started TotalStation monitoring");
            var executionwatch = new Stopwatch();
            executionwatch.Start();
            try
            {                

                // If the setting is missing, Split throws and the outer catch logs it, so nothing
                // runs. Names are not trimmed, so "a.sql, b.sql" looks for " b.sql".
                string querystring = ConfigurationManager.AppSettings["TotalStationQuery"];
                // TotalStationQuery is a comma-separated list of file names in the Queries folder
                // under the working directory. An exception on any one query stops the rest of the
                // queries too.
                string[] querynames = querystring.Split(',');
                foreach (string queryname in querynames)
                {
                    Log.Info("Reading query file " + queryname);
                    // The path is built with backslashes, so it assumes Windows separators.
                    var query = File.ReadAllText(Directory.GetCurrentDirectory() + "\\Queries\\" + queryname);
                    Log.Info("Query to use " + query);
                    Log.Info("Finished reading query file");

                    Log.Info("Querying database");
                    // A new handler is made for each query, so no connection state is shared
                    // between queries.
                    SQLServerHandler sqlServerHandler = new SQLServerHandler();
                    Log.Info("Using the configured integration database connection");
                    sqlServerHandler.ConnectionString = intergrationDatabase;
                    var jsonresults = sqlServerHandler.ExecuteSQLReturnJson(query);
                    Log.Info("data retrieved " + jsonresults);
                    Log.Info("Finished querying database");

                    // A null or empty result skips both the file and the upload for this query
                    // only.
                    if (jsonresults != null && jsonresults != "")
                    {
                        // Without a target type this yields a JToken. Iterating it below visits
                        // each row of a JSON array.
                        var retobject = JsonConvert.DeserializeObject(jsonresults);
                        var company = ConfigurationManager.AppSettings["Company"];
                        Log.Info("Creating jfl in memory");
                        Log.Info("Creating jfl header");
                        // Each record ends with "},\r\n", so the file is a run of comma-terminated
                        // records with no enclosing brackets.
                        string jflText = CreateHeader(company);
                        Log.Info("Finished creating jfl header");
                        Log.Info("Creating jfl assets");
                        foreach (var item in (JToken)retobject)
                        {
                            jflText += CreateAsset(item);
                        }
                        Log.Info("Finished creating jfl assets");
                        Log.Info("Finished creating jfl in memory");

                        Log.Info("Creating jfl file");
                        // Joined to the file name by concatenation, so the setting must end with a
                        // path separator.
                        var outputdirectory = ConfigurationManager.AppSettings["JFLExportFolder"];

                        // The GUID fragment keeps file names apart when several queries finish in
                        // the same millisecond.
                        var uniqueFileGUID = Guid.NewGuid().ToString().Substring(1, 6);
                        // The timestamp is day first, for example ddMMyyyyHHmmssfff gives 17
                        // digits.
                        var filename = "TotalStation Monitor - " + DateTime.Now.ToString("ddMMyyyyHHmmssfff") + "-" + uniqueFileGUID + ".jfl";
                        Directory.CreateDirectory(outputdirectory);
                        File.WriteAllText(outputdirectory + filename, jflText);
                        Log.Info("Finished Creating jfl file");

                        Log.Info("Uploading jfl file");

                        // The uploaded copy is UTF-8, as the local file is.
                        var data = Encoding.UTF8.GetBytes(jflText);
                        // No proxy or TLS setting is applied here, so the request uses whatever
                        // process-wide protocol is already set.
                        WebClient client = new WebClient();

                        NameValueCollection putdata = new NameValueCollection();

                        putdata.Add("filename", filename);
                        putdata.Add("file", Convert.ToBase64String(data));
                        string postcommand = integrationServer + "/tracker/uploadjflfile";
                        // The response body is ignored. An error status throws, which stops the
                        // remaining queries, although the local file is already written.
                        client.UploadValues(postcommand, putdata);

                        Log.Info("Finished uploading jfl file");
                    }
                    else
                    {
                        Log.Info("No data found");
                    }
                }
            

            }
            catch (Exception exception)
            { 
                Log.Error("Error " + exception);
            }
            finally
            {
                executionwatch.Stop();
                Log.Info("Completed the process in " + executionwatch.Elapsed);

            }
            Log.Info("Finished TotalStation monitoring");
        }
        /// <summary>
        /// Unlike the GKA variant, this header splits the date and the time into separate fields.
        /// </summary>
        private string CreateHeader(string company)
        {
            // Keys are left unquoted, so the record is JSON-like rather than strict JSON.
            string jflHeader = "{"+
                string.Format("Company:\"{0}\", Name:\"TotalStationReading\",User:\"TotalStationReader\",DateCreated:\"{1}\",TimeCreated:\"{2}\"",
                company,
                DateTime.Now.ToString("dd/MMM/yyyy"),
                DateTime.Now.ToString("HH:mm:ss")) +"},\r\n";

            return jflHeader;
        }
        /// <summary>
        /// The feature id joins site name, station id, station name and today's date, so one
        /// station gives the same id all day. kcapdate and _EDITTED take the current time, not a
        /// row value. An absent column comes back as null and formats as an empty string.
        /// MinLogTime and MaxLogTime are the exception: their explicit DateTime conversion throws
        /// when the column is absent.
        /// </summary>
        private string CreateAsset(JToken row)
        {
            try
            {
                // The geometry puts Y first, then X, then Z. The fields dH, dN and dE come
                // straight from the query columns.
                var jflAsset = "{"+string.Format("_CLASS:\"TotalStationReading\",_FOID:\"{0}\", _STYLE:\"Green,4,0\", _GEOM:\"POINT({11} {10} {12})\", kcapdate:\"{1}\", _EDITTED: \"{2}\", StationID:\"{3}\", m_SiteName:\"{4}\", m_StationId:\"{5}\", m_StationName:\"{6}\", dH:\"{7}\",dN:\"{8}\", dE:\"{9}\", X:\"{10}\", Y:\"{11}\", Z:\"{12}\", MinLogTime:\"{13}\", MaxLogTime:\"{14}\"",
               string.Format("{0}-{1}-{2}-{3}", row["m_SiteName"], row["m_StationId"], row["m_StationName"], DateTime.Now.ToString("yyyyMMdd")),
               DateTime.Now.ToString("dd/MMM/yyyy HH:mm:ss"),
               DateTime.Now.ToString("dd/MMM/yyyy HH:mm:ss"),
               row["StationID"],
               row["m_SiteName"],
               row["m_StationId"],
               row["m_StationName"],
               row["dH"],
               row["dN"],
               row["dE"],
               row["X"],
               row["Y"],
               row["Z"],
               ((DateTime)row["MinLogTime"]).ToString("dd/MMM/yyyy HH:mm:ss"),
               ((DateTime)row["MaxLogTime"]).ToString("dd/MMM/yyyy HH:mm:ss")) + "},\r\n";



                return jflAsset;

            }
            catch (Exception exception)
            {
                // The exception goes back to Execute's catch, which ends the run for all remaining
                // queries.
                throw exception;
            }

        }        
    }
}
