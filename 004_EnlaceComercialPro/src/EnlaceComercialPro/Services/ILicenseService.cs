/*
 * Licensing contract covering the hardware id, validation, key activation, trial requests, and
 * registration with code verification, all returning license or registration results. It also
 * gives the current user count and a synchronous cached LicenseInfo. Module assets decrypt in two
 * forms: one returns the text, the other follows the Try pattern with a bool and an out value.
 * Per-module enabled flags come back as a read-only map.
 */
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
        Task<RegistroLicenciaResultado> RegistrarAsync(RegistroLicenciaEntrada entrada);
        /// <summary>
        /// Shares RegistroLicenciaResultado with RegistrarAsync; verification is keyed by rfc and
        /// codigo.
        /// </summary>
        Task<RegistroLicenciaResultado> VerificarRegistroAsync(string rfc, string codigo);
        Task<int> GetCurrentUserCountAsync();
        LicenseInfo GetCachedLicense();
        Task RefreshBridgeAsync();
        string DecryptModuleAsset(string moduleName, string encryptedBase64);
        string GetRawLicenseEnvelope();
        bool TryDecryptModuleAsset(string moduleName, string encryptedBase64, out string decrypted);
        IReadOnlyDictionary<string, bool> GetModulesStatus();
    }
}
