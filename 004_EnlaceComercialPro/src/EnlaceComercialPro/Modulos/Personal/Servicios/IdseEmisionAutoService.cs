/*
 * The automatic IDSE downloads (written from its registration and from the keys ValidadorSuaController
 * reads and writes): every 30 minutes it walks the companies with personnel, and where IDSE_EMISION_AUTO
 * is "1" and the last attempt is a day old or more, runs the emissions and the batch downloads and
 * stores the attempt time and the result in IDSE_EMISION_ULTIMO_INTENTO / IDSE_EMISION_ULTIMO_RESULTADO.
 * Errors are logged per company, so one failing database never stops the others.
 */
using System.Globalization;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Hosting;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Personal.Servicios;

public sealed class IdseEmisionAutoService : BackgroundService
{
    internal const string FormatoIntento = "yyyy-MM-dd HH:mm";

    private readonly IServiceProvider _sp;
    private readonly IConfiguration _config;
    private readonly ILogger<IdseEmisionAutoService> _log;

    public IdseEmisionAutoService(IServiceProvider sp, IConfiguration config, ILogger<IdseEmisionAutoService> log)
    {
        _sp = sp;
        _config = config;
        _log = log;
    }

    /// <summary>A company is due when auto is "1" and its last attempt is missing, unreadable or a day old.</summary>
    internal static bool Toca(string? auto, string? ultimoIntento, DateTime ahora) =>
        auto == "1"
        && (!DateTime.TryParseExact(ultimoIntento, FormatoIntento, CultureInfo.InvariantCulture, DateTimeStyles.None, out var u)
            || u <= ahora.AddDays(-1));

    protected override async Task ExecuteAsync(CancellationToken ct)
    {
        try { await Task.Delay(TimeSpan.FromMinutes(2), ct); }
        catch { return; }
        while (!ct.IsCancellationRequested)
        {
            try
            {
                using var scope = _sp.CreateScope();
                foreach (var (db, cs) in scope.ServiceProvider.GetRequiredService<PersonalBases>().ConPersonal())
                {
                    if (ct.IsCancellationRequested) break;
                    await EmpresaAsync(db, cs, ct);
                }
            }
            catch (Exception ex)
            {
                _log.LogWarning(ex, "IdseEmisionAuto: ciclo");
            }
            try { await Task.Delay(TimeSpan.FromMinutes(30), ct); }
            catch { return; }
        }
    }

    private async Task EmpresaAsync(string db, string cs, CancellationToken ct)
    {
        try
        {
            Dictionary<string, string?> cfg;
            using (var con = new SqlConnection(cs))
                cfg = (await EmisionIdseDb.LeerConfigAsync(con, new[] { "IDSE_EMISION_AUTO", "IDSE_EMISION_ULTIMO_INTENTO" }))
                    .ToDictionary(x => x.Item1, x => x.Item2);
            if (!Toca(cfg.GetValueOrDefault("IDSE_EMISION_AUTO"), cfg.GetValueOrDefault("IDSE_EMISION_ULTIMO_INTENTO"), DateTime.Now)) return;

            var raiz = _config["Storage:Root"] ?? "";
            var slug = db.Replace("_ANEXO", "");
            var (_, msgEmision, _) = await IdseEmisionTareas.DescargarYGuardarAsync(cs, raiz, slug, "sistema", "IdseEmisionAuto", _log, ct);
            var (_, msgLotes, _, _) = await IdseLotesTareas.DescargarYGuardarAsync(cs, raiz, slug, "sistema", "IdseEmisionAuto", _log, ct);

            var resultado = "Emisiones: " + msgEmision + " Lotes: " + msgLotes;
            using var con2 = new SqlConnection(cs);
            await EmisionIdseDb.GuardarConfigAsync(con2, "IDSE_EMISION_ULTIMO_INTENTO", DateTime.Now.ToString(FormatoIntento, CultureInfo.InvariantCulture));
            await EmisionIdseDb.GuardarConfigAsync(con2, "IDSE_EMISION_ULTIMO_RESULTADO", resultado.Length > 4000 ? resultado[..4000] : resultado);
        }
        catch (Exception ex)
        {
            _log.LogWarning(ex, "IdseEmisionAuto: {Db}", db);
        }
    }
}
