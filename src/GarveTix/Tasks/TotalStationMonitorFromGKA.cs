/*
 * Converts total station readings from .gka text files into JFL output, one JFL file per source
 * file. Execute reads each file in the GKDFolder line by line, putting 15-field lines into a
 * header and 32-field lines into readings on that header. It then builds the JFL text from
 * CreateHeader plus one CreateAsset entry per station name found in the readings, writes it to the
 * JFL export folder, and moves the source to Completed. A ~pause.txt in the GKDFolder stops the
 * run before the next file, and a file that fails stays in place for the next run.
 */
using System;
using System.Linq;
using Tasks.Base;
using System.IO;
using DAL;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.Configuration;
using System.Diagnostics;
using GarveTix.Models;

namespace GarveTix.Tasks
{
    public class TotalStationMonitorFromGKA : TaskBase
    {
        readonly string integrationServer = ConfigurationManager.AppSettings["IntegrationServer"];
        readonly string intergrationDatabase = ConfigurationManager.AppSettings["IntergrationDatabase"];        
        public TotalStationMonitorFromGKA(Trigger trigger, FileInfo logFile)
            : base("TotalStation Monitoring From GKA files", "Performs TotalStation monitoring from GKA files.", trigger, logFile)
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
                // GKDFolder and JFLExportFolder are joined to file names by concatenation, so both
                // settings need a trailing separator.
                var gkdFolder = ConfigurationManager.AppSettings["GKDFolder"];
                Directory.CreateDirectory(gkdFolder);
                // Checked here before listing and again before each file, so creating ~pause.txt
                // lets the current file finish and skips the rest.
                if (!File.Exists(gkdFolder + "~pause.txt"))
                {
                    string[] extensions = new string[] { ".gka" };
                    // Only names ending in .gka, in any case, are taken, and the list is fixed
                    // when the run starts.
                    var files = Directory.EnumerateFiles(gkdFolder)
                        .Where(x => extensions.Any(ext => ext.ToLower() == Path.GetExtension(x).ToLower()))
                        .Select(Path.GetFileName).ToList();
                    Log.Info("Files in queue: " + files.Count);

                    foreach (var file in files)
                    {
                        // A fresh header per file keeps one file's readings out of the next file's
                        // JFL output.
                        GKAHeader gkdHeader = new GKAHeader();
                        if (File.Exists(gkdFolder + "~pause.txt")) { break; }
                        try
                        {


                            using (StreamReader r = new StreamReader(gkdFolder + file))
                            {
                                string line;
                                while ((line = r.ReadLine()) != null)
                                {
                                    // Marker text is matched anywhere in the line and in any case,
                                    // and such lines are skipped before splitting.
                                    if (line.ToLower().Contains("#gnv11") || line.ToLower().Contains("#end11"))
                                    {
                                        continue;
                                    }
                                    var fields = line.Split(',');
                                    // The field count alone decides the line type: 15 fields fill
                                    // the header, 32 add a reading, and any other count, including
                                    // a blank line, is ignored. A later 15-field line overwrites
                                    // the header values set by an earlier one.
                                    if (fields.Count() == 15)
                                    {
                                        gkdHeader.StationId = int.Parse(fields[0]);
                                        gkdHeader.StationName = fields[1];
                                        // These parse calls use the current culture. A malformed or
                                        // blank field throws, which ends this file only: it stays in
                                        // the folder and the next file is read.
                                        gkdHeader.GPSWeeks = double.Parse(fields[2]);
                                        gkdHeader.GPSDays = double.Parse(fields[3]);
                                        gkdHeader.GPSSeconds = double.Parse(fields[4]);
                                        gkdHeader.Unknown5 = decimal.Parse(fields[5]);
                                        gkdHeader.Face = int.Parse(fields[6]);
                                        gkdHeader.SD = decimal.Parse(fields[7]);
                                        gkdHeader.DSD = decimal.Parse(fields[8]);
                                        gkdHeader.Unknown9 = decimal.Parse(fields[9]);
                                        gkdHeader.HA = decimal.Parse(fields[10]);
                                        gkdHeader.DHA = decimal.Parse(fields[11]);
                                        gkdHeader.VA = decimal.Parse(fields[12]);
                                        gkdHeader.DVA = decimal.Parse(fields[13]);
                                        gkdHeader.Unknown14 = decimal.Parse(fields[14]);
                                    }
                                    else if (fields.Count() == 32)
                                    {
                                        // Fields 0 to 14 follow the header layout, and fields 19
                                        // to 23 carry the X, Y, Z, DE and DN values that
                                        // CreateAsset averages.
                                        var gkdReading = new GKAReading();
                                        gkdReading.StationId = int.Parse(fields[0]);
                                        gkdReading.StationName = fields[1];
                                        gkdReading.GPSWeeks = double.Parse(fields[2]);
                                        gkdReading.GPSDays = double.Parse(fields[3]);
                                        gkdReading.GPSSeconds = double.Parse(fields[4]);
                                        gkdReading.Unknown5 = decimal.Parse(fields[5]);
                                        gkdReading.Face = int.Parse(fields[6]);
                                        gkdReading.SD = decimal.Parse(fields[7]);
                                        gkdReading.DSD = decimal.Parse(fields[8]);
                                        gkdReading.Unknown9 = decimal.Parse(fields[9]);
                                        gkdReading.HA = decimal.Parse(fields[10]);
                                        gkdReading.DHA = decimal.Parse(fields[11]);
                                        gkdReading.VA = decimal.Parse(fields[12]);
                                        gkdReading.DVA = decimal.Parse(fields[13]);
                                        gkdReading.Unknown14 = decimal.Parse(fields[14]);
                                        gkdReading.Unknown15 = decimal.Parse(fields[15]);
                                        gkdReading.Unknown16 = decimal.Parse(fields[16]);
                                        gkdReading.Unknown17 = decimal.Parse(fields[17]);
                                        gkdReading.Unknown18 = decimal.Parse(fields[18]);
                                        gkdReading.X = decimal.Parse(fields[19]);
                                        gkdReading.Y = decimal.Parse(fields[20]);
                                        gkdReading.Z = decimal.Parse(fields[21]);
                                        gkdReading.DE = decimal.Parse(fields[22]);
                                        gkdReading.DN = decimal.Parse(fields[23]);
                                        gkdReading.Unknown24 = decimal.Parse(fields[24]);
                                        gkdReading.Unknown25 = decimal.Parse(fields[25]);
                                        gkdReading.Unknown26 = decimal.Parse(fields[26]);
                                        // Fields 27, 29 and 30 are kept as raw text, so any
                                        // content there is accepted, while the other fields must
                                        // parse as numbers.
                                        gkdReading.Unknown27 = fields[27];
                                        gkdReading.Unknown28 = decimal.Parse(fields[28]);
                                        gkdReading.Unknown29 = fields[29];
                                        gkdReading.Unknown30 = fields[30];
                                        gkdReading.Unknown31 = decimal.Parse(fields[31]);

                                        // Readings keep file order, which CreateAsset uses to pick
                                        // its first and last reading.
                                        gkdHeader.Readings.Add(gkdReading);
                                    }
                                }
                            }

                            var company = ConfigurationManager.AppSettings["Company"];
                            Log.Info("Creating jfl in memory");
                            Log.Info("Creating jfl header");
                            // The JFL text has one line per entry, each ending with a comma and
                            // CRLF: the header line first, then one line per station.
                            string jflText = CreateHeader(company);
                            Log.Info("Finished creating jfl header");
                            Log.Info("Creating jfl assets");
                            // Station names come from the readings, not the header, so a file with
                            // no 32-field lines produces a JFL that holds only the header line.
                            var stations = gkdHeader.Readings.Select(x => x.StationName).Distinct().ToList();
                            foreach (var station in stations)
                            {
                                // A station with no face 1 readings adds an empty string and so no
                                // line.
                                jflText += CreateAsset(gkdHeader, station);
                            }
                            Log.Info("Finished creating jfl assets");
                            Log.Info("Finished creating jfl in memory");

                            Log.Info("Creating jfl file");
                            var outputdirectory = ConfigurationManager.AppSettings["JFLExportFolder"];

                            // Characters 1 to 6 of a new GUID join the millisecond timestamp to
                            // keep names distinct when two files are written in the same
                            // millisecond.
                            var uniqueFileGUID = Guid.NewGuid().ToString().Substring(1, 6);
                            var filename = "TotalStation Monitor - " + DateTime.Now.ToString("ddMMyyyyHHmmssfff") + "-" + uniqueFileGUID + ".jfl";
                            Directory.CreateDirectory(outputdirectory);
                            // The source .gka file then moves to Completed, so it is read once.
                            File.WriteAllText(outputdirectory + filename, jflText);
                            Directory.CreateDirectory(gkdFolder + "Completed");
                            // Any earlier Completed copy with the same name is deleted first so
                            // the move does not meet an existing file.
                            if (File.Exists(gkdFolder + "Completed\\" + file)) File.Delete(gkdFolder + "Completed\\" + file);
                            File.Move(gkdFolder + file, gkdFolder + "Completed\\" + file);
                        }
                        catch (Exception exception)
                        {
                            // An exception anywhere in the try, even after the JFL is written,
                            // leaves the .gka in place to be read again next run, and the loop
                            // goes on to the next file.
                            Log.Error("Error in " + file + ": " + exception);
                        }
                    }

                }

            }
            catch (Exception exception)
            {
                // Catches failures outside the per-file try, such as a missing GKDFolder setting
                // or a listing error, and these end the run.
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
        /// Builds the first JFL line with unquoted keys and quoted values; DateCreated and
        /// TimeCreated both carry the same full date and time.
        /// </summary>
        private string CreateHeader(string company)
        {
            try
            {
                string jflHeader = "{" +
                    string.Format("Company:\"{0}\", Name:\"TotalStationReading\",User:\"TotalStationReader\",DateCreated:\"{1}\",TimeCreated:\"{2}\"",
                    company,
                    DateTime.Now.ToString("dd/MMM/yyyy HH:mm:ss"),
                    DateTime.Now.ToString("dd/MMM/yyyy HH:mm:ss"))
                    + "},\r\n";

                return jflHeader;
            }
            catch (Exception exception)
            {
                // Rethrows so the per-file catch in Execute logs the error and leaves the source
                // file in place.
                throw exception;
            }
        }
        /// <summary>
        /// Builds one JFL line for a station from its face 1 readings, or returns an empty string
        /// when there are none. Position values are averages, so two readings with X 10.0 and 12.0
        /// give X 11.0. The geometry repeats the averaged X, Y and Z as a POINT.
        /// </summary>
        private string CreateAsset(GKAHeader gkdHeader, string stationName)
        {
            try
            {
                // Only face 1 readings count, so the Face value written below is always 1.
                var readings = gkdHeader.Readings.Where(x => x.StationName == stationName & x.Face == 1).ToList();
                if (readings.Count > 0)
                {
                    // Averages are decimals and are formatted by String.Format under the current
                    // culture, so the decimal separator follows that culture.
                    var averagex = readings.Average(x => x.X);
                    var averagey = readings.Average(x => x.Y);
                    var averagez = readings.Average(x => x.Z);
                    var averagede = readings.Average(x => x.DE);
                    var averagedn = readings.Average(x => x.DN);
                    // First and last follow file order, not time, and MinLogTime and MaxLogTime
                    // below come from these two readings' EdittedDate.
                    var firstreading = readings.FirstOrDefault();
                    var lastreading = readings.LastOrDefault();
                    // Writes the station name to the console, outside the task log.
                    Console.WriteLine(lastreading.StationName);

                    // _FOID joins the header's station name, the last reading's station id and
                    // name, and today's date as yyyyMMdd, so header 'H' with reading 3 at 'P1'
                    // gives 'H-3-P1-' followed by that date. kcapdate and _EDITTED both use the
                    // last reading's EdittedDate.
                    var jflAsset = "{" + string.Format("_CLASS:\"TotalStationReading\",_FOID:\"{0}\", _STYLE:\"Green,4,0\", _GEOM:\"POINT({10} {11} {12})\",kcapdate:\"{1}\", _EDITTED: \"{2}\", StationID:\"{3}\", m_SiteName:\"{4}\", m_StationId:\"{5}\", m_StationName:\"{6}\", Face:\"{7}\", DE:\"{8}\", DN:\"{9}\", X:\"{10}\", Y:\"{11}\", Z:\"{12}\", MinLogTime:\"{13}\", MaxLogTime:\"{14}\"",
                   string.Format("{0}-{1}-{2}-{3}", gkdHeader.StationName, lastreading.StationId, lastreading.StationName, DateTime.Now.ToString("yyyyMMdd")),
                   lastreading.EdittedDate.ToString("dd/MMM/yyyy HH:mm:ss"),
                   lastreading.EdittedDate.ToString("dd/MMM/yyyy HH:mm:ss"),
                   lastreading.StationId,
                   gkdHeader.StationName,
                   lastreading.StationId,
                   lastreading.StationName,
                   lastreading.Face,
                   averagede,
                   averagedn,
                   averagex,
                   averagey,
                   averagez,
                   firstreading.EdittedDate.ToString("dd/MMM/yyyy HH:mm:ss"),
                   lastreading.EdittedDate.ToString("dd/MMM/yyyy HH:mm:ss")) + "},\r\n";



                    return jflAsset;
                }
                // Returned when the station has no face 1 reading.
                return "";
                

            }
            catch (Exception exception)
            {
                // Rethrows to Execute's per-file catch, as CreateHeader does.
                throw exception;
            }

        }        
    }
}
