/*
 * Pulls records modified since a stored checkpoint from the integration server's getdata API and
 * upserts each one into a SQL Server table named by the record's featclass. Execute flattens each
 * record into a dictionary. The first time a table is seen, it is created from that dictionary
 * together with created and modified timestamp columns and a last-update table. The table
 * definition is then read back from the database, and a lookup by company and foid decides between
 * an insert and an update of the found row. Finally, the last record's modified value is saved as
 * the checkpoint for the next run.
 */
using DAL;
using DAL.Models;
using GarveTix.Models;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using Tasks.Base;

namespace GarveTix.Tasks
{
    public class ProcessNewDataIntoDatabase : TaskBase
    {

        private readonly string integrationServer = ConfigurationManager.AppSettings["IntegrationServer"];
        private readonly string username = ConfigurationManager.AppSettings["Username"];
        private readonly string password = ConfigurationManager.AppSettings["Password"];
        private readonly string company = ConfigurationManager.AppSettings["Company"];
        private readonly string featClass = ConfigurationManager.AppSettings["FeatClass"];

        private readonly string intergrationDatabase = ConfigurationManager.AppSettings["IntergrationDatabase"];
        /// <summary>
        /// Concatenated with the checkpoint file name, so the setting must end in a path separator.
        /// </summary>
        private readonly string exportFolder = ConfigurationManager.AppSettings["ExportFolder"];

        /// <summary>
        /// Setup the task.
        /// </summary>
        public ProcessNewDataIntoDatabase(Trigger trigger, FileInfo logFile)
            : base("Process New Data Into Database", "Performs the processing of new data.", trigger, logFile)
        {
            Log.Info("Performs the processing of new data.");
            Log.Debug(string.Format("Parameter 'trigger' is '{0}'", trigger.ToString()));
        }
        /// <summary>
        /// Performs the processing of new data.
        /// </summary>


        public override void Execute()
        {
            Log.Info("Starting Assignment Processing.");
            Stopwatch stopWatch = new Stopwatch();
            stopWatch.Start();



            try

            {

                try
                {

                    // DateTime.MinValue until a checkpoint is read, so a first run requests
                    // everything. Parsing and formatting here use the thread's current culture.
                    DateTime LastImported = new DateTime();

                    Directory.CreateDirectory(exportFolder);

                    if (File.Exists(exportFolder + "DatabaseLastImported.txt"))
                    {
                        LastImported = DateTime.Parse(File.ReadAllText(exportFolder + "DatabaseLastImported.txt"));
                    }
                    else
                    {
                        // A missing checkpoint file is created with the MinValue timestamp, in the
                        // same dd/MMM/yyyy format that is parsed above.
                        File.AppendAllText(exportFolder + "DatabaseLastImported.txt", LastImported.ToString("dd/MMM/yyyy HH:mm:ss.fffffff"));
                    }


                    // Unlike the CSV task, no srid is sent. All parameters travel in the query
                    // string of a POST with an empty body.
                    string apiCall = string.Format("/api/getdata?username={0}&password={1}&company={2}&featclass={3}&startdate={4}",
                        WebUtility.UrlEncode(username),
                        WebUtility.UrlEncode(password),
                        WebUtility.UrlEncode(company),
                        WebUtility.UrlEncode(featClass),
                        LastImported.ToString("dd/MMM/yyyy HH:mm:ss.fffffff")
                        );

                    var apiAddress = this.integrationServer + apiCall;

                    Log.Info("Attempting to connect to: " + this.integrationServer + "/api/getdata");

                    var request = WebRequest.Create(apiAddress);
                    request.Method = "POST";

                    request.ContentLength = 0;
                    var response = request.GetResponse();

                    using (var sr = new StreamReader(response.GetResponseStream(), Encoding.UTF8))
                    {
                        var line = sr.ReadToEnd();
                        // An empty body, or an empty jsonData, leaves both the database and the
                        // checkpoint untouched.
                        if (line != "")
                        {

                            JObject jsonResult = (JObject)JsonConvert.DeserializeObject(line);
                            var jsonData = jsonResult["jsonData"].ToString();

                            if (jsonData != "")
                            {

                                JArray geoJsonObject = (JArray)JsonConvert.DeserializeObject(jsonData);


                                foreach (var asset in geoJsonObject)
                                {


                                    // A fresh dictionary per record maps column names to JToken
                                    // values. It drives table creation, the foid lookup and the
                                    // insert or update.
                                    Dictionary<string, object> dict = new Dictionary<string, object>();


                                    foreach (var prop in asset.Children<JProperty>())
                                    {
                                        if (prop.Name == "json")
                                        {
                                            // The json value is enumerated directly as properties
                                            // here, so it must be a JSON object rather than text.
                                            // Inner keys are lower-cased while top-level names
                                            // keep their case, and a repeated key overwrites the
                                            // earlier value. For example, an inner Foid and a
                                            // top-level foid both map to foid, and whichever comes
                                            // later wins.
                                            foreach (JProperty item in prop.Value)
                                            {
                                                if (dict.ContainsKey(item.Name.ToLower()))
                                                    dict[item.Name.ToLower()] = item.Value;
                                                else
                                                    dict.Add(item.Name.ToLower(), item.Value);
                                            }
                                        }
                                        else
                                        {
                                            if (dict.ContainsKey(prop.Name))
                                                dict[prop.Name] = prop.Value;
                                            else
                                                dict.Add(prop.Name, prop.Value);
                                        }
                                    }


                                    // This empty schema value is passed unchanged to every
                                    // SQLServerHandler call below.
                                    var table_schema = "";
                                    // Each record names its own target table. A record without
                                    // featclass throws here and ends the whole run through the
                                    // catch below.
                                    var table_name = dict["featclass"].ToString();



                                    // A new handler is built for each record, using the
                                    // IntergrationDatabase setting as its connection string.
                                    SQLServerHandler sqlServer = new SQLServerHandler();
                                    sqlServer.ConnectionString = intergrationDatabase;


                                    TableSchema schema = new TableSchema();

                                    Log.Info("Checking table exists.");

                                    // Creation happens once per feature class, with columns taken
                                    // from the current record's dictionary. The timestamp columns
                                    // are added only if the create statement reported success, and
                                    // the last-update table is created either way.
                                    if (!sqlServer.CheckTableExists(table_schema, table_name))
                                    {
                                        Log.Info("Creating table.");
                                        var createTable = schema.ColumnAsCreateTable(dict);
                                        bool result = sqlServer.ExecuteSQLReturnBool(createTable);

                                        if (result == true)
                                        {
                                            Log.Info("Adding created field.");
                                            var createTimestamp = schema.AddTimestampToColumn(table_schema, table_name, "created");
                                            result = sqlServer.ExecuteSQLReturnBool(createTimestamp);

                                            Log.Info("Adding modified field.");
                                            var modifiedTimestamp = schema.AddTimestampToColumn(table_schema, table_name, "modified");
                                            result = sqlServer.ExecuteSQLReturnBool(modifiedTimestamp);
                                        }

                                        sqlServer.CreateLastUpdateTable(table_schema, table_name);
                                    }





                                    Log.Info("Getting table schema.");

                                    // The definition is reloaded from the database rather than
                                    // kept from the create step, so inserts and updates use the
                                    // table's actual columns.
                                    schema = sqlServer.GetTableDefinition(table_schema, table_name);




                                    Log.Info("Checking if foid " + dict["foid"].ToString() + " exists.");

                                    // 0 means there is no row for this company and foid; any other
                                    // value is the existing row's id.
                                    var foundRow = sqlServer.FindFoid(table_schema, table_name, company, dict["foid"].ToString());

                                    if (foundRow == 0)
                                    {

                                        Log.Info("Inserting data into sql.");


                                        var command = schema.ColumnsAsInsert(dict);
                                        sqlServer.ExecuteSQLReturnId(command);

                                    }
                                    else
                                    {

                                        Log.Info("Updating existing data in sql.");

                                        // The found id is added under the key id, where the update
                                        // statement built from the dictionary picks it up.
                                        dict.Add("id", foundRow);

                                        var command = schema.ColumnsAsUpdate(dict);
                                        sqlServer.ExecuteSQLReturnId(command);

                                    }





                                }

                                // The checkpoint is the last element's modified value. It is the
                                // newest time only if records arrive in ascending modified order.
                                DateTime maxModified = (DateTime)geoJsonObject.LastOrDefault()["modified"];

                                File.WriteAllText(exportFolder + "DatabaseLastImported.txt", maxModified.ToString("dd/MMM/yyyy HH:mm:ss.fffffff"));

                            }
                        }

                    }


                }
                catch (Exception ex)
                {
                    // Any failure, even one part way through the array, is logged and swallowed,
                    // and the checkpoint does not advance. The next run then fetches the same
                    // records again, and the foid lookup turns the already stored ones into
                    // updates.
                    Log.Error("Error " + ex);
                }



            }
            finally

            {
                // Elapsed time is logged whether or not the run failed.
                stopWatch.Stop();
                Log.Info("Completed the process in " + stopWatch.Elapsed.ToString());
            }

            Log.Info("Finished the processing of new data.");
        }
    }
}
