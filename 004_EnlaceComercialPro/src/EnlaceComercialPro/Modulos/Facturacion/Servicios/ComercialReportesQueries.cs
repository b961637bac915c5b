/*
 * Each member hands its arguments to one query in ReportesComercialDatos or one rule in
 * ReglasReportesComercial and returns that result. The only composed steps are the two monthly
 * billing members, which first turn aniosAtras into a month window through
 * ReglasReportesComercial.Meses.
 */
using Microsoft.Data.SqlClient;
using EnlaceComercialPro.Modulos.Facturacion.Datos;
using EnlaceComercialPro.Modulos.Facturacion.Modelos;

namespace EnlaceComercialPro.Modulos.Facturacion.Servicios;

/// <summary>
/// Une ReportesComercialServicio con las consultas (ReportesComercialDatos) y las reglas (ReglasReportesComercial).
/// </summary>
internal static class ComercialReportesQueries
{
    public static Task<KpisDto> ObtenerKpisAsync(SqlConnection cn, int dias) => ReportesComercialDatos.KpisAsync(cn, dias);

    /// <summary>
    /// The window comes from ReglasReportesComercial.Meses(aniosAtras), the same call
    /// RellenarMesesFaltantes makes, so both use one window when given the same aniosAtras.
    /// </summary>
    public static Task<List<FacturadoMesDto>> ObtenerFacturadoPorMesAsync(SqlConnection cn, int aniosAtras) =>
        ReportesComercialDatos.FacturadoPorMesAsync(cn, ReglasReportesComercial.Meses(aniosAtras));

    /// <summary>
    /// Pass the rows from ObtenerFacturadoPorMesAsync and the same aniosAtras, or the fill works on
    /// a different window; hoy comes from the caller.
    /// </summary>
    public static List<FacturadoMesDto> RellenarMesesFaltantes(List<FacturadoMesDto> filas, int aniosAtras, DateTime hoy) =>
        ReglasReportesComercial.MesesCompletos(filas, ReglasReportesComercial.Meses(aniosAtras), hoy);

    public static Task<List<TopClienteDto>> ObtenerTopClientesAsync(SqlConnection cn, int top, int dias) =>
        ReportesComercialDatos.TopClientesAsync(cn, top, dias);

    public static int? ValidarAnioProveedor(int? anio) => ReglasReportesComercial.Anio(anio);

    public static Task<List<TopProductoDto>> ObtenerTopProductosAsync(SqlConnection cn, int top, int? anio) =>
        ReportesComercialDatos.TopProductosAsync(cn, top, anio);

    public static (int Min, int? Max) ValidarLimbo(int diasMin, int? diasMax) => ReglasReportesComercial.RangoLimbo(diasMin, diasMax);

    public static Task<List<CfdiLimboDto>> ObtenerCfdisEnLimboAsync(SqlConnection cn, int min, int? max) =>
        ReportesComercialDatos.CfdisEnLimboAsync(cn, min, max);

    public static Task<List<AgingDto>> ObtenerAgingCxcAsync(SqlConnection cn, int top) => ReportesComercialDatos.AgingCxcAsync(cn, top);
}
