/*
 * Kiosk tablet rules with no I/O: checking and splitting link tokens, hashing the secret,
 * time-window exit codes, the lock agent's user-agent header, and the native, QR and Android
 * intent links. The exit code is an HMAC-SHA-256 keyed by a fixed label plus the secret's hash,
 * computed over the current 300-second window number and cut to six digits. CodigoValido
 * recomputes it for neighbouring windows, and Vence says how long a shown code stays advertised.
 * Agente builds the agent header and LeerAgente parses it, both through NormalizarBloqueo. The
 * link builders and LeerEnlace share Esquema and the sala host.
 */
using System;
using System.Security.Cryptography;
using System.Text.RegularExpressions;

namespace EnlaceComercialPro.Modulos.Asistencia.Servicios
{
    // Reglas puras de la tableta-app (page-asistencia-tableta-app):
    // token de vinculacion, codigo de salida por ventana de tiempo,
    // cabecera del agente de bloqueo y enlaces nativos de la app.
    //
    // Este archivo no toca BD, disco ni HTTP: es logica pura para poder
    // probar las partes de las que depende la seguridad.
    public static class ReglasTabletaApp
    {
        /// <summary>
        /// Scheme of the native link, used by EnlaceApp and EnlaceIntent and required by
        /// LeerEnlace.
        /// </summary>
        public const string Esquema = "synobex";
        // Duracion de cada ventana del codigo de salida, en segundos.
        public const int SegundosVentana = 300;

        // Ventanas que se anuncian despues de la actual (ver Vence).
        public const int VentanasDeGracia = 1;
        public const int MaxFallos = 5;
        public static readonly TimeSpan Bloqueo = TimeSpan.FromMinutes(15);

        /// <summary>
        /// The only three values NormalizarBloqueo returns; Agente sends them lower-cased.
        /// </summary>
        public const string BloqueoTotal = "TOTAL";
        public const string BloqueoFijar = "FIJAR";
        public const string BloqueoNinguno = "NINGUNO";

        public const string RutaPaginaApp = "/asistencia/kiosco/app";
        public const string PaqueteApp = "com.synobex.ventas";

        /// <summary>
        /// Exactly 64 hex digits in either case, checked against the part after the token's last
        /// dot.
        /// </summary>
        private static readonly Regex PatronSecreto =
            new Regex("^[0-9a-f]{64}$", RegexOptions.IgnoreCase | RegexOptions.CultureInvariant);
        /// <summary>
        /// Exactly 43 characters from letters, digits, underscore and hyphen, checked against the
        /// part before the last dot.
        /// </summary>
        private static readonly Regex PatronId =
            new Regex("^[A-Za-z0-9_-]{43}$", RegexOptions.IgnoreCase | RegexOptions.CultureInvariant);
        /// <summary>
        /// Group 1 is the version as four digits, dot, six digits, dot, digits; group 2 is an
        /// optional lock word in either case after whitespace.
        /// </summary>
        private static readonly Regex PatronAgente =
            new Regex(@"\bDalmeFen-Agente/([0-9]{4}\.[0-9]{6}\.[0-9]+)(?:\s+bloqueo=([A-Za-z]+))?\b",
                RegexOptions.CultureInvariant);

        /// <summary>Hash SHA-256 del secreto, en hexadecimal.</summary>
        public static string HashSecreto(string secreto)
        {
            // Null is hashed as the empty string.
            using (var sha = SHA256.Create())
            {
                var hash = sha.ComputeHash(
                    System.Text.Encoding.UTF8.GetBytes(secreto ?? ""));
                // BitConverter gives dash-separated upper-case pairs; removing the dashes and
                // lower-casing leaves 64 lower-case hex characters.
                return BitConverter.ToString(hash).Replace("-", "").ToLowerInvariant();
            }
        }

        public static bool TokenValido(string token)
        {
            var t = token ?? "";
            // The split is at the last dot, so the secret part can never contain a dot while the
            // id part is checked as a whole.
            var cut = t.LastIndexOf('.');
            return cut > 0 && cut < t.Length - 1 && t.Length <= 108
                   && PatronId.IsMatch(t.Substring(0, cut))
                   && PatronSecreto.IsMatch(t.Substring(cut + 1));
        }

        /// <summary>Parte del secreto del token (null si el token no viene).</summary>
        public static string SecretoDe(string token)
        {
            // Without a dot, LastIndexOf returns -1 and the whole token comes back.
            return string.IsNullOrEmpty(token)
                ? null
                : token.Substring(token.LastIndexOf('.') + 1);
        }

        // --- Codigo de salida por ventana de SegundosVentana (HMAC-SHA-256, 6 digitos) ---

        public static long Ventana(DateTimeOffset ahora)
        {
            // Integer division groups seconds into windows: Unix seconds 900 to 1199 all fall in
            // window 3.
            return ahora.ToUnixTimeSeconds() / SegundosVentana;
        }

        public static string CodigoSalida(string hashSecreto, long ventana)
        {
            using (var mac = new HMACSHA256(
                System.Text.Encoding.UTF8.GetBytes(
                    "DalmeFen-TabletaApp-b-codigo-v1:" + hashSecreto)))
            {
                // The message is the window number as an invariant decimal string, so culture
                // settings cannot change the code.
                var h = mac.ComputeHash(System.Text.Encoding.UTF8.GetBytes(
                    ventana.ToString(System.Globalization.CultureInfo.InvariantCulture)));
                // The offset is the low four bits of the last byte (0 to 15), so the four bytes
                // read reach at most byte 18 of the 32-byte hash.
                var o = h[h.Length - 1] & 0x0f;
                // Truncamiento dinamico del RFC: 31 bits positivos.
                var bin = ((h[o] & 0x7f) << 24) | (h[o + 1] << 16) | (h[o + 2] << 8) | h[o + 3];
                // Clearing the top bit keeps bin between 0 and 2^31-1; the remainder is
                // zero-padded, so bin 12345 gives 012345.
                return (bin % 1000000).ToString("000000",
                    System.Globalization.CultureInfo.InvariantCulture);
            }
        }

        /// <summary>
        /// El codigo vale en su ventana y en ±1. <c>ahora</c> se inyecta para
        /// poder probar los bordes de cada ventana.
        /// </summary>
        public static bool CodigoValido(string hashSecreto, string codigo, DateTimeOffset ahora)
        {
            var c = (codigo ?? "").Trim();
            // Anything other than exactly six ASCII digits after trimming is rejected before any
            // HMAC is computed.
            if (c.Length != 6)
            {
                return false;
            }
            foreach (var ch in c)
            {
                if (ch < '0' || ch > '9')
                {
                    return false;
                }
            }
            var actual = Ventana(ahora);
            var ok = false;
            // All three windows are checked with |= and a fixed-time comparison, with no early
            // exit, so the time taken does not depend on which window matched. At Unix second 1000
            // (window 3) codes from windows 2, 3 and 4 are accepted.
            for (var d = -1; d <= 1; d++)
            {
                ok |= CryptographicOperations.FixedTimeEquals(
                    System.Text.Encoding.UTF8.GetBytes(CodigoSalida(hashSecreto, actual + d)),
                    System.Text.Encoding.UTF8.GetBytes(c));
            }
            return ok;
        }

        /// <summary>
        /// Hasta cuando se anuncia el codigo: el fin de la ventana actual
        /// mas las <see cref="VentanasDeGracia"/>.
        /// </summary>
        public static DateTimeOffset Vence(DateTimeOffset generado)
        {
            // Generated at second 1000 (window 3) gives (3+1+1)*300 = 1500: the end of window 3 at
            // 1200 plus one grace window. CodigoValido accepts that code until the same point.
            var ini = (Ventana(generado) + VentanasDeGracia + 1);
            return DateTimeOffset.FromUnixTimeSeconds(ini * SegundosVentana);
        }

        // --- Agente: version y bloqueos ---

        /// <summary>
        /// User-Agent del agente con su version y el bloqueo normalizado.
        /// </summary>
        public static string Agente(string version, string bloqueo)
        {
            return string.Format(System.Globalization.CultureInfo.InvariantCulture,
                "DalmeFen-Agente/{0} bloqueo={1}", version, NormalizarBloqueo(bloqueo).ToLowerInvariant());
        }

        public static System.Nullable<(string version, string bloqueo)> LeerAgente(string userAgent)
        {
            var m = PatronAgente.Match(userAgent ?? "");
            if (!m.Success)
            {
                return null;
            }
            // With no lock group the value normalizes to FIJAR.
            return (m.Groups[1].Value, NormalizarBloqueo(m.Groups[2].Success ? m.Groups[2].Value : null));
        }

        public static string NormalizarBloqueo(string b)
        {
            var v = (b ?? "").Trim().ToUpperInvariant();
            // Any value other than TOTAL or NINGUNO, including null or empty, becomes FIJAR.
            return v == "TOTAL" ? BloqueoTotal
                : v == "NINGUNO" ? BloqueoNinguno : BloqueoFijar;
        }

        public static string TextoBloqueo(string b)
        {
            var v = NormalizarBloqueo(b);
            return v == BloqueoTotal ? "todo el equipo, incluido Android"
                : v == BloqueoNinguno ? "sin bloqueo de pantalla" : "la pantalla (Android sigue disponible)";
        }

        // --- Enlace nativo de la app (schema synobex://) ---

        /// <summary>
        /// Servidor publico para el enlace nativo: la URL publica configurada
        /// o, bajo https, el host del request si es un nombre de dominio
        /// (no localhost ni IP literal). Null si no hay servidor.
        /// </summary>
        public static string ServidorParaApp(string urlPublica, string esquema, string host)
        {
            if (!string.IsNullOrWhiteSpace(urlPublica))
            {
                // A configured public URL always wins and only loses its surrounding spaces and
                // trailing slashes.
                return urlPublica.Trim().TrimEnd('/');
            }
            if (!string.Equals(esquema, "https", StringComparison.OrdinalIgnoreCase)
                || string.IsNullOrWhiteSpace(host))
            {
                return null;
            }
            var h = host.Trim();
            // `host` trae el puerto: se recorta hasta el ultimo ':' salvo
            // en una direccion IPv6 entre corchetes.
            var sinPuerto = h.Contains(':') && !h.StartsWith("[", StringComparison.Ordinal)
                ? h.Substring(0, h.LastIndexOf(':'))
                : h;
            if (sinPuerto.Equals("localhost", StringComparison.OrdinalIgnoreCase)
                || !sinPuerto.Contains('.')
                || System.Net.IPAddress.TryParse(
                    sinPuerto.Trim('[', ']'), out _))
            {
                return null;
            }
            return "https://" + h;
        }

        /// <summary>El enlace nativo completo.</summary>
        public static string EnlaceApp(string servidor, string token)
        {
            return $"{Esquema}://sala?servidor={Uri.EscapeDataString(servidor)}&token={Uri.EscapeDataString(token)}";
        }

        /// <summary>
        /// QR de la app: el enlace https a la pagina de la app con el token.
        /// </summary>
        public static string EnlaceQr(string servidor, string token)
        {
            return servidor + RutaPaginaApp + "?token=" + Uri.EscapeDataString(token);
        }

        /// <summary>
        /// El intent:// para tocar desde Chrome: la app lo lee y se
        /// vincula; si no esta instalada se abre la pagina de la app.
        /// </summary>
        public static string EnlaceIntent(string servidor, string token)
        {
            // The fallback URL is escaped as a whole, so its colon and slashes cannot break the
            // semicolon-separated intent fields.
            return $"intent://sala?servidor={Uri.EscapeDataString(servidor)}&token={Uri.EscapeDataString(token)}"
                   + $"#Intent;scheme={Esquema};package={PaqueteApp};"
                   + $"S.browser_fallback_url="
                   + Uri.EscapeDataString(EnlaceQr(servidor, token)) + ";end";
        }

        /// <summary>
        /// Lee una tarjeta del agente (<c>synobex://sala?...</c>):
        /// el servidor público (base URL del QR) y el token de registro. Null
        /// si la tarjeta no es nuestra o no trae la base URL.
        /// </summary>
        public static System.Nullable<(string servidor, string token)> LeerEnlace(string enlace)
        {
            // Only absolute URIs with the Esquema scheme and the host sala go on; anything else,
            // null included, yields null.
            if (!Uri.TryCreate(enlace ?? "", UriKind.Absolute, out var u)
                || !u.Scheme.Equals(Esquema, StringComparison.OrdinalIgnoreCase)
                || !u.Host.Equals("sala", StringComparison.OrdinalIgnoreCase))
            {
                return null;
            }
            string servidor = null;
            string token = null;
            // Pairs without an equals sign or with an empty name are skipped, and for a repeated
            // name only the first value is kept.
            foreach (var par in u.Query.TrimStart('?').Split('&', StringSplitOptions.RemoveEmptyEntries))
            {
                var i = par.IndexOf('=');
                if (i <= 0)
                {
                    continue;
                }
                var v = Uri.UnescapeDataString(par.Substring(i + 1));
                switch (par.Substring(0, i))
                {
                    case "servidor":
                        if (servidor == null) { servidor = v; }
                        break;
                    case "token":
                        if (token == null) { token = v; }
                        break;
                }
            }
            // Both values must be present and the token must pass TokenValido.
            if (servidor == null || token == null || !ReglasTabletaApp.TokenValido(token))
            {
                return null;
            }
            // The server must be an absolute https URI with no path beyond the root, no query and
            // no user info.
            if (!Uri.TryCreate(servidor, UriKind.Absolute, out var s)
                || s.Scheme != Uri.UriSchemeHttps || s.AbsolutePath != "/"
                || s.Query.Length > 0 || s.UserInfo.Length > 0)
            {
                return null;
            }
            // Only scheme, host and any non-default port are returned, so a trailing slash or
            // fragment is dropped.
            return (s.GetLeftPart(UriPartial.Authority), token);
        }
    }
}
