/*
 * Guards the WhatsApp webhook in two ways and writes masked log lines. A POST delivery is accepted
 * only when an HMAC-SHA256 of the exact raw body, keyed with the configured app secret, matches
 * the hex digest in X-Hub-Signature-256. The GET subscription handshake passes only when the mode
 * is subscribe and the supplied token equals the configured one. Both checks compare in fixed time
 * and return false, logging the reason, instead of throwing. AppendLog stands apart from them and
 * swallows every error, so writing a log never fails a request.
 */
using System;
using System.IO;
using Microsoft.AspNetCore.Http;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;
using System.Security.Cryptography;
using System.Text;
using System.Text.RegularExpressions;

namespace EnlaceComercialPro.Services
{
    /// <summary>
    /// Webhooks de WhatsApp: verificación de firma HMAC-SHA256 (X-Hub-Signature-256)
    /// y verificación del token de handshake (hub.verify_token).
    /// Los secretos NO se hardcodean: se leen de configuración/entorno.
    /// </summary>
    public static class WhatsAppWebhookSecurity
    {
        /// <summary>Verifica X-Hub-Signature-256 del webhook POST.</summary>
        public static bool VerifyMetaSignature(IConfiguration config, HttpRequest request, string rawBody, ILogger logger)
        {
            var secret = config.GetRequired("WHATSAPP_APP_SECRET");
            var signatureHeader = request.Headers["X-Hub-Signature-256"].ToString();

            if (string.IsNullOrWhiteSpace(secret))
            {
                logger.LogCritical("WhatsApp webhook: secreto de firma ausente.");
                return false;
            }
            if (string.IsNullOrWhiteSpace(signatureHeader) || !signatureHeader.StartsWith("sha256=", StringComparison.OrdinalIgnoreCase))
            {
                logger.LogWarning("WhatsApp webhook: X-Hub-Signature-256 ausente o mal formado.");
                return false;
            }

            // The prefix match ignores case, so "SHA256=..." is split here too; hex decoding
            // accepts either letter case and throws on odd length or non-hex characters, which the
            // catch turns into a rejection.
            var providedHex = signatureHeader.Substring("sha256=".Length).Trim();
            byte[] provided;
            try { provided = Convert.FromHexString(providedHex); }
            catch { logger.LogWarning("WhatsApp webhook: firma no es hex valido."); return false; }

            using var hmac = new HMACSHA256(Encoding.UTF8.GetBytes(secret));
            // The body must be the untouched request text, because re-serialized JSON would give a
            // different digest. FixedTimeEquals also returns false when the decoded header is not
            // 32 bytes long.
            var computed = hmac.ComputeHash(Encoding.UTF8.GetBytes(rawBody));

            if (!CryptographicOperations.FixedTimeEquals(provided, computed))
            {
                logger.LogWarning("WhatsApp webhook rechazado: firma inválida.");
                return false;
            }
            return true;
        }

        /// <summary>Verifica el handshake de suscripción GET (hub.verify_token).</summary>
        public static bool VerifyChallenge(IConfiguration config, string mode, string verifyToken, ILogger logger)
        {
            if (!string.Equals(mode, "subscribe", StringComparison.Ordinal)) return false;
            var expected = config.GetRequired("WHATSAPP_VERIFY_TOKEN");
            if (string.IsNullOrWhiteSpace(expected))
            {
                logger.LogCritical("WhatsApp webhook: token de verificación ausente.");
                return false;
            }
            if (string.IsNullOrWhiteSpace(verifyToken)) return false;

            // Hashing both tokens first gives two 32-byte arrays, so the fixed-time comparison
            // always covers the same length whatever the tokens' lengths.
            using var sha = SHA256.Create();
            var providedHash = sha.ComputeHash(Encoding.UTF8.GetBytes(verifyToken));
            var expectedHash = sha.ComputeHash(Encoding.UTF8.GetBytes(expected));
            return CryptographicOperations.FixedTimeEquals(providedHash, expectedHash);
        }

        public static void AppendLog(string fileName, string text)
        {
            try
            {
                var logDir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "EnlaceComercialPro", "LOGS");
                Directory.CreateDirectory(logDir);
                var path = Path.Combine(logDir, fileName);
                // Any standalone run of exactly eleven digits is masked with X characters so that
                // only its first five digits stay readable.
                text = Regex.Replace(text ?? "", @"(?i)(\b\d{11}\b)", m => m.Groups[1].Value.Substring(0, 5) + new string('X', m.Length - 6) + m.Groups[2].Value);
                try
                {
                    var fi = new FileInfo(path);
                    // Past 3145728 bytes (3 MiB) the file is renamed to a single .old copy,
                    // replacing any earlier one; a failed rename is ignored and appending
                    // continues on the current file.
                    if (fi.Exists && fi.Length > 3145728)
                        File.Move(path, Path.Combine(path + ".old"), true);
                }
                catch { }
                File.AppendAllText(path, text);
            }
            catch { }
        }
    }
}
