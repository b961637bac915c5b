/*
 * Fetches a key string over HTTP: it sends a GET to the URL with appKeyToken as the Authorization
 * header, parses the JSON body and returns its base64Key value. On an HttpRequestException it
 * returns an empty string and sets errorObj with a source, a user message and a technical message
 * that includes the response body.
 */
using System.Net.Http;
using System.Reflection;
using DraroTix.XEngineNETWrapperV2.DataContracts;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace DraroTix.XEngineNETWrapperV2.CryptoServices
{
    public class CryptoService
    {
        public string GetMasterKeyBritevexNube(string url, string appKeyToken, out Error errorObj)
        {
            errorObj = null;
            string masterKey = string.Empty;
            using (var httpClient = new HttpClient())
            {
                httpClient.DefaultRequestHeaders.Add("Authorization", appKeyToken);
                httpClient.DefaultRequestHeaders.Add("Cache-Control", "no-cache");
                string httpResult = string.Empty;
                try
                {
                    // Blocking on the task can deadlock if called from a thread with a
                    // synchronization context.
                    HttpResponseMessage response = httpClient.GetAsync(url).GetAwaiter().GetResult();
                    // The body is read before EnsureSuccessStatusCode so that a failing response's
                    // text can still go into TechMessage.
                    httpResult = response.Content.ReadAsStringAsync().GetAwaiter().GetResult();
                    response.EnsureSuccessStatusCode();
                    dynamic data = JsonConvert.DeserializeObject(httpResult);
                    masterKey = data.base64Key;
                }
                catch (HttpRequestException e)
                {
                    // Only HttpRequestException is caught here; JSON parsing errors propagate to
                    // the caller.
                    Error error = new Error();
                    error.Source = $"{Assembly.GetExecutingAssembly().GetName().Name} - {MethodBase.GetCurrentMethod().DeclaringType.Name} - {MethodBase.GetCurrentMethod().Name}";
                    error.Message = $"Hubo un error al tratar de obtener la llave maestra de la API de servicios de encriptación.";
                    error.TechMessage = $"{e.Message} - Respuesta API: {httpResult}";
                    errorObj = error;
                }
            }
            return masterKey;
        }
    }
}
