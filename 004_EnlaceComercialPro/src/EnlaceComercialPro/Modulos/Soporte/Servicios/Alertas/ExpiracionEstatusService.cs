/*
 * Runs a periodic sweep that, while the CRM database is reachable, calls one stored procedure for
 * tickets and one for quotes to revert expired status reminders. ExecuteAsync owns the schedule
 * and the connection check. BarridoAsync opens a fresh scope and connection for each sweep, runs
 * each procedure only if its table exists, and logs the counts. Errors are logged and never stop
 * the loop; only cancellation does.
 */
using System;
using System.Data;
using System.Threading;
using System.Threading.Tasks;
using Dapper;
using Microsoft.Extensions.Hosting;
using Microsoft.Extensions.Logging;
using Microsoft.Extensions.DependencyInjection;
using EnlaceComercialPro.Modulos.Crm.Servicios;
using EnlaceComercialPro.Services.Crm;

namespace EnlaceComercialPro.Modulos.Soporte.Servicios.Alertas;

/// <summary>
/// Job diario: revierte al estatus previo los
/// tickets cuyo recordatorio de vencimiento ya se envió (RECORDATORIO_VENCIDO=1)
/// y donde VENCIMIENTO_ESTATUS+1 &lt;= hoy. Limpia acuses y recordatorio_*.
/// </summary>
public class ExpiracionEstatusService : BackgroundService
{
    private static readonly TimeSpan InicialDelay = TimeSpan.FromMinutes(1);
    /// <summary>
    /// The delay starts after a sweep finishes, so runs are three hours apart plus the sweep time.
    /// </summary>
    private static readonly TimeSpan Intervalo = TimeSpan.FromHours(3);

    private readonly ILogger<ExpiracionEstatusService> log;
    private readonly IServiceScopeFactory scopes;

    public ExpiracionEstatusService(
        ILogger<ExpiracionEstatusService> logger,
        IServiceScopeFactory scopes)
    {
        log = logger;
        this.scopes = scopes;
    }

    protected override async Task ExecuteAsync(CancellationToken stoppingToken)
    {
        log.LogInformation("[ALERTAS E5 ESTATUS] ExpiracionEstatusService iniciado.");

        // If cancelled during the first minute, the service exits without sweeping.
        try { await Task.Delay(InicialDelay, stoppingToken); }
        catch (OperationCanceledException) { return; }

        while (!stoppingToken.IsCancellationRequested)
        {
            try
            {
                // This scope serves only the connection check, because BarridoAsync creates its
                // own.
                using var scope = scopes.CreateScope();
                var crmDb = scope.ServiceProvider.GetRequiredService<ICrmDbContext>();
                if (crmDb.HayConexionCrm)
                    await BarridoAsync(stoppingToken);
            }
            catch (OperationCanceledException) { break; }
            catch (Exception EX)
            {
                log.LogError(EX, "[ALERTAS E5 ESTATUS] Error en iteración.");
            }

            try { await Task.Delay(Intervalo, stoppingToken); }
            catch (OperationCanceledException) { break; }
        }
    }

    private async Task BarridoAsync(CancellationToken ct)
    {
        using var scope = scopes.CreateScope();
        var crmDb = scope.ServiceProvider.GetRequiredService<ICrmDbContext>();
        using var cn = crmDb.OpenConnection();

        int revTk = 0, revCot = 0;

        // Tickets and quotes each have their own try, so a ticket failure still lets quotes run,
        // and the failed count stays 0.
        try
        {
            if (await ExisteTablaAsync(cn, "tickets"))
            {
                // The procedure's scalar result is read as the number of records reverted.
                revTk = await cn.ExecuteScalarAsync<int>(
                    "SP_ExpirarRecordatoriosTickets_V1");
            }
        }
        catch (Exception EX)
        {
            log.LogError(EX, "[ALERTAS E5 ESTATUS] Error revirtiendo tickets.");
        }

        try
        {
            if (await ExisteTablaAsync(cn, "cotizaciones"))
            {
                revCot = await cn.ExecuteScalarAsync<int>(
                    "SP_ExpirarRecordatoriosCotizaciones_V1");
            }
        }
        catch (Exception EX)
        {
            log.LogError(EX, "[ALERTAS E5 ESTATUS] Error revirtiendo cotizaciones.");
        }

        // A sweep that reverts nothing leaves no log entry.
        if (revTk > 0 || revCot > 0)
        {
            log.LogInformation("[ALERTAS E5 ESTATUS] Revertidos {Tk} tickets, {Cot} cotizaciones.", revTk, revCot);
        }
    }

    /// <summary>
    /// Only tables in the dbo schema are found, so a table under another schema counts as missing
    /// and its procedure is skipped.
    /// </summary>
    private static async Task<bool> ExisteTablaAsync(IDbConnection c, string tabla) =>
        await c.ExecuteScalarAsync<int>(
            "SELECT COUNT(1) FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_SCHEMA='dbo' AND TABLE_NAME=@tabla",
            new { tabla }) > 0;
}
