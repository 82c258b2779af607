// Stand-in for the integration web server, which can't be had here. It answers the calls GarveTix
// makes, each computed from a data folder:
//   account.json             {"username":…,"password":…}, the account /api/ calls must give
//   records.json             the records /api/getdata filters (foid, featclass, company, geom,
//                            jobname, created, modified, json)
//   ConsoleConfigs/          zipped for /api/getconsoleconfig
//   store/<company>/<file>   served to GET /store/<company>/<file>
//   uploads/                 where the upload calls store what they get
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Globalization;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Net;
using System.Text;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace IntegrationServer
{
    public class Server
    {
        private readonly HttpListener listener = new HttpListener();
        private readonly string dataFolder;

        public Server(int port, string dataFolder)
        {
            this.dataFolder = Path.GetFullPath(dataFolder);
            listener.Prefixes.Add("http://127.0.0.1:" + port + "/");
        }

        public static void Main(string[] args)
        {
            if (args.Length < 2)
            {
                Console.Error.WriteLine("usage: IntegrationServer.exe PORT DATAFOLDER");
                Environment.Exit(2);
            }
            var server = new Server(int.Parse(args[0]), args[1]);
            server.Start();
            Console.WriteLine("Serving " + server.dataFolder + " on http://127.0.0.1:" + args[0] + "/");
            System.Threading.Thread.Sleep(System.Threading.Timeout.Infinite);
        }

        public void Start()
        {
            listener.Start();
            listener.BeginGetContext(OnContext, null);
        }

        public void Stop()
        {
            listener.Close();
        }

        private void OnContext(IAsyncResult result)
        {
            HttpListenerContext context;
            try
            {
                context = listener.EndGetContext(result);
                listener.BeginGetContext(OnContext, null);
            }
            catch (Exception)
            {
                return; // stopped
            }
            try
            {
                Handle(context.Request, context.Response);
            }
            catch (Exception ex)
            {
                Send(context.Response, 500, Encoding.UTF8.GetBytes(ex.Message));
            }
        }

        private void Handle(HttpListenerRequest request, HttpListenerResponse response)
        {
            string path = request.Url.AbsolutePath;
            NameValueCollection query = request.QueryString;
            if (path.StartsWith("/api/", StringComparison.OrdinalIgnoreCase))
            {
                JObject account = JObject.Parse(File.ReadAllText(Path.Combine(dataFolder, "account.json")));
                if (query["username"] != (string)account["username"] || query["password"] != (string)account["password"])
                    Send(response, 401, new byte[0]);
                else if (path.Equals("/api/getdata", StringComparison.OrdinalIgnoreCase))
                    SendJson(response, new JObject { ["jsonData"] = GetData(query["company"], query["featclass"], ParseDate(query["startdate"])) });
                else if (path.Equals("/api/getconsoleconfig", StringComparison.OrdinalIgnoreCase))
                    Send(response, 200, ZipFolder(Path.Combine(dataFolder, "ConsoleConfigs")));
                else
                    Send(response, 404, new byte[0]);
            }
            else if (path.StartsWith("/store/", StringComparison.OrdinalIgnoreCase))
            {
                string[] parts = path.Substring(7).Split('/').Select(Uri.UnescapeDataString).Select(Path.GetFileName).ToArray();
                string file = Path.Combine(dataFolder, "store", parts[0], parts.Length > 1 ? parts[1] : "");
                if (parts.Length == 2 && File.Exists(file)) Send(response, 200, File.ReadAllBytes(file));
                else Send(response, 404, new byte[0]);
            }
            else if (path.EndsWith("/tracker/uploadjflfile", StringComparison.OrdinalIgnoreCase))
            {
                var form = ReadForm(request);
                Store("", Encoding.UTF8.GetString(form["filename"]), Convert.FromBase64String(Encoding.ASCII.GetString(form["file"])), response);
            }
            else if (path.EndsWith("/tracker/uploadfile", StringComparison.OrdinalIgnoreCase))
            {
                var form = ReadForm(request);
                Store("", Encoding.UTF8.GetString(form["fileName"]), form["file"], response);
            }
            else if (path.TrimEnd('/').EndsWith("/tracker/UploadImage", StringComparison.OrdinalIgnoreCase))
            {
                var form = ReadForm(request);
                string location = form.ContainsKey("fileLocation") ? Encoding.UTF8.GetString(form["fileLocation"]) : "";
                Store(location, Encoding.UTF8.GetString(form["fileName"]), Convert.FromBase64String(Encoding.ASCII.GetString(form["file"])), response);
            }
            else
            {
                Send(response, 404, new byte[0]);
            }
        }

        private static DateTime ParseDate(string text)
        {
            DateTime date;
            if (DateTime.TryParseExact(text, "dd/MMM/yyyy HH:mm:ss.fffffff", CultureInfo.InvariantCulture, DateTimeStyles.None, out date)) return date;
            return DateTime.Parse(text, CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// The records of the company and feature class modified after startDate, oldest first,
        /// as a JSON array in a string; "" when none match.
        /// </summary>
        private string GetData(string company, string featClass, DateTime startDate)
        {
            var records = JArray.Parse(File.ReadAllText(Path.Combine(dataFolder, "records.json")))
                .Where(r => (string)r["company"] == company && (string)r["featclass"] == featClass && (DateTime)r["modified"] > startDate)
                .OrderBy(r => (DateTime)r["modified"]).ToList();
            return records.Count == 0 ? "" : new JArray(records).ToString(Formatting.None);
        }

        private static byte[] ZipFolder(string folder)
        {
            string zip = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".zip");
            ZipFile.CreateFromDirectory(folder, zip);
            byte[] bytes = File.ReadAllBytes(zip);
            File.Delete(zip);
            return bytes;
        }

        private void Store(string location, string fileName, byte[] bytes, HttpListenerResponse response)
        {
            string folder = Path.Combine(dataFolder, "uploads", location.Replace("..", ""));
            Directory.CreateDirectory(folder);
            File.WriteAllBytes(Path.Combine(folder, Path.GetFileName(fileName)), bytes);
            SendJson(response, new JObject { ["success"] = "true" });
        }

        /// <summary>
        /// The fields of a url-encoded or multipart form, by name.
        /// </summary>
        private static Dictionary<string, byte[]> ReadForm(HttpListenerRequest request)
        {
            var fields = new Dictionary<string, byte[]>();
            byte[] body;
            using (var ms = new MemoryStream())
            {
                request.InputStream.CopyTo(ms);
                body = ms.ToArray();
            }
            string contentType = request.ContentType ?? "";
            if (!contentType.StartsWith("multipart/", StringComparison.OrdinalIgnoreCase))
            {
                foreach (string pair in Encoding.ASCII.GetString(body).Split('&').Where(p => p.Contains("=")))
                    fields[WebUtility.UrlDecode(pair.Substring(0, pair.IndexOf('=')))] = Encoding.UTF8.GetBytes(WebUtility.UrlDecode(pair.Substring(pair.IndexOf('=') + 1)));
                return fields;
            }
            string boundary = "--" + contentType.Split(';').Select(p => p.Trim()).First(p => p.StartsWith("boundary=")).Substring(9).Trim('"');
            string text = Encoding.GetEncoding("ISO-8859-1").GetString(body);
            foreach (string part in text.Split(new[] { boundary }, StringSplitOptions.None).Skip(1))
            {
                int headerEnd = part.IndexOf("\r\n\r\n", StringComparison.Ordinal);
                if (headerEnd < 0) continue;
                string headers = part.Substring(0, headerEnd);
                int nameAt = headers.IndexOf("name=", StringComparison.OrdinalIgnoreCase);
                string name = headers.Substring(nameAt + 5).Split(';', '\r')[0].Trim('"', ' ');
                string content = part.Substring(headerEnd + 4);
                if (content.EndsWith("\r\n")) content = content.Substring(0, content.Length - 2);
                fields[name] = Encoding.GetEncoding("ISO-8859-1").GetBytes(content);
            }
            return fields;
        }

        private static void SendJson(HttpListenerResponse response, JObject json)
        {
            response.ContentType = "application/json";
            Send(response, 200, Encoding.UTF8.GetBytes(json.ToString(Formatting.None)));
        }

        private static void Send(HttpListenerResponse response, int status, byte[] body)
        {
            response.StatusCode = status;
            response.ContentLength64 = body.Length;
            response.OutputStream.Write(body, 0, body.Length);
            response.Close();
        }
    }
}
