/*
 * Pulls records modified since a stored checkpoint from the integration server's getdata API, over
 * TLS 1.2 and optionally through a configured proxy, and writes each record to its own .jfl file
 * in the JFL export folder. Each file holds one object-literal line with the record's feature
 * class, foid, geometry and custom attributes. ExtractPhotosForDownload then queues a download
 * request for every .jpg attribute when image downloads are enabled. After the loop, the last
 * record's modified value becomes the checkpoint for the next run, and WriteHeaders builds a CSV
 * header line from a record's property names.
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
    public class ProcessNewDataIntoJFL : TaskBase
    {

        private readonly string integrationServer = ConfigurationManager.AppSettings["IntegrationServer"];
        private readonly string username = ConfigurationManager.AppSettings["Username"];
        private readonly string password = ConfigurationManager.AppSettings["Password"];
        private readonly string company = ConfigurationManager.AppSettings["Company"];
        private readonly string featClass = ConfigurationManager.AppSettings["FeatClass"];

        private readonly string intergrationDatabase = ConfigurationManager.AppSettings["IntergrationDatabase"];
        /// <summary>
        /// Concatenated with file names, so the setting must end in a path separator.
        /// </summary>
        private readonly string exportFolder = ConfigurationManager.AppSettings["JFLExportFolder"];

        /// <summary>
        /// Proxy settings are optional. An empty ProxyServer leaves the request's default proxy in
        /// place, and an empty ProxyUser sends no proxy credentials.
        /// </summary>
        private readonly string _proxyServer = ConfigurationManager.AppSettings["ProxyServer"];
        private readonly string _proxyUser = ConfigurationManager.AppSettings["ProxyUser"];
        private readonly string _proxyPass = ConfigurationManager.AppSettings["ProxyPass"];
        /// <summary>
        /// Setup the task.
        /// </summary>
        public ProcessNewDataIntoJFL(Trigger trigger, FileInfo logFile)
            : base("Process New Data Into JFL", "Performs the processing of new data.", trigger, logFile)
        {
            Log.Info("Performs the processing of new data.");
            Log.Debug(string.Format("Parameter 'trigger' is '{0}'", trigger.ToString()));
        }
        /// <summary>
        /// Builds one CSV header line from a single record: top-level property names in order, with
        /// the json property expanded into the keys parsed from its text. For example, foid, json
        /// {a,b} and modified give foid,a,b,modified followed by CRLF.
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

            header = header.TrimEnd(',') + "\r\n";

            File.AppendAllText(fileName, header);
        }

        /// <summary>
        /// Queues one .drf download request per attribute whose text contains .jpg in any letter
        /// case, and only when DownloadImages is true (default false). The source URL is the
        /// FileStoreServer setting, /store/, the company and the attribute value, for example
        /// photos/a.JPG. uniqueId ties each request file name to the record's .jfl file.
        /// </summary>
        private void ExtractPhotosForDownload(JToken asset, String uniqueId, JObject jsonAttributes)
        {
            var download = ConfigSettings.GetSetting<bool>("DownloadImages", false);
            var Ignorecompany = false;

            if (download)
            {
                foreach (var item in jsonAttributes)
                {
                    if (item.Value.ToString().ToLower().Contains(".jpg"))
                    {
                        var drf = new DownloadRequest();

                        drf.Company = company;

                        drf.Source = $"{ConfigSettings.GetSetting("FileStoreServer", "https://files.example")}/store/{this.company}/{item.Value}";
                        drf.Destination = ($"{asset["jobname"]}\\");

                        if(!Ignorecompany)
                        {
                            drf.Destination = "";
                        }

                        // No default is given, so DownloaderQueue must be configured when
                        // downloads are on. It is concatenated with the file name, so it needs a
                        // trailing separator.
                        var DownloaderQueue = ConfigSettings.GetSetting<string>("DownloaderQueue", null);
                        // Time, the record's id and a fresh six-character id keep several images
                        // from one record in separate request files.
                        var fileName = DateTime.Now.ToString("ddMMyyyyHHmmssfff") + "-" + uniqueId + "-" + Guid.NewGuid().ToString().Substring(1, 6) + ".drf";
                        Directory.CreateDirectory(DownloaderQueue);
                        File.WriteAllText(DownloaderQueue + fileName, JsonConvert.SerializeObject(drf));
                    }

                }
            }
        }

        /// <summary>
        /// Performs the processing of new data.
        /// </summary>
        public override void Execute()
        {


            Log.Info("JFL - Checking for portal activity.");
            Stopwatch stopWatch = new Stopwatch();
            stopWatch.Start();



            try

            {

                try
                {

                    // DateTime.MinValue until a checkpoint is read, so a first run asks for every
                    // record.
                    DateTime LastImported = new DateTime();

                    Directory.CreateDirectory(exportFolder);

                    // The checkpoint is parsed with the thread's current culture. A missing file
                    // is created holding the MinValue timestamp in the same dd/MMM/yyyy format.
                    if (File.Exists(exportFolder + "JFLLastImported.txt"))
                    {
                        LastImported = DateTime.Parse(File.ReadAllText(exportFolder + "JFLLastImported.txt"));
                    }
                    else
                    {
                        File.AppendAllText(exportFolder + "JFLLastImported.txt", LastImported.ToString("dd/MMM/yyyy HH:mm:ss.fffffff"));
                    }


                    // All parameters travel in the query string of a POST with an empty body.
                    string apiCall = string.Format("/api/getdata?username={0}&password={1}&company={2}&featclass={3}&startdate={4}",
                        WebUtility.UrlEncode(username),
                        WebUtility.UrlEncode(password),
                        WebUtility.UrlEncode(company),
                        WebUtility.UrlEncode(featClass),
                        LastImported.ToString("dd/MMM/yyyy HH:mm:ss.fffffff")
                        );

                    var apiAddress = this.integrationServer + apiCall;

                    Log.Info("  connecting to: " + this.integrationServer + "/api/getdata");

                    var request = WebRequest.Create(apiAddress);

                    // This setting is process-wide and replaces the allowed protocols with TLS 1.2
                    // alone. It still applies to this request because the connection is only
                    // opened by GetResponse below.
                    ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12;

                    request.Method = "POST";

                    request.ContentLength = 0;

                    WebResponse response;
                    // The proxy is attached only when ProxyServer is set, and credentials only
                    // when ProxyUser is also set.
                    if (!string.IsNullOrEmpty(_proxyServer))
                    {
                        WebProxy proxy = new WebProxy();
                        proxy.Address = new Uri(_proxyServer);
                        if (!string.IsNullOrEmpty(_proxyUser))
                        {
                            proxy.Credentials = new NetworkCredential(_proxyUser, _proxyPass);
                        }

                        request.Proxy = proxy;
                    }

                    response = request.GetResponse();

                    using (var sr = new StreamReader(response.GetResponseStream(), Encoding.UTF8))
                    {
                        var line = sr.ReadToEnd();
                        // An empty body, or an empty jsonData, writes no files and leaves the
                        // checkpoint unchanged.
                        if (line != "")
                        {

                            JObject jsonResult = (JObject)JsonConvert.DeserializeObject(line);
                            var jsonData = jsonResult["jsonData"].ToString();

                            if (jsonData != "")
                            {

                                Directory.CreateDirectory(exportFolder);

                                JArray geoJsonObject = (JArray)JsonConvert.DeserializeObject(jsonData);


                                foreach (var asset in geoJsonObject)
                                {

                                    Log.Info("  Storing CoU foid " + asset["foid"] + " into JFL");


                                    // Six hex characters of a new GUID follow the millisecond
                                    // timestamp, keeping same-millisecond files apart; the same id
                                    // is reused in the record's download request names.
                                    String uniqueFileGUID = Guid.NewGuid().ToString().Substring(1, 6);
                                    var fileName = exportFolder + DateTime.Now.ToString("ddMMyyyyHHmmssfff") + " - " + uniqueFileGUID + ".jfl";

                                    string jsonExtras = "";
                                    // Every record must have a json property whose text parses to
                                    // a JSON object, or the run stops in the catch.
                                    var customData = (JObject)JsonConvert.DeserializeObject(asset["json"].ToString());

                                    foreach (var item in customData)
                                    {
                                        jsonExtras = jsonExtras + item.Key + ":\"" + item.Value.ToString() + "\",";
                                    }

                                    // Produces _CLASS, _FOID and _GEOM first, then the custom
                                    // attributes as unquoted keys with quoted values, the last one
                                    // without a trailing comma.
                                    var jsonLine = (string.Format("{{_CLASS:\"{0}\",_FOID:\"{1}\",_GEOM:\"{2}\",{3}}}", asset["featclass"]
                                                   , asset["foid"]
                                                  , asset["geom"]
                                                  , jsonExtras.TrimEnd(',')
                                                ));

                                    // Only the array's last record is written without the trailing
                                    // comma and CRLF.
                                    if (asset == geoJsonObject.Last())
                                    {
                                        File.AppendAllText(fileName, jsonLine);

                                    }
                                    else
                                    {
                                        File.AppendAllText(fileName, jsonLine + ",\r\n");
                                    }


                                    // Called after the record's file is written, with the already
                                    // parsed attributes and the record's six-character id.
                                    ExtractPhotosForDownload(asset, uniqueFileGUID, customData);



                                }

                                // The stored checkpoint is the last element's modified value,
                                // which is the newest time only if records arrive in ascending
                                // modified order.
                                DateTime maxModified = (DateTime)geoJsonObject.LastOrDefault()["modified"];

                                File.WriteAllText(exportFolder + "JFLLastImported.txt", maxModified.ToString("dd/MMM/yyyy HH:mm:ss.fffffff"));

                            }
                        }

                    }


                }
                catch (Exception ex)
                {
                    // Failures are logged and swallowed. If one happens before the checkpoint
                    // write, the next run refetches the same records and writes them to new files.
                    Log.Error("Error " + ex);
                }



            }
            finally

            {
                stopWatch.Stop();
                Log.Info("  Completed the process in " + stopWatch.Elapsed.ToString());

            }

            Log.Info("JFL - Finished.");
        }
    }
}
