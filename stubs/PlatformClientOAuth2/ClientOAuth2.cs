// Stand-in for PlatformClientOAuth2.ClientOAuth2, the client of the platform's OAuth2 broker (not served).
// It posts the request JSON as given to the broker and answers the broker's reply body as is.
// The broker URL is read from PlatformClientOAuth2.json ({"BrokerUrl": "..."}) in the request's configPath folder.
using System.IO;
using System.Net.Http;
using System.Text;
using Newtonsoft.Json.Linq;

namespace PlatformClientOAuth2
{
    public class ClientOAuth2
    {
        public string GetToken(string json) => Post("token", json);

        public string RefreshToken(string json) => Post("refresh", json);

        private static string Post(string action, string json)
        {
            string configPath = (string)JObject.Parse(json)["configPath"] ?? string.Empty;
            string brokerUrl = (string)JObject.Parse(File.ReadAllText(Path.Combine(configPath, "PlatformClientOAuth2.json")))["BrokerUrl"];
            using (var http = new HttpClient())
            using (var response = http.PostAsync(brokerUrl.TrimEnd('/') + "/" + action, new StringContent(json, Encoding.UTF8, "application/json")).Result)
                return response.Content.ReadAsStringAsync().Result;
        }
    }
}
