#nullable disable
using System.Net;
using System.Net.NetworkInformation;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;

namespace EnlaceComercialPro.Services.Security;

/// <summary>
/// Gestiona un certificado TLS propio del portal para soportar Service Worker
/// (PWA app-mode) en la LAN. Browsers exigen HTTPS no-confiable-root → certificado
/// auto-firmado con SAN por cada IP/hostname local que consume el portal.
///
/// El cert+KEY se persisten en disco bajo ProgramData; la password de la KEY se
/// persiste cifrada usando DPAPI machine-scope (sólo descifrable en este equipo).
///
/// Resultado: en cada arranque el portal reutiliza el mismo cert → el operador
/// instala el .crt una sola vez en su browser y desde ahí ve "Instalar app".
/// </summary>
public static class HttpsCertManager
{
    /// <summary>
    /// The .pfx and its encrypted password live side by side, and LoadCert needs both.
    /// </summary>
    private const string CERT_DIR_NAME  = "certs";
    private const string CERT_FILE      = "portal.pfx";
    private const string CERT_PASS_FILE = "portal.pfx.key";

    private static string CertDir
        => Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
                        "EnlaceComercialPro_Data", CERT_DIR_NAME);
    private static string CertPath  => Path.Combine(CertDir, CERT_FILE);
    private static string PassPath  => Path.Combine(CertDir, CERT_PASS_FILE);

    /// <summary>
    /// Retorna el cert (cargado o generado). Si los SAN actuales (lista de IPs local)
    /// no coinciden con los del cert persistido, regenera.
    /// </summary>
    public static X509Certificate2 GetOrCreateServerCert()
    {
        // Any failure here falls through to regeneration, which overwrites both files. This covers
        // a corrupt .pfx, a wrong password, or a blob protected on another computer.
        try
        {
            if (File.Exists(CertPath) && File.Exists(PassPath))
            {
                var existing = LoadCert();
                if (existing != null && IsValidForCurrentMachine(existing))
                    return existing;
            }
        }
        catch { /* fall to regeneration */ }

        return GenerateAndPersist();
    }

    private static X509Certificate2 LoadCert()
    {
        // LocalMachine DPAPI scope means this blob only decrypts on the computer that wrote it.
        var pass = ProtectedDataDecrypt(File.ReadAllBytes(PassPath));
        // MachineKeySet keeps the key out of a user profile. PersistKeySet keeps it from being
        // deleted when this object is disposed.
        return new X509Certificate2(CertPath, pass,
            X509KeyStorageFlags.MachineKeySet | X509KeyStorageFlags.Exportable | X509KeyStorageFlags.PersistKeySet);
    }

    /// <summary>
    /// Verifica que el cert persistido incluya todas las IPs de la máquina actual
    /// en su SAN, y que no expire en los próximos 30 días.
    /// </summary>
    private static bool IsValidForCurrentMachine(X509Certificate2 cert)
    {
        // A 10-year cert is reused until 30 days before NotAfter, then replaced.
        if (cert.NotAfter < DateTime.UtcNow.AddDays(30)) return false;   // expira pronto → regenerar
        // Only up, non-loopback IPv4 addresses are checked. A renamed machine alone does not
        // trigger regeneration.
        var localIps = CollectLocalIps();
        // Buscar extensión SAN (OID 2.5.29.17).
        var sanExt = cert.Extensions["2.5.29.17"];
        if (sanExt == null) return false;
        var sanText = new AsnEncodedData(sanExt.Oid, sanExt.RawData).Format(multiLine: true);
        foreach (var ip in localIps)
        {
            // Every current IP must appear in the SAN. IPs in the cert that are no longer present
            // do not force regeneration.
            if (!sanText.Contains(ip.ToString())) return false;
        }
        return true;
    }

    private static X509Certificate2 GenerateAndPersist()
    {
        Directory.CreateDirectory(CertDir);

        // 1) Subject + SAN
        var sanBuilder = new SubjectAlternativeNameBuilder();
        sanBuilder.AddDnsName("localhost");
        sanBuilder.AddDnsName(Environment.MachineName);
        sanBuilder.AddDnsName(Environment.MachineName.ToLowerInvariant());
        sanBuilder.AddIpAddress(IPAddress.Loopback);
        sanBuilder.AddIpAddress(IPAddress.IPv6Loopback);
        foreach (var ip in CollectLocalIps())
        {
            // AddIpAddress can throw; skipping keeps one bad or repeated address from aborting
            // generation.
            try { sanBuilder.AddIpAddress(ip); } catch { /* ya añadida o inválida — skip */ }
        }

        // 2) Generar par de claves + cert auto-firmado (2048 bits, validez 10 años)
        using var rsa = RSA.Create(2048);
        var req = new CertificateRequest(
            $"CN=EnlaceComercialPro-{Environment.MachineName}, O=Enlace Comercial Pro, C=MX",
            rsa, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1);

        req.CertificateExtensions.Add(sanBuilder.Build(critical: false));
        // Marks the cert as not a CA, so it cannot sign other certificates.
        req.CertificateExtensions.Add(new X509BasicConstraintsExtension(false, false, 0, true));
        req.CertificateExtensions.Add(new X509KeyUsageExtension(
            X509KeyUsageFlags.DigitalSignature | X509KeyUsageFlags.KeyEncipherment, critical: true));
        // The only extended usage is serverAuth, so the cert is for the HTTPS server only.
        req.CertificateExtensions.Add(new X509EnhancedKeyUsageExtension(
            new OidCollection { new Oid("1.3.6.1.5.5.7.3.1") /* serverAuth */ }, critical: true));

        // NotBefore is one day back so clients whose clocks run behind accept the cert
        // immediately.
        using var cert = req.CreateSelfSigned(DateTimeOffset.UtcNow.AddDays(-1), DateTimeOffset.UtcNow.AddYears(10));

        // 3) Export PFX con random password; password se guarda cifrada con DPAPI machine
        var pass  = GenerateRandomPassword();
        var bytes = cert.Export(X509ContentType.Pfx, pass);
        File.WriteAllBytes(CertPath, bytes);
        // The password file is written after the .pfx. Both must exist before a later start will
        // try to load them.
        File.WriteAllBytes(PassPath, ProtectedDataEncrypt(pass));

        // 4) Instalar cert en Trusted Root del LocalMachine store (best-effort).
        //    Esto elimina los warnings en Chrome/Edge local para localhost y MACHINE_NAME.
        //    Para IPs LAN, el operador debe instalar el .crt públicamente expuesto.
        TryInstallToTrustedRoot(cert);

        // Reload from disk para asegurar PersistKeySet
        return new X509Certificate2(CertPath, pass,
            X509KeyStorageFlags.MachineKeySet | X509KeyStorageFlags.Exportable | X509KeyStorageFlags.PersistKeySet);
    }

    /// <summary>Expone el cert público (sin clave privada) para descargar e instalar en clientes.</summary>
    public static byte[] GetPublicCertBytes()
    {
        var cert = GetOrCreateServerCert();
        // DER export of the public part only; the private key is never included.
        return cert.Export(X509ContentType.Cert);
    }

    private static IPAddress[] CollectLocalIps()
    {
        // On any enumeration failure the list is empty. The SAN check then passes on expiry alone,
        // and generation adds only the names and loopbacks.
        try
        {
            return NetworkInterface.GetAllNetworkInterfaces()
                .Where(ni => ni.OperationalStatus == OperationalStatus.Up)
                .SelectMany(ni => ni.GetIPProperties().UnicastAddresses)
                .Select(a => a.Address)
                .Where(a => a.AddressFamily == System.Net.Sockets.AddressFamily.InterNetwork
                            && !IPAddress.IsLoopback(a))
                .Distinct()
                .ToArray();
        }
        catch { return Array.Empty<IPAddress>(); }
    }

    /// <summary>
    /// Adding to LocalMachine Root needs admin rights. Without them the failure is swallowed and
    /// the portal still starts with the cert.
    /// </summary>
    private static void TryInstallToTrustedRoot(X509Certificate2 cert)
    {
        try
        {
            using var store = new X509Store(StoreName.Root, StoreLocation.LocalMachine);
            store.Open(OpenFlags.ReadWrite);
            // Sólo añadir el cert público (sin clave privada) en Trusted Root
            using var pub = new X509Certificate2(cert.Export(X509ContentType.Cert));
            store.Add(pub);
        }
        catch { /* sin privilegios admin/system — el operador tendrá que aceptar manualmente */ }
    }

    private static string GenerateRandomPassword()
    {
        // 24 random bytes give a 32-character Base64 password with no padding, since 24 is a
        // multiple of 3.
        Span<byte> buf = stackalloc byte[24];
        RandomNumberGenerator.Fill(buf);
        return Convert.ToBase64String(buf);
    }

    /// <summary>
    /// No extra entropy is used, so decryption depends only on being on this computer.
    /// </summary>
    private static byte[] ProtectedDataEncrypt(string plain)
        => System.Security.Cryptography.ProtectedData.Protect(
            System.Text.Encoding.UTF8.GetBytes(plain),
            optionalEntropy: null,
            scope: System.Security.Cryptography.DataProtectionScope.LocalMachine);

    private static string ProtectedDataDecrypt(byte[] encrypted)
    {
        var plain = System.Security.Cryptography.ProtectedData.Unprotect(
            encrypted, optionalEntropy: null,
            scope: System.Security.Cryptography.DataProtectionScope.LocalMachine);
        return System.Text.Encoding.UTF8.GetString(plain);
    }
}
