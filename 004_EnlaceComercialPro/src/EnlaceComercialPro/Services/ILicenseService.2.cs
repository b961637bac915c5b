using System.Collections.Generic;
using System.Threading.Tasks;
using EnlaceComercialPro.Models;

namespace EnlaceComercialPro.Services
{
    public interface ILicenseService
    {
        string GetHWID();
        Task<LicenseInfo> ValidateLicenseAsync();
        Task<LicenseInfo> ActivateLicenseAsync(string licenseKey);
        Task<LicenseInfo> RequestTrialAsync(TrialRegistration registration);
        Task<int> GetCurrentUserCountAsync();
        /// <summary>
        /// Synchronous, unlike ValidateLicenseAsync, so it returns the cached value without an
        /// async call.
        /// </summary>
        LicenseInfo GetCachedLicense();
        string DecryptModuleAsset(string moduleName, string encryptedBase64);
        /// <summary>
        /// This Try form reports success through its bool and passes the text out through
        /// decrypted.
        /// </summary>
        bool TryDecryptModuleAsset(string moduleName, string encryptedBase64, out string decrypted);
        IReadOnlyDictionary<string, bool> GetModulesStatus();
    }
}
