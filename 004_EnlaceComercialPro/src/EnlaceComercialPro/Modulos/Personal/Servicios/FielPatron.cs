/*
 * Checks a certificate and its encrypted private key in a fixed order (parse, validity window, tax
 * ID in the subject, serial, issuer, then key decryption and modulus match) and returns at the
 * first failure. Every outcome comes back as a Resultado; callers read Ok and show Error. Cifrar
 * is independent and encrypts bytes with Windows DPAPI at machine scope.
 */
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text;

namespace EnlaceComercialPro.Modulos.Personal.Servicios;


public static class FielPatron
{
    /// <summary>
    /// Vence is default(DateTime) only when the .cer cannot be parsed; every later failure still
    /// reports the certificate's NotAfter.
    /// </summary>
    public sealed record Resultado(
        bool Ok,
        string? Error,
        string? Rfc,
        string? NumeroCert,
        string? Emisor,
        DateTime Vence);

    public static Resultado Validar(byte[] cer, byte[] key, string pass)
    {
        X509Certificate2 cert;
        try
        {
            // Any exception while parsing becomes a failed result, so this step never throws to
            // the caller.
            cert = new X509Certificate2(cer);
        }
        catch
        {
            return new Resultado(false, "El archivo .cer no es un certificado válido.", "", "", "", default);
        }

        using (cert)
        {
            var ahora = DateTime.UtcNow;
            if (cert.NotBefore > ahora)
                return new Resultado(false, "El certificado aún no es vigente (fecha de inicio futura).", "", "", "", cert.NotAfter);
            if (cert.NotAfter < ahora)
                return new Resultado(false, $"El certificado venció el {cert.NotAfter:dd/MM/yyyy}.", "", "", "", cert.NotAfter);

            // The subject is uppercased first so letters match the pattern regardless of case:
            // three or four letters, six digits, three alphanumerics. Only the first match is
            // used.
            var m = System.Text.RegularExpressions.Regex.Match(cert.Subject.ToUpperInvariant(), @"OID\.2\.5\.4\.45=([A-Z]{3,4}\d{6}[A-Z0-9]{3})");
            if (!m.Success)
                return new Resultado(false, "El certificado no es de persona física (no trae RFC).", "", "", "", cert.NotAfter);
            var rfcCert = m.Groups[1].Value;

            var serieBytes = cert.SerialNumber ?? "";
            var sb = new StringBuilder();
            // SerialNumber is hex text; each pair is read as one byte and kept only if it is an
            // ASCII digit (0x30 to 0x39). For example, "3031" yields "01". The i + 1 bound drops a
            // trailing odd character.
            for (int i = 0; i + 1 < serieBytes.Length; i += 2)
            {
                int v = Convert.ToInt32(serieBytes.Substring(i, 2), 16);
                if (v >= 0x30 && v <= 0x39) sb.Append((char)v);
            }
            // With fewer than 20 digits recovered, the raw hex serial is returned instead.
            var numero = sb.Length >= 20 ? sb.ToString() : serieBytes;
            // Without a CN in the issuer, this yields an empty string, not null.
            var emisor = System.Text.RegularExpressions.Regex.Match(cert.Issuer, "CN=([^,]+)").Groups[1].Value;

            try
            {
                using var llave = RSA.Create();
                // A wrong password or malformed key throws CryptographicException, which the catch
                // below turns into a failure that still carries the certificate details.
                llave.ImportEncryptedPkcs8PrivateKey(Encoding.UTF8.GetBytes(pass), key, out _);

                using var pub = cert.GetRSAPublicKey();
                if (pub is null)
                    return new Resultado(false, "El certificado no contiene una llave RSA válida.", rfcCert, numero, emisor, cert.NotAfter);

                var modLlave = llave.ExportParameters(false).Modulus;
                var modCert = pub.ExportParameters(false).Modulus;
                // Equal public moduli show the private key belongs to this certificate without
                // signing anything.
                if (modLlave is null || modCert is null || !modLlave.SequenceEqual(modCert))
                    return new Resultado(false, "El .cer y el .key no corresponden entre sí.", rfcCert, numero, emisor, cert.NotAfter);
            }
            catch (CryptographicException)
            {
                return new Resultado(false, "La contraseña de la llave es incorrecta o el .key está dañado.", rfcCert, numero, emisor, cert.NotAfter);
            }

            return new Resultado(true, null, rfcCert, numero, emisor, cert.NotAfter);
        }
    }

    /// <summary>
    /// With LocalMachine scope, any process on the same machine can decrypt the result, but other
    /// machines cannot.
    /// </summary>
    public static byte[] Cifrar(byte[] datos) => ProtectedData.Protect(datos, null, DataProtectionScope.LocalMachine);
}
