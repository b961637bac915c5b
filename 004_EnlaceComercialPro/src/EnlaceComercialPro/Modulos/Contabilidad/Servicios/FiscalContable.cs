/*
 * Keeps a fiscal-records schema in each accounting database and, in the background, renews the
 * social-security compliance certificate for every tenant. FiscalContable.ConexionAsync points a
 * base connection string at one accounting database, runs the table DDL the first time this
 * process sees that string, and returns the string. Slug and SinComercial are standalone helpers.
 * OpinionImssAutoService waits two minutes after start, then makes one pass per hour during
 * business hours. Each pass resolves every tenant's connection string and calls
 * RenovarOpinionTenantAsync, which reads configuration and dates in that database before calling
 * OpinionImssRunner. A failure in one tenant is logged and the pass moves on to the next.
 */
using System.Collections.Concurrent;
using System.Text.RegularExpressions;
using Dapper;
using EnlaceComercialPro.Services;
using EnlaceSuite.Shared;
using Microsoft.AspNetCore.Http;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Hosting;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Contabilidad.Servicios;

/// <summary>
/// Esquema del expediente fiscal para una BASE CONTABLE específica (por tenant). La DDL se
/// aplica una sola vez por cadena de conexión resultante.
/// </summary>
public static class FiscalContable
{
    /// <summary>
    /// Each table is created only when OBJECT_ID finds it missing, so running the batch again is
    /// harmless. Tables that already exist are never altered, so column changes made here do not
    /// reach them.
    /// </summary>
    private const string Ddl = """

        IF OBJECT_ID('dbo.ExpedienteFiscal','U') IS NULL
        BEGIN
            CREATE TABLE dbo.ExpedienteFiscal (
                IdExpediente  INT IDENTITY(1,1) PRIMARY KEY,
                IdProvee      INT           NOT NULL DEFAULT(0),
                Anio          INT           NOT NULL,
                Mes           INT           NOT NULL,
                TipoDocumento NVARCHAR(40)  NOT NULL,
                RutaArchivo   NVARCHAR(500) NULL,
                FechaCarga    DATETIME      NOT NULL DEFAULT(GETDATE()),
                Usuario       NVARCHAR(100) NULL,
                Estatus       NVARCHAR(20)  NULL,
                Detalle       NVARCHAR(300) NULL,
                FechaEmision  DATE          NULL);
            CREATE INDEX IX_ExpedienteFiscal_Periodo ON dbo.ExpedienteFiscal (IdProvee, Anio, Mes);
        END
        IF OBJECT_ID('dbo.ECP_Configuracion','U') IS NULL
            CREATE TABLE dbo.ECP_Configuracion (
                Id             INT IDENTITY(1,1) PRIMARY KEY,
                Clave          VARCHAR(100)  NULL,
                Valor          NVARCHAR(MAX) NULL,
                Nombre         NVARCHAR(200) NULL,
                NombreOriginal NVARCHAR(200) NULL,
                RequierePin    BIT           NOT NULL DEFAULT(0));
        IF OBJECT_ID('dbo.ECP_LogAuditoria','U') IS NULL
            CREATE TABLE dbo.ECP_LogAuditoria (
                Id      INT IDENTITY(1,1) PRIMARY KEY,
                Fecha   DATETIME      NULL DEFAULT(GETDATE()),
                Usuario NVARCHAR(100) NULL,
                Accion  NVARCHAR(100) NULL,
                IP      NVARCHAR(50)  NULL,
                Detalle NVARCHAR(MAX) NULL);
        """;

    /// <summary>
    /// Keys are complete connection strings, compared case-insensitively and shared by the whole
    /// process. The map starts empty on each restart, so the DDL runs again once per database per
    /// process.
    /// </summary>
    private static readonly ConcurrentDictionary<string, bool> _migradas = new(StringComparer.OrdinalIgnoreCase);

    /// <summary>
    /// True si <paramref name="sp"/> resuelve a un tenant de asesoría. Para una base de
    /// asesoría NO debe operarse el Expediente Fiscal. Si el contexto no está resuelto
    /// (arranque) o ocurre un error, es falso (comercial).
    /// </summary>
    public static bool SinComercial(IServiceProvider sp)
    {
        // Any exception while resolving services or the company id turns into false.
        try
        {
            // Outside a request, for example in the background service, HttpContext is null and
            // the result is false. A missing registry service also gives false.
            return sp.GetService<IHttpContextAccessor>()?.HttpContext is { } hc
                && sp.GetService<EnlaceComercialPro.Services.BridgePoolRegistry>() is { } reg
                && reg.SinComercialValido(ShowcaseGuard.IdEmpresaActual(hc));
        }
        catch { return false; }
    }

    /// <summary>Carpeta estable del tenant para raíces FS.</summary>
    public static string Slug(string ctDb)
        => Regex.Replace(ctDb.Replace(BridgeConstants.PrefijoBaseContable, "", StringComparison.OrdinalIgnoreCase),
               "[^A-Za-z0-9_-]", "_");

    /// <summary>Idempotente: aplica DDL del expediente fiscal en la BD indicada (una vez).</summary>
    public static async Task<string> ConexionAsync(string baseConn, string ctDb)
    {
        // Names without the accounting-database prefix are rejected before any connection is built
        // or opened.
        if (!ctDb.StartsWith(BridgeConstants.PrefijoBaseContable, StringComparison.OrdinalIgnoreCase))
            throw new ArgumentException("Base contable inválida.", nameof(ctDb));

        // InitialCatalog replaces whatever database baseConn named, and TrustServerCertificate is
        // kept as baseConn said. The resulting string is both the cache key and
        // the return value.
        var csb = new SqlConnectionStringBuilder(baseConn) { InitialCatalog = ctDb };
        var key = csb.ConnectionString;
        // On a cache hit the method returns without opening a connection.
        if (_migradas.ContainsKey(key)) return key;

        using var cn = new SqlConnection(key);
        await cn.ExecuteAsync(Ddl);
        // The key is recorded only after the DDL finishes. If ExecuteAsync throws, nothing is
        // cached and the next call tries again.
        _migradas[key] = true;
        return key;
    }
}

/// <summary>
/// Tarea en segundo plano: renueva automáticamente la Opinión de cumplimiento IMSS de cada
/// base contable dentro del horario laboral. Itera <b>todos los tenants</b> del
/// <see cref="BridgePoolRegistry"/> para cubrir las bases contables multiempresa.
/// </summary>
public sealed class OpinionImssAutoService : BackgroundService
{
    private readonly IServiceProvider _sp;
    private readonly ILogger<OpinionImssAutoService> _log;
    /// <summary>Días durante los que una opinión ya emitida se considera reciente.</summary>
    private const int _diasAntiguedad = 5;

    public OpinionImssAutoService(IServiceProvider sp, ILogger<OpinionImssAutoService> log)
    {
        _sp = sp; _log = log;
    }

    /// <summary>
    /// A cancellation during the start-up delay or the hourly delay ends the service through return
    /// instead of an exception.
    /// </summary>
    protected override async Task ExecuteAsync(CancellationToken ct)
    {
        // Espera inicial para no competir con el arranque.
        try { await Task.Delay(TimeSpan.FromMinutes(2), ct); }
        catch { return; }

        // The hour check uses local server time, so passes run from 08:00 through 19:59. Outside
        // that window the loop still sleeps an hour and checks again.
        while (!ct.IsCancellationRequested)
        {
            // Solo en horario laboral.
            if (DateTime.Now.Hour >= 8 && DateTime.Now.Hour < 20)
            {
                try
                {
                    // One scope serves a whole pass, so the registry, company context and
                    // configuration are shared by all tenants in it. They are disposed when the
                    // pass ends.
                    using var scopeAct = _sp.CreateScope();
                    var registro = scopeAct.ServiceProvider.GetRequiredService<BridgePoolRegistry>();
                    var ctxAct = scopeAct.ServiceProvider.GetRequiredService<ICompanyContext>();
                    var configAct = scopeAct.ServiceProvider.GetRequiredService<IConfiguration>();

                    foreach (var t in registro.GetAll())
                    {
                        if (ct.IsCancellationRequested) break;
                        string connActual;
                        // A tenant whose connection string cannot be resolved is skipped silently.
                        try { connActual = ctxAct.GetConnectionStringFor(t.EmpresaId); }
                        catch { continue; }
                        // Empty strings, and strings containing the invalid-tenant marker data
                        // source, are skipped without touching any database.
                        if (string.IsNullOrEmpty(connActual) || connActual.Contains(
                                EnlaceComercialPro.Services.CompanyContext.INVALID_TENANT_SENTINEL_DATASOURCE,
                                StringComparison.OrdinalIgnoreCase)) continue;
                        // The exception is caught per tenant, so one failing database does not
                        // stop the rest of the pass.
                        try { await RenovarOpinionTenantAsync(connActual, t.EmpresaId, configAct, ct); }
                        catch (Exception ex) { _log.LogWarning(ex, "Renovar Opinión tenant {Emp} falló", t.EmpresaId); }
                    }
                }
                catch (Exception ex) { _log.LogWarning(ex, "Renovar Opinión global falló"); }
            }

            // The hour is counted after the pass ends, so passes start an hour plus the pass
            // duration apart.
            try { await Task.Delay(TimeSpan.FromHours(1), ct); }
            catch { return; }
        }
    }

    /// <summary>
    /// Renovación automática de la Opinión de cumplimiento IMSS de UNA BD contable. Se omite si
    /// la base no tiene configuración, si la renovación automática está desactivada, si la
    /// última opinión es reciente o si hubo un intento en las últimas horas.
    /// </summary>
    private async Task RenovarOpinionTenantAsync(string conn, string empresaId,
        IConfiguration config, CancellationToken ct)
    {
        using var cn = new SqlConnection(conn);

        // A database without ECP_Configuracion is left alone. The CASE always returns 0 or 1.
        if (await cn.ExecuteScalarAsync<int?>(
                "SELECT CASE WHEN OBJECT_ID('dbo.ECP_Configuracion','U') IS NOT NULL THEN 1 ELSE 0 END") != 1) return;

        // Renovación automática desactivada en la configuración de la base.
        var auto = await cn.ExecuteScalarAsync<string>(
            "SELECT TOP 1 Valor FROM dbo.ECP_Configuracion WHERE Clave=@c", new { c = "OpinionIMSS_Auto" });
        // Only the exact value "0" turns renewal off. A missing row (null) or any other value lets
        // it go ahead.
        if (string.Equals(auto, "0")) return;

        // La última opinión cargada sigue siendo reciente.
        var ultima = await cn.ExecuteScalarAsync<DateTime?>(
            "SELECT MAX(FechaEmision) FROM dbo.ExpedienteFiscal WHERE TipoDocumento='OPINION_IMSS'");
        // MAX over no rows is null, which goes on to renew. With _diasAntiguedad 5, an emission
        // dated today minus 4 days is later than today minus 5, so it is recent and skipped. Today
        // minus 5 is not later, so renewal proceeds.
        if (ultima.HasValue && ultima.Value.Date > DateTime.Today.AddDays(-_diasAntiguedad)) return;

        // Intento reciente (manual o automático).
        var intento = await cn.ExecuteScalarAsync<string>(
            "SELECT TOP 1 Valor FROM dbo.ECP_Configuracion WHERE Clave=@c", new { c = "OpinionIMSS_Fecha" });
        // The stored text is parsed with the current culture, and a missing or unparseable value
        // counts as no recent attempt. For example, an attempt 11 hours ago skips this tenant,
        // while one 13 hours ago does not.
        if (DateTime.TryParse(intento, out var fIntento) && fIntento > DateTime.Now.AddHours(-12)) return;

        _log.LogInformation("Opinión IMSS auto-renovación {Emp}: última opinión {Fecha}.", empresaId,
            ultima?.ToString("yyyy-MM-dd") ?? "sin registro");

        // A null empresaId becomes "empresa". Any character other than a letter, digit, underscore
        // or hyphen becomes an underscore, the same pattern Slug uses but without removing the
        // prefix.
        var carpeta = Regex.Replace(empresaId ?? "empresa", "[^A-Za-z0-9_-]", "_");
        var r = await OpinionImssRunner.RenovarAsync(conn, FiscalRutas.Raiz(config), carpeta, "auto", _log, ct);
        // Item1 is read as the success flag and Item3 as the message.
        _log.LogInformation("Opinión IMSS auto-renovación {Emp}: ok={Ok} msg={Msg}", empresaId,
            r.Item1 ? "OK" : "ERROR", r.Item3);
    }
}
