using System.IO;
using System.Net.Http;
using System.Threading.Tasks;

namespace FileHandler
{
    /// <summary>
    /// Posts a file to Host as multipart form data: company, fileName and the file's bytes.
    /// </summary>
    public class FileUploader
    {
        public string Company { get; set; }
        public string File { get; set; }
        public string Host { get; set; }

        public async Task<bool> SendFile()
        {
            using (var client = new HttpClient())
            using (var form = new MultipartFormDataContent())
            {
                string fileName = Path.GetFileName(File);
                form.Add(new StringContent(Company ?? ""), "company");
                form.Add(new StringContent(fileName), "fileName");
                form.Add(new ByteArrayContent(System.IO.File.ReadAllBytes(File)), "file", fileName);
                HttpResponseMessage response = await client.PostAsync(Host, form).ConfigureAwait(false);
                return response.IsSuccessStatusCode;
            }
        }
    }
}
