/*
 * Assembles the freight invoice (CFDI de ingreso, file type CPAFLE, PPD) that refers to stamped
 * Carta Porte waybills, for CartaPorteController.CrearFacturaFleteAsync: the concepts to bill (one
 * per concept, or one freight concept with their sum) and the UUIDs it refers to. Written from its
 * caller.
 */
using EnlaceComercialPro.Modulos.Tms.Modelos;

namespace EnlaceComercialPro.Modulos.Tms.Servicios;

public static class CfdiFleteService
{
    public const string TipoFile = "CPAFLE";
    public const string MetodoPago = "PPD";

    /// <summary>Conceptos a facturar: cada concepto con importe, o uno solo de flete con la suma.</summary>
    public static List<CpConceptoFlete> AConceptosPaga(bool pagaPorConceptos, List<CpConceptoFlete>? conceptos)
    {
        var con = (conceptos ?? new List<CpConceptoFlete>()).Where(c => c.Importe > 0).ToList();
        if (pagaPorConceptos || con.Count <= 1) return con;
        return new List<CpConceptoFlete>
        {
            new() { ProductoId = con[0].ProductoId, Descripcion = "Flete", Importe = con.Sum(c => c.Importe) },
        };
    }

    public static CfdiFleteResultado Construir(string? ruta, List<string?> uuids, long clienteBeid, string? moneda,
        List<CpConceptoFlete>? conceptos, List<CpConceptoFlete> paga)
    {
        var errores = new List<string>();
        var referidos = uuids.Where(u => !string.IsNullOrWhiteSpace(u)).Select(u => u!.Trim().ToUpperInvariant())
            .Distinct().ToList();
        if (referidos.Count == 0) errores.Add("Ninguna Carta Porte timbrada que referir (sin UUID).");
        if (clienteBeid <= 0) errores.Add("El documento origen no tiene cliente.");
        if (paga.Count == 0) errores.Add("Sin conceptos con importe que facturar.");
        if (paga.Any(c => c.ProductoId <= 0)) errores.Add("Cada concepto requiere un producto.");
        var cfdi = new CfdiFletePayload
        {
            ClienteBeid = clienteBeid,
            Moneda = string.IsNullOrWhiteSpace(moneda) ? "MXN" : moneda.Trim(),
            Ruta = ruta ?? "",
            UuidsRelacionados = referidos,
            Conceptos = paga,
            Total = Math.Round(paga.Sum(c => c.Importe), 2),
        };
        return new CfdiFleteResultado { Cfdi = cfdi, Errores = errores, UuidsReferidos = referidos };
    }
}

public sealed class CfdiFleteResultado
{
    public CfdiFletePayload Cfdi { get; set; } = new();
    public List<string> Errores { get; set; } = new();
    public List<string> UuidsReferidos { get; set; } = new();
}

public sealed class CfdiFletePayload
{
    public long ClienteBeid { get; set; }
    public string Moneda { get; set; } = "MXN";
    public string Ruta { get; set; } = "";
    public string TipoFile { get; set; } = CfdiFleteService.TipoFile;
    public string MetodoPago { get; set; } = CfdiFleteService.MetodoPago;
    public List<string> UuidsRelacionados { get; set; } = new();
    public List<CpConceptoFlete> Conceptos { get; set; } = new();
    public decimal Total { get; set; }
}
