/*
 * Dapper.Buzon and Dapper.Documentos: the PO inbox steps that BuzonOCService's main piece delegates
 * to by those names, written from its calls as joins to the Ventas data classes that hold each step
 * (BuzonOCDatos, BuzonOCRevisionDatos, BuzonOCLigarDatos, BuzonOCEnvioDatos).
 */
using System.Data;
using EnlaceComercialPro.Modulos.Ventas.Datos;
using EnlaceComercialPro.Modulos.Ventas.Modelos;
using EnlaceComercialPro.Modulos.Ventas.Servicios.BuzonOC;
using Microsoft.Data.SqlClient;

namespace Dapper;

internal static class Buzon
{
    public static async Task<BuzonBusquedaResultado> BuscarAsync(string cs, BuzonBusquedaFiltro f)
    {
        string texto = (f.Texto ?? "").Trim();
        // Escapes LIKE wildcards so the text matches literally, with "[" done first so the
        // brackets added after it are not escaped again; "a_1%" becomes "%a[_]1[%]%".
        string like = "%" + texto.Replace("[", "[[]").Replace("%", "[%]").Replace("_", "[_]") + "%";
        // Page size is kept between 1 and 200 (0 gives 1, 500 gives 200), and a negative offset
        // becomes 0.
        int limit = Math.Clamp(f.Limit, 1, 200), offset = Math.Max(0, f.Offset);
        // Time of day is dropped, and Hasta moves to the next midnight, so a Hasta of 5 March
        // gives 6 March 00:00.
        DateTime? desde = f.Desde?.Date, hasta = f.Hasta?.Date.AddDays(1);
        string? estado = string.IsNullOrWhiteSpace(f.Estado) ? null : f.Estado;
        await using var c = new SqlConnection(cs);
        int total = await BuzonOCDatos.BuscarTotalAsync(c, estado, desde, hasta, texto, like, offset, limit);
        var items = (await BuzonOCDatos.BuscarPaginaAsync(c, estado, desde, hasta, texto, like, offset, limit)).ToList();
        // Echoes the clamped offset and limit, not the ones requested, so the caller pages with
        // the values actually used.
        return new BuzonBusquedaResultado { Items = items, Total = total, Offset = offset, Limit = limit };
    }

    public static async Task<IEnumerable<BuzonEntradaResumen>> ListarAsync(string cs, string? estado)
    {
        await using var c = new SqlConnection(cs);
        return await BuzonOCDatos.ListarAsync(c, string.IsNullOrWhiteSpace(estado) ? null : estado);
    }

    public static async Task<BuzonEntradaDetalle?> DetalleAsync(string cs, int idEntrante)
    {
        await using var c = new SqlConnection(cs);
        var det = await BuzonOCDatos.CabeceraAsync(c, idEntrante);
        // A missing header ends the read with null, before the lines and the log are queried.
        if (det == null) return null;
        det.Lineas = (await BuzonOCDatos.LineasAsync(c, idEntrante)).ToList();
        // Renglones is taken from the lines just read rather than from a stored count.
        det.Renglones = det.Lineas.Count;
        det.Bitacora = (await BuzonOCRevisionDatos.LeerBitacoraAsync(c, idEntrante)).ToList();
        return det;
    }

    /// <summary>
    /// Returns the stored PDF bytes and file name of an entry exactly as BuzonOCDatos.PdfAsync
    /// gives them; either may be null.
    /// </summary>
    public static async Task<(byte[]? Pdf, string? Nombre)> PdfAsync(string cs, int idEntrante)
    {
        await using var c = new SqlConnection(cs);
        var (data, nombre) = await BuzonOCDatos.PdfAsync(c, idEntrante);
        return (data, nombre);
    }

    public static async Task<(byte[] Pdf, string Nombre)?> PdfRowAsync(string cs, int idEntrante)
    {
        var (pdf, nombre) = await PdfAsync(cs, idEntrante);
        // Null when there is no PDF; a missing name falls back to a default file name.
        return pdf == null ? null : (pdf, nombre ?? "orden_compra.pdf");
    }

    /// <summary>Enlaza la entrada con el cliente dado de alta (por RFC); el canal no da de alta clientes.</summary>
    public static async Task<(bool Ok, int? ClienteId, string? Mensaje)> VincularClienteAsync(string cs, int idEntrante, string usuario)
    {
        await using var c = new SqlConnection(cs);
        await c.OpenAsync();
        // Every early return below disposes the transaction without committing, which rolls it
        // back.
        await using var tx = (SqlTransaction)await c.BeginTransactionAsync();
        var e = await BuzonOCDatos.EntradaParaVincularAsync(c, tx, idEntrante);
        // A null issuer RFC is what marks the entry as not found.
        if (e.RfcEmisor == null) return (false, null, "Entrada no encontrada");
        // Trimmed and upper-cased before the lookup, so stray spaces or lower case in the PO still
        // match.
        var rfc = (e.RfcCliente ?? "").Trim().ToUpperInvariant();
        if (rfc.Length == 0) return (false, null, "La OC no trae el RFC del cliente.");
        var cliente = await BuzonOCDatos.ClienteNoPropioPorRfcAsync(c, tx, rfc);
        if (cliente == null) return (false, null, $"El cliente {rfc} no está dado de alta en Microsip.");
        // Linking and commit happen only after the customer is found, inside the same transaction
        // as the reads.
        await BuzonOCDatos.VincularClienteAsync(c, tx, cliente, null, usuario, idEntrante);
        await tx.CommitAsync();
        return (true, cliente, null);
    }
}

internal static class Documentos
{
    /// <summary>
    /// Only TieneAttachment, Cabecera and Pdf are filled by CopiarDetalleAsync; Cabecera carries
    /// the PDF file name.
    /// </summary>
    internal sealed class DetalleDocumento
    {
        public bool TieneAttachment { get; set; }
        public string? Cabecera { get; set; }
        public string? Detalle { get; set; }
        public byte[]? Pdf { get; set; }
    }

    /// <summary>El PDF de la factura ligada a la entrada (null si no hay).</summary>
    public static async Task<DetalleDocumento?> CopiarDetalleAsync(string cs, long documentId)
    {
        await using var c = new SqlConnection(cs);
        // When the invoice has no linked entry, 0 is passed on as the entry id.
        int idEntrante = await BuzonOCLigarDatos.EntradaDeLaFacturaAsync(c, documentId) ?? 0;
        var (bytes, nombre) = await BuzonOCEnvioDatos.OcLigadaAFacturaAsync(c, idEntrante, documentId);
        // No linked PDF yields null rather than an empty document.
        if (bytes == null) return null;
        return new DetalleDocumento { Pdf = bytes, Cabecera = nombre, TieneAttachment = true };
    }
}
