/*
 * Pulls records changed since the last stored import time from the integration server's getdata
 * endpoint and writes each returned item to its own JSON file in the export folder. The import
 * time lives in FileLastImported.txt inside that folder. It is read before the request and
 * afterwards replaced by the modified value of the last item received. Any failure is logged and
 * leaves the stored time as it was, so the next run asks for the same range again.
 */
using System;
using System.Linq;
using System.Text;
using Tasks.Base;
using System.IO;
using DAL;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.Configuration;
using System.Net;

namespace GarveTix.Tasks
{
    public class ProcessNewDataIntoJson : TaskBase
    {
        readonly string integrationServer = ConfigurationManager.AppSettings["IntegrationServer"];
        readonly string username = ConfigurationManager.AppSettings["Username"];
        readonly string password = ConfigurationManager.AppSettings["Password"];
        readonly string company = ConfigurationManager.AppSettings["Company"];
        readonly string featClass = ConfigurationManager.AppSettings["FeatClass"];
        readonly string intergrationDatabase = ConfigurationManager.AppSettings["IntergrationDatabase"];
        /// <summary>
        /// This folder is joined to file names directly, so the setting needs a trailing separator.
        /// </summary>
        readonly string exportFolder = ConfigurationManager.AppSettings["JSONExportFolder"];
        public ProcessNewDataIntoJson(Trigger trigger, FileInfo logFile)
            : base("Process New Data", "Performs the processing of new data.", trigger, logFile)
        {
            Log.Info("Performs the processing of new data.");
            Log.Debug(String.Format("Parameter 'trigger' is '{0}'", trigger.ToString()));
        }
        public override void Execute()
        {
            Log.Info("Started the processing of new data.");
            var watch = System.Diagnostics.Stopwatch.StartNew();
            try
            {

                // Starts at DateTime.MinValue, so when no time is stored the first request asks
                // for data from the earliest possible point.
                DateTime lastmodified = new DateTime();
                //get the last time a file was imported
                Directory.CreateDirectory(exportFolder);
                // The stored text uses the current culture's month abbreviations and is read back
                // with DateTime.Parse under the current culture, so both runs need the same
                // culture. A value that Parse can't read throws and ends the run before any
                // request.
                if (File.Exists(exportFolder + "FileLastImported.txt")) lastmodified = DateTime.Parse(File.ReadAllText(exportFolder + "FileLastImported.txt"));
                else File.AppendAllText(exportFolder + "FileLastImported.txt", lastmodified.ToString("dd/MMM/yyyy HH:mm:ss.fffffff"));




                // The values are URL-encoded, so characters such as & or spaces in the settings
                // reach the server as they are.
                string getcommand = string.Format("/api/getdata?username={0}&password={1}&company={2}&featclass={3}&startdate={4}",
                    WebUtility.UrlEncode(username),
                    WebUtility.UrlEncode(password),
                    WebUtility.UrlEncode(company),
                    WebUtility.UrlEncode(featClass),
                    lastmodified.ToString("dd/MMM/yyyy HH:mm:ss.fffffff"));

                var apiAddress = integrationServer + getcommand;
                Log.Info("Attempting to connect to: " + integrationServer + "/api/getdata");
                var httpWebRequest = WebRequest.Create(apiAddress);
                // Sent as a POST with an empty body, so every parameter travels in the query
                // string.
                httpWebRequest.Method = WebRequestMethods.Http.Post;
                httpWebRequest.ContentLength = 0;
                // GetResponse throws a WebException for error statuses, and the outer catch logs
                // it without touching the stored time.
                var httpResponse = httpWebRequest.GetResponse();
                using (var streamReader = new StreamReader(httpResponse.GetResponseStream(), System.Text.Encoding.UTF8))
                {
                    var result = streamReader.ReadToEnd();
                    //but only because we have results will we continue
                    if (result != "")
                    {

                        // An empty body means there is nothing to import. Otherwise the body must
                        // be a JSON object whose jsonData holds JSON array text, parsed once for
                        // the wrapper and once for the array; a cast throws if either has another
                        // shape.
                        JObject jsonresults = (JObject)JsonConvert.DeserializeObject(result);
                        string features = jsonresults["jsonData"].ToString();
                        if (features != "")
                        {
                            //create the export directory
                            Directory.CreateDirectory(exportFolder);
                            JArray geoJsonObject = (JArray)JsonConvert.DeserializeObject(features);
                            foreach (var item in geoJsonObject)
                            {
                                Log.Info("Processing foid " + item["foid"] + " into JSON");
                                // Six hex characters from the GUID, after its first, join the
                                // millisecond timestamp so items written in the same millisecond
                                // still get different names.
                                var uniqueFileGUID = Guid.NewGuid().ToString().Substring(1, 6);
                                var filename = exportFolder + DateTime.Now.ToString("ddMMyyyyHHmmssfff")  + " - " + uniqueFileGUID + ".json";
                                // AppendAllText creates the file, and each item is written as its
                                // own compact JSON document.
                                File.AppendAllText(filename, JsonConvert.SerializeObject(item));
                            }
                            //save the last one
                            if (geoJsonObject.Count > 0)
                            {
                                // The stored time is the modified value of the last array element,
                                // not the largest one, so the next request starts from whichever
                                // item the server listed last.
                                DateTime lastimport = geoJsonObject.LastOrDefault()["modified"].Value<DateTime>();
                                // Overwrites the previous time, in the same format used when the
                                // file is first created.
                                File.WriteAllText(exportFolder + "FileLastImported.txt", lastimport.ToString("dd/MMM/yyyy HH:mm:ss.fffffff"));
                            }

                        }
                    }

                }

            }
            catch (Exception exception)
            {
                Log.Error("Error " + exception);
            }
            finally
            {
                watch.Stop();
                Log.Info("Completed the process in " + watch.Elapsed);

            }
            Log.Info("Finished the processing of new data.");
        }
    }
}
