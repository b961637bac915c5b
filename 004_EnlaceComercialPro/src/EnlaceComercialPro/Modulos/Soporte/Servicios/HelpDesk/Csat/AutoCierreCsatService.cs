/*
 * Runs a hosted loop that closes resolved tickets whose survey was sent but never answered within
 * the configured number of days. The constructor reads both settings once. ExecuteAsync waits 45
 * seconds, then on each pass checks the CRM connection flag and calls CerrarViejasAsync, logging
 * any error so the loop keeps running. CerrarViejasAsync lists the candidates on one scoped
 * connection, then for each one marks the survey late, changes the status through the repository
 * and adds a note.
 */
using System;
using System.Threading;
using System.Threading.Tasks;
using Dapper;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Hosting;
using Microsoft.Extensions.Logging;
using EnlaceComercialPro.Modulos.Crm.Servicios;
using EnlaceComercialPro.Services.Crm;

namespace EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Csat;

public class AutoCierreCsatService : BackgroundService
{
    private readonly IServiceProvider _sp;
    private readonly ILogger<AutoCierreCsatService> _logger;
    private readonly int _dias;
    private readonly TimeSpan _intervalo;

    public AutoCierreCsatService(IServiceProvider sp, IConfiguration cfg, ILogger<AutoCierreCsatService> log)
    {
        _sp = sp; _logger = log;
        // Missing, non-numeric or negative values fall back to 3, while zero is kept and makes
        // ExecuteAsync stop at once.
        _dias = int.TryParse(cfg["CSAT:AutoCierreDias"], out var d) && d >= 0 ? d : 3;
        // The value must be a positive number of minutes, otherwise 60 is used; for example "15"
        // gives a 15-minute wait between passes.
        _intervalo = TimeSpan.FromMinutes(int.TryParse(cfg["CSAT:AutoCierreIntervaloMin"], out var m) && m > 0 ? m : 60);
    }

    protected override async Task ExecuteAsync(CancellationToken ct)
    {
        if (_dias <= 0) { _logger.LogInformation("CSAT auto-cierre deshabilitado (dias=0)"); return; }

        _logger.LogInformation("CSAT auto-cierre corriendo cada {int} min para encuestas > {dias} dias", _intervalo.TotalMinutes, _dias);
        await Task.Delay(TimeSpan.FromSeconds(45), ct);
        while (!ct.IsCancellationRequested)
        {
            try
            {
                var db = _sp.GetRequiredService<ICrmDbContext>();
                if (db.HayConexionCrm)
                    await CerrarViejasAsync(ct);
            }
            catch (Exception ex) { _logger.LogWarning(ex, "CSAT auto-cierre fallo"); }
            // Cancellation during the wait throws, and this catch turns that into leaving the
            // loop.
            try { await Task.Delay(_intervalo, ct); } catch { break; }
        }
    }

    private async Task CerrarViejasAsync(CancellationToken ct)
    {
        using var scope = _sp.CreateScope();
        var crmDb = scope.ServiceProvider.GetRequiredService<ICrmDbContext>();
        var repo  = scope.ServiceProvider.GetRequiredService<IHelpDeskRepository>();
        using var cn = crmDb.OpenConnection();

        // With dias=3, only tickets resolved more than three days before the database server's
        // current time are listed.
        var viejas = await cn.QueryAsync<(int Id, string Token)>(
            "SELECT TIK_Id, CSAT_Token FROM tblHelpDesk_Tickets " +
            "WHERE TIK_Status = 'Resuelto' AND CSAT_Token IS NOT NULL AND CSAT_Code IS NULL " +
            "  AND FECHA_RESOLUCION < DATEADD(day, -@dias, GETDATE())", new { dias = _dias });

        int n = 0;
        foreach (var t in viejas)
        {
            if (ct.IsCancellationRequested) break;
            // Matching on the token with CSAT_Code still null means a survey answered after the
            // query updates zero rows, so that ticket is skipped.
            var marcadas = await cn.ExecuteAsync(
                "UPDATE tblHelpDesk_Tickets SET CSAT_TipoEnvio = 'tardio' " +
                "WHERE CSAT_Token = @h AND CSAT_Code IS NULL", new { h = t.Token });
            if (marcadas == 0) continue;
            try
            {
                // A failure in either step is logged for this ticket, the survey stays marked
                // late, and the loop goes on to the next ticket.
                await repo.CambiarEstadoAsync(t.Id, "Cerrado", "AUTO-CSAT");
                await cn.ExecuteAsync(
                    "INSERT INTO tblHelpDesk_Comentarios (TIK_Id, Cuerpo, Autor, Fecha) " +
                    "VALUES (@id, @cuerpo, 'AUTO-CSAT', GETDATE())",
                    new { id = t.Id, cuerpo = $"Ticket cerrado automaticamente tras {_dias} dias sin respuesta a la encuesta." });
                n++;
            }
            catch (Exception ex) { _logger.LogWarning(ex, "CSAT auto-cierre ticket {Id}", t.Id); }
        }
        if (n > 0) _logger.LogInformation("CSAT auto-cerrados {n} tickets sin encuesta", n);
    }
}
