/*
 * Plain data holders with no behavior: one carries an employer registration's EMA and EBA balances
 * for a year and month, with optional spreadsheet bytes, error and id; the other carries a batch's
 * receipt PDF and CSV text.
 */
namespace EnlaceComercialPro.Modulos.Personal.Servicios;

/// <summary>Resultado de la consulta de saldos EMA y EBA de un registro patronal y periodo.</summary>
public sealed class EmisionIdseResultado
{
    public string RegistroPatronal { get; set; } = "";
    public int Anio { get; set; }
    public int Mes { get; set; }
    /// <summary>
    /// The balances are kept as text, and nothing here parses them into numbers.
    /// </summary>
    public string SaldoEma { get; set; } = "";
    public string SaldoEba { get; set; } = "";
    public string NombreArchivo { get; set; } = "";
    public byte[]? Xls { get; set; }
    public string? Error { get; set; }
    public int? Id { get; set; }
}

/// <summary>Resultado de leer un lote del IDSE (PDF y CSV).</summary>
public sealed class LoteIdseResultado
{
    public long Lote { get; set; }
    public string RegistroPatronal { get; set; } = "";
    public string TipoLote { get; set; } = "";
    public string FechaTransaccion { get; set; } = "";
    public byte[]? Pdf { get; set; }
    public string? Csv { get; set; }
}
