/*
 * Validates or clamps each dashboard parameter, creates a fresh connection per call through Open,
 * and passes both to the static query methods in ComercialReportesQueries. Results come back
 * unchanged except for the monthly report, which also fills in missing months. Public methods
 * share no state besides the connection-string accessor.
 */
using Microsoft.Data.SqlClient;
using EnlaceComercialPro.Modulos.Facturacion.Modelos;
using EnlaceComercialPro.Services;

namespace EnlaceComercialPro.Modulos.Facturacion.Servicios;

/// <summary>
/// Queries de solo lectura para el dashboard comercial. Cada query se ejecuta
/// con su propio SqlConnection, creado y liberado por llamada.
/// </summary>
public sealed class ReportesComercialServicio
{
    private readonly IConnectionStringAccessor _conn;

    public ReportesComercialServicio(IConnectionStringAccessor conn) { _conn = conn; }

    /// <summary>
    /// Throws InvalidOperationException when the accessor yields null, empty or whitespace text,
    /// and returns the connection without opening it.
    /// </summary>
    private SqlConnection Open()
    {
        var connectionString = _conn.GetConexionIBC();
        if (string.IsNullOrWhiteSpace(connectionString))
            throw new InvalidOperationException("Conexión IBC no resuelta.");
        return new SqlConnection(connectionString);
    }

    public async Task<KpisDto> KpisAsync(int dias)
    {
        using var cn = Open();
        // The period is forced into 1 to 365 days, so 0 becomes 1 and 400 becomes 365.
        return await ComercialReportesQueries.ObtenerKpisAsync(cn, Math.Clamp(dias, 1, 365));
    }

    public async Task<List<FacturadoMesDto>> FacturadoPorMesAsync(int? aniosAtras)
    {
        using var cn = Open();
        // aniosAtras is not clamped. Null means 2, and the same value goes to both calls so the
        // filled range matches the queried one.
        var rows = await ComercialReportesQueries.ObtenerFacturadoPorMesAsync(cn, aniosAtras ?? 2);
        return ComercialReportesQueries.RellenarMesesFaltantes(rows, aniosAtras ?? 2, DateTime.Today);
    }

    public async Task<List<TopClienteDto>> TopClientesAsync(int top, int dias)
    {
        using var cn = Open();
        return await ComercialReportesQueries.ObtenerTopClientesAsync(
            cn, Math.Clamp(top, 1, 50), Math.Clamp(dias, 1, 365));
    }

    public async Task<List<TopProductoDto>> TopProductosAsync(int top, int? anio)
    {
        using var cn = Open();
        return await ComercialReportesQueries.ObtenerTopProductosAsync(
            cn, Math.Clamp(top, 1, 50), ComercialReportesQueries.ValidarAnioProveedor(anio));
    }

    public async Task<List<CfdiLimboDto>> CfdisEnLimboAsync(int diasMin, int? diasMax)
    {
        // Bounds are resolved before any connection is created.
        var (min, max) = ComercialReportesQueries.ValidarLimbo(diasMin, diasMax);
        using var cn = Open();
        return await ComercialReportesQueries.ObtenerCfdisEnLimboAsync(cn, min, max);
    }

    public async Task<List<AgingDto>> AgingCxcAsync(int top)
    {
        using var cn = Open();
        return await ComercialReportesQueries.ObtenerAgingCxcAsync(
            cn, Math.Clamp(top, 1, 50));
    }
}
