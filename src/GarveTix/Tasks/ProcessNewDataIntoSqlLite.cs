/*
 * Pulls records changed since a stored timestamp from the integration server and loads each record
 * into the integration database through its own JFL file. The timestamp is kept in
 * SqlLiteLastImported.txt in the export folder. A missing file is created holding
 * DateTime.MinValue. After each record is loaded the file is overwritten with that record's
 * modified time, so a failure partway through leaves the timestamp at the last loaded record. Any
 * exception is logged and ends the run.
 */
using welsaRio;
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
    public class ProcessNewDataIntoSqlLite : TaskBase
    {
        #region Variables
        private readonly string integrationServer = System.Configuration.ConfigurationManager.AppSettings["IntegrationServer"];
        private readonly string username = System.Configuration.ConfigurationManager.AppSettings["Username"];
        private readonly string password = System.Configuration.ConfigurationManager.AppSettings["Password"];
        private readonly string company = System.Configuration.ConfigurationManager.AppSettings["Company"];
        private readonly string featClass = System.Configuration.ConfigurationManager.AppSettings["FeatClass"];
        private readonly string intergrationDatabase = System.Configuration.ConfigurationManager.AppSettings["IntergrationDatabase"];
        private readonly string exportFolder = System.Configuration.ConfigurationManager.AppSettings["ESRIExportFolder"];
        #endregion

        public ProcessNewDataIntoSqlLite(Trigger trigger, FileInfo logFile) :
            base("Process New Data Into SQL Lite", "Performs the processing of new data.", trigger, logFile)
        {
            this.Log.Info("Performs the processing of new data.");            

            this.Log.Debug($"Parameter 'trigger' is '{trigger}'");
        }

        /// <summary>
        /// Builds the header line the same way as the console task: top-level property names, with
        /// a json property expanded into the keys of its parsed object, joined by commas and ending
        /// in CRLF.
        /// </summary>
        public void WriteHeaders(string fileName, JToken assets)
        {
            string headers = "";
            foreach (JProperty property in assets.Children<JProperty>())
            {
                if (property.Name == "json")
                {
                    JObject o = (JObject)JsonConvert.DeserializeObject(property.Value.ToString());
                    foreach (KeyValuePair<string, JToken> jpair in o)
                    {
                        headers = headers + jpair.Key + ",";
                    }
                    continue;
                }

                headers = headers + property.Name + ",";
            }
            headers = headers.TrimEnd(',') + "\r\n";

            File.AppendAllText(fileName, headers);
        }

        public override void Execute()
        {            
            this.Log.Info("started the processing of new data.");

            Stopwatch stopwatch = new Stopwatch();
            stopwatch.Start();            

            try
            {
                // new DateTime() equals DateTime.MinValue, so a first run asks for everything
                // since the earliest representable time.
                DateTime startDate = new DateTime();

                Directory.CreateDirectory(exportFolder);

                // exportFolder is joined by plain concatenation, so it must end with a path
                // separator for the file to land inside it.
                if (File.Exists(exportFolder + "SqlLiteLastImported.txt"))
                    startDate = DateTime.Parse(File.ReadAllText(exportFolder + "SqlLiteLastImported.txt"));
                else
                    File.AppendAllText(exportFolder + "SqlLiteLastImported.txt", startDate.ToString("dd/MMM/yyyy HH:mm:ss.fffffff"));

                // The start date is formatted as dd/MMM/yyyy HH:mm:ss.fffffff, and the month name
                // and date separator come from the current culture. The same format is used when
                // the file is written and read.
                string apiCall = $"/api/getdata?username={WebUtility.UrlEncode(username)}&password={WebUtility.UrlEncode(password)}&company={WebUtility.UrlEncode(company)}&featclass={WebUtility.UrlEncode(featClass)}&startdate={startDate.ToString("dd/MMM/yyyy HH:mm:ss.fffffff")}";
                string apiAddress = integrationServer + apiCall;

                Log.Info("Attempting to connect to: " + integrationServer + "/api/getdata");

                WebRequest request = System.Net.WebRequest.Create(apiAddress);

                request.Method = "POST";
                request.ContentLength = 0;

                WebResponse response = request.GetResponse();

                using (StreamReader readStream = new StreamReader(response.GetResponseStream(), Encoding.UTF8))
                {

                    string readStreamAsString = readStream.ReadToEnd();

                    // An empty body ends the run quietly; otherwise the body must be an object
                    // whose jsonData property holds a JSON array as text.
                    if (readStreamAsString != "")
                    {
                        JObject jsonResult = (JObject)JsonConvert.DeserializeObject(readStreamAsString);
                        string jsonData = jsonResult["jsonData"].ToString();

                        if (jsonData != "")
                        {
                            Directory.CreateDirectory(exportFolder);

                            JArray geoJsonObject = (JArray)JsonConvert.DeserializeObject(jsonData);

                            foreach (JToken asset in geoJsonObject)
                            {
                                Log.Info("Processing foid " + asset["foid"]?.ToString() + " into JFL");
                                string guid = Guid.NewGuid().ToString().Substring(1, 6);
                                // Each record gets its own file, and the timestamp plus six GUID
                                // characters keeps names unique within one millisecond.
                                string newJFLFile = exportFolder + DateTime.Now.ToString("ddMMyyyyHHmmssfff") + " - " + guid + ".jfl";

                                string sItems = "";

                                JObject json = (JObject)JsonConvert.DeserializeObject(asset["json"].ToString());
                                foreach (KeyValuePair<string, JToken> jpair in json)
                                {
                                    // Each key of the record's json object becomes key:"value"
                                    // with the token's text as the value; for example
                                    // {"size":4,"kind":"pipe"} gives size:"4",kind:"pipe".
                                    sItems = sItems + jpair.Key + ":\"" + jpair.Value + "\",";
                                }

                                string newAsset = "";

                                // Doubled braces are literal braces in String.Format, so the
                                // result reads {_CLASS:"…",_FOID:"…",_GEOM:"…",items}.
                                newAsset = "{{" +
                                            "_CLASS:\"{0}\"," +
                                            "_FOID:\"{1}\"," +
                                            "_GEOM:\"{2}\"," +
                                            "{3}" +
                                            "}}";

                                newAsset = String.Format(newAsset, asset["featclass"], asset["foid"], asset["geom"], sItems.TrimEnd(','));

                                // Adds a comma and CRLF unless the record is the last one in the
                                // array; each file holds a single record, so this separator is the
                                // only difference between files.
                                if (asset == geoJsonObject.Last())
                                    File.AppendAllText(newJFLFile, newAsset);
                                else
                                    File.AppendAllText(newJFLFile, newAsset + ",\r\n");

                                DesktopExternalDataSource c = new DesktopExternalDataSource();
                                // The record is loaded right after its file is written and before
                                // the timestamp moves forward.
                                c.LoadExternalDBFromJFL(intergrationDatabase, newJFLFile);

                                //We now need to update our 'Service' file with the date of this record
                                DateTime dtModified = asset["modified"].Value<DateTime>();

                                // The stored time becomes the modified value of the most recently
                                // processed record, not the largest one, so the next run starts
                                // from whichever record came last in the array.
                                File.WriteAllText(exportFolder + "SqlLiteLastImported.txt", dtModified.ToString("dd/MMM/yyyy HH:mm:ss.fffffff"));
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                this.Log.Error("Error " + ex);
            }
            finally
            {
                // Runs whether or not an exception occurred, so the elapsed time is logged on
                // every run.
                stopwatch.Stop();

                this.Log.Info("Completed the process in " + stopwatch.Elapsed.ToString());
            }

            this.Log.Info("Finished the processing of new data.");
        }
    }
}
