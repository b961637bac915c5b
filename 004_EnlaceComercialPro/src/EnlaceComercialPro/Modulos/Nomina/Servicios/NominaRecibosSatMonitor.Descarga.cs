/*
 * Written from its caller (AccesoModulos.DescargarRecibosSatAsync): brings the SAT status of at most
 * `maximo` pending receipts up to date, the monitor's own per-receipt query (ConsultarPendientesAsync)
 * with its pause, and returns how many were updated.
 */
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Nomina.Servicios;

public sealed partial class NominaRecibosSatMonitor
{
    internal static Task<int> DescargarRecibosAsync(SqlConnection cn, HttpClient http, IEnumerable<ReciboPendiente> pendientes,
        int maximo, ILogger log, CancellationToken ct)
        => ConsultarPendientesAsync(cn, http, pendientes.Take(Math.Max(maximo, 0)), PausaMsDef, log, ct);
}
