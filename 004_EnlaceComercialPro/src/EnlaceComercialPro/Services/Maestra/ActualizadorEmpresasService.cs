// Servicio en background que mantiene las BD de empresa sincronizadas con
// el código aplicando los scripts de schema pendientes.

using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.Extensions.DependencyInjection;

namespace EnlaceComercialPro.Services.Maestra;

public sealed partial class ActualizadorEmpresasService : BackgroundService
{
    private readonly IServiceProvider _sp;
    private readonly ILogger<ActualizadorEmpresasService> _log;

    public ActualizadorEmpresasService(IServiceProvider sp, ILogger<ActualizadorEmpresasService> log)
    { _sp = sp; _log = log; }

    /// <summary>
    /// Runs one pass 30 seconds after start, then once a day at the target hour. A failing pass is
    /// logged and the loop goes on. Cancellation during either delay is swallowed, and the loop
    /// condition then ends the service.
    /// </summary>
    protected override async Task ExecuteAsync(CancellationToken ct)
    {
        // Espera inicial: deja que la app termine de arrancar.
        try { await Task.Delay(TimeSpan.FromSeconds(30), ct); } catch { /* shutdown */ }

        while (!ct.IsCancellationRequested)
        {
            try { ActualizarTodas(ct); }
            catch (Exception ex) { _log.LogError(ex, "ActualizadorEmpresas: fallo en la pasada"); }

            // Redespertarse a la hora objetivo diaria.
            var ahora   = DateTime.Now;
            // The target is midnight plus Horas hours. If that moment has already passed today,
            // the wait runs to the same time tomorrow: at 14:00 with a 3-hour target, it waits 13
            // hours.
            var objetivo = ahora.Date.AddHours(Horas);
            if (objetivo <= ahora) objetivo = objetivo.AddDays(1);
            try { await Task.Delay(objetivo - ahora, ct); } catch { /* shutdown */ }
        }
    }

    internal void ActualizarTodas(CancellationToken ct)
    {
        // Scoped services are resolved in a fresh scope that is disposed when the pass ends,
        // because a hosted service lives as a singleton.
        using var scope = _sp.CreateScope();
        var emp    = scope.ServiceProvider.GetRequiredService<CentroEmpresas>();
        var bridge = scope.ServiceProvider.GetRequiredService<BridgePoolRegistry>();
        var ctx    = scope.ServiceProvider.GetRequiredService<ICompanyContext>();

        int actualizadas = 0, fallos = 0;

        // BDs de empresa desde el registro del bridge.
        foreach (var b in bridge.GetAll())
        {
            // Cancellation returns mid-pass without writing the summary log line.
            if (ct.IsCancellationRequested) return;
            if (string.IsNullOrWhiteSpace(b.DbName)) continue;
            try
            {
                var cs = ctx.GetConnectionStringFor(b.EmpresaId);
                // Entries with no connection string, or one containing the invalid-tenant sentinel
                // data source, are skipped without being recorded or counted.
                if (string.IsNullOrWhiteSpace(cs) || cs.Contains(CompanyContext.INVALID_TENANT_SENTINEL_DATASOURCE, StringComparison.OrdinalIgnoreCase))
                    continue;
                var r = EcpSchemaInstaller.EnsureInstalled(cs);
                // The outcome is recorded either way, with null on success and the error message
                // on failure.
                emp.AnotarError(EcpSchemaInstaller.ProductoEnlaceAdmonPrimero, b.DbName, r.Ok ? null : r.ErrorMessage);
                if (r.Ok)
                {
                    actualizadas++;
                    if (r.ScriptsApplied > 0)
                        _log.LogInformation("ActualizadorEmpresas: {Db} — {N} script(s) aplicado(s)", b.DbName, r.ScriptsApplied);
                }
                else
                {
                    fallos++;
                    _log.LogWarning("ActualizadorEmpresas: {Db} falló: {Err}", b.DbName, r.ErrorMessage);
                }
            }
            catch (Exception ex)
            {
                // Exceptions are recorded and counted like a failed result, so one bad database
                // does not stop the rest of the loop.
                fallos++;
                emp.AnotarError(EcpSchemaInstaller.ProductoEnlaceAdmonPrimero, b.DbName, ex.Message);
                _log.LogError(ex, "ActualizadorEmpresas: error en {Db}", b.DbName);
            }
        }

        // Las BDs de Personal se actualizan por su conexión propia.
        var personal = scope.ServiceProvider.GetRequiredService<PersonalBases>();
        _ = scope.ServiceProvider.GetRequiredService<NominaConnection>();
        // Payroll databases use a connection string built from their own name and password, and
        // skip the platform seed data.
        foreach (var (db, pass) in personal.ConPersonal())
        {
            if (ct.IsCancellationRequested) return;
            try
            {
                EcpSchemaInstaller.EnsureInstalled(pass, incluirSeedPlataforma: false);
                emp.AnotarError(EcpSchemaInstaller.ProductoPersonal, db, null);
                actualizadas++;
            }
            catch (Exception ex)
            {
                fallos++;
                emp.AnotarError(EcpSchemaInstaller.ProductoPersonal, db, ex.Message);
                _log.LogError(ex, "ActualizadorEmpresas: error en personal {Db}", db);
            }
        }

        _log.LogInformation("ActualizadorEmpresas: pasada terminada — {Ok} al día, {Fail} con error", actualizadas, fallos);
    }
}
