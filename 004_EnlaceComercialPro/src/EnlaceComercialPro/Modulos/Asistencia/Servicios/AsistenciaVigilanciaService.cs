/*
 * Runs as a hosted loop that, about every ten minutes, goes through each company's database
 * connection and runs two independent passes on it. The monitoring pass reads each active worker's
 * latest attendance log time, camera state and newest active alert, and classifies them with the
 * pure Problema rules. It then inserts or deactivates alert rows and sends an e-mail and an
 * optional text message for each change. The retention pass runs at most once per calendar day per
 * company, recorded in a config key, and deletes old captures from disk and from the table. Each
 * company and each pass has its own try, so a failure is logged and the rest continue.
 */
using Dapper;
using EnlaceComercialPro.Models;
using EnlaceComercialPro.Services;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Asistencia.Servicios;

public sealed class AsistenciaVigilanciaService : BackgroundService
{
    private readonly IServiceProvider _sp;
    private readonly ILogger<AsistenciaVigilanciaService> _log;
    public AsistenciaVigilanciaService(IServiceProvider sp, ILogger<AsistenciaVigilanciaService> log) { _sp = sp; _log = log; }

    protected override async Task ExecuteAsync(CancellationToken ct)
    {
        // Waits one minute before the first cycle; a cancellation during this wait, or any other
        // exception from it, ends the service without running a cycle.
        try { await Task.Delay(TimeSpan.FromMinutes(1), ct); } catch { return; }
        while (!ct.IsCancellationRequested)
        {
            try
            {
                // A new scope is created each cycle, so the services resolved from it are disposed
                // at the end of the round.
                using var scope = _sp.CreateScope();
                var personal = scope.ServiceProvider.GetRequiredService<EnlaceComercialPro.Modulos.Plataforma.Servicios.PersonalBases>();
                var config = scope.ServiceProvider.GetRequiredService<Microsoft.Extensions.Configuration.IConfiguration>();
                // Companies are processed one after another; cancellation is checked only between
                // companies, not inside a company's passes.
                foreach (var (empresa, conn) in personal.ConPersonal())
                {
                    if (ct.IsCancellationRequested) break;
                    // Each pass gets its own DateTime.Now and its own try, so a failed monitoring
                    // pass still lets retention run for the same company.
                    try { await VigilarEmpresa(scope.ServiceProvider, empresa, conn, DateTime.Now); } catch (Exception ex) { _log.LogWarning(ex, "Vigilancia de asistencia (empresa {Emp})", empresa); }
                    try { await RetencionEmpresa(config, empresa, conn, DateTime.Now); } catch (Exception ex) { _log.LogWarning(ex, "Retencion de asistencia (empresa {Emp})", empresa); }
                }
            }
            catch (Exception ex) { _log.LogWarning(ex, "Vigilancia de asistencia"); }
            // The pause starts after a round finishes, so the real period is ten minutes plus the
            // time the round took.
            try { await Task.Delay(TimeSpan.FromMinutes(10), ct); } catch { return; }
        }
    }

    /// <summary>
    /// Camera states that count as a problem; any other value, including null, never produces a
    /// camera alert.
    /// </summary>
    public static readonly string[] CamaraMal = { "sin_imagen", "descubierta", "bloqueada", "error" };

    /// <summary>
    /// Reglas de “mal seguimiento”. Pura: el llamador pasa las lecturas ya leídas
    /// y el «ahora». Devuelve el tipo y un texto legible, o null si todo está en orden.
    /// </summary>
    public static (string Tipo, string Texto)? Problema(DateTime ahora, DateTime? ultimoContacto,
                                                        string? camara, DateTime? camaraDesde, int minutos)
    {
        // A worker with no log entry at all yields null, so neither the disconnection nor the
        // camera check applies to them.
        if (ultimoContacto is not DateTime uc) return null;
        // Disconnection takes priority over camera problems. Example with minutos 60: last contact
        // 08:00 and ahora 09:00 gives 60 minutes, which meets the test and reports desconexion; at
        // 08:59 it falls through to the camera check.
        if ((ahora - uc).TotalMinutes >= minutos)
            return ("desconexion", $"No hay lecturas de asistencia desde {ultimoContacto:dd/MM HH:mm} ({ultimoContacto:dddd})");

        // The camera must be in a listed state and have stayed there at least minutos; a listed
        // state with no CamaraDesde is ignored. The alert type is the state itself, so a change
        // from bloqueada to error counts as a new problem.
        if (camara != null && CamaraMal.Contains(camara) && camaraDesde is DateTime cd && (ahora - cd).TotalMinutes >= minutos)
        {
            string tipo = camara;
            // Only error reaches the default arm, since the state was already checked against
            // CamaraMal.
            string tex = camara switch
            {
                "sin_imagen" => "la cámara no envía imagen",
                "descubierta" => "cámara descubierta pero sin credenciales",
                "bloqueada" => "cámara bloqueada por contraseña",
                _ => "la cámara no está recibiendo imagen"
            };
            return (tipo, $"{tex} (desde {camaraDesde:dd/MM HH:mm})");
        }
        return null;
    }

    /// <summary>
    /// True when the time of day that a.zonas.Ahora returns for the centre lies between desde and
    /// hasta, both inclusive. A window whose desde is later than hasta never matches, since no time
    /// can be at or after desde and also at or before hasta.
    /// </summary>
    private static bool DentroDeZonas(int? centro, ref Ventana a)
    {
        var now = a.zonas.Ahora(centro);
        return now.TimeOfDay >= a.desde && now.TimeOfDay <= a.hasta;
    }

    internal async Task<int> VigilarEmpresa(IServiceProvider sp, string empresa, string conn, DateTime ahora)
    {
        using var db = new SqlConnection(conn);
        // Companies without the attendance table are skipped with zero alerts.
        int? tabla = await db.ExecuteScalarAsync<int?>("SELECT CASE WHEN OBJECT_ID('dbo.Trabajadores_Asistencia','U') IS NULL THEN 0 ELSE 1 END;");
        if (tabla != 1) return 0;
        if (await RelojAsistencia.ObtenerValorAsync(db, "vigilancia_activa") != "1") return 0;
        // A missing or non-numeric value gives 60; other values are clamped to 5 through 1440, so
        // 2 becomes 5.
        int minutos = int.TryParse(await RelojAsistencia.ObtenerValorAsync(db, "vigilancia_minutos"), out var mins) ? Math.Clamp(mins, 5, 24 * 60) : 60;
        var zonas = new Ventana();
        // Window bounds fall back to 05:00 and 22:00 when missing or unparsable.
        zonas.desde = TimeSpan.TryParse(await RelojAsistencia.ObtenerValorAsync(db, "vigilancia_desde"), out var d1) ? d1 : new TimeSpan(5, 0, 0);
        zonas.hasta = TimeSpan.TryParse(await RelojAsistencia.ObtenerValorAsync(db, "vigilancia_hasta"), out var d2) ? d2 : new TimeSpan(22, 0, 0);
        zonas.zonas = await RelojAsistencia.LeerZonasAsync(db);

        // The inner join drops workers whose centre id has no matching centre row. AlertaTipo is
        // the type of the newest active alert, or null when the worker has none.
        var trabajadores = (await db.QueryAsync<TrabWatch>(@"SELECT t.Id, t.Nombre, c.Id AS CentroTrabajoId, c.Nombre AS Centro,
                                    (SELECT MAX(Fecha) FROM dbo.Trabajadores_Asistencia_Log WHERE TrabajadorId=t.Id) AS UltimoContacto,
                                    t.CamaraEstado, t.CamaraDesde,
                                    (SELECT TOP 1 Tipo FROM dbo.Trabajadores_Asistencia_Alertas WHERE TrabajadorId=t.Id AND Activa=1 ORDER BY Fecha DESC) AS AlertaTipo
                             FROM dbo.Trabajadores_Asistencia t JOIN dbo.CentrosTrabajo c ON c.Id=t.CentroTrabajoId
                             WHERE t.Activo=1;")).ToList();

        int emitidas = 0;
        foreach (var t in trabajadores)
        {
            var prob = Problema(ahora, t.UltimoContacto, t.CamaraEstado, t.CamaraDesde, minutos);
            if (prob == null)
            {
                // Recovery closes all of the worker's active alerts and sends a restored notice.
                // It runs before the window check, so recoveries are sent at any hour.
                if (t.AlertaTipo != null)
                {
                    await db.ExecuteAsync("UPDATE dbo.Trabajadores_Asistencia_Alertas SET Activa=0 WHERE TrabajadorId=@id AND Activa=1;", new { id = t.Id });
                    await EmitirAsync(sp, db, empresa, t, $"Restablecido: {t.Nombre} ({t.Centro ?? "-"}) vuelve a fichar con normalidad.", "Fichajes restablecidos");
                    emitidas++;
                }
                continue;
            }
            // Problems outside the configured hours are neither recorded nor sent; if the problem
            // persists, a later cycle inside the window raises it.
            if (!DentroDeZonas(t.CentroTrabajoId, ref zonas)) continue;
            if (t.AlertaTipo == prob.Value.Tipo) continue; // ya avisada de este problema

            // The new row becomes the newest active alert, which the next cycle compares against,
            // so the same problem is not sent twice. Older active rows stay active until a
            // recovery closes them all.
            await db.ExecuteAsync(@"INSERT INTO dbo.Trabajadores_Asistencia_Alertas (TrabajadorId,Fecha,Tipo,Activa)
                                    VALUES (@id,GETDATE(),@tp,1);", new { id = t.Id, tp = prob.Value.Tipo });
            await EmitirAsync(sp, db, empresa, t, $"Fichajes: {t.Nombre} ({t.Centro ?? "-"}): {prob.Value.Texto}.", "Alerta de fichajes");
            emitidas++;
        }
        return emitidas;
    }

    private async Task EmitirAsync(IServiceProvider sp, SqlConnection db, string empresa, TrabWatch t, string texto, string asunto)
    {
        // Recipients are compared case-insensitively, so an address that is in both the global
        // list and the centre list gets one e-mail.
        var dest = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
        string global = await RelojAsistencia.ObtenerValorAsync(db, "vigilancia_avisos_globales") ?? "";
        // The global list is split on commas, semicolons and spaces, and only pieces that contain
        // @ and have at most 320 characters are kept.
        foreach (var e in global.Split(new[] { ',', ';', ' ' }, StringSplitOptions.RemoveEmptyEntries))
            if (e.Contains('@') && e.Length <= 320) dest.Add(e.Trim());
        if (t.CentroTrabajoId.HasValue)
        {
            // Centre addresses are only trimmed before being added, with no length or @ test.
            var mails = await db.QueryAsync<string>("SELECT Email FROM dbo.CentrosTrabajo_Avisos WHERE CentroTrabajoId=@c;", new { c = t.CentroTrabajoId });
            foreach (var m in mails) dest.Add(m.Trim());
        }
        // E-mail is skipped when no ISystemMailRelay is registered. A failed send is logged and
        // the loop moves on to the next address.
        var sender = sp.GetService<ISystemMailRelay>();
        if (sender != null)
            foreach (var d in dest)
            {
                // The HTML body encodes the text and adds the send time; the unencoded text is
                // passed as a further argument.
                try { await sender.EnviarCorreoAsync(d, asunto, $"<p>{System.Net.WebUtility.HtmlEncode(texto)}</p><p style=\"color:#888;font-size:12px\">{DateTime.Now:dd/MM/yyyy HH:mm}. Mensaje automático.</p>", texto); }
                catch (Exception ex) { _log.LogWarning(ex, "No se pudo enviar el aviso de vigilancia por correo"); }
            }

        // Text messages go out only when this flag is exactly "1" and an IAsistenciaAvisos service
        // is registered.
        if (await RelojAsistencia.ObtenerValorAsync(db, "vigilancia_sms_activo") == "1")
        {
            var avisos = sp.GetService<IAsistenciaAvisos>();
            if (avisos != null)
            {
                string destinos = await RelojAsistencia.ObtenerValorAsync(db, "vigilancia_sms_destinos") ?? "";
                foreach (var des in destinos.Split(new[] { ',', ';', ' ' }, StringSplitOptions.RemoveEmptyEntries))
                {
                    // Everything but digits is stripped. For example, "+34600-123-456" keeps 11
                    // digits and is sent, while an entry with fewer than 10 digits is skipped.
                    var telefono = new string(des.Where(char.IsDigit).ToArray());
                    if (telefono.Length < 10) continue;
                    try { await avisos.EnviarTextoAsync(empresa, telefono, "[a]Enlace SuiteVision[b] " + texto); }
                    catch (Exception ex) { _log.LogWarning(ex, "No se pudo enviar el SMS de vigilancia"); }
                }
            }
        }

        // The count covers e-mail recipients only, including when no relay was registered to send
        // to them.
        _log.LogInformation("Aviso de vigilancia (empresa {Emp}, trabajador {Id}): {Texto}; {N} destinatarios de correo", empresa, t.Id, texto, dest.Count);
    }

    internal async Task<int> RetencionEmpresa(Microsoft.Extensions.Configuration.IConfiguration config, string empresa, string conn, DateTime ahora)
    {
        using var db = new SqlConnection(conn);
        int? tabla = await db.ExecuteScalarAsync<int?>("SELECT CASE WHEN OBJECT_ID('dbo.Trabajadores_Asistencia_Capturas','U') IS NULL THEN 0 ELSE 1 END;");
        if (tabla != 1) return 0;
        // A missing, non-numeric, zero or negative setting turns retention off; positive values
        // below 7 are raised to 7.
        if (!int.TryParse(await RelojAsistencia.ObtenerValorAsync(db, "retencion_dias"), out int dias) || dias <= 0) return 0;
        dias = Math.Max(dias, 7);
        string hoy = ahora.ToString("yyyy-MM-dd");
        // The day is saved before any deletion, so the pass runs once per calendar day even if
        // deletes fail. Captures that failed are still old enough to be picked up by the next
        // day's run.
        if (await RelojAsistencia.ObtenerValorAsync(db, "retencion_ultimo_dia") == hoy) return 0;
        await db.ExecuteAsync(@"IF EXISTS (SELECT 1 FROM dbo.Trabajadores_Asistencia_Config WHERE Clave='retencion_ultimo_dia')
                                    UPDATE dbo.Trabajadores_Asistencia_Config SET Valor=@v WHERE Clave='retencion_ultimo_dia'
                                ELSE
                                    INSERT INTO dbo.Trabajadores_Asistencia_Config (Clave,Valor) VALUES ('retencion_ultimo_dia',@v);", new { v = hoy });

        string raiz = Path.GetFullPath(RelojAsistencia.CarpetaCapturas(config, empresa));
        // Example: with dias 30 the cutoff is midnight 30 days before ahora's date, and only
        // captures strictly earlier than that midnight are selected.
        var capturas = (await db.QueryAsync<(long, string)>("SELECT Id, Ruta FROM dbo.Trabajadores_Asistencia_Capturas WHERE Fecha < @lim;",
            new { lim = ahora.Date.AddDays(-dias) })).ToList();

        int borradas = 0;
        foreach (var (id, ruta) in capturas)
        {
            try
            {
                // Each stored path is resolved against the company's capture folder. A path that
                // resolves outside that folder, such as one with .. segments or an absolute path,
                // is skipped and its row is kept.
                string completa = Path.GetFullPath(Path.Combine(raiz, ruta));
                if (!completa.StartsWith(Path.TrimEndingDirectorySeparator(raiz) + Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase)) continue;
                // The row is deleted even when the file is already gone, so missing files leave no
                // rows behind.
                if (File.Exists(completa)) File.Delete(completa);
                await db.ExecuteAsync("DELETE FROM dbo.Trabajadores_Asistencia_Capturas WHERE Id=@id;", new { id });
                borradas++;
            }
            catch (Exception ex) { _log.LogWarning(ex, "Retencion de asistencia: no se pudo borrar la captura {Id}", id); }
        }
        if (borradas > 0)
            _log.LogInformation("Retencion de asistencia (empresa {Emp}): {N} capturas de más de {Dias} días eliminadas", empresa, borradas, dias);
        return borradas;
    }

    /// <summary>
    /// Row shape for the monitoring query; property names match the column aliases so Dapper can
    /// map them.
    /// </summary>
    private sealed class TrabWatch
    {
        public int Id { get; set; }
        public string Nombre { get; set; } = "";
        public int? CentroTrabajoId { get; set; }
        public string? Centro { get; set; }
        public DateTime? UltimoContacto { get; set; }
        public string? CamaraEstado { get; set; }
        public DateTime? CamaraDesde { get; set; }
        public string? AlertaTipo { get; set; }
    }

    /// <summary>
    /// Holds the window bounds and the map read by LeerZonasAsync; it is built once per company and
    /// passed to DentroDeZonas by reference.
    /// </summary>
    private struct Ventana
    {
        public RelojAsistencia.Mapa zonas;
        public TimeSpan desde;
        public TimeSpan hasta;
    }
}
