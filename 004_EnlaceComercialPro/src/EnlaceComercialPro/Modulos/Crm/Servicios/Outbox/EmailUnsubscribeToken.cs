/*
 * Produces and checks one-click unsubscribe tokens in the same way as the tracking tokens. The
 * trimmed, lower-cased email, the optional prospect id and the company are joined with '|', signed
 * with HMAC-SHA256 under the given secret and encoded as unpadded base64url halves separated by
 * '~'. TryParse verifies the signature before trusting any field and succeeds only when a
 * non-blank email comes out.
 */
using System;
using System.Security.Cryptography;
using System.Text;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Outbox
{
    /// <summary>
    /// Token firmado HMAC-SHA256 (URL-safe) de un solo click para la baja de la
    /// lista de email marketing. Mismo patron que
    /// EmailTrackToken: base64url(payload)~base64url(hmac(payload)) donde
    /// payload = "{email}|{idProspecto}|{empresa}".
    ///
    /// El token identifica al destinatario por email (lo que importa para la baja)
    /// e incluye el prospecto solo como pista para localizar la cuenta a desactivar.
    /// </summary>
    public static class EmailUnsubscribeToken
    {
        public static string Build(string email, int? idProspecto, string empresa, string secret)
        {
            var payload = $"{(email ?? "").Trim().ToLowerInvariant()}|{idProspecto}|{empresa}";
            var bytes = Encoding.UTF8.GetBytes(payload);
            return B64(bytes) + "~" + B64(Sign(bytes, secret));
        }

        public static bool TryParse(string token, string secret,
            out string email, out int? idProspecto, out string empresa)
        {
            email = ""; idProspecto = null; empresa = "";
            try
            {
                if (string.IsNullOrWhiteSpace(token)) return false;
                var dot = token.IndexOf('~');
                // Rejects a token with no '~', or with an empty payload or signature half.
                if (dot <= 0 || dot >= token.Length - 1) return false;
                var bytes = Dec(token.Substring(0, dot));
                var sig = Dec(token.Substring(dot + 1));
                // Nothing from the payload is used until the signature over its exact bytes
                // matches.
                if (!CryptographicOperations.FixedTimeEquals(sig, Sign(bytes, secret))) return false;
                // The limit of 3 keeps any '|' in the company value inside the last field.
                var p = Encoding.UTF8.GetString(bytes).Split('|', 3);
                if (p.Length < 1) return false;
                email = p[0];
                // An empty or non-numeric second field leaves idProspecto null instead of failing
                // the token.
                if (p.Length >= 2 && int.TryParse(p[1], out var id)) idProspecto = id;
                if (p.Length >= 3) empresa = p[2];
                // A correctly signed payload with a blank email still returns false.
                return !string.IsNullOrWhiteSpace(email);
            }
            catch { return false; }
        }

        private static byte[] Sign(byte[] data, string secret)
        {
            // A null or empty secret switches to DevFallback, so Build and TryParse must receive
            // the same resolved secret.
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
            // Restores the padding B64 removed: a length % 4 of 2 needs two '=' and a length % 4
            // of 3 needs one.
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
