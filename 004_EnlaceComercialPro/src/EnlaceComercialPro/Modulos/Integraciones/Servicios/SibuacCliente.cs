/*
 * Client of SIBUAC, the SCT route-and-toll service ("Traza tu ruta"), written from the callers of
 * ISibuacCliente. Cities come from the service per state (numeric SCT state code 1-32) and are kept
 * in the memory cache; a route is asked with the state codes, the city ids, the vehicle code and
 * the simplified or detailed network, and its answer table is read into a RutaSibuac. Bad input
 * and an unreachable service end in ConsultaRutaSibuac.Error instead of an exception.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using System.Threading.Tasks;
using EnlaceComercialPro.Modulos.Integraciones.Modelos;
using Microsoft.Extensions.Caching.Memory;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Integraciones.Servicios
{
    public sealed class SibuacCliente : ISibuacCliente
    {
        /// <summary>
        /// Fuente stamps every result of RutaAsync. The two messages are the Error texts for an
        /// unreachable service and for an answer with no readable route table.
        /// </summary>
        public const string Fuente = "sibuac";
        public const string MsgNoDisponible = "SIBUAC no disponible, intenta más tarde.";
        public const string MsgSinRuta = "SIBUAC no devolvió una ruta para esos puntos.";

        /// <summary>Nombres en el orden de los códigos SCT (CartaPorteController.EstadoSibuac).</summary>
        private static readonly string[] Estados =
        {
            "", "Aguascalientes", "Baja California", "Baja California Sur", "Campeche", "Chiapas",
            "Chihuahua", "Ciudad de México", "Coahuila", "Colima", "Durango", "Guanajuato", "Guerrero",
            "Hidalgo", "Jalisco", "México", "Michoacán", "Morelos", "Nayarit", "Nuevo León", "Oaxaca",
            "Puebla", "Querétaro", "Quintana Roo", "San Luis Potosí", "Sinaloa", "Sonora", "Tabasco",
            "Tamaulipas", "Tlaxcala", "Veracruz", "Yucatán", "Zacatecas",
        };

        /// <summary>
        /// RxFila captures each row's inner HTML lazily across line breaks, so a row ends at its
        /// first closing tr. RxCelda treats th and td alike, so header and data rows split the same
        /// way. RxOpcion needs a numeric value, quoted or not. RxEtiqueta matches any tag.
        /// </summary>
        private static readonly Regex RxFila   = new(@"<tr\b[^>]*>(.*?)</tr>", RegexOptions.IgnoreCase | RegexOptions.Singleline);
        private static readonly Regex RxCelda  = new(@"<t[dh]\b[^>]*>(.*?)</t[dh]>", RegexOptions.IgnoreCase | RegexOptions.Singleline);
        private static readonly Regex RxOpcion = new(@"<option\b[^>]*\bvalue\s*=\s*[""']?(\d+)[""']?[^>]*>(.*?)</option>", RegexOptions.IgnoreCase | RegexOptions.Singleline);
        private static readonly Regex RxEtiqueta = new(@"<[^>]+>", RegexOptions.Singleline);

        /// <summary>
        /// The instance holds only these services. City lists are shared between requests solely
        /// through IMemoryCache.
        /// </summary>
        private readonly IHttpClientFactory _http;
        private readonly IConfiguration _config;
        private readonly IMemoryCache _cache;
        private readonly ILogger<SibuacCliente> _log;

        public SibuacCliente(IHttpClientFactory http, IConfiguration config, IMemoryCache cache, ILogger<SibuacCliente> log)
        {
            _http = http;
            _config = config;
            _cache = cache;
            _log = log;
        }

        /// <summary>
        /// The Sibuac:Url setting overrides the default endpoint. Because BaseUrl is part of the
        /// cache key, changing it never reuses lists read from another address.
        /// </summary>
        private string BaseUrl => _config["Sibuac:Url"] ?? "https://app.sct.gob.mx/sibuac_internet/ControllerUI";

        /// <summary>
        /// The order of steps matters. Both state codes are checked first, then each catalogue is
        /// loaded and searched, and only then is the route requested. A bad state or city therefore
        /// never reaches the route query. Exceptions other than the caught ones propagate to the
        /// caller.
        /// </summary>
        public async Task<ConsultaRutaSibuac> RutaAsync(SolicitudRutaSibuac req)
        {
            var res = new ConsultaRutaSibuac { Fuente = Fuente };
            try
            {
                int eo = CodigoEstado(req.EstadoOrigen);
                int ed = CodigoEstado(req.EstadoDestino);
                // The origin is resolved before the destination catalogue is fetched, so an
                // unknown origin city throws without a second request.
                var co = BuscarEnCatalogo(await CatalogoAsync(eo), req.CiudadOrigen, eo);
                var cd = BuscarEnCatalogo(await CatalogoAsync(ed), req.CiudadDestino, ed);

                // Only numeric state and city ids go into the query. Detallada selects the
                // detailed network, otherwise the simplified one.
                string url = $"{BaseUrl}?action=cmdSolRutas&tipo=1&red={(req.Detallada ? "detallada" : "simplificada")}"
                    + $"&edoOrigen={eo}&ciudadOrigen={co.Key}&edoDestino={ed}&ciudadDestino={cd.Key}&vehiculos={req.Vehiculo}";
                // LeerRuta returns null in two cases: no header with caseta and km columns, or a
                // header followed by neither segments nor a total row.
                var ruta = LeerRuta(await GetAsync(url));
                if (ruta is null)
                {
                    res.Error = MsgSinRuta;
                    return res;
                }
                // Names come from the catalogue and Estados, not from the request text. For
                // example, state code 22 reads "<catalogue name>, Querétaro".
                ruta.Origen = $"{co.Value}, {Estados[eo]}";
                ruta.Destino = $"{cd.Value}, {Estados[ed]}";
                res.Ruta = ruta;
                return res;
            }
            catch (RutaInvalidaException ex)
            {
                // Validation messages reach the caller verbatim as Error, and nothing is logged.
                res.Error = ex.Message;
                return res;
            }
            catch (Exception ex) when (ex is HttpRequestException or OperationCanceledException)
            {
                // The 20-second timeout in GetAsync surfaces as an OperationCanceledException and
                // lands here together with non-success status codes.
                _log.LogWarning(ex, "SIBUAC no respondió la ruta {O} -> {D}.", req.EstadoOrigen, req.EstadoDestino);
                res.Error = MsgNoDisponible;
                return res;
            }
        }

        public async Task<List<KeyValuePair<int, string>>> CiudadesDeEstadoAsync(string estado)
        {
            // Uses the same range rule as CodigoEstado but answers with an empty list instead of
            // throwing. "0", "33", "abc" and null all give an empty list.
            if (!int.TryParse((estado ?? "").Trim(), out var n) || n < 1 || n >= Estados.Length)
                return new List<KeyValuePair<int, string>>();
            try
            {
                // ToList hands the caller a new list, separate from the cached one.
                return (await CatalogoAsync(n)).ToList();
            }
            catch (Exception ex) when (ex is HttpRequestException or OperationCanceledException)
            {
                _log.LogWarning(ex, "SIBUAC no respondió las ciudades del estado {Estado}.", n);
                return new List<KeyValuePair<int, string>>();
            }
        }

        public async Task<List<CiudadNac>> BuscarCiudadAsync(string q, int max = 20)
        {
            var lista = new List<CiudadNac>();
            string buscado = Normalizar(q);
            // A blank query or max <= 0 returns an empty list before any request. Otherwise up to
            // 32 catalogues are read one after another, each possibly a network call when the
            // cache is cold.
            if (buscado.Length == 0 || max <= 0) return lista;
            for (int e = 1; e < Estados.Length; e++)
            {
                IReadOnlyList<KeyValuePair<int, string>> ciudades;
                try { ciudades = await CatalogoAsync(e); }
                catch (Exception ex) when (ex is HttpRequestException or OperationCanceledException)
                {
                    // Sin servicio no se sigue con los demás estados.
                    _log.LogWarning(ex, "SIBUAC no respondió la búsqueda de ciudades.");
                    // Matches from states already read are kept and returned.
                    break;
                }
                foreach (var c in ciudades)
                    if (Normalizar(c.Value).Contains(buscado, StringComparison.Ordinal))
                        lista.Add(new CiudadNac(e, Estados[e], c.Key, c.Value));
            }
            // Cities whose normalized name begins with the query sort first, then by name ignoring
            // case in the current culture. Only after sorting are the first max items taken.
            return lista
                .OrderBy(c => Normalizar(c.Ciudad).StartsWith(buscado, StringComparison.Ordinal) ? 0 : 1)
                .ThenBy(c => c.Ciudad, StringComparer.CurrentCultureIgnoreCase)
                .Take(max)
                .ToList();
        }

        /// <summary>Ciudades del estado (id, nombre); una lista no vacía queda en caché 12 horas.</summary>
        private async Task<IReadOnlyList<KeyValuePair<int, string>>> CatalogoAsync(int estado)
        {
            // Only non-empty lists are cached for 12 hours. An empty or unparseable answer is
            // requested again on the next call.
            string clave = $"sibuac:ciudades:{BaseUrl}:{estado}";
            if (_cache.TryGetValue(clave, out IReadOnlyList<KeyValuePair<int, string>>? guardado) && guardado is not null)
                return guardado;
            var lista = LeerCiudades(await GetAsync($"{BaseUrl}?action=cmdSolCiudades&tipo=1&edo={estado}"));
            if (lista.Count > 0)
                _cache.Set(clave, lista, TimeSpan.FromHours(12));
            return lista;
        }

        private async Task<string> GetAsync(string url)
        {
            // One token covers both the request and reading the body, so the whole exchange shares
            // the 20 seconds. EnsureSuccessStatusCode turns a non-2xx status into
            // HttpRequestException.
            using var cts = new CancellationTokenSource(TimeSpan.FromSeconds(20));
            var client = _http.CreateClient(nameof(SibuacCliente));
            using var resp = await client.GetAsync(url, cts.Token);
            resp.EnsureSuccessStatusCode();
            return await resp.Content.ReadAsStringAsync(cts.Token);
        }

        private static int CodigoEstado(string? estado)
        {
            // Accepts "1" to "32" with surrounding whitespace. Default integer parsing also
            // accepts "07" or "+7". Anything else throws with a message the caller shows.
            if (int.TryParse((estado ?? "").Trim(), out var n) && n >= 1 && n < Estados.Length) return n;
            throw new RutaInvalidaException($"El estado '{estado}' no es un código SCT válido (1-32).");
        }

        /// <summary>
        /// La ciudad se da por id del catálogo o por nombre (sin distinguir acentos ni mayúsculas);
        /// el nombre exacto gana sobre el que solo empieza igual.
        /// </summary>
        private static KeyValuePair<int, string> BuscarEnCatalogo(IReadOnlyList<KeyValuePair<int, string>> ciudades, string? ciudad, int estado)
        {
            string texto = (ciudad ?? "").Trim();
            // Numeric text is looked up only by id, so an unknown number throws and is never
            // compared with names. Name lookup makes two passes over the catalogue: an exact
            // normalized match first, then the first prefix match. Empty text throws.
            if (int.TryParse(texto, out var id))
            {
                foreach (var c in ciudades)
                    if (c.Key == id) return c;
            }
            else if (texto.Length > 0)
            {
                string n = Normalizar(texto);
                foreach (var c in ciudades)
                    if (Normalizar(c.Value) == n) return c;
                foreach (var c in ciudades)
                    if (Normalizar(c.Value).StartsWith(n, StringComparison.Ordinal)) return c;
            }
            throw new RutaInvalidaException($"La ciudad '{texto}' no está en el catálogo de SIBUAC para {Estados[estado]}.");
        }

        private static List<KeyValuePair<int, string>> LeerCiudades(string html)
        {
            var lista = new List<KeyValuePair<int, string>>();
            foreach (Match m in RxOpcion.Matches(html ?? ""))
            {
                string nombre = Texto(m.Groups[2].Value);
                // Keeps only options with a positive numeric value and a non-empty label, so a
                // placeholder option with value 0 or no text is dropped. Duplicates are kept.
                if (int.TryParse(m.Groups[1].Value, NumberStyles.None, CultureInfo.InvariantCulture, out var id) && id > 0 && nombre.Length > 0)
                    lista.Add(new KeyValuePair<int, string>(id, nombre));
            }
            return lista;
        }

        /// <summary>
        /// Lee la tabla de la ruta: la fila de encabezados da las columnas (caseta, carretera, km,
        /// tiempo, cuota); cada fila siguiente con esas columnas es un tramo, salvo la de "Total", que da los totales.
        /// Sin fila de totales, distancia y peaje son la suma de los tramos. Sin tabla: null.
        /// </summary>
        private static RutaSibuac? LeerRuta(string html)
        {
            // The first row with both a caseta and a km column becomes the header; any row before
            // it resets the indexes and is skipped. The else-if chain gives each cell at most one
            // role, checked in the order caseta, carretera, km, tiempo, cuota.
            int cCaseta = -1, cCarretera = -1, cKm = -1, cTiempo = -1, cCuota = -1, columnas = 0;
            RutaSibuac? ruta = null;
            bool conTotal = false;
            foreach (Match fila in RxFila.Matches(html ?? ""))
            {
                var celdas = RxCelda.Matches(fila.Groups[1].Value).Select(c => Texto(c.Groups[1].Value)).ToList();
                if (celdas.Count == 0) continue;
                if (ruta is null)
                {
                    for (int i = 0; i < celdas.Count; i++)
                    {
                        string h = Normalizar(celdas[i]);
                        if (cCaseta < 0 && (h.Contains("CASETA") || h.Contains("PLAZA"))) cCaseta = i;
                        else if (cCarretera < 0 && (h.Contains("CARRETERA") || h.Contains("AUTOPISTA"))) cCarretera = i;
                        else if (cKm < 0 && (h.Contains("KM") || h.Contains("LONG") || h.Contains("DISTANCIA"))) cKm = i;
                        else if (cTiempo < 0 && h.Contains("TIEMPO")) cTiempo = i;
                        else if (cCuota < 0 && (h.Contains("CUOTA") || h.Contains("COSTO") || h.Contains("TARIFA") || h.Contains("PEAJE"))) cCuota = i;
                    }
                    if (cCaseta >= 0 && cKm >= 0) { ruta = new RutaSibuac(); columnas = celdas.Count; }
                    else cCaseta = cCarretera = cKm = cTiempo = cCuota = -1;
                    continue;
                }

                // Returns "" for an absent optional column (index -1) or a short row.
                string Celda(int i) => i >= 0 && i < celdas.Count ? celdas[i] : "";
                // Catches a first cell such as "Total:" or "total general". A later total row
                // overwrites an earlier one. Tiempo stays text.
                if (Normalizar(celdas[0]).StartsWith("TOTAL", StringComparison.Ordinal))
                {
                    ruta.DistanciaKm = Numero(Celda(cKm));
                    ruta.PeajeTotal = Numero(Celda(cCuota));
                    ruta.Tiempo = Celda(cTiempo);
                    conTotal = true;
                    continue;
                }
                // Skips rows shorter than the header or with an empty caseta cell.
                if (celdas.Count < columnas || Celda(cCaseta).Length == 0) continue;
                ruta.Tramos.Add(new TramoFleteDto
                {
                    Caseta = Celda(cCaseta),
                    Carretera = Celda(cCarretera),
                    Km = Numero(Celda(cKm)),
                    Peaje = Numero(Celda(cCuota)),
                });
            }
            if (ruta is null || (ruta.Tramos.Count == 0 && !conTotal)) return null;
            // Without a total row the totals are the segment sums: segments of 120.5 km/$95.00 and
            // 80 km/$60.50 give 200.5 km and 155.50.
            if (!conTotal)
            {
                ruta.DistanciaKm = ruta.Tramos.Sum(t => t.Km);
                ruta.PeajeTotal = ruta.Tramos.Sum(t => t.Peaje);
            }
            return ruta;
        }

        /// <summary>"$ 1,234.50" → 1234.50; texto sin número → 0.</summary>
        private static decimal Numero(string s)
        {
            // Takes the first number-shaped run and drops commas as thousands separators. "12.5
            // km" gives 12.5, and "N/D" gives 0.
            var m = Regex.Match(s ?? "", @"-?\d[\d,]*(\.\d+)?");
            return m.Success && decimal.TryParse(m.Value.Replace(",", ""), NumberStyles.Number, CultureInfo.InvariantCulture, out var d) ? d : 0m;
        }

        /// <summary>
        /// Tags become spaces before entity decoding, so "a&lt;br&gt;b" reads "a b", and an encoded
        /// "&amp;lt;b&amp;gt;" survives as literal text. Whitespace runs collapse to one space.
        /// </summary>
        private static string Texto(string html)
            => Regex.Replace(WebUtility.HtmlDecode(RxEtiqueta.Replace(html, " ")), @"\s+", " ").Trim();

        private static string Normalizar(string? s)
        {
            var sb = new StringBuilder();
            // FormD splits accented letters, and dropping the nonspacing marks removes the
            // accents. "Querétaro " becomes "QUERETARO" and ñ becomes N. Internal whitespace runs
            // collapse to a single space.
            foreach (char ch in (s ?? "").Trim().Normalize(NormalizationForm.FormD))
                if (CharUnicodeInfo.GetUnicodeCategory(ch) != UnicodeCategory.NonSpacingMark) sb.Append(ch);
            return Regex.Replace(sb.ToString().ToUpperInvariant(), @"\s+", " ");
        }
    }
}
