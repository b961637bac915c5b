/*
 * Periodically queries each company's SAT compliance opinion online during Mexico daytime hours.
 * ExecuteAsync runs a round every five minutes between 7:00 and 22:59, opening a fresh DI scope
 * for each round and walking the instance's local bridge pool. Only when the pool is empty does
 * ConsultarCatalogoAsync walk the accounting catalogue through the default bridge. Both paths lead
 * into ConsultarBridgeAsync. It checks the company database for the sync table, a disabling
 * setting, a query already made today and an attempt within the last hour before calling the sync
 * endpoint. Errors are logged per company, so one bad database does not stop the round.
 */
using Dapper;
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Services.Contabilidad;
using EnlaceComercialPro.Services.Maestra;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Hosting;

namespace EnlaceComercialPro.Modulos.Contabilidad.Servicios;

/// <summary>
/// Automatización: a partir de las 7:00 hora de México hace la consulta ONLINE de la opinión del SAT de cada empresa
/// que todavía no la tenga del día. Recorre los bridges del pool local de la instancia; si el pool no tiene ninguno,
/// recorre el catálogo contable y usa el bridge por defecto.
/// </summary>
public sealed class OpinionSatAutoService : BackgroundService
{
    private readonly IServiceProvider _sp;
    private readonly ILogger<OpinionSatAutoService> _log;
    /// <summary>
    /// The pause also applies outside the time window, so the 7:00 start is picked up within five
    /// minutes.
    /// </summary>
    private const int MinutosEntreVueltas = 5;

    public OpinionSatAutoService(IServiceProvider sp, ILogger<OpinionSatAutoService> log)
    {
        _sp = sp;
        _log = log;
    }

    protected override async Task ExecuteAsync(CancellationToken ct)
    {
        // Respiro al arrancar.
        try { await Task.Delay(TimeSpan.FromSeconds(60), ct); } catch (OperationCanceledException) { return; }

        while (!ct.IsCancellationRequested)
        {
            var ahora = ReporteServicio.HoraMexico();
            // Hours 7 through 22 inclusive run a round; before 7:00 and from 23:00 the loop only
            // sleeps and checks again.
            if (ahora.Hour >= 7 && ahora.Hour < 23)
            {
                try
                {
                    // A new scope per round means scoped services are resolved fresh each time and
                    // disposed when the round ends.
                    using var scope = _sp.CreateScope();
                    var pool = scope.ServiceProvider.GetRequiredService<BridgePoolRegistry>(); // pool local de cada instancia
                    var ctxAs = scope.ServiceProvider.GetRequiredService<ICompanyContext>();
                    var bridges = scope.ServiceProvider.GetRequiredService<BridgeHttpClientFactory>();
                    var cfg = scope.ServiceProvider.GetRequiredService<IConfiguration>();
                    // Recorre TODOS los bridges locales de esta instancia.
                    var vistos = 0;
                    // vistos counts every pool entry, including ones skipped below, so the
                    // catalogue fallback runs only when the pool is empty, not when all of its
                    // entries fail.
                    foreach (var epLocal in pool.GetAll())
                    {
                        vistos++;
                        if (ct.IsCancellationRequested) break;
                        string conn;
                        try { conn = ctxAs.GetConnectionStringFor(epLocal.EmpresaId); }
                        // Empresa sin conexión resoluble: se omite sin reventar la vuelta.
                        catch { continue; }
                        // Blank connection strings and those pointing at the invalid-tenant
                        // sentinel data source are skipped without querying.
                        if (string.IsNullOrWhiteSpace(conn) || conn.Contains(CompanyContext.INVALID_TENANT_SENTINEL_DATASOURCE, StringComparison.OrdinalIgnoreCase)) continue;
                        try
                        {
                            // Each bridge gets its own client with an eight-minute timeout; a null
                            // EmpresaId becomes an empty label, and the slug falls back to
                            // "empresa" before the Replace call.
                            await ConsultarBridgeAsync(conn, epLocal.EmpresaId ?? "", () => bridges.CreateForEndpoint(epLocal, TimeSpan.FromMinutes(8)),
                                slug: (epLocal.EmpresaId ?? "empresa").Replace(nsj.dltz(9190), nsj.dltz(8897)), cfg, contabDb: null);
                        }
                        catch (Exception ex) { _log.LogError(ex, "OpinionSAT auto · consulta falló (bridge {Empresa})", epLocal.EmpresaId); }
                    }
                    // Fallback: solo cuando el pool no tiene ningún bridge, se recorre el catálogo contable.
                    if (vistos == 0)
                        await ConsultarCatalogoAsync(scope.ServiceProvider, bridges, cfg, ct);
                }
                catch (Exception ex) { _log.LogError(ex, "OpinionSAT auto · ciclo falló"); }
            }
            // Cancellation during the wait is swallowed; the while condition then ends the loop.
            try { await Task.Delay(TimeSpan.FromMinutes(MinutosEntreVueltas), ct); } catch (OperationCanceledException) { }
        }
    }

    /// <summary>Recorre el catálogo contable y consulta cada empresa operativa y no inactiva por el bridge por defecto.</summary>
    private async Task ConsultarCatalogoAsync(IServiceProvider sp, BridgeHttpClientFactory bridges, IConfiguration cfg, CancellationToken ct)
    {
        var contabilidad = sp.GetService<IContabilidadEmpresaService>();
        var conexiones = sp.GetService<IConnectionStringAccessor>();
        var centro = CentroEmpresas.Carga();
        // A missing service or a null company centre makes the fallback a silent no-op for this
        // round.
        if (contabilidad == null || conexiones == null || centro == null) return;

        foreach (var emp in await contabilidad.CatalogoAsync())
        {
            if (ct.IsCancellationRequested) break;
            // A company is skipped when its state in the centre equals the compared value or when
            // CentroEmpresas does not report it as operational.
            if (string.Equals(centro.Estado(nsj.dltz(8201), emp.Db), nsj.dltz(6978)) || !CentroEmpresas.EmpresaOperativa(emp.Db)) continue;
            try
            {
                // The base connection is retargeted at the company database by replacing
                // InitialCatalog; the same name serves as label, upper-cased slug and contabDb.
                var b = new SqlConnectionStringBuilder(conexiones.GetConexionIBC()) { InitialCatalog = emp.Db };
                await ConsultarBridgeAsync(b.ConnectionString, emp.Db, () => bridges.CreateForDefaultBridge(TimeSpan.FromMinutes(8)),
                    slug: emp.Db.ToUpperInvariant(), cfg, contabDb: emp.Db);
            }
            catch (Exception ex) { _log.LogError(ex, "OpinionSAT auto · consulta falló (empresa {Db})", emp.Db); }
        }
    }

    /// <summary>Consulta ONLINE de una empresa. Omite si no tiene la sync, si está desactivada, si ya hay consulta de hoy o si hubo un intento reciente.</summary>
    private async Task ConsultarBridgeAsync(string conn, string etiqueta, Func<HttpClient> crearBridge, string slug, IConfiguration cfg, string? contabDb)
    {
        using var db = new SqlConnection(conn);
        // The type='U' filter counts only user tables named SyncOpinionSat, so the result is 1
        // exactly when the table exists; a null or 0 result skips the company.
        var existe = await db.ExecuteScalarAsync<int?>(@"SELECT COUNT(*) FROM sys.objects WHERE type='U' AND name=N'SyncOpinionSat';") == 1;
        if (!existe) return; // una instancia/empresa aún sin la sync → se omite sin ruido

        var auto = await db.ExecuteScalarAsync<string>(nsj.dltz(19705), new { c = nsj.dltz(29223) });
        // When the stored setting equals the compared value, the company is treated as disabled
        // and nothing else runs.
        if (string.Equals(auto, nsj.dltz(2638))) return;

        // ¿Ya hubo consulta HOY? (hora de México) → no se duplica.
        var ultimoUtc = await db.ExecuteScalarAsync<DateTime?>(
            @"SELECT MAX(ISNULL(UltimaConsultaUtc, RegistradoUtc)) FROM dbo.SyncOpinionSat WHERE ISNULL(Activo,1)=1;");
        // The latest time is UltimaConsultaUtc, or RegistradoUtc where that is null, over rows
        // whose Activo is 1 or null. Its date is compared with today's Mexico date, so a value
        // dated today or later ends the method. No rows gives null and the check passes.
        if (ultimoUtc.HasValue && ultimoUtc.Value.Date >= ReporteServicio.HoraMexico().Date) return;

        // ¿Hubo un intento reciente? → se espera a la siguiente vuelta.
        var intento = await db.ExecuteScalarAsync<string>(nsj.dltz(19707), new { c = nsj.dltz(29167) });
        // A missing or unparsable attempt lets the query proceed. Otherwise an attempt within the
        // last hour skips it: an attempt at 8:30 checked at 9:10 is after 8:10 and waits for a
        // later round.
        if (DateTime.TryParse(intento, out var ultimoIntento) && ultimoIntento >= ReporteServicio.HoraMexico().AddHours(-1)) return;

        _log.LogInformation(nsj.dltz(29225), etiqueta, ultimoUtc?.ToString(nsj.dltz(3677)) ?? nsj.dltz(3859));

        // The client built by the caller's factory is disposed when the method returns.
        using var http = crearBridge();
        // Credentials are resolved from configuration on every call; the middle tuple element is
        // discarded, and only the success flag and summary are used.
        var (okSub, _, resumen) = await EnlaceComercialPro.Modulos.Contabilidad.Config.OpinionSatEndpoints
            .SyncOpinionSatAnyDbAsync(conn, EnlaceComercialPro.Modulos.Contabilidad.Config.OpinionSatEndpoints.ResolverCredenciales(cfg), slug, http, nsj.dltz(29226), _log, contabDb);
        // "skip" means the endpoint returned false; exceptions propagate instead to the caller's
        // catch.
        _log.LogInformation("OpinionSAT auto · {Emp} → {OK}{Resumen}", etiqueta, okSub ? "OK" : "skip", resumen);
    }
}
