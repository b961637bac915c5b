/*
 * Data carriers with no behavior: upload results per file, invoice results with price warnings,
 * totals per customer and alert rows.
 */
namespace EnlaceComercialPro.Modulos.Ventas.Servicios.BuzonOC;

public class BuzonResultadoSubida
{
    public string Archivo { get; set; } = "";
    public bool Ok { get; set; }
    /// <summary>
    /// Null when the upload produced no entry.
    /// </summary>
    public int? IdEntrante { get; set; }
    public string? NumeroOC { get; set; }
    public bool Cuadra { get; set; }
    public string? Error { get; set; }
    public string? Estado { get; set; }
    public string? Mensaje { get; set; }
    public bool DupSolicitado { get; set; }
    public string? IaEstado { get; set; }
    public string? ErrorIa { get; set; }
}
public class BuzonResultadoFactura
{
    public bool Ok { get; set; }
    public long DocumentId { get; set; }
    public string? Folio { get; set; }
    public string? Error { get; set; }
    /// <summary>
    /// Collections start empty, so callers can append without null checks.
    /// </summary>
    public List<string> Avisos { get; set; } = new();

    public bool Parcial { get; set; }
    public long? FacturaExistenteId { get; set; }
    public string? FacturaExistenteFolio { get; set; }
    public string? Impuesto { get; set; }

    // Detección de precio pactado
    public bool PrecioSospechoso { get; set; }
    /// <summary>
    /// Holds one entry per flagged line alongside the PrecioSospechoso flag.
    /// </summary>
    public List<BuzonPrecioAviso> PreciosAviso { get; set; } = new();
}

/// <summary>
/// Compares a line's Precio against Pactado, with the gap as a percentage in DiferenciaPct.
/// </summary>
public class BuzonPrecioAviso
{
    public int Linea { get; set; }
    public string? Descripcion { get; set; }
    public decimal Precio { get; set; }
    public decimal Pactado { get; set; }
    public decimal DiferenciaPct { get; set; }
}
public class BuzonTableroCliente
{
    /// <summary>
    /// Nullable, so a dashboard row can exist without a linked entity.
    /// </summary>
    public int? BusinessEntityID { get; set; }
    public string Cliente { get; set; } = "";
    public int Recibidas { get; set; }
    public int PorRevisar { get; set; }
    public int Parciales { get; set; }
    public decimal MontoOc { get; set; }
    public decimal Facturado { get; set; }
    public decimal Cobrado { get; set; }
    /// <summary>
    /// Null when no average could be computed.
    /// </summary>
    public decimal? HorasPromedioTimbrado { get; set; }
}
/// <summary>
/// Tipo is a free string, empty by default, and Dias and Monto carry the alert's age and amount.
/// </summary>
public class BuzonAlerta
{
    public string Tipo { get; set; } = "";
    public int IdEntrante { get; set; }
    public string? NumeroOC { get; set; }
    public string? Cliente { get; set; }
    public string? Folio { get; set; }
    public int Dias { get; set; }
    public decimal Monto { get; set; }
}
