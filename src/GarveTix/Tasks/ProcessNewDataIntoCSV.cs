/*
 * Pulls records modified since a stored checkpoint from the integration server's getdata API and
 * writes each record to its own CSV file in the CSV export folder, optionally queuing image
 * download requests. Execute reads the checkpoint text file, builds the query, posts it and parses
 * a response whose jsonData holds an array of records. For each record it calls WriteHeaders with
 * the array's first record and then appends the record's own values in the same flattened order,
 * where the nested json property is expanded into its inner keys. After the loop, the modified
 * value of the last record becomes the new checkpoint, so the next run starts from there.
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
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading;
using Tasks.Base;

namespace GarveTix.Tasks
{
    public class ProcessNewDataIntoCSV : TaskBase
    {

        private readonly string integrationServer = ConfigurationManager.AppSettings["IntegrationServer"];
        private readonly string username = ConfigurationManager.AppSettings["Username"];
        private readonly string password = ConfigurationManager.AppSettings["Password"];
        private readonly string company = ConfigurationManager.AppSettings["Company"];
        private readonly string featClass = ConfigurationManager.AppSettings["FeatClass"];

        private readonly string intergrationDatabase = ConfigurationManager.AppSettings["IntergrationDatabase"];
        /// <summary>
        /// This folder is joined to file names by plain concatenation, so the setting must end in a
        /// path separator.
        /// </summary>
        private readonly string exportFolder = ConfigurationManager.AppSettings["CSVExportFolder"];



        /// <summary>
        /// Setup the task.
        /// </summary>
        public ProcessNewDataIntoCSV(Trigger trigger, FileInfo logFile)
            : base("Process New Data Into CSV", "Performs the processing of new data.", trigger, logFile)
        {
            Log.Info("Performs the processing of new data.");
            Log.Debug(string.Format("Parameter 'trigger' is '{0}'", trigger.ToString()));
        }



        /// <summary>
        /// Builds one header line from a single record. Top-level property names are taken in
        /// order, and the json property is replaced at its position by the keys parsed from its
        /// text. For example, a record with foid, json {a,b} and modified gives foid,a,b,modified
        /// followed by CRLF.
        /// </summary>
        public void WriteHeaders(string fileName, JToken assets)
        {
            string header = "";

            foreach (JProperty prop in assets.Children<JProperty>())
            {
                if (prop.Name == "json")
                {
                    var customData = (JObject)JsonConvert.DeserializeObject(prop.Value.ToString());

                    foreach (var item in customData)
                    {
                        header = header + item.Key + ",";
                    }

                }
                else
                {
                    header = header + prop.Name + ",";
                }
            }

            // Drops the comma left by the loop and ends the header with CRLF, so the value row
            // appended next starts on its own line.
            header = header.TrimEnd(',') + "\r\n";

            File.AppendAllText(fileName, header);
        }


        /// <summary>
        /// Performs the processing of new data.
        /// </summary>


        public override void Execute()
        {
            Log.Info("started API CSV call.");
            Stopwatch stopWatch = new Stopwatch();
            stopWatch.Start();

            try

            {

                try
                {

                    // Defaults to DateTime.MinValue, so a first run with no checkpoint file asks
                    // for every record.
                    DateTime LastImported = new DateTime();
                    // en-GB fixes day-first parsing and English month abbreviations for both
                    // DateTime.Parse and the dd/MMM/yyyy format below. This lets the checkpoint
                    // text round-trip on any machine, but it changes the culture of the running
                    // thread for whatever runs on it later.
                    Thread.CurrentThread.CurrentCulture = new CultureInfo("en-GB");

                    Directory.CreateDirectory(exportFolder);

                    // The checkpoint file holds a single timestamp. When the file is missing it is
                    // created holding the MinValue timestamp, in the same format that is parsed
                    // here.
                    if (File.Exists(exportFolder + "CSVLastImported.txt"))
                    {
                        LastImported = DateTime.Parse(File.ReadAllText(exportFolder + "CSVLastImported.txt"));
                    }
                    else
                    {
                        File.AppendAllText(exportFolder + "CSVLastImported.txt", LastImported.ToString("dd/MMM/yyyy HH:mm:ss.fffffff"));
                    }


                    var SRID = ConfigurationManager.AppSettings["SRID"];

                    // Every parameter travels in the query string. startdate is the checkpoint in
                    // the format written back at the end, and only this task sends srid.
                    string apiCall = string.Format("/api/getdata?username={0}&password={1}&company={2}&featclass={3}&startdate={4}&srid={5}",
                        WebUtility.UrlEncode(username),
                        WebUtility.UrlEncode(password),
                        WebUtility.UrlEncode(company),
                        WebUtility.UrlEncode(featClass),
                        LastImported.ToString("dd/MMM/yyyy HH:mm:ss.fffffff"),
                        WebUtility.UrlEncode(SRID)
                        );

                    var apiAddress = this.integrationServer + apiCall;

                    Log.Info("Attempting to connect to: " + this.integrationServer + "/api/getdata");

                    var request = WebRequest.Create(apiAddress);
                    // A POST whose empty body is declared by the zero ContentLength.
                    request.Method = "POST";

                    request.ContentLength = 0;
                    var response = request.GetResponse();

                    using (var sr = new StreamReader(response.GetResponseStream(), Encoding.UTF8))
                    {
                        var line = sr.ReadToEnd();
                        // An empty body, or an empty jsonData further down, means no new data: no
                        // files are written and the checkpoint stays as it was.
                        if (line != "")
                        {

                            JObject jsonResult = (JObject)JsonConvert.DeserializeObject(line);
                            // jsonData carries the record array as JSON text, which is parsed a
                            // second time below.
                            var jsonData = jsonResult["jsonData"].ToString();

                            if (jsonData != "")
                            {

                                Directory.CreateDirectory(exportFolder);

                                JArray geoJsonObject = (JArray)JsonConvert.DeserializeObject(jsonData);


                                foreach (var asset in geoJsonObject)
                                {
                                    Log.Info("Processing foid " + asset["foid"] + " into CSV");


                                    // Six hex characters of a new GUID, starting after its first
                                    // character, keep files created in the same millisecond apart.
                                    // The name prefix is the current time as day, month, year,
                                    // hour, minute, second and milliseconds.
                                    String uniqueFileGUID = Guid.NewGuid().ToString().Substring(1, 6);
                                    var fileName = exportFolder + DateTime.Now.ToString("ddMMyyyyHHmmssfff") + " - " + uniqueFileGUID + ".csv";

                                    // The header comes from the array's first record, not the
                                    // current one. Columns therefore line up with this row only
                                    // when records share the same property order and custom keys.
                                    WriteHeaders(fileName, geoJsonObject.First);




                                    var jsonLine = "";

                                    var foid = asset["foid"].ToString();


                                    // Starts empty so that a record without a json property
                                    // produces no image requests.
                                    JObject customData = new JObject();


                                    foreach (var prop in asset.Children<JProperty>())
                                    {
                                        if (prop.Name == "json")
                                        {
                                            customData = (JObject)JsonConvert.DeserializeObject(prop.Value.ToString());

                                            foreach (var item in customData)
                                            {
                                                // Values follow the order WriteHeaders uses for
                                                // keys: top-level values in place, with the json
                                                // property replaced by each of its inner values.
                                                jsonLine += item.Value?.ToString() + ",";
                                            }

                                        }
                                        else
                                        {

                                            jsonLine += prop.Value?.ToString() + ",";
                                        }
                                    }

                                    // Trimming removes the last comma of the value row, which is
                                    // appended right after the header line.
                                    File.AppendAllText(fileName, jsonLine.TrimEnd(','));
                                    // Image requests are queued only when the DownloadImages
                                    // setting is true; it defaults to false.
                                    var download = ConfigSettings.GetSetting<bool>("DownloadImages", false);
                                    var Ignorecompany = false;


                                    if (download)
                                    {
                                        foreach (var item in customData)
                                        {
                                            // Any custom value whose text contains .jpg, in any
                                            // letter case, counts as an image. For example,
                                            // photos/a.JPG gives a source made of the
                                            // FileStoreServer setting, /store/, the company and
                                            // photos/a.JPG.
                                            if (item.Value.ToString().ToLower().Contains(".jpg"))
                                            {
                                                var drf = new DownloadRequest();

                                                drf.Company = company;

                                                drf.Source = $"{ConfigSettings.GetSetting("FileStoreServer", "https://files.example")}/store/{this.company}/{item.Value}";
                                                drf.Destination = ($"{asset["jobname"]}/");

                                                if (!Ignorecompany)
                                                {
                                                    drf.Destination = "/";
                                                }

                                                // DownloaderQueue has no default, so it must be set
                                                // whenever downloads are on. It is concatenated with
                                                // the file name, so it needs a trailing separator.
                                                var DownloaderQueue = ConfigSettings.GetSetting<string>("DownloaderQueue", null);
                                                // Joins the time, the record's six-character id and
                                                // a fresh one, so several images of one record get
                                                // distinct .drf files.
                                                var fileName1 = DateTime.Now.ToString("ddMMyyyyHHmmssfff") + "-" + uniqueFileGUID + "-" + Guid.NewGuid().ToString().Substring(1, 6) + ".drf";
                                                Directory.CreateDirectory(DownloaderQueue);

                                                // Each queued request is one .drf file holding the
                                                // DownloadRequest serialized as JSON.
                                                File.WriteAllText(DownloaderQueue + fileName1, JsonConvert.SerializeObject(drf));
                                            }

                                        }
                                    }
                                }


                                // The checkpoint is the last array element's modified value. It is
                                // the newest timestamp only when the server returns records in
                                // ascending modified order.
                                DateTime maxModified = (DateTime)geoJsonObject.LastOrDefault()["modified"];

                                File.WriteAllText(exportFolder + "CSVLastImported.txt", maxModified.ToString("dd/MMM/yyyy HH:mm:ss.fffffff"));

                            }
                        }

                    }


                }
                catch (Exception ex)
                {
                    // Any failure is logged and swallowed. If it happens before the checkpoint
                    // write, the next run asks again from the same start date, and records already
                    // exported are written to new files again.
                    Log.Error("Error " + ex);
                }



            }
            finally

            {
                // Elapsed time is logged whether the run succeeded or not.
                stopWatch.Stop();
                Log.Info("  Completed the process in " + stopWatch.Elapsed.ToString());
            }

            Log.Info("API check complete.");
        }
    }
}
