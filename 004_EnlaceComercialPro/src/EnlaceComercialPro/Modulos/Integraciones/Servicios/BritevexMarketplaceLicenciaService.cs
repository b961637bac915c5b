/*
 * Queries the marketplace for one licence serial and always returns an EstadoLicenciaBritevex,
 * putting problems in Error instead of throwing, except when the caller cancels. ConsultarAsync
 * builds the URL from configuration, takes the cookie from the cookie store and sends a GET
 * through the named client. Redirects, 400 and 404 mark the session expired, and other failure
 * codes give MsgNoDisponible. An HTML body counts as an expired session, a non-empty Mensaje is
 * passed through, and otherwise TryAceptarPayload finds the licence object that MapearLicencia
 * copies with the Str, Int and Bool readers. Logs carry only the last four characters of the
 * serial, via Ultimos4.
 */
using System;
using System.Globalization;
using System.Net.Http;
using System.Text.Json;
using System.Threading;
using System.Threading.Tasks;
using EnlaceComercialPro.Modulos.Integraciones.Modelos;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Integraciones.Servicios
{
    /// <summary>
    /// Cliente HTTP del Marketplace de licencias BriteVex:
    /// GET /api/PortalClientes/ObtenerLicenciaPorSerie, con la cookie de sesión si la hay.
    /// La licencia se toma de Result.Data.licencia.
    /// Si la sesión expiró o el marketplace no responde se llena Error y nunca lanza
    /// excepción (salvo cancelación pedida por el llamador).
    /// </summary>
    public class BritevexMarketplaceLicenciaService : IBritevexMarketplaceLicenciaService
    {
        /// <summary>
        /// These are set once in the constructor and only read after that; cdii hands out the named
        /// client set up by AddIntegracionesModule, and cdik is asked for the cookie on every call.
        /// </summary>
        private readonly IHttpClientFactory                                                     cdii;
        private readonly Microsoft.Extensions.Configuration.IConfiguration                      cdij;
        private readonly ICotizadorCookieStore                                                  cdik;
        private readonly Microsoft.Extensions.Logging.ILogger<BritevexMarketplaceLicenciaService> cdil;

        /// <summary>
        /// Timeouts, network errors and unexpected status codes all use this same text, so callers
        /// can compare Error against it.
        /// </summary>
        public const string MsgNoDisponible = "Marketplace no disponible, intenta más tarde.";

        public BritevexMarketplaceLicenciaService(IHttpClientFactory httpFactory, Microsoft.Extensions.Configuration.IConfiguration config, ICotizadorCookieStore cookieStore, Microsoft.Extensions.Logging.ILogger<BritevexMarketplaceLicenciaService> log)
        {
            cdii = httpFactory;
            cdij = config;
            cdik = cookieStore;
            cdil = log;
        }

        public async Task<EstadoLicenciaBritevex> ConsultarAsync(string serie, int? productoId = null, CancellationToken ct = default)
        {
            // Serie is set before validation, so even the early error result returns the serial
            // that was asked for.
            var res = new EstadoLicenciaBritevex { Serie = serie };
            if (string.IsNullOrWhiteSpace(serie))
            {
                res.Error = "Indica la serie de la licencia.";
                return res;
            }

            // Host configurable en "Britevex:Marketplace:LicenciaBaseUrl" con valor por defecto.
            var baseUrl = (cdij["Britevex:Marketplace:LicenciaBaseUrl"] ?? "https://marketplace.britevex.com").TrimEnd('/');
            // A missing cookie becomes an empty string, so anonima below is true and no Cookie
            // header is added.
            var cookie = cdik.GetCookie() ?? "";

            // 7 = SAT (productoId por defecto). El id viaja en la QUERY.
            int productoEfectivo = productoId
                ?? (int.TryParse(cdij["Britevex:Marketplace:ProductoIdSAT"], out var pid) ? pid : 7);

            // anonima also decides the message on expired-session results: with no cookie, Error
            // stays empty instead of asking to refresh the cookie.
            bool anonima = string.IsNullOrWhiteSpace(cookie);
            // An explicit productoId wins over configuration; with no argument and a config value
            // of "12" the query carries ProductoId=12, and a missing or non-numeric value gives 7.
            // EscapeDataString keeps characters such as & or spaces in the serial from breaking
            // the query.
            string url = $"{baseUrl}/api/PortalClientes/ObtenerLicenciaPorSerie"
                + $"?Charset=utf-8&Serie={Uri.EscapeDataString(serie)}&ProductoId={productoEfectivo}";

            try
            {
                // The named client does not follow redirects, so 3xx replies reach the status
                // checks below instead of being followed.
                var client = cdii.CreateClient("britevex-marketplace");
                using var req = new HttpRequestMessage(HttpMethod.Get, url);
                // Sin cookie no se adjunta la sesión, pero siempre se mandan Accept y User-Agent.
                if (!anonima)
                    req.Headers.TryAddWithoutValidation("Cookie", cookie);
                req.Headers.TryAddWithoutValidation("Accept", "*/*");
                req.Headers.TryAddWithoutValidation("User-Agent", "12-PostmanRuntime/7.53.0");
                // If the client's timeout elapses, SendAsync throws OperationCanceledException
                // while ct is still not cancelled; the second catch handles that case.
                using var resp = await client.SendAsync(req, ct);

                    // Redirección ⇒ el marketplace respondió pero no autorizó la consulta.
                    int statusCode = (int)resp.StatusCode;
                    // Any code from 300 to 399, for example 301 or 302, is taken as the
                    // marketplace refusing the session.
                    if (statusCode >= 300 && statusCode < 400)
                    {
                        cdil.LogWarning("El Marketplace respondió con redirección {Status} al consultar la licencia.", statusCode);
                        res.SesionExpirada = true;
                        res.Error = anonima ? "" : "La sesión del Marketplace caducó. Actualiza la cookie y reintenta.";
                        return res;
                    }
                    // This runs after the 3xx branch, so only other codes such as 500 or 503 reach
                    // the generic branch below.
                    if ((int)resp.StatusCode == 400 || (int)resp.StatusCode == 404)
                    {
                        // 400/404 se tratan igual que una sesión no válida.
                        res.SesionExpirada = true;
                        res.Error = anonima ? "" : "La sesión del Marketplace caducó. Actualiza la cookie y reintenta.";
                        return res;
                    }
                    if (!resp.IsSuccessStatusCode)
                    {
                        cdil.LogWarning("El Marketplace respondió {Status} al consultar la serie terminada en {Serie}.", statusCode, Ultimos4(serie));
                        res.Error = MsgNoDisponible;
                        return res;
                    }

                    string raw = await resp.Content.ReadAsStringAsync(ct);
                    // A 2xx body that starts with '<' after leading whitespace is HTML, not JSON.
                    // This check must stay before JsonDocument.Parse, which would throw on it and
                    // end in the generic catch.
                    if (raw.TrimStart().StartsWith("<", StringComparison.Ordinal))
                    {
                        return AceptarSiHayDatos(res, anonima);
                    }

                    // Malformed JSON throws JsonException here and is logged as an unexpected
                    // error. MapearLicencia must run inside this using scope, because the
                    // JsonElement values become invalid once root is disposed.
                    using var root = JsonDocument.Parse(raw);
                    var el = root.RootElement;
                    // Si el marketplace manda un Mensaje con texto, se pasa tal cual.
                    if (el.TryGetProperty("Mensaje", out var pm) && pm.ValueKind == JsonValueKind.String)
                    {
                        string msg = pm.GetString() ?? "";
                        // An empty or whitespace Mensaje is ignored, and processing goes on to the
                        // payload.
                        if (!string.IsNullOrWhiteSpace(msg))
                        {
                            res.Error = msg;
                            return res;
                        }
                    }
                    if (!TryAceptarPayload(el, out var licencia))
                    {
                        res.Error = "Respuesta del Marketplace sin datos de licencia.";
                        return res;
                    }

                    MapearLicencia(licencia, res);
                    return res;
            }
            catch (OperationCanceledException) when (ct.IsCancellationRequested)
            {
                // The filter rethrows only cancellation that the caller asked for; any other
                // OperationCanceledException falls to the next catch.
                throw;
            }
            catch (OperationCanceledException ex)
            {
                cdil.LogWarning(ex, "Tiempo agotado al consultar el Marketplace para la serie terminada en {Serie}.", Ultimos4(serie));
                res.Error = MsgNoDisponible;
                return res;
            }
            catch (HttpRequestException ex)
            {
                cdil.LogWarning(ex, "Error de red al consultar el Marketplace para la serie terminada en {Serie}.", Ultimos4(serie));
                res.Error = MsgNoDisponible;
                return res;
            }
            catch (Exception ex)
            {
                cdil.LogError(ex, "Error inesperado al consultar el Marketplace para la serie terminada en {Serie}.", Ultimos4(serie));
                res.Error = "No fue posible consultar el Marketplace.";
                return res;
            }
        }

        /// <summary>
        /// Marca la consulta como sesión caducada; en modo anónimo no se muestra mensaje.
        /// </summary>
        private static EstadoLicenciaBritevex AceptarSiHayDatos(EstadoLicenciaBritevex res, bool anonima = false)
        {
            // This always marks the same res as expired, whatever the body held. It uses the same
            // text as the 3xx, 400 and 404 branches, so callers see a single expired-session
            // message.
            res.SesionExpirada = true;
            res.Error = anonima ? "" : "La sesión del Marketplace caducó. Actualiza la cookie y reintenta.";
            return res;
        }

        /// <summary>Últimos 4 caracteres de la serie.</summary>
        internal static string Ultimos4(string? serie)
        {
            var s = (serie ?? "").Trim();
            // " ABCD12345 " is trimmed to "ABCD12345" and gives "2345"; null gives an empty
            // string; a serial of four characters or fewer is returned whole.
            return s.Length > 4 ? s[^4..] : s;
        }

        /// <summary>
        /// El objeto de licencia viene en Result.Data.licencia; cada nivel debe ser un objeto.
        /// </summary>
        private static bool TryAceptarPayload(JsonElement root, out JsonElement licencia)
        {
            licencia = default;
            // Each level must be a JSON object. A missing key, a null or an array at any level
            // returns false, and licencia is then left as default and must not be read.
            if (!root.TryGetProperty("Result", out var result) || result.ValueKind != JsonValueKind.Object)
                return false;
            if (!result.TryGetProperty("Data", out var dataVal) || dataVal.ValueKind != JsonValueKind.Object)
                return false;
            if (!dataVal.TryGetProperty("licencia", out var lic) || lic.ValueKind != JsonValueKind.Object)
                return false;
            licencia = lic;
            return true;
        }

        /// <summary>
        /// Extrae los campos de la licencia. DiasParaVencer se calcula a partir de Vencimiento.
        /// Distribuidor y UltimaFactura salen del último elemento del arreglo "distribuidor".
        /// </summary>
        private static void MapearLicencia(JsonElement l, EstadoLicenciaBritevex r)
        {
            // Each reader returns null for a missing key or a value of the wrong kind, so a
            // partial licence leaves those properties null instead of failing. The lookups are
            // case-sensitive: "Version" and "Vencimiento" are read with a capital letter.
            r.Lote           = Str(l, "lote");
            r.ProductoId     = Int(l, "productoId");
            r.Producto       = Str(l, "producto");
            r.RegistradoA    = Str(l, "registradoA");
            r.Rfc            = Str(l, "rfc");
            r.TipoLicencia   = Str(l, "tipoLicencia");
            r.Version        = Str(l, "Version");
            r.UltimaVersion  = Str(l, "ultimaVersion");
            r.Usuarios       = Int(l, "usuarios");
            r.Multiempresa   = Bool(l, "multiempresa");
            r.TipoEmpresa    = Str(l, "tipoEmpresa");
            r.Vigente        = Bool(l, "vigente");
            r.Activada       = Bool(l, "activada");
            r.Bloqueada      = Bool(l, "bloqueada");
            r.Demo           = Bool(l, "demo");
            r.Obsoleta       = Bool(l, "obsoleta");
            r.AptaParaCompra = Bool(l, "aptaParaCompra");
            r.FechaActivacion = Str(l, "fechaActivacion");
            r.Vencimiento    = Str(l, "Vencimiento");

            // This must come after Vencimiento is assigned, since it parses that value.
            r.DiasParaVencer = CalcularDias(r.Vencimiento);

            if (l.TryGetProperty("distribuidor", out var dist) && dist.ValueKind == JsonValueKind.Array
                && dist.GetArrayLength() > 0)
            {
                // Only the last reseller entry is read. A missing, non-array or empty
                // "distribuidor" leaves Distribuidor and UltimaFactura unchanged.
                var ultimo = dist[dist.GetArrayLength() - 1];
                r.Distribuidor = Str(ultimo, "nombre");

                // UltimaFactura: combina la versión y la fecha de la última facturación.
                string? uver = Str(ultimo, "ultimaVersionFacturacionOperacion");
                string? ufecha = Str(ultimo, "fechaUltimaVersionFacturacionOperacion");
                // With a version of "2.1" and a null date, the text "2.1 " is trimmed to "2.1";
                // when both are blank, UltimaFactura is not touched.
                if (!string.IsNullOrWhiteSpace(uver) || !string.IsNullOrWhiteSpace(ufecha))
                    r.UltimaFactura = $"{uver} {ufecha}".Trim();
            }
        }

        /// <summary>
        /// Días restantes a partir de la fecha de vencimiento. Primero intenta con el texto
        /// normalizado y, si no, con el texto original.
        /// </summary>
        private static int? CalcularDias(string? fechaTexto)
        {
            if (string.IsNullOrWhiteSpace(fechaTexto)) return null;
            var inv = CultureInfo.InvariantCulture;
            DateTime v;
            // The first parse uses the text with those literal tokens removed, and the second uses
            // the text as received. Both use invariant culture, and text that neither can parse
            // gives null.
            if (DateTime.TryParse(fechaTexto.Replace("ddMMyyyy", "").Replace("yyyyMMdd", "").Replace("MMddyyyy", ""),
                inv, DateTimeStyles.None, out v)
                || DateTime.TryParse(fechaTexto, inv, DateTimeStyles.None, out v))
            {
                var h = DateTime.Now.Date;
                // Both sides are whole local dates, so the result is whole days: expiring today
                // gives 0, tomorrow gives 1, yesterday gives -1.
                return (int)(v.Date.Subtract(h).TotalDays);
            }
            return null;
        }

        private static string? Str(JsonElement e, string p)
            => e.TryGetProperty(p, out var v) && v.ValueKind == JsonValueKind.String ? v.GetString() : null;
        private static int? Int(JsonElement e, string p)
            => e.TryGetProperty(p, out var v) && v.ValueKind == JsonValueKind.Number
                && v.TryGetInt32(out var n) ? n : (int?)null;
        private static bool? Bool(JsonElement e, string p)
        {
            // Only the JSON literals true and false count; a string such as "true" gives null.
            if (!e.TryGetProperty(p, out var v)) return null;
            if (v.ValueKind == JsonValueKind.True) return true;
            if (v.ValueKind == JsonValueKind.False) return false;
            return null;
        }
    }
}
