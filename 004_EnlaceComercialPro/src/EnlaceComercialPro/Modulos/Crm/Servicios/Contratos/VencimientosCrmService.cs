/*
 * Runs as a hosted background loop that waits briefly after start-up and then, once per interval,
 * opens a new DI scope. If the CRM context reports no connection, the cycle is skipped; otherwise
 * one cycle runs on a single open connection. The cycle counts overdue active contracts and
 * selects active ones ending within 30 days that have no VencimientoAviso yet. Each selected
 * contract gets an internal notice, and a text written into VencimientoAviso makes later cycles
 * skip it. Up to 500 overdue active contracts are then set to Caducado through a stored procedure,
 * and failures are logged per cycle, step and row so the loop keeps going.
 */
using EnlaceComercialPro.Services.Crm;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Dapper;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Hosting;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Contratos
{
    /// <summary>
    /// Job background que avisa de contratos vigentes cuya FechaFin esta proxima.
    /// Genera una notificacion interna al AsignadoA y deja constancia del aviso en el contrato.
    /// Ademas marca como Caducado los contratos vigentes cuya FechaFin ya ha pasado.
    /// </summary>
    public sealed class VencimientosCrmService : BackgroundService
    {
        private readonly ILogger<VencimientosCrmService> _logger;
        /// <summary>
        /// Gives each cycle its own scope, so ICrmDbContext and INotificacionesService are resolved
        /// fresh and disposed with it.
        /// </summary>
        private readonly IServiceScopeFactory _scopes;

        /// <summary>Intervalo entre ciclos. Primer ciclo a los 30s del arranque.</summary>
        private static readonly TimeSpan Intervalo = TimeSpan.FromHours(1);
        /// <summary>
        /// With Intervalo at one hour, the first cycle starts about 30 s after start-up. Each later
        /// cycle starts about an hour after the previous one ends, so cycle duration adds to the
        /// gap.
        /// </summary>
        private static readonly TimeSpan DelayInicio = TimeSpan.FromSeconds(30);

        public VencimientosCrmService(ILogger<VencimientosCrmService> logger, IServiceScopeFactory scopes)
        {
            _logger = logger;
            _scopes = scopes;
        }

        protected override async Task ExecuteAsync(CancellationToken stoppingToken)
        {
            // Cancellation during the start delay ends the service quietly instead of faulting
            // ExecuteAsync.
            try { await Task.Delay(DelayInicio, stoppingToken); }
            catch (OperationCanceledException) { return; }

            _logger.LogInformation("VencimientosCrmService: arrancado. Intervalo={I}h", (int)Intervalo.TotalHours);

            while (!stoppingToken.IsCancellationRequested)
            {
                try
                {
                    // The scope, and everything resolved from it, is disposed at the end of each
                    // iteration, before the wait.
                    using var scope = _scopes.CreateScope();
                    var db = scope.ServiceProvider.GetRequiredService<ICrmDbContext>();
                    // With no CRM connection the iteration does nothing and the loop simply waits
                    // for the next interval.
                    if (!db.HayConexionCrm) { /* no hay CRM configurado: saltar */ }
                    else
                    {
                        await RunCycleAsync(scope, db, stoppingToken);
                    }
                }
                catch (OperationCanceledException) { return; }
                catch (Exception ex)
                {
                    // Any other error ends only the current cycle; the loop still waits and tries
                    // again.
                    _logger.LogWarning(ex, "VencimientosCrmService: excepcion en ciclo");
                }

                try { await Task.Delay(Intervalo, stoppingToken); }
                catch (OperationCanceledException) { return; }
            }
        }

        private async Task RunCycleAsync(IServiceScope scope, ICrmDbContext db, CancellationToken ct)
        {
            // Both steps and NotificarAsync share this one connection, which is disposed when the
            // cycle returns.
            using var c = db.OpenConnection();

            // 1) Contratos vigentes con FechaFin en los proximos 30 dias, aun NO avisados.
            try
            {
                // Checking for the table first lets a database without it skip the step with no
                // error.
                if (await TableExistsAsync(c, "crm_WorkContratosCab"))
                {
                    const string sqlVencidos = @"
                        SELECT COUNT(1)
                        FROM crm_WorkContratosCab
                        WHERE Estado = 'Vigente' AND FechaFin IS NOT NULL AND FechaFin < CAST(GETDATE() AS DATE)";
                    // This count only feeds the log line; step 2 handles these same overdue rows.
                    var vencidos = await c.ExecuteScalarAsync<int>(sqlVencidos);

                    // The window is inclusive by date: on 1 March it takes FechaFin from 1 March
                    // through 31 March. Rows whose VencimientoAviso is already set are excluded,
                    // so each contract is notified once until that column is cleared.
                    const string sqlSeleccion = @"
                        SELECT c.IdContrato, c.NumeroContrato, c.ClienteRazonSocial, c.FechaFin, c.AsignadoA, c.RenovacionAuto, c.IdEmpresa
                        FROM crm_WorkContratosCab c
                        WHERE c.Estado = 'Vigente'
                          AND c.FechaFin IS NOT NULL
                          AND c.FechaFin >= CAST(GETDATE() AS DATE)
                          AND c.FechaFin <= DATEADD(day, 30, CAST(GETDATE() AS DATE))
                          AND c.VencimientoAviso IS NULL";

                    IEnumerable<VencimientoCrmFila> filas = await c.QueryAsync<VencimientoCrmFila>(sqlSeleccion);

                    var lista = filas.ToList();

                    // Nothing is logged on cycles that find neither kind of contract.
                    if (vencidos > 0 || lista.Count > 0)
                        _logger.LogInformation("VencimientosCrmService: {Vencidos} contrato(s) vencido(s) y {N} contrato(s) con vencimiento proximo detectado(s)", vencidos, lista.Count);

                    if (lista.Count > 0)
                        await NotificarAsync(scope, c, lista, ct);
                }
            }
            catch (Exception ex)
            {
                _logger.LogWarning(ex, "VencimientosCrmService: fallo al procesar contratos con vencimiento proximo");
            }

            // 2) Marcar como Caducado los contratos vigentes con FechaFin pasada.
            try
            {
                if (await TableExistsAsync(c, "crm_WorkContratosCab"))
                {
                    // TOP 500 caps the work per cycle; rows past that wait for later cycles.
                    const string sqlCaducar = @"
                        SELECT TOP 500 IdContrato
                        FROM crm_WorkContratosCab
                        WHERE Estado = 'Vigente' AND FechaFin IS NOT NULL AND FechaFin < CAST(GETDATE() AS DATE)";
                    var filasIds = (await c.QueryAsync<int?>(sqlCaducar)).ToList();
                    // Null ids are dropped, and Distinct keeps the procedure from running twice
                    // for the same contract.
                    var ids = filasIds.Where(x => x.HasValue).Select(x => x!.Value).Distinct();
                    foreach (var id in ids)
                    {
                        // Each id has its own catch, so one failing contract does not stop the
                        // rest.
                        try
                        {
                            await c.ExecuteAsync(
                                "EXEC crm_cambiarEstadoContrato @id=@idProsp, @estado='Caducado', @usuario='system-vencimientos'",
                                new { idProsp = id });
                        }
                        catch (Exception ex)
                        {
                            _logger.LogWarning(ex, "VencimientosCrmService: no se pudo marcar como Caducado el contrato {Id}", id);
                        }
                    }
                    // The number logged is that of the selected ids, whatever the outcome of each
                    // procedure call.
                    if (filasIds.Count > 0)
                        _logger.LogInformation("VencimientosCrmService: {N} contrato(s) marcados como Caducado", filasIds.Count);
                }
            }
            catch (Exception ex)
            {
                _logger.LogWarning(ex, "VencimientosCrmService: fallo al marcar como Caducado contratos con FechaFin pasada");
            }
        }

        /// <summary>
        /// Sends one notice and writes one VencimientoAviso text per row, in list order, on the
        /// caller's open connection.
        /// </summary>
        private async Task NotificarAsync(IServiceScope scope, IDbConnection c, List<VencimientoCrmFila> lista, CancellationToken ct)
        {
            // GetService returns null when the service is not registered. In that case no notice
            // is sent, but VencimientoAviso is still written below.
            var txSvc = scope.ServiceProvider.GetService<INotificacionesService>();

            foreach (var ct_row in lista)
            {
                // On cancellation the remaining rows keep VencimientoAviso null and are picked up
                // again in a later cycle.
                if (ct.IsCancellationRequested) break;
                // Skipped rows are not marked either, so they are selected again on every cycle.
                if (string.IsNullOrWhiteSpace(ct_row.AsignadoA)) continue; // sin destinatario no se avisa

                // With an empty NumeroContrato and IdContrato 42, the text uses "#42".
                var numero = !string.IsNullOrWhiteSpace(ct_row.NumeroContrato) ? ct_row.NumeroContrato : $"#{ct_row.IdContrato}";
                var vencimientoStr = ct_row.FechaFin?.ToString("yyyy-MM-dd") ?? "sin fecha";
                var autorenov = ct_row.RenovacionAuto ? " (renovación automática activa)" : "";
                var titulo = "Contrato " + numero + " próximo a vencer";
                var cuerpo = $"El contrato {numero} de {ct_row.ClienteRazonSocial} vence el {vencimientoStr}{autorenov}. Revisa si renovar o preparar la facturación de cierre.";

                // Notificacion interna al asignado
                try
                {
                    if (txSvc != null)
                    {
                        await txSvc.EnviarAsync(
                            destinatarioInterno: ct_row.AsignadoA!,
                            titulo: titulo,
                            cuerpo: cuerpo,
                            categoria: NotificacionesCategoria.ContratoCaducado,
                            accion: "verContrato",
                            entityId: ct_row.IdContrato);
                    }
                }
                catch (Exception ex)
                {
                    _logger.LogWarning(ex, "VencimientosCrmService: notif fallo contrato {Id}", ct_row.IdContrato);
                }

                // Dejar constancia del aviso en el contrato
                try
                {
                    // This runs even when the notice failed or was not sent, and once it is
                    // written the contract leaves the step 1 selection.
                    await c.ExecuteAsync(
                        "UPDATE crm_WorkContratosCab SET VencimientoAviso = @d WHERE IdContrato = @id",
                        new { id = ct_row.IdContrato, d = $"Aviso de vencimiento enviado a {ct_row.AsignadoA} (vence el {vencimientoStr})." });
                }
                catch (Exception ex)
                {
                    _logger.LogWarning(ex, "VencimientosCrmService: no se pudo marcar el aviso de vencimiento en contrato {Id}", ct_row.IdContrato);
                }
            }
        }

        /// <summary>
        /// Matches the table by name only, in any schema visible to the connection.
        /// </summary>
        private static async Task<bool> TableExistsAsync(IDbConnection c, string tabla)
        {
            const string sql = @"
                SELECT COUNT(1) FROM INFORMATION_SCHEMA.TABLES
                WHERE TABLE_NAME = @t";
            var n = await c.ExecuteScalarAsync<int>(sql, new { t = tabla });
            return n > 0;
        }

        /// <summary>
        /// Dapper fills these properties by matching them to the column names of the step 1 query.
        /// </summary>
        private sealed class VencimientoCrmFila
        {
            public int IdContrato { get; set; }
            public string? NumeroContrato { get; set; }
            public string? ClienteRazonSocial { get; set; }
            public DateTime? FechaFin { get; set; }
            public string? AsignadoA { get; set; }
            public bool RenovacionAuto { get; set; }
            public int? IdEmpresa { get; set; }
        }
    }
}
