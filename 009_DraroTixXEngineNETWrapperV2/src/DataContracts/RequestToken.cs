/*
 * Plain string fields for a token request; with default Json.NET settings the property names
 * become the JSON keys unchanged.
 */
namespace DraroTix.XEngineNETWrapperV2.DataContracts
{
    public class RequestToken
    {
        public string appKeyToken { get; set; }
        public string appId { get; set; }
        public string providerId { get; set; }
        public string providerTypeId { get; set; }
        public string configPath { get; set; }
    }
}
