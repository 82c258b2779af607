/*
 * Holds one download job: company, source and destination text, a retry counter that starts at
 * zero, and the last run time and error text.
 */
namespace GarveTix.Models
{
    public class DownloadRequest
    {
        public DownloadRequest()
        {
            DownloadAttempts = 0;
        }

        public string Company { get; set; }
        public string Source { get; set; }
        public string Destination { get; set; }
        public int DownloadAttempts { get; set; }
        public string LastExecution { get; set; }
        public string LastError { get; set; }
    }
}
