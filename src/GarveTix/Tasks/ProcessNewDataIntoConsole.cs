/*
 * Runs one maintenance pass for the console side: downloads a configuration archive, loads JFL
 * files into the integration database, turns assignment requests into uploaded JFL files, copies
 * queued photos, and uploads background map archives. Execute calls these steps in a fixed order
 * inside one try block, so an exception escaping any step skips every later step for that run.
 * Settings are read into readonly fields when the task is constructed and are shared by every
 * step. Uploads go through UploadToKPortal, and its result decides whether source files are moved
 * or deleted.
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
using System.Net.Http;
using Tasks.Base;

namespace GarveTix.Tasks
{
    public class ProcessNewDataIntoConsole : TaskBase
    {
        #region Variables
        private readonly string integrationServer = System.Configuration.ConfigurationManager.AppSettings["IntegrationServer"];
        private readonly string username = System.Configuration.ConfigurationManager.AppSettings["Username"];
        private readonly string password = System.Configuration.ConfigurationManager.AppSettings["Password"];
        private readonly string company = System.Configuration.ConfigurationManager.AppSettings["Company"];
        private readonly string featClass = System.Configuration.ConfigurationManager.AppSettings["FeatClass"];
        private readonly string intergrationDatabase = System.Configuration.ConfigurationManager.AppSettings["IntergrationDatabase"];
        private readonly string exportFolder = System.Configuration.ConfigurationManager.AppSettings["CONSOLEExportFolder"];
        private readonly string JFLFolder = System.Configuration.ConfigurationManager.AppSettings["JFLExportFolder"];
        private readonly string _sPhotoFolder = System.Configuration.ConfigurationManager.AppSettings["DownloaderLocation"];
        private readonly string _sAssignmentRequestFolder = System.Configuration.ConfigurationManager.AppSettings["AssignJobsFolder"];

        private readonly string _proxyServer = System.Configuration.ConfigurationManager.AppSettings["ProxyServer"];
        private readonly string _proxyUser = System.Configuration.ConfigurationManager.AppSettings["ProxyUser"];
        private readonly string _proxyPass = System.Configuration.ConfigurationManager.AppSettings["ProxyPass"];
        #endregion

        public ProcessNewDataIntoConsole(Trigger trigger, FileInfo logFile) :
            base("Process New Data Into CSV", "Performs the processing of new data.", trigger, logFile)
        {
            this.Log.Info("Performs the processing of new data.");

            this.Log.Debug($"Parameter 'trigger' is '{trigger}'");
        }

        /// <summary>
        /// Builds one CSV header line from the top-level property names of assets, replacing a
        /// property named json with the keys of the object parsed from its value. For example,
        /// properties foid, json holding {"a":1,"b":2}, and geom give foid,a,b,geom. The trailing
        /// comma is trimmed and CRLF added before the line is appended to the file.
        /// </summary>
        public void WriteHeaders(string fileName, JToken assets)
        {
            string headers = "";
            foreach (JProperty property in assets.Children<JProperty>())
            {
                if (property.Name == "json")
                {
                    // The cast requires the json value to parse to an object; an array or a plain
                    // value makes this cast throw.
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

        private void ProcessJFLFiles()
        {
            // Points the data source at the export folder, then loads every top-level .JFL file in
            // JFLFolder into the integration database. Nothing here moves or deletes the files
            // after loading.
            DesktopExternalDataSource c = new DesktopExternalDataSource();
            c.SetDataSourceSetting("K-Integration", exportFolder);            

            string[] files = Directory.GetFiles(JFLFolder, "*.JFL", SearchOption.TopDirectoryOnly);
            foreach (string file in files)
            {
                Log.Info("  Processing " + file);
                c.LoadExternalDBFromJFL(intergrationDatabase, file);
            }
        }

        /// <summary>
        /// Downloads the console configuration archive into ConsoleConfigs.zip in the export
        /// folder, overwriting any earlier copy. Returns false on any exception or if the file is
        /// absent afterwards. Credentials and company are URL-encoded into the query string, and
        /// the request is a POST with an empty body.
        /// </summary>
        private bool UpdateConsoleConfigFiles()
        {
            string apiCall = $"/api/getconsoleconfig?username={WebUtility.UrlEncode(username)}&password={WebUtility.UrlEncode(password)}&company={WebUtility.UrlEncode(company)}";            
            string apiAddress = integrationServer + apiCall;

            string tmpFile = exportFolder + @"\ConsoleConfigs.zip";
            
            Log.Info("  Download config " + integrationServer + "/api/getconsoleconfig");            

            try
            {
                WebRequest request = System.Net.WebRequest.Create(apiAddress);                
                // Sets TLS 1.2 process-wide on ServicePointManager before the request is sent, so
                // it also applies to later connections in the process.
                System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12;

                request.Method = "POST";
                request.ContentLength = 0;

                // A proxy is used only when ProxyServer is set, and credentials are attached only
                // when ProxyUser is set as well.
                if (!string.IsNullOrEmpty(_proxyServer))
                {
                    WebProxy p = new WebProxy();
                    p.Address = new Uri(_proxyServer);

                    if (!string.IsNullOrEmpty(_proxyUser))
                    {
                        p.Credentials = new NetworkCredential(_proxyUser, _proxyPass);
                    }

                    request.Proxy = p;
                }

                using (WebResponse response = request.GetResponse())
                using (Stream rs = response.GetResponseStream())
                {
                    byte[] buffer = new byte[1024];

                    using (FileStream fs = new FileStream(tmpFile, FileMode.Create))
                    {
                        int count;
                        while ((count = rs.Read(buffer, 0, buffer.Length)) != 0) fs.Write(buffer, 0, count);
                        fs.Close();
                    }
                    response.Close();
                }
            }
            catch (Exception ex)
            {
                this.Log.Error("Error " + ex);
                return false;
            }

            if (!File.Exists(tmpFile))
            {
                return false;
            }

            return true;

        }

        /// <summary>
        /// Posts a file to the portal's upload path as multipart form fields, with the whole file
        /// Base64-encoded in one string field. Returns true only if the response text contains the
        /// exact fragment "success":"true". An exception during the post yields false, but
        /// ReadAllBytes runs before the try, so a missing or unreadable file throws to the caller.
        /// </summary>
        private bool UploadToKPortal(string sFile, string sCompany, string sPortalFolder)
        {            
            string portalUrl = ConfigSettings.GetSetting("PortalServer", "https://portal.example") + "/development-mvclocation/tracker/UploadImage/";

            string sFileName = Path.GetFileName(sFile);
            string sWorkingfolder = Path.GetFileName(Path.GetDirectoryName(sFile));

            byte[] ab = File.ReadAllBytes(sFile);

            try
            {
                using (var formData = new MultipartFormDataContent())
                {
                    // filesize is the byte count before encoding: a 3000-byte file is sent with
                    // filesize 3000 and a 4000-character Base64 string.
                    var values = new[]
                    {
            new KeyValuePair<string, string>("company", sCompany),
            new KeyValuePair<string, string>("msgId", "121212"),
            new KeyValuePair<string, string>("fileName", sFileName),
            new KeyValuePair<string, string>("filesize", (ab.Length).ToString()),
            new KeyValuePair<string, string>("file", Convert.ToBase64String(ab)),
            new KeyValuePair<string, string>("fileLocation", sPortalFolder),
        };

                    foreach (var keyValuePair in values)
                        formData.Add(new StringContent(keyValuePair.Value), keyValuePair.Key);

                    System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12;
                    var client = new System.Net.Http.HttpClient();
                    // Result blocks until the post completes; an HTTP error status does not throw
                    // here, it only fails the success check below.
                    System.Net.Http.HttpResponseMessage response = client.PostAsync(new Uri(portalUrl), formData).Result;

                    var responseTask = response.Content.ReadAsStringAsync();

                    // The match is on literal text, so a boolean true instead of the string
                    // "true", or different spacing, counts as failure.
                    if (responseTask.Result.Contains("\"success\":\"true\""))
                        return true;
                }
                return false;
            }
            catch (Exception)
            {
                return false;
            }

        }

        /// <summary>
        /// Moves a file into a Completed subfolder beside it and appends the current tick count to
        /// the name, so repeated moves of the same name don't collide. For example, report.JFL
        /// becomes Completed\report-&lt;ticks&gt;.JFL. Returns false instead of throwing if
        /// anything fails.
        /// </summary>
        private bool MoveToCompleted(string sFile)
        {
            try
            {
                string completedFolder = Path.GetDirectoryName(sFile) + @"\Completed";
                Directory.CreateDirectory(completedFolder);
                string completedFile = completedFolder + @"\" + Path.GetFileNameWithoutExtension(sFile) + "-" +
                    DateTime.Now.Ticks.ToString() + Path.GetExtension(sFile);
                File.Move(sFile, completedFile);
            }
            catch { return false; }
            return true;

        }        

        /// <summary>
        /// Turns each top-level .REQ file in the assignment folder into a JFL file named from its
        /// TASKNAME setting and uploads the JFL to the user's portal outbox. On success both files
        /// are moved to Completed. If the upload fails both files stay where they are, so the
        /// request is processed again on the next run.
        /// </summary>
        private void ProcessAssignmentRequests()
        {
            DesktopExternalDataSource c = new DesktopExternalDataSource();
            c.SetDataSourceSetting("K-Integration", exportFolder);
            c.SetDataSourceSetting("IntegrationCompany", company);

            // A missing request folder just ends this step.
            if (!Directory.Exists(_sAssignmentRequestFolder))
            {
                return;
            }

            //process the request
            string[] files = Directory.GetFiles(_sAssignmentRequestFolder, "*.REQ", SearchOption.TopDirectoryOnly);
            foreach (string file in files)
            {
                Log.Info("    Processing Assignment Request " + file);
                string user = c.GetSetting("USER", file);
                string taskName = c.GetSetting("TASKNAME", file);
                // {TODAY} becomes a two-digit day followed by the current culture's abbreviated
                // month name.
                taskName = taskName.Replace("{TODAY}", DateTime.Now.ToString("ddMMM"));

                string jflFile = Path.GetDirectoryName(file) + @"\" + taskName + ".JFL";


                // iCount is only logged; the upload runs even when it is zero.
                int iCount = c.CreateAssignmentFromRequest(file, jflFile, user);

                Log.Info("    Sending " + iCount.ToString() + " to portal");
                string sFolder = "MasterConsoleData/" + company + " Daldarix/TransferQueue/HTTPOutbox/" + user;

                // The user value SERVER sends the JFL to the bulk queue instead of a per-user
                // outbox.
                if (user == "SERVER")
                {
                    sFolder = "Digitiser/BulkJflQueue";
                }

                if (UploadToKPortal(jflFile, company, sFolder))
                {
                    // Move results are ignored; a .REQ file that fails to move stays in the folder
                    // and is picked up again next run.
                    MoveToCompleted(file);
                    MoveToCompleted(jflFile);
                    Log.Info("  Assignment Complete");


                }

            }

        }

        /// <summary>
        /// Reads move instructions from .MVE files in the JPGMoveQueue folder beside JFLFolder.
        /// Each instruction holds a source and a destination separated by a comma, and the source
        /// is relative to the photo folder. A copy is made when the destination is missing. The
        /// source and the instruction are removed only on a later run that finds the destination
        /// already present, so each move takes two passes.
        /// </summary>
        private void MovePhotosToFinalLocation()
        {
            string folder = JFLFolder + @"\..\JPGMoveQueue";

            if (!Directory.Exists(folder))
            {
                return;
            }

            string[] files = Directory.GetFiles(folder, "*.MVE", SearchOption.TopDirectoryOnly);

            foreach (string file in files)
            {
                Log.Info("  Processing " + file);
                string sCommand = File.ReadAllText(file);
                // An instruction needs at least one comma; text after a second comma is ignored.
                string[] parameters = sCommand.Split(',');
                string sSource = _sPhotoFolder + @"\" + parameters[0];
                string sDest = parameters[1];

                // Rejects sources that resolve outside the photo folder, such as a source part
                // like ..\other.jpg.
                if (!IsInsideFolder(_sPhotoFolder, sSource))
                {
                    Log.Info("  Skipping " + file + ", source is not in the photo folder");
                    continue;
                }

                // An existing destination means the copy already happened, so this pass cleans up
                // instead of copying again.
                if (File.Exists(sDest))
                {
                    //if destination already exists, we can delete the source,
                    if (DeleteFile(sSource))
                    {
                        //only if its deleted the source can we delete the instruction
                        DeleteFile(file);
                    }

                    continue;
                }

                // If neither the destination nor the source exists, the instruction is left in
                // place and checked again on the next run.
                if (File.Exists(sSource))
                {
                    File.Copy(sSource, sDest);
                }



            }
        }

        /// <summary>
        /// Normalises both paths with GetFullPath, which resolves .. segments, and then tests for a
        /// case-insensitive prefix. The separator added to the folder stops a sibling such as
        /// Photos2 from matching Photos. Any path error gives false.
        /// </summary>
        private static bool IsInsideFolder(string sFolder, string sPath)
        {
            try
            {
                string sRoot = Path.GetFullPath(sFolder + @"\");
                string sFull = Path.GetFullPath(sPath);
                return sFull.StartsWith(sRoot, StringComparison.OrdinalIgnoreCase);
            }
            catch { return false; }
        }

        /// <summary>
        /// Reports a deletion failure as false rather than throwing, so callers can keep dependent
        /// files.
        /// </summary>
        private bool DeleteFile(string sFile)
        {
            try
            {
                File.Delete(sFile);
                return true;
            }
            catch { return false; }
        }

        /// <summary>
        /// Gets a folder from the data source; an empty string means there is nothing to do. Every
        /// .zip under that folder, subfolders included, is uploaded to the company's GlobalSync
        /// outbox and deleted only after a successful upload.
        /// </summary>
        private void AnyMapsToConvert(string sCompany)
        {

            DesktopExternalDataSource c = new DesktopExternalDataSource();

            string sFolder = c.AnyMapsToConvert();

            if (sFolder == "")
            {
                return;
            }

            string[] files = Directory.GetFiles(sFolder, "*.zip", SearchOption.AllDirectories);

            foreach (string file in files)
            {
                Log.Info("    Unloading Background Map" + file);
                string sPath = "MasterConsoleData/" + sCompany + " Daldarix/TransferQueue/HTTPOutbox/GlobalSync";

                if (UploadToKPortal(file, sCompany, sPath))
                {
                    DeleteFile(file);
                    Log.Info("    Upload Background Complete");


                }

            }

        }

        #region Entry Point
        public override void Execute()
        {
            this.Log.Info("CONSOLE - Checking for local updates.");

            Stopwatch stopwatch = new Stopwatch();
            stopwatch.Start();

            // The export folder must exist before the config download writes its archive there.
            Directory.CreateDirectory(exportFolder);

            try
            {
                // The download result is not checked, so the later steps run even when it fails.
                UpdateConsoleConfigFiles();
                ProcessJFLFiles();
                ProcessAssignmentRequests();
                MovePhotosToFinalLocation();
                AnyMapsToConvert(company);

            }
            catch (Exception ex)
            {
                this.Log.Error("Error " + ex);
            }
            finally
            {
                stopwatch.Stop();
                this.Log.Info("  Completed the process in " + stopwatch.Elapsed.ToString());
            }

            this.Log.Info("CONSOLE - Finished.");
        }
        #endregion
    }
}
