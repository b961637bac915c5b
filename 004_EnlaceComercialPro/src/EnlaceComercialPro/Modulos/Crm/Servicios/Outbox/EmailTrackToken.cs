/*
 * Builds and checks the tokens carried in open-pixel and click-tracking links. The message id,
 * company and target URL are joined into a UTF-8 payload and signed with HMAC-SHA256. Both halves
 * are written as unpadded base64url and joined by '~'. TryParse reverses Build with the same
 * secret: it decodes both halves, recomputes the signature and only then splits the payload. A
 * token is therefore accepted only when Build produced it with that secret.
 */
using System;
using System.Security.Cryptography;
using System.Text;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Outbox
{
    /// <summary>
    /// Token firmado HMAC-SHA256 (URL-safe) para los enlaces de tracking del email:
    /// pixel de apertura y click-tracking.
    ///
    /// Formato: base64url(payload)~base64url(hmacSha256(payload)) donde
    /// payload = "{idMensaje}|{empresa}|{UrlDestino}".
    /// </summary>
    public static class EmailTrackToken
    {
        public static string Build(long idMensaje, string empresa, string url, string secret)
        {
            // The URL goes last, so any '|' inside it stays in the third field when TryParse
            // splits with a limit of 3.
            var payload = $"{idMensaje}|{empresa}|{url}";
            var bytes = Encoding.UTF8.GetBytes(payload);
            return B64(bytes) + "~" + B64(Sign(bytes, secret));
        }

        public static bool TryParse(string token, string secret,
            out long idMensaje, out string empresa, out string url)
        {
            idMensaje = 0; empresa = ""; url = "";
            try
            {
                if (string.IsNullOrWhiteSpace(token)) return false;
                var dot = token.IndexOf('~');
                // Rejects a token with no '~', an empty payload half (dot at 0) or an empty
                // signature half (dot at the last character).
                if (dot <= 0 || dot >= token.Length - 1) return false;
                // Dec throws on malformed base64, and the catch turns that into false.
                var bytes = Dec(token.Substring(0, dot));
                var sig = Dec(token.Substring(dot + 1));
                // The signature is checked before any payload field is read; FixedTimeEquals also
                // returns false when the lengths differ.
                if (!CryptographicOperations.FixedTimeEquals(sig, Sign(bytes, secret))) return false;
                var p = Encoding.UTF8.GetString(bytes).Split('|', 3);
                // A non-numeric first field fails the token even when the signature matched.
                if (p.Length < 1 || !long.TryParse(p[0], out idMensaje)) return false;
                if (p.Length >= 2) empresa = p[1];
                if (p.Length >= 3) url = p[2];
                return true;
            }
            catch { return false; }
        }

        private static byte[] Sign(byte[] data, string secret)
        {
            var key = Encoding.UTF8.GetBytes(string.IsNullOrEmpty(secret) ? DevFallback : secret);
            using var h = new HMACSHA256(key);
            return h.ComputeHash(data);
        }

        private static string B64(byte[] b)
        {
            var s = Convert.ToBase64String(b).TrimEnd('=');
            return s.Replace('+', '-').Replace('/', '_');
        }

        private static byte[] Dec(string s)
        {
            s = s.Replace('-', '+').Replace('_', '/');
            // A 32-byte HMAC encodes to 44 characters ending in one '='. B64 trims that to 43, and
            // 43 % 4 is 3, so one '=' is appended back. A remainder of 1 never comes from B64 and
            // makes FromBase64String throw.
            switch (s.Length % 4)
            {
                case 2: s += "=="; break;
                case 3: s += "="; break;
            }
            return Convert.FromBase64String(s);
        }

        // Clave aleatoria por proceso, solo cuando no hay secret configurado.
        private static readonly string DevFallback = Convert.ToBase64String(RandomNumberGenerator.GetBytes(32));
    }
}
