/*
 * Works through a folder of JSON download requests, one file per request, and fetches each source
 * over HTTP into a folder under the downloader location. Execute clears .err files and then reads
 * each .drf file. It bumps and saves the request's attempt count before downloading, checks the
 * destination with IsInsideDownloaderLocation, and moves the request to Completed on success. A
 * failed request keeps its last error and stays queued until the run that brings its count to ten,
 * when it moves to Failed. A ~pause.txt file in the queue folder stops the run before the next
 * file.
 */
using System;
using System.Linq;
using Tasks.Base;
using System.IO;
using System.Configuration;
using GarveTix.Models;
using Newtonsoft.Json;
using System.Diagnostics;
using System.Net;
namespace GarveTix.Tasks
{
    /// <summary>
    /// Runs as a TaskBase job, and each instance reads its folder and proxy settings from app
    /// settings once.
    /// </summary>
    public class Downloader : TaskBase
    {

        /// <summary>
        /// Paths are built by plain concatenation, so the queue and downloader location settings
        /// need a trailing separator. For example, queue 'C:\Q\' plus 'a.drf' gives 'C:\Q\a.drf'.
        /// </summary>
        readonly string queue = ConfigurationManager.AppSettings["DownloaderQueue"];
        readonly string downloaderLocation = ConfigurationManager.AppSettings["DownloaderLocation"];
        /// <summary>
        /// Proxy settings are optional: with no ProxyServer the WebClient keeps its default proxy,
        /// and credentials are added only when ProxyUser is set.
        /// </summary>
        readonly string _proxyServer = ConfigurationManager.AppSettings["ProxyServer"];
        readonly string _proxyUser = ConfigurationManager.AppSettings["ProxyUser"];
        readonly string _proxyPass = ConfigurationManager.AppSettings["ProxyPass"];
        public Downloader(Trigger trigger, FileInfo logFile)
            : base("Downloader", "Performs downloading.", trigger, logFile)
        {
            Log.Info("Performs downloading.");
            Log.Debug(String.Format("Parameter 'trigger' is '{0}'", trigger.ToString()));

        }
        public override void Execute()
        {
            Log.Info("DOWNLOADER START");
            var executionwatch = new Stopwatch();
            executionwatch.Start();
            try
            {
                //make sure our installation folders are created
                Directory.CreateDirectory(queue);
                Directory.CreateDirectory(downloaderLocation);

                //first delete any left overs in the queue folder with an extension of err
                string[] deleteExtensions = new string[] { ".err" };
                // Runs before the pause check, so .err files are cleared even while the queue is
                // paused; the extension test ignores case, so '.ERR' matches too.
                Directory.EnumerateFiles(queue)
                    .Where(x => deleteExtensions.Any(ext => ext.ToLower() == Path.GetExtension(x).ToLower())).ToList()
                    .ForEach(x => File.Delete(x));

                if (!File.Exists(queue + "~pause.txt"))
                {
                    string[] extensions = new string[] { ".drf" };
                    // Only names are kept, and every later path is rebuilt as queue plus name. The
                    // list is taken once, so files added during the run wait for the next run.
                    var files = Directory.EnumerateFiles(queue)
                    .Where(x => extensions.Any(ext => ext.ToLower() == Path.GetExtension(x).ToLower()))
                    .Select(Path.GetFileName).ToList();
                    Log.Info("  Files in queue: " + files.Count);

                    foreach (var file in files)
                    {
                        // Checked before each file, so creating ~pause.txt mid-run lets the
                        // current download finish and stops before the next one.
                        if (File.Exists(queue + "~pause.txt")) { break; }
                        var filewatch = Stopwatch.StartNew();
                        DownloadRequest downloadRequest = null;
                        try
                        {
                            var readText = File.ReadAllText(queue + file);
                            downloadRequest = JsonConvert.DeserializeObject<DownloadRequest>(readText);
                            downloadRequest.LastExecution = DateTime.Now.ToString();
                            // The count is saved before the download starts, so a run that dies
                            // mid-download still uses up one of the ten attempts.
                            downloadRequest.DownloadAttempts = downloadRequest.DownloadAttempts + 1;
                            //update the file attempts to prevent looping
                            File.WriteAllText(queue + file, JsonConvert.SerializeObject(downloadRequest));

                            // Only the last segment of the source is kept as the file name: a
                            // source ending in 'files/report.zip' saves as 'report.zip'.
                            var filename = Path.GetFileName(downloadRequest.Source).Replace("/", "");

                            // Destination is a subfolder relative to the downloader location and
                            // needs its own trailing separator. A destination like '..\x\'
                            // resolves outside the base, fails the check below, and counts as a
                            // failed attempt.
                            var destfile = downloaderLocation + downloadRequest.Destination + filename;
                            if (!IsInsideDownloaderLocation(destfile))
                            {
                                throw new InvalidOperationException("Destination '" + downloadRequest.Destination + "' is outside the downloader location.");
                            }
                            Log.Info("  Attempting download to " + destfile);
                            Log.Info("  Download Attempt:" + downloadRequest.DownloadAttempts);
                            Directory.CreateDirectory(downloaderLocation + downloadRequest.Destination);
                            WebClient client = new WebClient();
                            // ServicePointManager settings are process-wide, so this limits every
                            // later web request in the process to TLS 1.2, not just this client.
                            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12;
                            if (!string.IsNullOrEmpty(_proxyServer))
                            {
                                WebProxy wp = new WebProxy();
                                wp.Address = new Uri(_proxyServer);
                                if (!string.IsNullOrEmpty(_proxyUser))
                                {
                                    wp.Credentials = new NetworkCredential(_proxyUser, _proxyPass);
                                }
                                client.Proxy = wp;
                            }
                            // DownloadFile overwrites an existing destination file, and an error
                            // response throws, which sends the request to the catch below.
                            client.DownloadFile(downloadRequest.Source, destfile);
                            Log.Info("  Download succeeded.");
                            Directory.CreateDirectory(queue + "Completed");
                            //delete the file and overwrite
                            if (File.Exists(queue + "Completed\\" + file)) File.Delete(queue + "Completed\\" + file);
                            // A request that succeeds is moved even if its count has reached ten,
                            // because the limit is checked only after a failure.
                            File.Move(queue + file, queue + "Completed\\" + file);

                        }
                        catch (Exception exception)
                        {
                            // A request file that holds no request is left in the queue as it is.
                            if (downloadRequest != null)
                            {
                                //log the error
                                downloadRequest.LastError = exception.Message;
                                // The error is saved at once, so a request under the limit stays
                                // in the queue with its latest message for the next run.
                                File.WriteAllText(queue + file, JsonConvert.SerializeObject(downloadRequest));
                                // Attempts were already counted above, so the failing run that
                                // raises the count to 10 moves the file, while counts 1 to 9 leave
                                // it queued.
                                if (downloadRequest.DownloadAttempts >= 10)
                                {
                                    Log.Info("  Download attempts exceded.");
                                    // The count is reset to 0 before the move, so a file copied
                                    // back from Failed into the queue gets ten fresh attempts.
                                    downloadRequest.DownloadAttempts = 0;
                                    File.WriteAllText(queue + file, JsonConvert.SerializeObject(downloadRequest));
                                    Log.Info("  Moving file to failed folder");
                                    //move it to the failed folder
                                    Directory.CreateDirectory(queue + "Failed");
                                    //delete the file and overwrite
                                    if (File.Exists(queue + "Failed\\" + file)) File.Delete(queue + "Failed\\" + file);
                                    File.Move(queue + file, queue + "Failed\\" + file);
                                    Log.Info("  Move succeeded.");
                                }
                            }
                            // Logged for every failure, including unreadable request files, which
                            // stay queued with their count unchanged.
                            Log.Error("Error " + exception);

                        }
                        finally
                        {
                            // Each file has its own stopwatch; the run's stopwatch goes on for the total.
                            filewatch.Stop();
                            Log.Info("  Download processing Completed " + file + " in " + filewatch.Elapsed);

                        }
                    }
                }

            }
            catch (Exception exception)
            {
                //log the error
                Log.Error("Error " + exception);               
            }
            finally
            {
                // Failures outside the per-file try, such as creating folders or listing the
                // queue, end the whole run in the outer catch; this finally still logs the total
                // time.
                executionwatch.Stop();
                Log.Info("  Download Check completed in " + executionwatch.Elapsed);

            }
            Log.Info("DOWNLOADER Finished");
        }
        /// <summary>
        /// Returns true when path resolves under the downloader location. GetFullPath collapses
        /// '..' segments before the case-insensitive prefix test, and with no location set the base
        /// is the current directory plus a separator. For base 'C:\Dl\', 'C:\Dl\a\f.zip' passes and
        /// 'C:\x\f.zip' fails.
        /// </summary>
        private bool IsInsideDownloaderLocation(string path)
        {
            var basePath = string.IsNullOrEmpty(downloaderLocation)
                ? Directory.GetCurrentDirectory() + Path.DirectorySeparatorChar
                : Path.GetFullPath(downloaderLocation);
            var fullPath = Path.GetFullPath(path);
            return fullPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase);
        }
    }
}
