// Stand-in for CVData.Client, the maker's client of its data service: JSON over HTTP to the
// address in the setting CVDATA_URL (the data service stand-in in stubs/CVDataService).
using System;
using System.Net;
using System.Net.Http;
using System.Text;
using System.Threading.Tasks;
using Newtonsoft.Json;

namespace CVData.Client
{
    public static class CVDataServiceClient
    {
        static readonly HttpClient Http = new HttpClient();

        static string Url(string path) => (Environment.GetEnvironmentVariable("CVDATA_URL") ?? "").TrimEnd('/') + path;

        /// <summary>Not found gives default(T); other failures throw.</summary>
        public static async Task<T> GetAsync<T>(string path)
        {
            using (var response = await Http.GetAsync(Url(path)))
            {
                if (response.StatusCode == HttpStatusCode.NotFound) return default;
                response.EnsureSuccessStatusCode();
                return JsonConvert.DeserializeObject<T>(await response.Content.ReadAsStringAsync());
            }
        }

        public static async Task<T> PostAsync<T>(string path, object body)
        {
            var content = new StringContent(JsonConvert.SerializeObject(body), Encoding.UTF8, "application/json");
            using (var response = await Http.PostAsync(Url(path), content))
            {
                response.EnsureSuccessStatusCode();
                return JsonConvert.DeserializeObject<T>(await response.Content.ReadAsStringAsync());
            }
        }
    }
}
