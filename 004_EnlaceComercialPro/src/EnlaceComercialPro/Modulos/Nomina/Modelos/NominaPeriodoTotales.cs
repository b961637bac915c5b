/*
 * Holds one pay period's totals and derives its net amount and printable label.
 */
namespace EnlaceComercialPro.Modulos.Nomina.Modelos;

/// <summary>
/// Totales de un período de nómina para resúmenes y calendarios.
/// </summary>
public record NominaPeriodoTotales(int Ejercicio, int Numero, int Tipo,
    string TipoNombre, string Inicio, string Fin, string Pago,
    bool Calculado, bool Afectado, decimal Percepciones, decimal Deducciones)
{
    /// <summary>
    /// Net can go negative when deductions exceed earnings.
    /// </summary>
    public decimal Neto => Percepciones - Deducciones;
    /// <summary>
    /// Joins type name and number with a non-breaking space so the label never wraps, e.g. name
    /// then 12.
    /// </summary>
    public string Etiqueta => $"{TipoNombre}{(char)0x00A0}{Numero}";
}
