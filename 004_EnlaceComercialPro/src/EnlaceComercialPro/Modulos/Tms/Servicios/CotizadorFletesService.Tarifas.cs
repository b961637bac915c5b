/*
 * Piece of CotizadorFletesService with the route tariff of the Carta Porte
 * (CartaPorteController.RutaTarifa): the quote's configuration (year, month, load type,
 * proximity) and the tariff between two postal codes. Routes and tariffs come from the
 * provider-route and tariff tables through CartaPorteSql, whose statements are not in the source
 * (they answer ""), so the lookup does not run here; the amounts are worked out from the tariff
 * found: freight (plus the entry handling surcharge when the tariff has handling), VAT 16 % and
 * the 4 % VAT withholding of freight services. Written from its caller.
 */
using System.Globalization;
using System.Net;
using System.Text;
using System.Text.Json;
using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Tms.Servicios;

public sealed partial class CotizadorFletesService
{
    /// <summary>
    /// Rates applied to the freight after any handling surcharge. Calcular rounds each product to
    /// two decimals, so a freight of 10,500.00 gives VAT of 1,680.00 and a withholding of 420.00.
    /// </summary>
    internal const decimal TasaIva = 0.16m;
    internal const decimal TasaRetencionIva = 0.04m;

    /// <summary>Configuración JSON {anio, mes, tipoCarga, proximidad}; lo que falte toma el mes actual, "S" y "".</summary>
    public Task<ConfiguracionTarifa> ProcesarConfiguracionAsync(string config)
    {
        // Defaults stand for any key that is missing, has the wrong JSON kind or is out of range.
        // An "anio" of 1999 or a "mes" of 13 leaves the current year or month in place.
        var r = new ConfiguracionTarifa { Anio = DateTime.Now.Year, Mes = DateTime.Now.Month, TipoCarga = "S", Proximidad = "" };
        // Parse throws on text that is not valid JSON, before the object-kind check runs.
        using var doc = JsonDocument.Parse(config);
        if (doc.RootElement.ValueKind != JsonValueKind.Object)
            throw new ArgumentException("La configuración debe ser un objeto JSON.", nameof(config));
        foreach (var p in doc.RootElement.EnumerateObject())
        {
            var v = p.Value;
            // Keys match case-insensitively through the lower-cased name and unknown keys are
            // skipped. When a key repeats, the last accepted value wins.
            switch (p.Name.ToLowerInvariant())
            {
                case "anio" when v.ValueKind == JsonValueKind.Number && v.TryGetInt32(out var a) && a is >= 2000 and <= 2100: r.Anio = a; break;
                case "mes" when v.ValueKind == JsonValueKind.Number && v.TryGetInt32(out var m) && m is >= 1 and <= 12: r.Mes = m; break;
                // Load type is stored trimmed and upper-case, and proximity trimmed and
                // lower-case, so " s " becomes "S".
                case "tipocarga" when v.ValueKind == JsonValueKind.String: r.TipoCarga = (v.GetString() ?? "S").Trim().ToUpperInvariant(); break;
                case "proximidad" when v.ValueKind == JsonValueKind.String: r.Proximidad = (v.GetString() ?? "").Trim().ToLowerInvariant(); break;
            }
        }
        // Nothing is awaited, because the result is complete once the loop ends.
        return Task.FromResult(r);
    }

    /// <summary>
    /// Two queries feed the pure Calcular: first the routes between the postal codes, with null
    /// suburbs sent as "", then the current tariff for those routes' providers. anio and mes must
    /// form a valid date, since new DateTime(anio, mes, 1) throws otherwise.
    /// </summary>
    public async Task<TarifaRutaResultado> CalcularAsync(SqlConnection cn, string cpOrigen, string cpDestino,
        string? colOrigen, string? colDestino, int anio, int mes, string? agrupacion, bool custodia = false)
    {
        var rutas = (await cn.QueryAsync<RutaTarifaEncontrada>(CartaPorteSql.RutasTarifa,
            new { cpOrigen, cpDestino, colOrigen = colOrigen ?? "", colDestino = colDestino ?? "" })).ToList();
        // With no routes the tariff query is skipped. The provider list is de-duplicated and null
        // providers become "".
        var tarifa = rutas.Count == 0 ? null : await cn.QueryFirstOrDefaultAsync<TarifaTabulador>(CartaPorteSql.TarifaVigente,
            new { rutas = rutas.Select(x => x.Proveedor ?? "").Distinct().ToArray(), cpOrigen, cpDestino, anio, mes,
                  fecha = new DateTime(anio, mes, 1), agrupacion, custodia });
        return Calcular(rutas, tarifa, cpOrigen, cpDestino, agrupacion, custodia);
    }

    /// <summary>Importes de la Carta Porte con la ruta y la tarifa halladas.</summary>
    internal static TarifaRutaResultado Calcular(List<RutaTarifaEncontrada> rutas, TarifaTabulador? tarifa,
        string cpOrigen, string cpDestino, string? agrupacion, bool custodia)
    {
        var r = new TarifaRutaResultado { RutasEncontradas = rutas };
        // A route is exact only when its trimmed origin and destination equal the requested codes.
        // Routes found another way still count in RutasEncontradas.
        r.RutaExacta = rutas.Any(x => (x.Origen ?? "").Trim() == cpOrigen.Trim() && (x.Destino ?? "").Trim() == cpDestino.Trim());
        r.LerdoPorPatron = rutas.Any(x => string.Equals((x.Tipo ?? "").Trim(), "remoto", StringComparison.OrdinalIgnoreCase));
        // Custody cancels surcharges even when a grouping is given.
        r.AplicaSobreprecios = !custodia && !string.IsNullOrWhiteSpace(agrupacion);
        // Without a tariff every amount stays zero, and only the message tells whether the route
        // or the tariff was missing.
        if (tarifa is null)
        {
            r.DesgloseHtml = rutas.Count == 0 ? "<p>Sin ruta entre los códigos postales.</p>" : "<p>Sin tarifa vigente para la ruta.</p>";
            return r;
        }
        r.Tarifa = tarifa;
        r.TarifaFlete = tarifa.CostoFlete;
        r.CostoFletePurePdf = tarifa.CostoFlete;
        r.SobreprecioMetaTipo = tarifa.SobreprecioTipo;
        r.SobreprecioMetaValor = tarifa.SobreprecioValor;
        // Handling is on only for "Si" or "Sí" in any case, after trimming. Any other text leaves
        // Sobreprecio at zero.
        bool maniobras = string.Equals((tarifa.Maniobras ?? "").Trim(), "Si", StringComparison.OrdinalIgnoreCase)
                         || string.Equals((tarifa.Maniobras ?? "").Trim(), "Sí", StringComparison.OrdinalIgnoreCase);
        if (maniobras)
            r.Sobreprecio = Math.Round(tarifa.SobreprecioTipo == "%" ? tarifa.CostoFlete * tarifa.SobreprecioValor / 100m : tarifa.SobreprecioValor, 2);
        r.Flete = Math.Round(tarifa.CostoFlete + r.Sobreprecio, 2);
        r.SugerirIva = true;
        r.SugerirRetencionIva = true;
        r.SugerirRetencionIsr = false;
        r.Iva = Math.Round(r.Flete * TasaIva, 2);
        r.RetencionIva = Math.Round(r.Flete * TasaRetencionIva, 2);
        r.RetencionIsr = 0m;
        // This is a sum of already rounded parts, so it needs no rounding of its own.
        r.TotalCarta = r.Flete + r.Iva - r.RetencionIva - r.RetencionIsr;
        var mx = CultureInfo.GetCultureInfo("es-MX");
        var sb = new StringBuilder("<table>");
        // Labels are HTML-encoded because provider and postal codes come from data. Amounts use
        // the es-MX currency format with two decimals.
        void Fila(string c, decimal v) => sb.Append("<tr><td>").Append(WebUtility.HtmlEncode(c)).Append("</td><td>")
            .Append(v.ToString("C2", mx)).Append("</td></tr>");
        Fila($"Tarifa {tarifa.Proveedor} {tarifa.OrigenCP}-{tarifa.DestinoCP}", tarifa.CostoFlete);
        if (r.Sobreprecio != 0) Fila("Maniobra de entrada", r.Sobreprecio);
        Fila("Flete", r.Flete);
        Fila("IVA 16%", r.Iva);
        // The withholding shows as a negative row so the column adds up to Total.
        Fila("Retención IVA 4%", -r.RetencionIva);
        Fila("Total", r.TotalCarta);
        r.DesgloseHtml = sb.Append("</table>").ToString();
        return r;
    }
}

public sealed class ConfiguracionTarifa
{
    public int Anio { get; set; }
    public int Mes { get; set; }
    public string TipoCarga { get; set; } = "S";
    public string Proximidad { get; set; } = "";
}

public sealed class RutaTarifaEncontrada
{
    public string? Origen { get; set; }
    public string? Destino { get; set; }
    public string? Proveedor { get; set; }
    public string? Tipo { get; set; }
}

public sealed class TarifaTabulador
{
    public string? OrigenCP { get; set; }
    public string? DestinoCP { get; set; }
    public string? Proveedor { get; set; }
    public decimal CostoFlete { get; set; }
    public string? Unidad { get; set; }
    public int Anio { get; set; }
    public string? Envases { get; set; }
    public string? Maniobras { get; set; }
    public string? SobreprecioTipo { get; set; }
    public decimal SobreprecioValor { get; set; }
}

public sealed class TarifaRutaResultado
{
    public List<RutaTarifaEncontrada> RutasEncontradas { get; set; } = new();
    public bool RutaExacta { get; set; }
    public TarifaTabulador? Tarifa { get; set; }
    public decimal Flete { get; set; }
    public decimal Iva { get; set; }
    public decimal RetencionIva { get; set; }
    public decimal RetencionIsr { get; set; }
    public decimal TotalCarta { get; set; }
    /// <summary>
    /// TarifaFlete and CostoFletePurePdf both carry the tariff's raw freight before any surcharge,
    /// and both stay null when no tariff was found.
    /// </summary>
    public decimal? TarifaFlete { get; set; }
    public decimal Sobreprecio { get; set; }
    public bool SugerirIva { get; set; }
    public bool SugerirRetencionIva { get; set; }
    public bool SugerirRetencionIsr { get; set; }
    /// <summary>
    /// The tariff's surcharge type and value are copied even when handling is off and Sobreprecio
    /// stays zero.
    /// </summary>
    public string? SobreprecioMetaTipo { get; set; }
    public decimal SobreprecioMetaValor { get; set; }
    public decimal? CostoFletePurePdf { get; set; }
    public bool AplicaSobreprecios { get; set; }
    public bool LerdoPorPatron { get; set; }
    public string DesgloseHtml { get; set; } = "";
}
