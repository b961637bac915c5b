/*
 * Implements ILicenseService by returning a fixed LicenseInfo from GetCachedLicense and a fixed
 * user count from GetCurrentUserCountAsync, the two members the tests here rely on. Every other
 * member throws NotSupportedException. A test that reaches validation, activation, hardware id or
 * module assets therefore fails instead of passing silently.
 */
using EnlaceComercialPro.Models;
using EnlaceComercialPro.Services;

namespace EnlaceComercialPro.Tests.Plataforma;

/// <summary>A cached licence and a user count, for the seat rules.</summary>
internal sealed class LicenciaFalsa(LicenseInfo info, int usuarios) : ILicenseService
{
    /// <summary>
    /// An invalid licence with zero users, used where a test must be refused before any seat
    /// counting matters.
    /// </summary>
    public static LicenciaFalsa Invalida() => new(new LicenseInfo { IsValid = false }, 0);

    public LicenseInfo GetCachedLicense() => info;
    /// <summary>
    /// NominaYChoferTests pairs this count with MaxUsers to show a full seat and a free one.
    /// </summary>
    public Task<int> GetCurrentUserCountAsync() => Task.FromResult(usuarios);
    public string GetHWID() => throw new NotSupportedException();
    public Task<LicenseInfo> ValidateLicenseAsync() => throw new NotSupportedException();
    public Task<LicenseInfo> ActivateLicenseAsync(string licenseKey) => throw new NotSupportedException();
    public Task<LicenseInfo> RequestTrialAsync(TrialRegistration registration) => throw new NotSupportedException();
    public Task<RegistroLicenciaResultado> RegistrarAsync(RegistroLicenciaEntrada entrada) => throw new NotSupportedException();
    public Task<RegistroLicenciaResultado> VerificarRegistroAsync(string rfc, string codigo) => throw new NotSupportedException();
    public Task RefreshBridgeAsync() => throw new NotSupportedException();
    public string DecryptModuleAsset(string moduleName, string encryptedBase64) => throw new NotSupportedException();
    public string GetRawLicenseEnvelope() => throw new NotSupportedException();
    public bool TryDecryptModuleAsset(string moduleName, string encryptedBase64, out string decrypted) => throw new NotSupportedException();
    public IReadOnlyDictionary<string, bool> GetModulesStatus() => throw new NotSupportedException();
}
