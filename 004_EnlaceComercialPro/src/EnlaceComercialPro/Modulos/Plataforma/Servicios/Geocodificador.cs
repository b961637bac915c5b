/*
 * Turns free text into map coordinates in Mexico through the public Nominatim search service.
 * Callers pass text through Limpiar and hand the result to BuscarAsync. BuscarAsync first looks in
 * a shared in-memory cache. On a miss it waits for the single-slot semaphore, spaces requests at
 * least 1050 ms apart, and sends a GET request. Leer then filters the JSON reply into Lugar
 * records, which are cached for six hours.
 */
using System.Collections.Concurrent;
using System.Globalization;
using System.Text.Json;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>
/// Resolutor de direcciones en texto plano a coordenadas reales, usado por las
/// geocercas de SEDES. La empresa nombra su centro de trabajo ("Plaza Central"),
/// no escribe latitud/longitud: este servicio cierra esa brecha consultando
/// Nominatim, la instancia comunitaria de OpenStreetMap.
///
/// Nominatim pide tres cosas y las cumple al pie de la letra:
///   - Identificarse con un User-Agent real (sin esto responde 403).
///   - No superar ~1 consulta por segundo (uso justo documentado).
///   - Pedir accept-language=es para que los nombres salgan en castellano.
///
/// Otro matiz importa para esta captura: cuando NO encuentra nada, Nominatim
/// responde 200 con un arreglo VACÍO, no con 404, y eso llega aquí como una
/// lista vacía y no como error.
/// </summary>
public static class Geocodificador
{
    /// <summary>
    /// The query text goes last, so BuscarAsync only appends the escaped search. The limit
    /// parameter means at most six results come back for each search, before Leer filters them.
    /// </summary>
    private const string Base = "https://nominatim.openstreetmap.org/search?format=jsonv2&countrycodes=mx&limit=6&accept-language=es&q=";
    /// <summary>
    /// Sent as the User-Agent header on every request.
    /// </summary>
    private const string Agente = "EnlaceComercialPro/1.4 (geocerca de centros de trabajo)";

    // Uso justo: como mucho una consulta por segundo. Un semáforo de un solo
    // cupo serializa las llamadas haciendo cumplir ese ritmo aun si dos
    // diálogos abiertos a la vez buscan al mismo tiempo.
    private static readonly SemaphoreSlim _ritmo = new(1, 1);
    /// <summary>
    /// This field is read and written only while the semaphore is held, so concurrent searches
    /// never race on it.
    /// </summary>
    private static DateTime _ultimaConsulta = DateTime.MinValue;

    // Caché en memoria por texto buscado: varias sedes se dan de alta en un
    // mismo periodo y muchas veces abren el diálogo más de una vez; no tiene
    // sentido volver a gastar la consulta permitida por segundo.
    private static readonly ConcurrentDictionary<string, (DateTime Cuando, IReadOnlyList<Lugar> Lugares)> _cache = new(StringComparer.OrdinalIgnoreCase);
    /// <summary>Una dirección resuelta, en el orden en que Nominatim las devuelve.</summary>
    public sealed record Lugar(string Nombre, double Lat, double Lng, string Tipo);
    /// <summary>
    /// Normaliza lo que la persona escribe antes de mandarlo a Nominatim: recorta,
    /// rechaza lo demasiado largo y exige un mínimo útil. Los nombres de sede suelen ser
    /// muy cortos ("CEDIS Monterrey"), así que el mínimo es holgado.
    /// </summary>
    public static string? Limpiar(string? q)
    {
        // For example, "  ab " trims to "ab", which is shorter than 3 characters, so the method
        // returns null. Null input is treated as empty and also returns null.
        q = (q ?? "").Trim();
        return q.Length >= 3 && q.Length <= 200 ? q : null;
    }

    /// <summary>
    /// Busca direcciones en México. Devuelve lista vacía —no error— cuando no hay
    /// resultados, porque Nominatim responde con un arreglo vacío en ese caso.
    /// </summary>
    public static async Task<IReadOnlyList<Lugar>> BuscarAsync(IHttpClientFactory http, string q, CancellationToken ct)
    {
        // Una búsqueda cuya entrada en caché aún no caduca se devuelve desde memoria: no se
        // toca la red ni se espera el semáforo.
        if (_cache.TryGetValue(q, out var previo) && previo.Cuando > DateTime.UtcNow)
            return previo.Lugares;

        // If cancellation fires during this wait, the exception is thrown before the try block, so
        // Release is not called for a slot that was never taken.
        await _ritmo.WaitAsync(ct);
        try
        {
            // Espera lo que falte para que pase la franja de uso justo desde la
            // consulta anterior.
            var espera = _ultimaConsulta.AddMilliseconds(1050) - DateTime.UtcNow;
            // For example, if the last reply came 400 ms ago, this waits the remaining 650 ms.
            if (espera > TimeSpan.Zero) await Task.Delay(espera, ct);

            // A new client is created and disposed on every call. The 15-second timeout applies
            // only to this request.
            using var cliente = http.CreateClient();
            cliente.Timeout = TimeSpan.FromSeconds(15);
            // Escaping keeps spaces and symbols in q from breaking the query string; a space
            // becomes %20.
            using var peticion = new HttpRequestMessage(HttpMethod.Get, Base + Uri.EscapeDataString(q));
            peticion.Headers.UserAgent.ParseAdd(Agente);
            using var respuesta = await cliente.SendAsync(peticion, ct);
            // The timestamp is set before the status check, so a failed response still counts
            // toward the pacing of the next call.
            _ultimaConsulta = DateTime.UtcNow;       // cronometrar desde que Nominatim respondió
            respuesta.EnsureSuccessStatusCode();
            var lugares = Leer(await respuesta.Content.ReadAsStringAsync(ct));
            // Past 500 entries the whole cache is wiped at once rather than evicting single
            // entries, which caps memory use.
            if (_cache.Count > 500) _cache.Clear();
            // Empty result lists are cached too. Keys ignore case, so "Plaza Central" and "plaza
            // central" share one entry.
            _cache[q] = (DateTime.UtcNow.AddHours(6), lugares);
            return lugares;
        }
        finally { _ritmo.Release(); }
    }

    /// <summary>
    /// Convierte la respuesta cruda de Nominatim (<c>search?format=jsonv2</c>) en
    /// resultados tipados. Nominatim devuelve las coordenadas como TEXTO con punto
    /// decimal ("25.82": cadena y no número), así que se parsea de forma
    /// INVARIANTE: en una PC con idioma español <c>double.Parse</c> busca una coma
    /// decimal y fallaría justo en el país para el que se diseñó esto. Los campos
    /// ausentes se toleran aparte: si falta "name" el nombre queda vacío y
    /// "addresstype" no siempre está.
    /// </summary>
    public static IReadOnlyList<Lugar> Leer(string json)
    {
        var lugares = new List<Lugar>();
        using var doc = JsonDocument.Parse(json);
        // A root that is not an array yields an empty list instead of an error.
        if (doc.RootElement.ValueKind != JsonValueKind.Array) return lugares;
        foreach (var r in doc.RootElement.EnumerateArray())
        {
            if (!r.TryGetProperty("lat", out var lat) || !r.TryGetProperty("lon", out var lon)) continue;
            // A null lat or lon value fails to parse and the result is skipped.
            if (!double.TryParse(lat.GetString(), NumberStyles.Float, CultureInfo.InvariantCulture, out var la)
             || !double.TryParse(lon.GetString(), NumberStyles.Float, CultureInfo.InvariantCulture, out var ln)) continue;
            // Descarta las coordenadas que caen fuera de los límites de México.
            if (la < 14.2 || la > 32.8 || ln < -118.8 || ln > -86.0) continue;
            var nombre = r.TryGetProperty("name", out var n) ? n.GetString() ?? "" : "";
            // Long names are cut to their first 120 characters.
            if (nombre.Length > 120) nombre = nombre[..120];
            var tipo = r.TryGetProperty("addresstype", out var t) ? t.GetString() : null;
            // Rounding keeps six decimals, so 25.8234567 becomes 25.823457.
            lugares.Add(new Lugar(nombre, Math.Round(la, 6), Math.Round(ln, 6), tipo));
        }
        return lugares;
    }
}
