/*
 * Loads certificate-authority certificates from embedded resources and a fixed folder, caches them
 * for up to one hour across all callers, and splits them into self-issued anchors and
 * intermediates. ValidarCadena builds an X509 chain that trusts only those anchors and turns the
 * first failing chain status into a Spanish error. It then checks that the chain ends at a loaded
 * anchor and applies ValidarProposito's usage rules. ObtenerCurp reads the identifier from a
 * subject attribute, falling back to a regex over the subject text.
 * ResultadoCadena.RevocacionVerificada reports whether an online revocation check actually
 * completed.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

internal static class ValidadorEFirmaSat
{
    /// <summary>
    /// Folder read on every cache reload; only .cer and .crt files between 1 byte and 64 KB are
    /// used.
    /// </summary>
    public const string RutaCertificadosRaiz = @"C:\ProgramData\EnlaceComercialPro_Data\sat-ca";
    public const string MensajeSinRaices = "Falta configurar los certificados raíz del SAT. No se puede validar la e.firma.";
    private const string OidProteccionCorreo = "1.3.6.1.5.5.7.3.4";
    private const string OidAutenticacionCliente = "1.3.6.1.5.5.7.3.2";
    private const string OidIdentificadorUnico = "2.5.4.45";
    private const string OidUnidadOrganizacional = "2.5.4.11";

    /// <summary>
    /// Serializes cache reads and reloads so concurrent callers never build the collections twice
    /// at the same time.
    /// </summary>
    private static readonly object Candado = new object();
    /// <summary>
    /// Holds the load time plus both collections; all callers share the same collection instances
    /// until a reload replaces them.
    /// </summary>
    private static (DateTime fecha, System.Security.Cryptography.X509Certificates.X509Certificate2Collection ancla, System.Security.Cryptography.X509Certificates.X509Certificate2Collection extra)? cache;
    /// <summary>
    /// Fallback used only when the subject has no single-valued attribute of type
    /// OidIdentificadorUnico with a non-empty value.
    /// </summary>
    private static readonly System.Text.RegularExpressions.Regex PatronCurp = new System.Text.RegularExpressions.Regex("CURP[\\s:=-]*([A-Z][A-Z0-9]{3}\\d{6}[HM][A-Z]{5}[A-Z0-9]\\d)", System.Text.RegularExpressions.RegexOptions.Compiled);

    /// <summary>
    /// Returns cached collections while they are less than an hour old, otherwise reloads from
    /// resources, then the folder, and caches the result only if at least one anchor was found.
    /// </summary>
    private static (System.Security.Cryptography.X509Certificates.X509Certificate2Collection ancla, System.Security.Cryptography.X509Certificates.X509Certificate2Collection extra) CargarAlmacen()
    {
        lock (Candado)
        {
            // A cache stored at 10:00 UTC is reused until just before 11:00 UTC; after that every
            // call reloads.
            if (cache.HasValue && cache.Value.fecha > DateTime.UtcNow.AddHours(-1))
                return (cache.Value.ancla, cache.Value.extra);

            var encontrados = new List<System.Security.Cryptography.X509Certificates.X509Certificate2>();

            try
            {
                var ensamblado = typeof(ValidadorEFirmaSat).Assembly;
                foreach (var nombre in ensamblado.GetManifestResourceNames()
                    .Where(n => n.Contains("SatRaiz", StringComparison.OrdinalIgnoreCase) && n.EndsWith(".cer", StringComparison.OrdinalIgnoreCase)))
                {
                    using var flujo = ensamblado.GetManifestResourceStream(nombre);
                    if (flujo is null) continue;
                    using var memoria = new System.IO.MemoryStream();
                    flujo.CopyTo(memoria);
                    var cert = LeerCertificado(memoria.ToArray());
                    if (cert is not null) encontrados.Add(cert);
                }
            }
            catch { }

            try
            {
                if (Directory.Exists(ValidadorEFirmaSat.RutaCertificadosRaiz))
                {
                    foreach (var ruta in Directory.EnumerateFiles(ValidadorEFirmaSat.RutaCertificadosRaiz)
                        .Where(f => f.EndsWith(".cer", StringComparison.OrdinalIgnoreCase)
                                 || f.EndsWith(".crt", StringComparison.OrdinalIgnoreCase)))
                    {
                        var info = new FileInfo(ruta);
                        // Skips empty files and anything over 65,536 bytes before parsing.
                        if (info.Length <= 0 || info.Length > 64 * 1024) continue;
                        var cert = LeerCertificado(File.ReadAllBytes(ruta));
                        if (cert is not null) encontrados.Add(cert);
                    }
                }
            }
            catch { }

            var ancla = new System.Security.Cryptography.X509Certificates.X509Certificate2Collection();
            var extra = new System.Security.Cryptography.X509Certificates.X509Certificate2Collection();
            var vistos = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            foreach (var cert in encontrados)
            {
                // Non-CA certificates are dropped, and duplicates with the same thumbprint
                // (case-insensitive) keep only the first copy, so embedded resources win over
                // folder files.
                if (!EsAutoridadCertificadora(cert) || !vistos.Add(cert.Thumbprint))
                    continue;

                // Byte-equal subject and issuer names mark a self-issued root, which goes to the
                // trust anchors; others only help build the path.
                if (cert.SubjectName.RawData.AsSpan().SequenceEqual(cert.IssuerName.RawData))
                    ancla.Add(cert);
                else
                    extra.Add(cert);
            }

            // An empty anchor set is never cached, so a missing configuration is retried on every
            // call.
            if (ancla.Count > 0)
                cache = (DateTime.UtcNow, ancla, extra);

            return (ancla, extra);
        }
    }

    /// <summary>
    /// Returns null for bytes that cannot be parsed, so callers skip them silently.
    /// </summary>
    private static System.Security.Cryptography.X509Certificates.X509Certificate2? LeerCertificado(byte[] bytes)
    {
        try { return new System.Security.Cryptography.X509Certificates.X509Certificate2(bytes); }
        catch { return null; }
    }

    /// <summary>
    /// Trusts the basic constraints CA flag when that extension is present; only without it does
    /// the subject text decide.
    /// </summary>
    private static bool EsAutoridadCertificadora(System.Security.Cryptography.X509Certificates.X509Certificate2 cert)
    {
        var extensionBasica = cert.Extensions.OfType<System.Security.Cryptography.X509Certificates.X509BasicConstraintsExtension>().FirstOrDefault();
        if (extensionBasica is null)
        {
            // Subject matching is case-insensitive because the text is upper-cased first.
            var asunto = cert.Subject.ToUpperInvariant();
            if (asunto.Contains("AUTORIDAD CERTIFICADORA") || asunto.Contains("CERTIFICATE AUTHORITY") || asunto.Contains("SERVICIO DE ADMINISTRACION TRIBUTARIA"))
                return true;
            return asunto.Contains("CA_SUBJECT_MARKER");
        }

        return extensionBasica.CertificateAuthority;
    }

    /// <summary>
    /// Triggers a load or cache hit, so the first call may touch disk.
    /// </summary>
    public static bool HayRaicesConfiguradas()
    {
        return CargarAlmacen().ancla.Count > 0;
    }

    /// <summary>
    /// Returns Ok only when the chain has no blocking status, ends at a loaded anchor with at least
    /// one certificate above cert, and ValidarProposito accepts cert.
    /// </summary>
    public static ResultadoCadena ValidarCadena(System.Security.Cryptography.X509Certificates.X509Certificate2 cert, DateTime momento, bool revocacionEnLinea)
    {
        var (ancla, extra) = CargarAlmacen();
        if (ancla.Count == 0)
            return new ResultadoCadena { Ok = false, Error = ValidadorEFirmaSat.MensajeSinRaices };

        try
        {
            using var cadena = new System.Security.Cryptography.X509Certificates.X509Chain();
            var politica = cadena.ChainPolicy;
            politica.TrustMode = System.Security.Cryptography.X509Certificates.X509ChainTrustMode.CustomRootTrust;
            politica.CustomTrustStore.AddRange(ancla);
            politica.ExtraStore.AddRange(extra);
            // With downloads off, intermediates must come from the loaded extra set or the chain
            // ends as PartialChain.
            politica.DisableCertificateDownloads = true;
            politica.VerificationTime = momento;
            // En línea: descarga OCSP/CRL para detectar certificados revocados con la AC al día.
            // Sin conexión: no detecta revocación y se indica en ResultadoCadena.RevocacionVerificada.
            politica.RevocationMode = revocacionEnLinea
                ? System.Security.Cryptography.X509Certificates.X509RevocationMode.Online
                : System.Security.Cryptography.X509Certificates.X509RevocationMode.NoCheck;
            // Only the end certificate's revocation is checked, not the intermediates.
            politica.RevocationFlag = System.Security.Cryptography.X509Certificates.X509RevocationFlag.EndCertificateOnly;
            politica.UrlRetrievalTimeout = TimeSpan.FromSeconds(15);

            cadena.Build(cert);

            var huboOffline = false;
            // Offline or unknown revocation only clears RevocacionVerificada; the first other
            // non-NoError status ends validation with its message.
            foreach (var estatus in cadena.ChainStatus)
            {
                switch (estatus.Status)
                {
                    case System.Security.Cryptography.X509Certificates.X509ChainStatusFlags.NoError:
                        break;
                    case System.Security.Cryptography.X509Certificates.X509ChainStatusFlags.RevocationStatusUnknown:
                    case System.Security.Cryptography.X509Certificates.X509ChainStatusFlags.OfflineRevocation:
                        huboOffline = true;
                        break;
                    case System.Security.Cryptography.X509Certificates.X509ChainStatusFlags.Revoked:
                        return new ResultadoCadena { Ok = false, Error = "La e.firma está revocada." };
                    case System.Security.Cryptography.X509Certificates.X509ChainStatusFlags.NotTimeValid:
                        return new ResultadoCadena { Ok = false, Error = "La e.firma está vencida." };
                    case System.Security.Cryptography.X509Certificates.X509ChainStatusFlags.UntrustedRoot:
                    case System.Security.Cryptography.X509Certificates.X509ChainStatusFlags.PartialChain:
                        return new ResultadoCadena { Ok = false, Error = "La e.firma no corresponde a una Autoridad Certificadora del SAT." };
                    default:
                        return new ResultadoCadena { Ok = false, Error = "La e.firma no superó la validación de vigencia y cadena." };
                }
            }

            var raiz = cadena.ChainElements.Count > 0
                ? cadena.ChainElements[^1].Certificate
                : null;
            // For leaf, intermediate and root the chain has 3 elements and the last must match an
            // anchor thumbprint; an anchor validated alone gives 1 element and is rejected.
            if (raiz is null
                || cadena.ChainElements.Count < 2
                || !ancla.Cast<System.Security.Cryptography.X509Certificates.X509Certificate2>().Any(r => r.Thumbprint.Equals(raiz.Thumbprint, StringComparison.OrdinalIgnoreCase)))
            {
                return new ResultadoCadena { Ok = false, Error = "La e.firma no corresponde a una Autoridad Certificadora del SAT." };
            }

            var propositoSat = ValidadorEFirmaSat.ValidarProposito(cert);
            if (propositoSat is not null)
                return new ResultadoCadena { Ok = false, Error = propositoSat };

            // Online mode that hit an offline or unknown revocation status still returns Ok, but
            // with RevocacionVerificada false.
            return new ResultadoCadena { Ok = true, RevocacionVerificada = revocacionEnLinea && !huboOffline };
        }
        catch (System.Security.Cryptography.CryptographicException)
        {
            // Only CryptographicException is mapped here; other exceptions propagate to the
            // caller.
            return new ResultadoCadena { Ok = false, Error = "No se pudo construir la cadena de validación de la e.firma." };
        }
    }

    /// <summary>
    /// Candado de propósito: rechaza certificados con unidad organizacional y exige
    /// autenticación de cliente o protección de correo, además de firma digital.
    /// </summary>
    public static string? ValidarProposito(System.Security.Cryptography.X509Certificates.X509Certificate2 cert)
    {
        // Returns null when acceptable, otherwise the first failing rule's message: organizational
        // unit or missing usage purpose is checked before the digital signature key usage.
        bool tieneUnidadOrganizacional;
        try
        {
            tieneUnidadOrganizacional = cert.SubjectName.EnumerateRelativeDistinguishedNames(reversed: true)
                .Any(r => !r.HasMultipleElements
                    && string.Equals(r.GetSingleElementType().Value, OidUnidadOrganizacional, StringComparison.Ordinal)
                    && !string.IsNullOrWhiteSpace(r.GetSingleElementValue()));
        }
        catch
        {
            // If the subject cannot be parsed into RDNs, the word CONTRIBUYENTE in the subject
            // string is treated as an organizational unit.
            tieneUnidadOrganizacional = cert.Subject.Contains("CONTRIBUYENTE", StringComparison.OrdinalIgnoreCase);
        }

        // A missing key usage extension counts as no digital signature.
        var keyUsage = cert.Extensions.OfType<System.Security.Cryptography.X509Certificates.X509KeyUsageExtension>().FirstOrDefault();
        var digitalSignature = keyUsage is not null
            && keyUsage.KeyUsages.HasFlag(System.Security.Cryptography.X509Certificates.X509KeyUsageFlags.DigitalSignature);

        var enhancedKeyUsage = cert.Extensions.OfType<System.Security.Cryptography.X509Certificates.X509EnhancedKeyUsageExtension>().FirstOrDefault();
        // Either of the two extended usage OIDs is enough; a certificate without the extension
        // fails.
        var tieneProposito = enhancedKeyUsage is not null
            && enhancedKeyUsage.EnhancedKeyUsages.Cast<System.Security.Cryptography.Oid>().Any(o => o.Value == OidProteccionCorreo || o.Value == OidAutenticacionCliente);

        if (tieneUnidadOrganizacional || !tieneProposito)
            return "El certificado no todos los propósitos requeridos por el SAT para e.firma.";
        if (!digitalSignature)
            return "El certificado no autoriza el uso de clave digital requerido por el SAT para e.firma.";

        return null;
    }

    /// <summary>
    /// Takes the first single-valued attribute of type OidIdentificadorUnico whose text before any
    /// slash is non-empty after trimming.
    /// </summary>
    public static string? ObtenerCurp(System.Security.Cryptography.X509Certificates.X509Certificate2 cert)
    {
        try
        {
            foreach (var rdn in cert.SubjectName.EnumerateRelativeDistinguishedNames(reversed: true))
            {
                if (!rdn.HasMultipleElements && rdn.GetSingleElementType().Value == OidIdentificadorUnico)
                {
                    var curp = (rdn.GetSingleElementValue() ?? "").Trim();
                    int finEtiqueta = curp.IndexOf('/');
                    // Keeps only the text before the first slash, so AAAA01 / BBBB becomes AAAA01
                    // after trimming and upper-casing.
                    if (finEtiqueta >= 0) curp = curp[..finEtiqueta];
                    curp = curp.Trim().ToUpperInvariant();
                    if (curp.Length > 0) return curp;
                }
            }
        }
        catch { }

        // Runs the regex on the upper-cased subject and returns the captured identifier, or null.
        var coincidencia = ValidadorEFirmaSat.PatronCurp.Match(cert.Subject.ToUpperInvariant());
        return coincidencia.Success ? coincidencia.Groups[1].Value : null;
    }

    /// <summary>
    /// Result of ValidarCadena; Error is set only on failure.
    /// </summary>
    public sealed class ResultadoCadena
    {
        public bool Ok { get; set; }

        public string Error { get; set; }

        /// <summary>
        /// True only when online revocation was requested and no offline or unknown revocation
        /// status appeared.
        /// </summary>
        public bool RevocacionVerificada { get; set; }
    }
}
