/*
 * Members of ComprasFlujoController that the PagoFacturas piece (processing a batch of supplier payments,
 * POST procesar) calls and that stand in no piece, written from their callers and joined to the
 * module's data classes: the invoices, their payment authorisation, their approvers and balances
 * (ComprasPagoProveedorDatos), the release of the per-invoice application lock (ComprasAppLockDatos; it is
 * taken exclusive and without waiting, as the caller's busy answer needs), the
 * segregated-payment switch (ComprasCfdiRequisitosDatos) and the lookups of a payment/note XML
 * (ComprasXmlPagoNotaDatos), read through the flow's CFDI reader (C).
 */
using System.Globalization;
using System.Text.Json;
using System.Text.Json.Nodes;
using System.Xml;
using EnlaceComercialPro.Modulos.Compras.Datos;
using EnlaceComercialPro.Modulos.Compras.Modelos;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Compras.Controllers;

public partial class ComprasFlujoController
{
    private static readonly CultureInfo _mx = CultureInfo.GetCultureInfo("es-MX");

    private static readonly decimal[] _tasasIva = { 0m, 0.08m, 0.16m };

    /// <summary>XML adjunto del cuerpo ("xml"); null si no viene.</summary>
    private static string? XmlContenidoDe(JsonElement body) =>
        body.ValueKind == JsonValueKind.Object && body.TryGetProperty("xml", out var x) && x.ValueKind == JsonValueKind.String
            && !string.IsNullOrWhiteSpace(x.GetString()) ? x.GetString() : null;

    private static Task<Dictionary<long, FacturaPagoFila>> LeerFacturasPagoAsync(SqlConnection cn, List<long> ids, string folioF) =>
        ComprasPagoProveedorDatos.FacturasDelPagoAsync(cn, ids, folioF);

    private static Task<HashSet<long>> AutorizacionesDocumentosAsync(SqlConnection cn, List<long> ids) =>
        ComprasPagoProveedorDatos.AutorizadasAsync(cn, ids);

    private static Task<IEnumerable<FacturaAutorizadorFila>> LeerAutorizadoresAsync(SqlConnection cn, List<long> ids) =>
        ComprasPagoProveedorDatos.AutorizadoresAsync(cn, ids);

    private static Task<Dictionary<long, decimal>> LeerSaldosAsync(SqlConnection cn, List<long> ids, string saldoF) =>
        ComprasPagoProveedorDatos.SaldosAsync(cn, ids, saldoF);

    /// <summary>Candado exclusivo de sesión sin espera: &lt; 0 si otra sesión ya procesa el recurso.</summary>
    private static Task<int> AdquirirCandadoAsync(SqlConnection cn, string recurso) =>
        EnlaceComercialPro.Modulos.Plataforma.Datos.CandadosSesion.AdquirirAsync(cn, recurso);

    private static Task<int> LiberarCandadoAsync(SqlConnection cn, string recurso) => ComprasAppLockDatos.LiberarAsync(cn, recurso);

    /// <summary>Pago segregado: quien autorizó no puede pagar ("1", "S", "SI", "TRUE").</summary>
    private static async Task<bool> LeerPagoSegregadoAsync(SqlConnection cn)
    {
        var v = ((await ComprasCfdiRequisitosDatos.PagoSegregadoAsync(cn)) ?? "").Trim().ToUpperInvariant();
        return v is "1" or "S" or "SI" or "TRUE";
    }

    /// <summary>
    /// Revisa el XML de un pago o nota del proveedor: timbrado, emitido por el proveedor, no ligado a otro
    /// documento, relacionado con las facturas del lote (pagos), total esperado (notas) y tasas de IVA
    /// válidas cuando <paramref name="strictTaxRate"/>. Devuelve el error o null.
    /// </summary>
    private static async Task<string?> ValidarXmlPagoNotaAsync(SqlConnection cn, string xml, bool esPago, long provId,
        List<long> facturaIds, string tipo, decimal? totalEsperado, long notaId, long pagoId, bool strictTaxRate)
    {
        var doc = new XmlDocument { XmlResolver = null };
        try { doc.LoadXml(xml.Trim()); }
        catch (XmlException) { return "el archivo no es un XML legible."; }
        XmlElement? Nodo(string n) => (XmlElement?)doc.SelectSingleNode($"//*[local-name()='{n}']");

        var uuid = C.UuidDe(xml);
        if (uuid.Length == 0) return "el XML no está timbrado (sin UUID).";
        var rfc = (Nodo("Emisor")?.GetAttribute("Rfc") ?? "").Trim().ToUpperInvariant();
        if (rfc.Length == 0) return "el XML no trae el RFC del emisor.";
        if (provId > 0 && await ComprasXmlPagoNotaDatos.ProveedorPorRfcAsync(cn, rfc) != provId)
            return $"el emisor {rfc} no es el proveedor del documento.";
        if (await ComprasXmlPagoNotaDatos.UuidLigadoAOtroAsync(cn, uuid, notaId, pagoId) > 0)
            return $"el UUID {uuid} ya está ligado a otro documento.";

        if (esPago && facturaIds.Count > 0)
        {
            var propios = await ComprasXmlPagoNotaDatos.UuidsDeFacturasAsync(cn, facturaIds);
            var relacionados = doc.SelectNodes("//*[local-name()='DoctoRelacionado']")!.Cast<XmlElement>()
                .Select(e => e.GetAttribute("IdDocumento").Trim()).Where(u => u.Length > 0).ToList();
            if (relacionados.Count == 0) return "el complemento de pago no relaciona ninguna factura.";
            var ajenos = relacionados.Where(u => !propios.Contains(u)).ToList();
            if (ajenos.Count > 0) return "el complemento relaciona facturas que no son del lote: " + string.Join(", ", ajenos) + ".";
        }
        if (totalEsperado.HasValue)
        {
            var raiz = doc.DocumentElement!;
            decimal.TryParse(raiz.GetAttribute("Total"), NumberStyles.Number, CultureInfo.InvariantCulture, out var total);
            if (Math.Abs(Math.Round(total, 2) - totalEsperado.Value) > 0.01m)
                return $"el total del XML ({total.ToString("C2", _mx)}) no coincide con el del documento ({totalEsperado.Value.ToString("C2", _mx)}).";
        }
        if (strictTaxRate)
        {
            foreach (XmlElement t in doc.SelectNodes("//*[local-name()='Traslado']")!)
            {
                if (t.GetAttribute("Impuesto") != "002" || t.GetAttribute("TipoFactor") == "Exento") continue;
                if (!decimal.TryParse(t.GetAttribute("TasaOCuota"), NumberStyles.Number, CultureInfo.InvariantCulture, out var tasa)
                    || !_tasasIva.Contains(tasa))
                    return $"tasa de IVA no válida ({t.GetAttribute("TasaOCuota")}).";
            }
        }
        return null;
    }

    /// <summary>Devuelve el mismo resultado con un campo más en su cuerpo JSON (si el cuerpo es un objeto).</summary>
    private static IActionResult AgregarCampoJson(IActionResult r, string campo, object? valor)
    {
        if (r is not ObjectResult or || or.Value == null) return r;
        var nodo = JsonSerializer.SerializeToNode(or.Value) as JsonObject;
        if (nodo == null) return r;
        nodo[campo] = valor == null ? null : JsonSerializer.SerializeToNode(valor);
        return new ObjectResult(nodo) { StatusCode = or.StatusCode };
    }
}
