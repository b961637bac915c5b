/*
 * Plain property bags with no logic, used as Dapper rows, JSON bodies and in-memory payloads for
 * an incoming purchase-order inbox. A new inbox entry carries the stored PDF with its hash and the
 * header values read from it, OcLinea carries its lines, and BuzonFacturaCandidata lists invoices
 * with an exclusion reason. Tax options, product rows and customer SKU pairs support matching
 * lines to products, and the mail classes hold the mailbox settings and a per-message log. No
 * member validates or computes anything, so every rule about these values lives in the code that
 * fills and reads them.
 */
using System;
using System.Collections.Generic;

namespace EnlaceComercialPro.Modulos.Ventas.Modelos;

/// <summary>
/// Modelos compartidos del buzón de entrada de facturas. Los DTO de presentación (filas
/// de Dapper, respuestas JSON) viven aquí, en el assembly servidor, porque varios
/// repositorios y servicios los referencian.
/// </summary>
public class BuzonFacturaCandidata
{
    /// <summary>
    /// DocumentId is a long, so keys beyond the int range fit. Only Subtotal and Total are
    /// non-nullable among these values, while a missing folio, date or purchase order stays null
    /// rather than taking a default.
    /// </summary>
    public long DocumentId { get; set; }
    public string?   Folio   { get; set; }
    public DateTime? Fecha   { get; set; }
    public decimal   Subtotal { get; set; }
    public decimal   Total    { get; set; }
    public bool      Timbrada { get; set; }
    public string?   OrdenCompra { get; set; }
    /// <summary>Motivo de exclusión (no aplica / inválida / ya usada / etc.).</summary>
    public string?   Motivo  { get; set; }
}

public class OcLinea
{
    public int     Linea           { get; set; }
    public string? CodigoCliente   { get; set; }
    /// <summary>
    /// Descripcion starts as an empty string while the other strings start as null, so a new line
    /// has an empty description until it is set.
    /// </summary>
    public string? Descripcion     { get; set; } = "";
    public string? Moneda          { get; set; }
    public decimal Cantidad        { get; set; }
    public decimal PrecioUnitario  { get; set; }
    /// <summary>
    /// The amounts are decimal, so the product Cantidad × PrecioUnitario is exact in base ten.
    /// Cuadra is stored rather than recomputed, so it only reflects the values at the moment it was
    /// set.
    /// </summary>
    public decimal Importe         { get; set; }
    /// <summary>
    /// <c>true</c> si <c>Cantidad × PrecioUnitario ≈ Importe</c>.
    /// </summary>
    public bool Cuadra { get; set; }
}

/// <summary>
/// Opción de impuesto que el cliente ofrece en su propia cotización.
/// </summary>
public class BuzonImpuestoOpcion
{
    public int     TaxTypeID { get; set; }
    public string  Nombre    { get; set; } = "";
    /// <summary>Porcentaje de traslado.</summary>
    public decimal Traslado  { get; set; }
    /// <summary>
    /// Retenciones starts as an empty list, so an option with no withholdings can be iterated
    /// without a null check. No range is enforced on Traslado or on any Porcentaje.
    /// </summary>
    public List<BuzonRetencion> Retenciones { get; set; } = new();
}

public class BuzonRetencion
{
    public string Nombre { get; set; } = "";
    public decimal Porcentaje { get; set; }
}

public class BuzonEntradaNueva
{
    public string      Origen              { get; set; } = "";
    public string?     NumeroOC            { get; set; }
    public string?     Requisicion         { get; set; }
    /// <summary>
    /// FechaOC and FechaOCTexto are both optional and set independently; nothing here keeps them
    /// consistent.
    /// </summary>
    public DateTime?   FechaOC             { get; set; }
    public string?     FechaOCTexto        { get; set; }
    public string?     RfcCliente          { get; set; }
    public string?     NombreCliente       { get; set; }
    public int?        Beid                { get; set; }
    public string?     Moneda              { get; set; }
    /// <summary>
    /// Every amount is nullable, so a header value that was not found stays null instead of reading
    /// as zero. Cuadra alone is a plain bool and defaults to false.
    /// </summary>
    public decimal?    Subtotal            { get; set; }
    public decimal?    Descuento           { get; set; }
    public decimal?    IvaPorcentaje       { get; set; }
    public decimal?    Iva                 { get; set; }
    public decimal?    Total               { get; set; }
    public bool        Cuadra              { get; set; }
    public string?     Obs                 { get; set; }
    public int?        Dup                 { get; set; }
    public string?     ArchivoNombre       { get; set; }
    /// <summary>
    /// Hash starts empty and Pdf starts as an empty array rather than null, so an entry built
    /// without a file still has non-null values for both.
    /// </summary>
    public string      Hash                { get; set; } = "";
    public byte[]      Pdf                 { get; set; } = Array.Empty<byte>();
    public string?     Usuario             { get; set; }
    public string?     Remitente           { get; set; }
    public string?     Asunto              { get; set; }
}

public class BuzonProducto
{
    public int     ProductID    { get; set; }
    public string? ProductKey   { get; set; }
    public string? ProductName  { get; set; }
    /// <summary>
    /// TaxPerc is nullable, which tells a product with no rate apart from one at zero percent.
    /// </summary>
    public decimal? TaxPerc     { get; set; }
    public string? ClaveProdServ { get; set; }
}

/// <summary>
/// Pareo entre lo que el cliente etiqueta como CustomerKey (su código de artículo en la OC)
/// y el ProductID (SKU en este sistema).
/// </summary>
public sealed class SkuCliente
{
    /// <summary>
    /// ProductID is a long here but an int in BuzonProducto and MovilPartidaReq, so values passed
    /// between them need a conversion.
    /// </summary>
    public long ProductID { get; set; }
    public string? CustomerKey { get; set; }

    /// <summary>
    /// Nota libre, p. ej. "USD 411.93".
    /// </summary>
    public string? Description { get; set; }

    public string? ProductKey { get; set; }
    public string? ProductName { get; set; }
}

public class BuzonCorreoConfig
{
    public bool    Activo             { get; set; }
    public string? Host               { get; set; }
    public int     Puerto             { get; set; } = 993;
    public bool    Ssl                { get; set; } = true;
    public string? Usuario            { get; set; }
    /// <summary>
    /// The read model only reports whether a password exists; the password itself travels only in
    /// BuzonCorreoGuardarReq.
    /// </summary>
    public bool    TienePassword      { get; set; }
    public string  Carpeta            { get; set; } = "INBOX";
    public bool    SoloClientesConocidos { get; set; } = true;
    public bool    EnviarAcuse        { get; set; }
    public DateTime? UltimaRevision   { get; set; }
    public string? UltimoError        { get; set; }
}

/// <summary>Petición de guardado de config; la contraseña va aparte para no exponerla en el modelo leído.</summary>
public class BuzonCorreoGuardarReq : BuzonCorreoConfig
{
    /// <summary>
    /// Because it inherits every setting, one save request carries the full config plus the
    /// password. A null Password cannot be told apart from an omitted one.
    /// </summary>
    public string? Password { get; set; }
}

public class BuzonCorreoMensaje
{
    public DateTime RecibidoEn { get; set; }
    /// <summary>
    /// Remitente, Asunto and Resultado have no initializer, so they are null until assigned despite
    /// their non-nullable type; only Entradas is declared nullable.
    /// </summary>
    public string  Remitente  { get; set; }
    public string  Asunto     { get; set; }
    public int     Adjuntos   { get; set; }
    public string  Resultado  { get; set; }
    public string? Entradas   { get; set; }
}
