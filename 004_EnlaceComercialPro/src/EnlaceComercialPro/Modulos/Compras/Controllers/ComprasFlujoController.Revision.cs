/*
 * Members of ComprasFlujoController that the RevisarXml piece (checking a supplier CFDI and a payment complement
 * before capture) calls and that stand in no piece, written from their callers and joined to the
 * module's data classes: the supplier by RFC (ComprasXmlPagoNotaDatos), the received invoice by UUID
 * with its live balance (ComprasCfdiRecibidoDatos), the flow's key/value settings and the supplier's
 * own CFDI requirements (ComprasCfdiRequisitosDatos). The CFDI the piece reads (CfdiParseado) is taken
 * from the XML the flow's reader (ParseCfdi) keeps in its payload.
 */
using System.Data;
using System.Globalization;
using System.Xml;
using EnlaceComercialPro.Modulos.Compras.Datos;
using EnlaceComercialPro.Modulos.Compras.Modelos;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Compras.Controllers;

public partial class ComprasFlujoController
{
    private static Task<long?> BuscarProveedorIdPorRfcAsync(SqlConnection db, string rfc) =>
        ComprasXmlPagoNotaDatos.ProveedorPorRfcAsync(db, rfc.Trim().ToUpperInvariant());

    /// <summary>Factura recibida por UUID: { DocumentId, Folio, Balance }; null si no existe.</summary>
    private static async Task<object?> BuscarDocumentoPorUuidAsync(SqlConnection db, string uuid, string saldoSql)
    {
        dynamic? f = await ComprasCfdiRecibidoDatos.FacturaPorUuidAsync(db, uuid, saldoSql);
        if (f == null) return null;
        string serie = Convert.ToString(f.CFD_Serie, CultureInfo.InvariantCulture) ?? "";
        string folio = Convert.ToString(f.CFD_Folio, CultureInfo.InvariantCulture) ?? "";
        return new
        {
            DocumentId = Convert.ToInt64(f.CFD_DocId, CultureInfo.InvariantCulture),
            Folio = (serie.Trim() + folio.Trim()).Trim(),
            Balance = f.CFD_SaldoReal == null ? 0m : Convert.ToDecimal(f.CFD_SaldoReal, CultureInfo.InvariantCulture),
        };
    }

    private static Task<CfdiRequisitoProveedorFila?> FetchReporteFilaSaldoProveedorAsync(SqlConnection db, long provId) =>
        ComprasCfdiRequisitosDatos.DelProveedorAsync(db, provId);
}

/// <summary>Ajustes clave/valor del flujo de compras.</summary>
internal static class DashboardConfigHelper
{
    internal static Task<List<ConfigClaveValor>> FetchConfigClaveValorAsync(IDbConnection db) => ComprasCfdiRequisitosDatos.ConfiguracionAsync(db);
}

/// <summary>Reglas de pago y cumplimiento del proveedor que revisa el flujo (configuración general y fila del proveedor).</summary>
internal sealed class ReglasProveedor
{
    public string? FormaPago { get; set; }
    public string? UsoCfdi { get; set; }
    public string? MetodoPago { get; set; }
    public bool ValidarRequisitos { get; set; }
    public string[] TiposPermitidos { get; set; } = [];
    public bool ValidarOpinion { get; set; }
    public string? Opinion32D { get; set; }
    public DateTime? Opinion32DVigencia { get; set; }
    public bool ConError { get; set; }
}

/// <summary>El CFDI que revisa el flujo: emisor, tipo, totales, UUID y conceptos con su tasa de IVA.</summary>
internal sealed class CfdiParseado
{
    public string RfcEmisor { get; set; } = "";
    public string? NombreEmisor { get; set; }
    public string TipoComprobante { get; set; } = "";
    public decimal Total { get; set; }
    public decimal SubTotal { get; set; }
    public string Uuid { get; set; } = "";
    public List<ConceptoParseado> Conceptos { get; } = new();

    internal sealed class ConceptoParseado
    {
        public string? Descripcion { get; set; }
        public decimal TasaIva { get; set; }
    }

    private CfdiPayload? _payload;

    public static implicit operator CfdiParseado(CfdiPayload p) { var c = Leer(p.Xml); c._payload = p; return c; }

    /// <summary>Los datos fiscales que revisan las validaciones de admisión, leídos del mismo XML.</summary>
    public static implicit operator CfdiDatos(CfdiParseado c)
    {
        if (c._payload is { } p) return (CfdiLeido)p;
        return new CfdiDatos { Uuid = c.Uuid, RfcEmisor = c.RfcEmisor, TipoComprobante = c.TipoComprobante, Total = c.Total };
    }

    internal static CfdiParseado Leer(string xml)
    {
        var doc = new XmlDocument { XmlResolver = null };
        doc.LoadXml(xml.Trim());
        var raiz = doc.DocumentElement ?? throw new FormatException("XML sin comprobante.");
        decimal Num(string? s) => decimal.TryParse(s, NumberStyles.Number, CultureInfo.InvariantCulture, out var d) ? d : 0m;
        var emisor = (XmlElement?)doc.SelectSingleNode("//*[local-name()='Emisor']");
        var tfd = (XmlElement?)doc.SelectSingleNode("//*[local-name()='TimbreFiscalDigital']");
        var c = new CfdiParseado
        {
            RfcEmisor = (emisor?.GetAttribute("Rfc") ?? "").Trim().ToUpperInvariant(),
            NombreEmisor = emisor?.GetAttribute("Nombre"),
            TipoComprobante = raiz.GetAttribute("TipoDeComprobante").Trim().ToUpperInvariant(),
            Total = Num(raiz.GetAttribute("Total")),
            SubTotal = Num(raiz.GetAttribute("SubTotal")),
            Uuid = (tfd?.GetAttribute("UUID") ?? "").Trim().ToUpperInvariant(),
        };
        foreach (XmlElement con in doc.SelectNodes("//*[local-name()='Concepto']")!)
        {
            var iva = con.SelectNodes(".//*[local-name()='Traslado']")!.Cast<XmlElement>()
                .FirstOrDefault(t => t.GetAttribute("Impuesto") == "002");
            c.Conceptos.Add(new ConceptoParseado
            {
                Descripcion = con.GetAttribute("Descripcion"),
                TasaIva = iva == null || iva.GetAttribute("TipoFactor") == "Exento" ? 0m : Num(iva.GetAttribute("TasaOCuota")),
            });
        }
        return c;
    }
}
