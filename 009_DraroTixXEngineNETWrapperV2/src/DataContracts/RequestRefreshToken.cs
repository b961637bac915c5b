/*
 * Plain string fields for a token-refresh request; with default Json.NET settings these property
 * names, refresh_token included, become the JSON keys as written.
 */
namespace DraroTix.XEngineNETWrapperV2.DataContracts
{
    public class RequestRefreshToken
    {
        public string appKeyToken { get; set; }
        public string appId { get; set; }
        public string providerId { get; set; }
        public string clientId { get; set; }
        public string refresh_token { get; set; }
        public string configPath { get; set; }
    }
}
