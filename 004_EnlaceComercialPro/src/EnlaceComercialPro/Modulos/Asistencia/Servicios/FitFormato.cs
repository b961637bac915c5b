/*
 * Builds fixed-width payroll text lines that share one header: a record letter, a 44-character
 * period type, a 3-digit number, and a remainder. Amounts use invariant culture with two decimals,
 * and dates are written as ddMMyyyy.
 */
using System;
using System.Globalization;
using System.Text;

namespace EnlaceComercialPro.Modulos.Asistencia.Servicios;

/// <summary>
/// Primitivas de formato de registros de ancho fijo: fecha <c>ddMMyyyy</c>,
/// importes con dos decimales y texto truncado.
/// </summary>
public static class FitFormato
{
    private static readonly CultureInfo Inv = CultureInfo.InvariantCulture;

    /// <summary>ISO-8859-1.</summary>
    public static readonly Encoding Latin1 = Encoding.Latin1;

    /// <summary>
    /// Text longer than 44 characters is cut, and shorter text is right-padded. The modulo keeps
    /// the trailing remainder to one or two digits for non-negative ids.
    /// </summary>
    private static string Encabezado(char t, string tipoPeriodo, int numero, int idTipoPeriodo) =>
        $"{t}  " +
        $"{(tipoPeriodo.Length > 44 ? tipoPeriodo[..44] : tipoPeriodo).PadRight(44)}" +
        $"{numero.ToString(Inv).PadLeft(3)}  " +
        $"{(idTipoPeriodo % 18).ToString(Inv)}";

    public static string E(string codigo) =>
        $"E{codigo.Trim().PadLeft(28)}".PadRight(54);

    public static string D(string tipoPeriodo, int numero, int idTipoPeriodo,
        string descripcion, decimal valor, DateTime fecha, int ejercicio)
    {
        var importe = valor.ToString("0.00", Inv);
        var desc    = descripcion.Trim();
        // Shortens the description so that it plus the amount fit 154 characters. For example,
        // "Sueldo" with "1234.50" pads to 148, giving a 154-character field.
        if (desc.Length > 154 - importe.Length)
            desc = desc[..(154 - importe.Length)];
        return
            ($"{Encabezado('D', tipoPeriodo, numero, idTipoPeriodo)}" +
            $"{"",45}{desc}{importe.PadLeft(154 - desc.Length)}  " +
            $"{fecha.ToString("ddMMyyyy", Inv)}{"",6}{ejercicio.ToString(Inv)}").PadRight(176);
    }

    /// <summary>
    /// Registro 'P' de importe por concepto, marcado con
    /// <paramref name="tipoConcepto"/>.
    /// </summary>
    public static string P(string tipoPeriodo, int numero, int idTipoPeriodo,
        int concepto, decimal importe, int ejercicio, char tipoConcepto = 'P') =>
        ($"{Encabezado('P', tipoPeriodo, numero, idTipoPeriodo)}" +
            $"{concepto.ToString(Inv).PadLeft(3)}{importe.ToString("0.00", Inv).PadLeft(154)}").PadRight(176)
        + $"{tipoConcepto}  {ejercicio.ToString(Inv)}  mvp";

    /// <summary>
    /// Horas a formato HMM (decimal cuyos decimales son minutos/100):
    /// 7 h 42 min = 7.42.
    /// </summary>
    public static decimal HorasHmm(int minutos) =>
        minutos / 60 + (minutos % 60) / 100m;
}
