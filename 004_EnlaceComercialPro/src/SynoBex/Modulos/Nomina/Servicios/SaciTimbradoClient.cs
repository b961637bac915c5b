/*
 * Sends signed payroll invoices to an external stamping service as SOAP posts and reports the
 * outcome. Every call goes through EnviarSoapAsync, which wraps a body in a full envelope and
 * returns the HTTP status and raw text without judging them. ProbarConectividadAsync checks that
 * the service answers, ObtenerSesionDeEmpresaAsync picks the account session for a company, and
 * TimbrarAsync sends the invoice with that session. In real mode, TimbrarAsync also sends per-RFC
 * credentials that CredencialesReales reads from configuration and decodes. Failures come back as
 * a status and message rather than as exceptions.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using System.Threading.Tasks;
using System.Xml.Linq;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;

using EnlaceComercialPro.Modulos.Nomina.Servicios;

namespace SynoBex.Modulos.Nomina.Servicios
{
    /// <summary>
    /// Cliente del servicio de timbrado de SACI.
    ///
    /// Todas las operaciones van por POST SOAP a un .asmx, con el envelope SOAP *completo*
    /// (con su cabecera xml y su &lt;soap:Envelope&gt;).
    /// </summary>
    public class SaciTimbradoClient
    {
        /// <summary>
        /// The same namespace text is used for the body elements and as the prefix of the
        /// SOAPAction header. TempuriNs is its XNamespace form, used when building elements.
        /// </summary>
        private const string SoapNs = "http://tempuri.org/";
        private static readonly XNamespace TempuriNs = XNamespace.Get(SoapNs);
        private readonly IHttpClientFactory _http;
        private readonly IConfiguration _cfg;
        private readonly ILogger<SaciTimbradoClient> _log;

        public SaciTimbradoClient(IHttpClientFactory http, IConfiguration cfg, ILogger<SaciTimbradoClient> log)
        {
            _http = http;
            _cfg = cfg;
            _log = log;
        }

        /// <summary>
        /// Each property reads configuration on every access. A trailing slash is trimmed so that
        /// "{BaseUrl}/api/..." has exactly one slash, and a missing key falls back to the built-in
        /// host.
        /// </summary>
        public string BaseUrl => (_cfg["Saci:BaseUrl"] ?? "https://sateempresas.saci.com.mx").TrimEnd('/');
        /// <summary>
        /// Only the text "true", in any case, enables the flag; a missing key, "1" or "yes" leaves
        /// it false.
        /// </summary>
        public bool Habilitado => string.Equals(_cfg["Saci:Habilitado"], "true", StringComparison.OrdinalIgnoreCase);
        public bool PermiteTimbradoReal => string.Equals(_cfg["Saci:PermiteTimbradoReal"], "true", StringComparison.OrdinalIgnoreCase);
        public string DocumentType => _cfg["Saci:DocumentType"] ?? "NOMINA";

        /// <summary>
        /// Credenciales reales de una empresa emisora, resueltas por su RFC.
        /// Cada RFC tiene las suyas (Saci:Rfc:{RFC}:...); el RFC configurado en Saci:RfcPruebaAlias
        /// reutiliza las de TT1205214P9.
        /// </summary>
        private CredencialesSaci CredencialesReales(string rfcEmisor)
        {
            // A null RFC becomes empty and then fails the length check. Only 12 or 13 characters
            // pass after trimming and upper-casing, so " abc " gives length 3 and returns null.
            var rfc = (rfcEmisor ?? "").Trim().ToUpperInvariant();
            if (rfc.Length is not (12 or 13)) return null;

            var id = _cfg[$"Saci:Rfc:{rfc}:CertificadoId"];
            var pwd = _cfg[$"Saci:Rfc:{rfc}:CertificadoPassword"];
            var token = _cfg[$"Saci:Rfc:{rfc}:PacToken"];

            // The alias is tried only when this RFC has no CertificadoId of its own. All three
            // values are then replaced, so id, password and token always come from the same RFC.
            if (string.IsNullOrWhiteSpace(id))
            {
                var alias = (_cfg["Saci:RfcPruebaAlias"] ?? "").Trim();
                if (string.Equals(alias, rfc, StringComparison.OrdinalIgnoreCase))
                {
                    id = _cfg["Saci:Rfc:TT1205214P9:CertificadoId"];
                    pwd = _cfg["Saci:Rfc:TT1205214P9:CertificadoPassword"];
                    token = _cfg["Saci:Rfc:TT1205214P9:PacToken"];
                }
            }

            // All three values are required; if any is blank the result is null and no exception
            // is raised.
            if (string.IsNullOrWhiteSpace(id) || string.IsNullOrWhiteSpace(pwd) || string.IsNullOrWhiteSpace(token))
                return null;

            try
            {
                // The password and token go through DesencriptarSecreto while the id is used as
                // stored, only trimmed. A blank result or any exception becomes null; exceptions
                // are also logged.
                var pwdPlano = AlanwareCfdiClient.DesencriptarSecreto(pwd);
                var tokenPlano = AlanwareCfdiClient.DesencriptarSecreto(token);
                if (string.IsNullOrWhiteSpace(pwdPlano) || string.IsNullOrWhiteSpace(tokenPlano))
                    return null;

                return new CredencialesSaci(id.Trim(), pwdPlano, tokenPlano);
            }
            catch (Exception ex)
            {
                _log.LogWarning(ex, "SACI: no se pudo componer las credenciales de {Rfc}.", rfc);
                return null;
            }
        }

        /// <summary>True si habria credenciales reales para firmar y timbrar este RFC.</summary>
        public bool HayCredencialesReales(string rfcEmisor) => CredencialesReales(rfcEmisor) is not null;

        /// <summary>
        /// Values outside 1 to 300, or text that is not a number, fall back to 30: "45" gives 45,
        /// while "0" or "500" gives 30.
        /// </summary>
        private int TimeoutSegundos => int.TryParse(_cfg["Saci:TimeoutSegundos"], out var t) && t > 0 && t <= 300 ? t : 30;

        /// <summary>POST SOAP al .asmx. Devuelve (httpStatus, body). No lanza salvo fallo de red.</summary>
        private async Task<(int status, string body)> EnviarSoapAsync(string servicio, string contrato, string operacion, string bodyXml, CancellationToken ct)
        {
            // El envelope completo, con su cabecera xml.
            var soapEnvelope = new StringBuilder(bodyXml.Length + 160)
                .Append("""<?xml version="1.0" encoding="utf-8"?><soap:Envelope xmlns:soap="http://schemas.xmlsoap.org/soap/envelope/"><soap:Body>""")
                .Append(bodyXml)
                .Append("</soap:Body></soap:Envelope>")
                .ToString();

            // A client is taken from the factory on every send, so this timeout applies to this
            // request only. When it expires, SendAsync throws, and the public callers catch that.
            var httpClient = _http.CreateClient();
            httpClient.Timeout = TimeSpan.FromSeconds(TimeoutSegundos);

            using var req = new HttpRequestMessage(HttpMethod.Post, $"{BaseUrl}/api/{servicio}");
            req.Content = new StringContent(soapEnvelope, Encoding.UTF8);
            req.Content.Headers.ContentType = new MediaTypeHeaderValue("text/xml") { CharSet = "utf-8" };
            // The header is quoted and built as namespace + contract + "/" + operation. It is
            // added without validation so that the quotes are kept.
            req.Headers.TryAddWithoutValidation("SOAPAction", $"\"{SoapNs}{contrato}/{operacion}\"");

            // A non-success status does not throw; the status and body are returned and the caller
            // decides. A null body is replaced by an empty string.
            using var resp = await httpClient.SendAsync(req, ct);
            var body = await resp.Content.ReadAsStringAsync(ct);
            return ((int)resp.StatusCode, body ?? string.Empty);
        }

        /// <summary>
        /// Prueba de conectividad: si <c>SistemaPacConectado</c> responde HTTP 200, el host y la red son válidos.
        /// </summary>
        public async Task<SaciPingResultado> ProbarConectividadAsync(CancellationToken ct = default)
        {
            var r = new SaciPingResultado { Endpoint = $"{BaseUrl}//api/SistemaPacConectado" };
            // When disabled, no request is made: Ok stays false and HttpStatus keeps its default.
            if (!Habilitado) { r.Detalle = "SACI está inhabilitado por configuración."; return r; }

            try
            {
                var (status, body) = await EnviarSoapAsync(
                    servicio: "TimbrarNomina.asmx", contrato: "Contratacion", operacion: "SistemaPacConectado",
                    bodyXml: """<SistemaPacConectado xmlns="http://tempuri.org/" />""", ct: ct);

                r.HttpStatus = status;
                // Only HTTP 200 counts as reachable; the body is not inspected. The raw body is
                // cut to 200 characters before its whitespace is collapsed, so the detail can end
                // up shorter than that.
                r.Ok = status == 200;
                r.Detalle = Encogim(Recortar(body, 200));
            }
            catch (Exception ex)
            {
                _log.LogWarning(ex, "SACI: no se pudo alcanzar {Endpoint}.", BaseUrl);
                r.Detalle = "No se pudo alcanzar el servicio de SACI.";
            }
            return r;
        }

        /// <summary>
        /// Pide a SACI las sesiones de la cuenta y se queda con la que corresponde a la empresa,
        /// por su BaseDatos o por el RFC del emisor.
        /// </summary>
        public async Task<(string sessionId, string motivo)> ObtenerSesionDeEmpresaAsync(string baseDatos, string rfcEmisor, CancellationToken ct = default)
        {
            // The tuple always carries a reason, and the session id is null whenever no single
            // session was chosen.
            if (!Habilitado) return (null, "SACI está inhabilitado por configuración.");

            try
            {
                var (status, body) = await EnviarSoapAsync(
                    servicio: "TimbrarNomina.asmx", contrato: "Contratacion", operacion: "ObtenerSesionesPorCertificado",
                    bodyXml: """<ObtenerSesionesPorCertificado xmlns="http://tempuri.org/" />""", ct: ct);

                // Any status other than 200, or an empty body, stops before parsing.
                if (status != 200 || string.IsNullOrWhiteSpace(body))
                    return (null, $"SACI rechazó ObtenerSesionesPorCertificado (HTTP {status}).");

                var (sesionId, motivo) = ElegirSesion(body, baseDatos, rfcEmisor);
                if (sesionId is null)
                    _log.LogWarning("SACI: no se pudo ligar la empresa {Bd} a una sesion: {Motivo}", baseDatos, motivo);
                return (sesionId, motivo);
            }
            catch (Exception ex)
            {
                _log.LogWarning(ex, "SACI: fallo al pedir las sesiones ({Endpoint}).", BaseUrl);
                return (null, "No se pudo alcanzar SACI para ligar la sesión de la empresa.");
            }
        }

        /// <summary>
        /// Reglas:
        ///   1. Hace falta al menos una pista: la BaseDatos o el RFC del emisor.
        ///   2. Vale la sesion cuyo tramo de la respuesta contiene alguna de las pistas.
        ///   3. Solo se devuelve una sesion si hay exactamente una candidata.
        /// </summary>
        public static (string sessionId, string motivo) ElegirSesion(string body, string baseDatos, string rfcEmisor)
        {
            // Each match runs from "<Sesion" as a whole word to the nearest "</Sesion>". Without
            // the Singleline option, "." does not cross line breaks, so only elements written on
            // one line are matched.
            var tramosDeSesion = Regex.Matches(body, @"<Sesion\b.*?</Sesion>");
            if (tramosDeSesion.Count == 0)
                return (null, "La respuesta de SACI no trae ninguna sesión.");

            // Blank hints are dropped and the others are trimmed. When both are given, either one
            // is enough to match.
            var pistas = new[] { baseDatos, rfcEmisor }.Where(s => !string.IsNullOrWhiteSpace(s)).Select(s => s.Trim()).ToList();
            if (pistas.Count == 0)
                return (null, "SACI tiene sesiones y no se sabe cuál es de la empresa.");

            var candidatos = new List<string>();
            for (var i = 0; i < tramosDeSesion.Count; i++)
            {
                // A slice runs from this match's start to the next match's start, or to the end of
                // the body. Text after "</Sesion>" therefore counts toward the session before it.
                var ini = tramosDeSesion[i].Index;
                var fin = i + 1 < tramosDeSesion.Count ? tramosDeSesion[i + 1].Index : body.Length;
                var tramo = body.Substring(ini, fin - ini);

                // Hints are found as case-insensitive substrings. Matched elements with the same
                // text are counted once. For example, with sessions A and B where "EMP1" appears
                // only in B's slice, the candidates are [B].
                if (pistas.Any(p => tramo.IndexOf(p, StringComparison.OrdinalIgnoreCase) >= 0)
                    && !candidatos.Contains(tramosDeSesion[i].Value, StringComparer.OrdinalIgnoreCase))
                {
                    candidatos.Add(tramosDeSesion[i].Value);
                }
            }

            // The returned id is the whole matched element text, not an attribute taken from it.
            if (candidatos.Count == 1)
                return (candidatos[0], "Sesión ligada a la empresa.");
            if (candidatos.Count > 1)
                return (null, "Hay varias sesiones distintas que cuadran con la empresa. Indica la BaseDatos.");

            return (null, "Ninguna de las sesiones de SACI corresponde a la empresa.");
        }

        /// <summary>
        /// Timbra el CFDI ya firmado.
        ///
        /// demo=true → no se mandan credenciales y basta un HTTP 200 para darlo por bueno.
        /// demo=false → exige Saci:PermiteTimbradoReal y las credenciales del RFC emisor, que van
        ///   en la peticion; el exito exige ademas un UUID en la respuesta.
        /// </summary>
        public async Task<SaciTimbradoResultado> TimbrarAsync(string cfdiXml, string sessionId, string rfcEmisor, bool demo = true, CancellationToken ct = default)
        {
            // The result starts with Ok false, and every early return below leaves it false with
            // only Mensaje set.
            var resultado = new SaciTimbradoResultado { Demo = demo };

            if (string.IsNullOrWhiteSpace(cfdiXml))
            {
                resultado.Mensaje = "El XML a timbrar está vacío.";
                return resultado;
            }

            // Lo que exige el timbrado real, antes de hacer nada.
            CredencialesSaci credencialesReales = null;
            // The real-mode checks come before the Habilitado check. So in real mode, a blocked
            // flag or missing credentials are reported even when the service is disabled.
            if (!demo)
            {
                if (!PermiteTimbradoReal)
                {
                    resultado.Mensaje = "Saci:PermiteTimbradoReal es false. Timbrado real bloqueado por configuración.";
                    return resultado;
                }
                credencialesReales = CredencialesReales(rfcEmisor);   // .p12 + PasswordSAT + PacToken de este RFC
                if (credencialesReales is null)
                {
                    resultado.Mensaje = "SACI no trae sellado para el RFC emisor en este entorno (faltan el .p12, su clave o el token), o no se pudieron desencriptar.";
                    return resultado;
                }
            }

            if (!Habilitado)
            {
                resultado.Mensaje = "SACI está inhabilitado por configuración.";
                return resultado;
            }

            // La sesion es obligatoria en los dos modos.
            if (string.IsNullOrWhiteSpace(sessionId))
            {
                resultado.Mensaje = "No hay una sesión de SACI ligada a esta empresa.";
                return resultado;
            }

            // Each value goes into an attribute of a keyvalue element, so the XML in cfdiXml is
            // escaped as attribute text rather than nested as elements.
            var peticion = new XElement("WebRequest",
                new XAttribute(XNamespace.Xmlns + "soap", SoapNs),
                Kv("sesion", "id", sessionId),
                Kv("string", "type", DocumentType),
                Kv("string", "datosNodoCFDI", cfdiXml),
                Kv("string", "Demo", demo ? "true" : "false"));

            // Credentials are added only in real mode. The null test always passes here, because
            // real mode already returned when they were missing.
            if (!demo && credencialesReales is not null)
            {
                peticion.Add(Kv("certificado", "id", credencialesReales.CertificadoId));
                peticion.Add(Kv("certificado", "PasswordSAT", credencialesReales.CertificadoPassword));
                peticion.Add(Kv("pac", "PacToken", credencialesReales.PacToken));
            }

            // The request is turned into a string and placed as text content, so it is escaped
            // ("<" becomes "&lt;"). The service receives it as a string inside WebMethodInput.
            var soapBody = new XElement(TempuriNs + "WebServicesCfdi_v4",
                new XElement(TempuriNs + "WebMethodInput", peticion.ToString(SaveOptions.DisableFormatting))
            ).ToString(SaveOptions.DisableFormatting);

            try
            {
                var (status, body) = await EnviarSoapAsync(
                    servicio: "nomina_EP.asmx", contrato: "TimbrarNomina", operacion: "WebServicesCfdi_v4",
                    bodyXml: soapBody, ct: ct);

                // The UUID and stamp date are taken from the body whatever the status. The short
                // excerpt is capped at 220 characters, while the full body is kept with whitespace
                // collapsed.
                resultado.HttpStatus = status;
                resultado.RespuestaCruda = Encogim(Recortar(body, 220));
                resultado.RespuestaCompleta = Encogim(body);
                // This is true only in real mode, even though demo mode also sends the request.
                resultado.LlamoAlPac = !demo;
                resultado.Uuid = ExtraerUuid(body);
                resultado.FechaTimbrado = ExtraerFechaTimbrado(body);

                // En real el exito exige HTTP 200 y un UUID; en demo basta el HTTP 200.
                resultado.Ok = (status == 200) && (demo || !string.IsNullOrWhiteSpace(resultado.Uuid));
                // Ok false with a 200 status means real mode got no UUID.
                resultado.Mensaje = resultado.Ok
                    ? (demo ? "Timbrado demo OK." : "Timbrado OK.")
                    : "SACI rechazó el timbrado.";
            }
            catch (Exception ex)
            {
                // The mode is logged together with the error. Ok stays false and HttpStatus keeps
                // its default.
                _log.LogWarning(ex, "SACI: fallo en timbrado (demo={Demo}) contra {Endpoint}.", demo, BaseUrl);
                resultado.Mensaje = "No se pudo alcanzar al PAC para el timbrado.";
            }

            return resultado;
        }

        private static XElement Kv(string tipo, string key, string value) =>
            new XElement("keyvalue",
                new XAttribute("type", tipo),
                new XAttribute("key", key),
                new XAttribute("value", value));

        /// <summary>
        /// A 250-character text with max 200 becomes its first 200 characters plus "…", so 201 in
        /// all.
        /// </summary>
        private static string Recortar(string s, int max) =>
            string.IsNullOrEmpty(s) ? string.Empty : (s.Length <= max ? s : s.Substring(0, max) + "…");

        private static string Encogim(string texto)
        {
            if (string.IsNullOrEmpty(texto)) return string.Empty;
            // Whitespace runs are collapsed to one space before XML declarations are removed. A
            // declaration that spans lines is therefore still matched.
            return Regex.Replace(Regex.Replace(texto, @"\s+", " ", RegexOptions.IgnoreCase), @"<\?xml[^>]*\?>", string.Empty, RegexOptions.IgnoreCase);
        }

        private static string ExtraerUuid(string body)
        {
            if (string.IsNullOrWhiteSpace(body)) return null;
            // The element form is tried first and its value is returned as found. Only then is the
            // attribute form tried, and that value is trimmed: a body containing UUID="abc" with
            // no UUID element gives "abc".
            var m = Regex.Match(body, @"<UUID>([^<]+)</UUID>", RegexOptions.IgnoreCase);
            if (m.Success) return m.Groups[1].Value;
            m = Regex.Match(body, @"UUID\s*=\s*""([^""]+)""", RegexOptions.IgnoreCase);
            return m.Success ? m.Groups[1].Value.Trim() : null;
        }

        private static string ExtraerFechaTimbrado(string body)
        {
            if (string.IsNullOrWhiteSpace(body)) return null;
            // Only the element form is read, and the date comes back as raw text, not parsed.
            var m = Regex.Match(body, @"<FechaTimbrado>([^<]+)</FechaTimbrado>", RegexOptions.IgnoreCase);
            return m.Success ? m.Groups[1].Value : null;
        }

        /// <summary>
        /// Holds the certificate id with the decoded password and token that are sent in real-mode
        /// requests.
        /// </summary>
        private sealed record CredencialesSaci(string CertificadoId, string CertificadoPassword, string PacToken);
    }
}
