/*
 * Read-only result for callers, since only code in the same assembly can set these identity,
 * license, RFC, transport key and user values.
 */
namespace DraroTix.XEngineNETWrapperV2.DataContracts
{
    public class EncryptedData
    {
        public string IdentityId { get; internal set; }
        public string LicenseId { get; internal set; }
        public string RFC { get; internal set; }
        public string TransportKey { get; internal set; }
        public string UserId { get; internal set; }
    }
}
