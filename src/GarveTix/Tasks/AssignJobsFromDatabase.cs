/*
 * Exports rows from the integration database to a timestamped CSV file, posts that file to the
 * portal, and updates the schedule only when the upload reports success. Settings are read into
 * readonly fields when the task is constructed. Execute builds the file name, asks
 * SQLServerHandler to write the CSV, blocks on the asynchronous upload, and logs any exception
 * instead of rethrowing it. A failed export or upload therefore leaves the schedule untouched.
 */
using welsaRio;
using System;
using System.Configuration;
using System.Diagnostics;
using System.Threading.Tasks;
using System.IO;
using DAL;
using FileHandler;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Tasks.Base;


namespace GarveTix.Tasks
{
    public class AssignJobsFromDatabase : TaskBase
    {
        #region Variables
        private readonly string integrationServer = System.Configuration.ConfigurationManager.AppSettings["IntegrationServer"];
        private readonly string username = System.Configuration.ConfigurationManager.AppSettings["Username"];
        private readonly string password = System.Configuration.ConfigurationManager.AppSettings["Password"];
        private readonly string company = System.Configuration.ConfigurationManager.AppSettings["Company"];
        private readonly string featClass = System.Configuration.ConfigurationManager.AppSettings["FeatClass"];        
        private readonly string intergrationDatabase = System.Configuration.ConfigurationManager.AppSettings["IntergrationDatabase"];
        #endregion

        public AssignJobsFromDatabase(Trigger trigger, FileInfo logFile) :
            base("Assign Jobs From Database", "Performs the processing of assigning jobs.", trigger, logFile)
        {
            this.Log.Info("Performs the processing of assigning jobs.");

            this.Log.Debug($"Parameter 'trigger' is '{trigger}'");
        }

        /// <summary>
        /// Posts the file with the configured company to the PortalServer setting plus the upload
        /// path; the default base URL is used when the setting is missing or empty. The result is
        /// whatever SendFile reports.
        /// </summary>
        private async Task<bool> UploadJobs(string file)
        {            
            FileUploader uploader = new FileUploader();

            uploader.Company = company;
            uploader.File = file;
            uploader.Host = ConfigSettings.GetSetting("PortalServer", "https://portal.example") + "/tracker/uploadfile";            

            return await uploader.SendFile();
        }

        public override void Execute()
        {            
            this.Log.Info("Started the assigning of jobs.");            

            Stopwatch stopwatch = new Stopwatch();
            stopwatch.Start();

            try
            {

                // Six characters taken from index 1 of a new GUID string keep two files made in
                // the same millisecond apart. MasterConsolePath is joined by plain concatenation,
                // so it must end with a backslash.
                string guid = Guid.NewGuid().ToString().Substring(1, 6);
                string newFile = ConfigurationManager.AppSettings["MasterConsolePath"] + @"Tordavel Daldarix\Assignments\" + DateTime.Now.ToString("ddMMyyyyHHmmssfff") + "-" + guid + ".csv";

                SQLServerHandler sqlServer = new SQLServerHandler();
                sqlServer.ConnectionString = intergrationDatabase;

                // The upload is attempted only when the CSV export reports success; otherwise
                // nothing more happens apart from the timing log.
                bool bOK = sqlServer.OutputToCSV("", "NewMeterReading", company, newFile);
                if (bOK == true)
                {
                    var uploadTask = UploadJobs(newFile);
                    // Wait blocks the synchronous Execute until the upload finishes; an exception
                    // from the upload surfaces here wrapped in an AggregateException and is caught
                    // below.
                    uploadTask.Wait();

                    if (uploadTask.Result)
                    {
                        Log.Info("CSV file uploaded successfully.");
                        // Runs only after a successful upload, so a failed upload leaves the
                        // schedule as it was.
                        sqlServer.UpdateSched("", "NewMeterReading");
                    }
                    else
                    {
                        Log.Info("CSV file upload failed.");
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
                this.Log.Info("Completed the sending of the email in " + stopwatch.Elapsed.ToString());
            }

            this.Log.Info("Finished processing of the queue");

        }
    }
}
