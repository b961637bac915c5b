/*
 * Turns Contra Recibo rows into the model a document template renders. Rows are grouped by a
 * normalized plant key, each group gets its own sums, and a header block carries the issuer, date
 * and client, with fallbacks. Every text is HTML-encoded and every amount is preformatted as a
 * 0.00 string.
 */
using System.Net;

namespace SynoBex.Modulos.Finanzas.Servicios;

/// <summary>
/// Reglas del formato de Contra Recibo: agrupación por planta, sumas y el
/// modelo que recibe la plantilla.
/// </summary>
public static class ReglasContraReciboFormato
{
    /// <summary>
    /// These are fallback texts. SinPlanta is also the key that MostrarAgrupacion tests, and
    /// HtmlEncode leaves it unchanged, so the encoded key still matches it.
    /// </summary>
    public const string SinPlanta = "SIN PLANTA";
    public const string EmisorPorOmision = "SYNOBEX";
    public const string ClientePorOmision = "CLIENTE";

    /// <summary>
    /// Llave del agrupador: la planta en mayúsculas y sin espacios a los lados; vacío, "SIN PLANTA".
    /// </summary>
    public static string LlavePlanta(string? planta) =>
        string.IsNullOrWhiteSpace(planta) ? SinPlanta : planta.Trim().ToUpper();

    /// <summary>
    /// La agrupación se muestra salvo que haya un solo grupo y sea el de sin planta.
    /// </summary>
    public static bool MostrarAgrupacion(IReadOnlyList<string> llaves) =>
        llaves.Count != 1 || llaves[0] != SinPlanta;

    /// <summary>
    /// Suma redondeando cada importe a 2 decimales.
    /// </summary>
    public static decimal Suma(IEnumerable<decimal> importes) =>
        importes.Sum(x => Math.Round(x, 2));

    /// <summary>
    /// Modelo de la plantilla del Contra Recibo, con los textos escapados.
    /// </summary>
    public static object Modelo(int id, string? empresaEmisora, string? logoUri, DateTime? fechaCr, string? nombreCliente,
        IReadOnlyList<RenglonContraRecibo> renglones, DateTime hoy)
    {
        // Keys are normalized before GroupBy, which keeps groups in order of first appearance, so
        // " norte" and "Norte" fall into one NORTE group. The group sums round each amount to 2
        // decimals with banker's rounding before adding, so 0.125 counts as 0.12.
        var grupos = renglones.GroupBy(r => LlavePlanta(r.Planta))
            .Select(g => new
            {
                llave = Esc(g.Key),
                items = g.Select(i => new
                {
                    folio_factura = Esc(i.Folio),
                    fecha_factura = Esc(i.Fecha),
                    subtotal = i.Subtotal.ToString("0.00"),
                    impuestos = i.Impuestos.ToString("0.00"),
                    total = i.Total.ToString("0.00"),
                    titulo_factura = Esc(i.Titulo)
                }).ToList(),
                subtotal_grupo = Suma(g.Select(x => x.Subtotal)).ToString("0.00"),
                impuestos_grupo = Suma(g.Select(x => x.Impuestos)).ToString("0.00"),
                total_grupo = Suma(g.Select(x => x.Total)).ToString("0.00")
            })
            .ToList();

        return new
        {
            id_cr = id,
            empresa_emisora = Esc(empresaEmisora ?? EmisorPorOmision),
            logo_empresa_uri = logoUri,
            maestro = new
            {
                fecha_cr_formateada = fechaCr?.ToString("dd/MM/yyyy") ?? hoy.ToString("dd/MM/yyyy"),
                official_name = Esc(nombreCliente ?? ClientePorOmision),
                id_cr = id
            },
            gran_total = renglones.Sum(x => x.Total).ToString("0.00"),
            suma_subtotal_general = Suma(renglones.Select(x => x.Subtotal)).ToString("0.00"),
            suma_impuestos_general = Suma(renglones.Select(x => x.Impuestos)).ToString("0.00"),
            grupos,
            mostrar_agrupacion = MostrarAgrupacion(grupos.Select(g => g.llave).ToList())
        };
    }

    /// <summary>Escapa el texto para HTML; un null se toma como vacío.</summary>
    private static string Esc(string? s) => WebUtility.HtmlEncode(s ?? "");
}
