/*
 * Holds one newly loaded bank movement as init-only data: its date, several reference strings,
 * concept, charge, credit and balance amounts, payer, tracking key and the user who loaded it.
 */
namespace EnlaceComercialPro.Modulos.Finanzas.Modelos;

public sealed class MovimientoBancoNuevo
{
    public DateTime Fecha { get; init; }
    public string Referencia { get; init; } = string.Empty;
    public string RefExterna { get; init; } = string.Empty;
    public string ReferenciaLeyenda { get; init; } = string.Empty;
    public string RefNumerica { get; init; } = string.Empty;
    public string Concepto { get; init; } = string.Empty;
    /// <summary>
    /// Cargos, Abonos and Saldo are non-nullable, so any amount left unset reads as zero.
    /// </summary>
    public decimal Cargos { get; init; }
    public decimal Abonos { get; init; }
    public decimal Saldo { get; init; }
    public string Ordenante { get; init; } = string.Empty;
    public string ClaveRastreo { get; init; } = string.Empty;
    public string UsuarioCarga { get; init; } = string.Empty;
}
