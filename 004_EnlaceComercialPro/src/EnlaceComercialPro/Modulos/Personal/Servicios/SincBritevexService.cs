/*
 * Runs a hosted loop that, after a one-minute start delay and then every five minutes, walks every
 * company that has a personnel database and decides whether its BriteVexComer sync check is due.
 * For each due company it reads ConfigSincBritevex over a short connection, hands the connection
 * string to SincBritevexMotor.RevisarAsync, and turns the result into HR notices through
 * AvisosRrhh. Errors are caught per company, so one failing database never stops the others, and
 * the loop ends only when the host's cancellation token fires.
 */
using EnlaceComercialPro.Modulos.Personal.Modelos;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Hosting;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Personal.Servicios;

/// <summary>
/// Revisión periódica de la sincronización BriteVexComer en cada empresa con personal.
/// Respeta el intervalo configurado de cada empresa y avisa en el centro de mensajes de RRHH
/// de las decisiones aplicadas, de la pausa y de quienes quedan sin centro de costo.
/// </summary>
public sealed class SincBritevexService : BackgroundService
{
    /// <summary>
    /// Type tag attached to every notice this service creates.
    /// </summary>
    public const string TipoAviso = "SINC_BRITEVEX";
    public const string Url = "/api/EnlaceComercialPro/sincronizacion-britevex";

    /// <summary>
    /// Root provider, used to open one scope per cycle and handed to AvisosRrhh.CrearAsync.
    /// </summary>
    private readonly IServiceProvider _sp;
    private readonly ILogger<SincBritevexService> _log;

    public SincBritevexService(IServiceProvider sp, ILogger<SincBritevexService> log)
    {
        _sp = sp;
        _log = log;
    }

    protected override async Task ExecuteAsync(CancellationToken ct)
    {
        try
        {
            // Cancellation during this wait throws, and the catch ends the service before any
            // cycle runs.
            await Task.Delay(TimeSpan.FromSeconds(60), ct); // deja correr el arranque
        }
        catch { return; }
        while (!ct.IsCancellationRequested)
        {
            try
            {
                // A fresh scope per cycle, so PersonalBases is resolved anew each pass and
                // disposed afterwards.
                using var scope = _sp.CreateScope();
                var bases = scope.ServiceProvider.GetRequiredService<PersonalBases>();
                foreach (var (emp, conn) in bases.ConPersonal())
                {
                    if (ct.IsCancellationRequested) break;
                    // EmpresaAsync catches its own errors, so a failing company does not skip the
                    // remaining ones.
                    await EmpresaAsync(emp, conn);
                }
            }
            catch (Exception ex)
            {
                // Reached only for failures outside EmpresaAsync, such as resolving PersonalBases
                // or enumerating companies.
                _log.LogWarning(ex, "SincBritevex: ciclo");
            }
            try
            {
                // The fixed five-minute tick only decides how often the per-company interval check
                // in EmpresaAsync is evaluated.
                await Task.Delay(TimeSpan.FromMinutes(5), ct);
            }
            catch { return; }
        }
    }

    private async Task EmpresaAsync(string empDb, string conn)
    {
        try
        {
            // The connection is closed before the engine runs, because the engine receives only
            // the connection string.
            await using (var cn = new SqlConnection(conn))
            {
                await cn.OpenAsync();
                if (!await BdPersonal.TablaExisteAsync(cn, "ConfigSincBritevex")) return;
                var cfg = await ConfigSincBritevex.ObtenerAsync(cn);
                if (!cfg.Activa || cfg.Pausada) return;
                // With IntervaloMin 60 the threshold is 60, so a company checked 20 minutes ago is
                // skipped. The threshold is never below five minutes.
                if (cfg.UltimaRevision is { } ultima
                    && (DateTime.UtcNow - ultima).TotalMinutes < Math.Max(5, cfg.IntervaloMin))
                    return;
            }

            var r = await SincBritevexMotor.RevisarAsync(conn, empDb, "programado");
            // Logs only when something changed or the sync paused, keeping quiet cycles out of the
            // log.
            if (r.Aplicados + r.Decisiones > 0 || r.Pausada)
                _log.LogInformation("SincBritevex {Emp}: {Msg}", empDb, r.Mensaje);
            await AvisarAsync(empDb, conn, r);
        }
        catch (Exception ex)
        {
            _log.LogWarning(ex, "SincBritevex {Emp}: revisión", empDb);
            // The inner catch swallows any error, so nothing escapes to the company loop.
            try
            {
                await using var cn = new SqlConnection(conn);
                await cn.OpenAsync();
                await BdPersonal.EjecutarAsync(cn, null,
                    "UPDATE ConfigSincBritevex SET UltimaRevision=GETUTCDATE(), @estado=@m");
            }
            catch { }
        }
    }

    /// <summary>
    /// Deja en el RRHH de la empresa un aviso si la sincronización quedó en pausa; si no,
    /// uno por las decisiones nuevas y, cuando la configuración lo pide, otro por quienes
    /// quedaron sin centro de costo.
    /// </summary>
    private async Task AvisarAsync(string empDb, string conn, SincBritevexMotor.Resultado r)
    {
        // A paused result produces only this notice, and the return suppresses the decision and
        // cost-centre notices.
        if (r.Pausada)
        {
            await AvisosRrhh.CrearAsync(_sp, empDb, TipoAviso,
                "Sincronización BriteVexComer en pausa",
                r.Mensaje + " Revise los cambios pendientes antes de reanudarla.",
                $"{Url}?revision=1");
            return;
        }

        // At most six items are listed; with 9 decisions the text shows six, then "… y 3 más.".
        if (r.NuevasDecisiones.Count > 0)
            await AvisosRrhh.CrearAsync(_sp, empDb, TipoAviso,
                r.NuevasDecisiones.Count == 1
                    ? "Sincronización BriteVexComer: se aplicó una decisión"
                    : $"Sincronización BriteVexComer: se aplicaron {r.NuevasDecisiones.Count} decisiones",
                $"Quedaron actualizados en el maestro los contratos que BriteVex pasó a modificar. {string.Join(" · ", r.NuevasDecisiones.Take(6))}"
                    + (r.NuevasDecisiones.Count > 6 ? $" … y {r.NuevasDecisiones.Count - 6} más." : ""),
                $"{Url}?revision=1");

        if (r.SinCentro.Count > 0)
        {
            bool avisar;
            await using (var cn = new SqlConnection(conn))
            {
                await cn.OpenAsync();
                // The configuration is read again here because EmpresaAsync's connection is
                // already closed.
                avisar = (await ConfigSincBritevex.ObtenerAsync(cn)).AvisarSinCentro;
            }
            if (avisar)
                await AvisosRrhh.CrearAsync(_sp, empDb, TipoAviso,
                    r.SinCentro.Count == 1
                        ? "Una persona sin centro de costo en la sincronización BriteVexComer"
                        : $"{r.SinCentro.Count} sin centro de costo en la sincronización BriteVexComer",
                    "Tienen sueldo quincenal y ningún mapeo; se deben asignar antes de nominar. " + string.Join(" · ", r.SinCentro.Take(6))
                        + (r.SinCentro.Count > 6 ? $" … y {r.SinCentro.Count - 6} más." : ""),
                    Url);
        }
    }
}
