/*
 * Pure static rules that clamp report inputs and build a gap-free monthly series. MesesCompletos
 * matches rows by PeriodMonth against keys from ClaveMes, so rows keyed in any other format never
 * match and every month comes back as an empty row.
 */
using EnlaceComercialPro.Modulos.Facturacion.Modelos;

namespace EnlaceComercialPro.Modulos.Facturacion.Servicios;

/// <summary>
/// Reglas de negocio puras (sin SQL/HTTP/IO) de los reportes comerciales.
/// </summary>
public static class ReglasReportesComercial {
    public const int TOP_MIN = 1;
    public const int TOP_MAX = 100;
    public const int DIAS_MIN = 1;
    public const int DIAS_MAX = 3650;
    public const int ANIOS_MIN = 1;
    /// <summary>
    /// Caps Meses at 60 months; null or values below one give 12.
    /// </summary>
    public const int ANIOS_MAX = 5;

    // ===== Acotar parámetros =======
    public static int Dias(int dias) => Math.Clamp(dias, DIAS_MIN, DIAS_MAX);
    public static int Top(int top) => Math.Clamp(top, TOP_MIN, TOP_MAX);

    /// <summary>
    /// Convierte "años hacia atrás" (acotados, por defecto 1) a meses.
    /// </summary>
    public static int Meses(int? aniosAtras)
        => Math.Clamp(aniosAtras ?? ANIOS_MIN, ANIOS_MIN, ANIOS_MAX) * 12;

    /// <summary>
    /// El año solo se filtra si es un rango razonable (ni negativo ni absurdo);
    /// si no, se ignora en silencio.
    /// </summary>
    public static int? Anio(int? anio)
        => anio is >= 1900 and <= 2100 ? anio : null;

    /// <summary>
    /// Normaliza un rango de días: el inicio se acota entre 0 y
    /// <see cref="DIAS_MAX"/>; el fin, si se indica, entre el inicio y
    /// <see cref="DIAS_MAX"/>.
    /// </summary>
    public static (int Inicio, int? Fin) RangoLimbo(int diasMin, int? diasMax) {
        // A negative start becomes 0, unlike Dias, whose floor is 1.
        int inicio = Math.Clamp(diasMin, 0, DIAS_MAX);
        // Fin never precedes inicio: (30, 10) becomes (30, 30); a null end stays open.
        int? fin = diasMax.HasValue ? Math.Clamp(diasMax.Value, inicio, DIAS_MAX) : null;
        return (inicio, fin);
    }

    /// <summary>
    /// Clave de mes (año y mes) para materializarlo/agruparlo en memoria.
    /// </summary>
    public static string ClaveMes(DateTime m) => $"{m.Year}{m.Month:00}";

    /// <summary>
    /// Une filas por mes con el calendario <paramref name="meses"/> y rellena
    /// con filas vacías lo que falta, para que la serie sea continua.
    /// </summary>
    public static List<FacturadoMesDto> MesesCompletos(
        IEnumerable<FacturadoMesDto> filas, int meses, DateTime hoy) {
        // Throws on two rows with the same PeriodMonth, so callers must send one row per month.
        var porMes = filas.ToDictionary(x => x.PeriodMonth);
        // Counts back from the first of the current month: hoy in March with meses 12 starts in
        // April of the previous year and ends with the current month.
        DateTime inicio = new DateTime(hoy.Year, hoy.Month, 1).AddMonths(-(meses - 1));
        var completo = new List<FacturadoMesDto>(meses);
        for (int i = 0; i < meses; i++) {
            DateTime m = inicio.AddMonths(i);
            string clave = ClaveMes(m);
            // Rows outside the window are dropped; a missing month gets a row with only year and
            // key set.
            completo.Add(porMes.TryGetValue(clave, out FacturadoMesDto? existente)
                ? existente
                : new FacturadoMesDto { PeriodYear = m.Year.ToString(), PeriodMonth = clave });
        }
        return completo;
    }
}
