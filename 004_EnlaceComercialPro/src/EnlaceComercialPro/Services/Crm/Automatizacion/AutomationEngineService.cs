/*
 * Runs stored automation rules when the caller reports a trigger event, and also lists, saves and
 * deletes those rules and reads their run log. EvaluarTriggerAsync loads the active rules for the
 * trigger type and filters them by optional previous and new values. It then checks each rule's
 * JSON conditions against the caller's context dictionary through EvaluarCondiciones and Comparar.
 * Matching rules go to EjecutarAccionesAsync, where Param and Interpolar fill {key} placeholders
 * from that same context. The private LogAsync records each SKIPPED, OK or ERROR outcome, and run
 * counters are updated only on success.
 */
using System.Text.Json;
using Dapper;
using EnlaceComercialPro.Models.Crm;
using EnlaceComercialPro.Services.Crm.Notificaciones;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Services.Crm.Automatizacion;

/// <summary>
/// Motor de automatizaciones. Evalúa triggers (por ejemplo, cambio de etapa)
/// y ejecuta las acciones configuradas: notificar, enviar email, iniciar cadencia.
/// </summary>
public class AutomationEngineService : IAutomationEngineService
{
    private readonly ICrmDbContext _db;
    private readonly INotificacionesService _notif;
    /// <summary>
    /// Optional dependency; when it is null, ENVIAR_EMAIL actions are skipped without any log
    /// entry.
    /// </summary>
    private readonly SmtpEmailService? _smtp;
    private readonly ILogger<AutomationEngineService> _logger;

    public AutomationEngineService(
        ICrmDbContext db,
        INotificacionesService notif,
        ILogger<AutomationEngineService> logger,
        SmtpEmailService? smtp = null)
    {
        _db = db;
        _notif = notif;
        _smtp = smtp;
        _logger = logger;
    }

    /// <summary>
    /// Returns how many rules finished their actions without an exception reaching the catch below.
    /// Email and cadence failures are caught inside EjecutarAccionesAsync, so those rules still
    /// count as executed.
    /// </summary>
    public async Task<int> EvaluarTriggerAsync(string triggerTipo, Dictionary<string, object?> contexto, string? valorAnterior = null, string? valorNuevo = null)
    {
        // This connection stays open for the whole loop, while actions and log writes open their
        // own connections.
        using var cn = _db.OpenConnection();
        // Traer todas las automatizaciones activas que coincidan con el trigger
        var autos = (await cn.QueryAsync(@"
                SELECT IdAutomatizacion, Nombre, Trigger_Tipo, Trigger_ValorAnt, Trigger_ValorNuevo,
                       Condiciones, Acciones
                FROM ECRMP_Automatizaciones
                WHERE Activa = 1 AND Trigger_Tipo = @t", new { t = triggerTipo })).ToList();

        int ejecutadas = 0;
        foreach (var a in autos)
        {
            var triggerAnt = (string?)a.Trigger_ValorAnt;
            var triggerNew = (string?)a.Trigger_ValorNuevo;
            // A blank stored value acts as a wildcard, and otherwise the value must match
            // case-insensitively. For example, stored "Nuevo" with valorAnterior "nuevo" passes,
            // but a null valorAnterior skips the rule with no log row.
            if (!string.IsNullOrWhiteSpace(triggerAnt) && !string.Equals(triggerAnt, valorAnterior, StringComparison.OrdinalIgnoreCase)) continue;
            if (!string.IsNullOrWhiteSpace(triggerNew) && !string.Equals(triggerNew, valorNuevo, StringComparison.OrdinalIgnoreCase)) continue;

            // Evaluar condiciones
            string? condicionesJson = (string?)a.Condiciones;
            // Only condition failures are logged as SKIPPED; rules dropped by the trigger-value
            // filter above leave no trace.
            if (!EvaluarCondiciones(condicionesJson, contexto))
            {
                await LogAsync((int)a.IdAutomatizacion, contexto, "SKIPPED", "Condiciones no cumplidas");
                continue;
            }

            // Ejecutar acciones
            try
            {
                await EjecutarAccionesAsync((int)a.IdAutomatizacion, (string?)a.Acciones, contexto);
                // The counter and UltimaEjecucion change only after every action has returned.
                await cn.ExecuteAsync(@"
                        UPDATE ECRMP_Automatizaciones
                           SET EjecucionesTotales = EjecucionesTotales + 1, UltimaEjecucion = GETDATE()
                         WHERE IdAutomatizacion = @id", new { id = (int)a.IdAutomatizacion });
                await LogAsync((int)a.IdAutomatizacion, contexto, "OK", "Ejecutada");
                ejecutadas++;
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "Automatización {Id} falló", (int)a.IdAutomatizacion);
                await LogAsync((int)a.IdAutomatizacion, contexto, "ERROR", ex.Message);
            }
        }
        return ejecutadas;
    }

    /// <summary>
    /// All conditions must hold. Blank JSON, a null list or an empty list passes. A missing context
    /// key fails, and so does malformed JSON, through the catch. Context values are compared as
    /// text, with null turned into "".
    /// </summary>
    private static bool EvaluarCondiciones(string? json, Dictionary<string, object?> ctx)
    {
        if (string.IsNullOrWhiteSpace(json)) return true;
        try
        {
            var conds = JsonSerializer.Deserialize<List<CondicionDto>>(json);
            if (conds == null || conds.Count == 0) return true;
            foreach(var c in conds)
            {
                if (!ctx.TryGetValue(c.Campo ?? "", out var v)) return false;
                var sVal = v?.ToString() ?? "";
                // A missing Operador defaults to "=" and a missing Valor to "".
                if (!Comparar(sVal, c.Operador ?? "=", c.Valor ?? "")) return false;
            }
            return true;
        }
        catch { return false; }
    }

    /// <summary>
    /// Numeric operators parse both sides with decimal.TryParse under the current culture, and any
    /// unparsable side yields false. For example, "1500" &gt; "1000" is true, but "abc" &gt; "1" is
    /// false. Unknown operators are false.
    /// </summary>
    private static bool Comparar(string a, string op, string b) => op switch
    {
        "=" => string.Equals(a, b, StringComparison.OrdinalIgnoreCase),
        "!=" => !string.Equals(a, b, StringComparison.OrdinalIgnoreCase),
        ">" => decimal.TryParse(a, out var da) && decimal.TryParse(b, out var db) && da > db,
        ">=" => decimal.TryParse(a, out var dA) && decimal.TryParse(b, out var dB) && dA >= dB,
        "<" => decimal.TryParse(a, out var dc) && decimal.TryParse(b, out var dd) && dc < dd,
        "<=" => decimal.TryParse(a, out var de) && decimal.TryParse(b, out var df) && de <= df,
        "contiene" => a.IndexOf(b, StringComparison.OrdinalIgnoreCase) >= 0,
        "empieza" => a.StartsWith(b, StringComparison.OrdinalIgnoreCase),
        _ => false
    };

    private async Task EjecutarAccionesAsync(int idAuto, string? json, Dictionary<string, object?> ctx)
    {
        if (string.IsNullOrWhiteSpace(json)) return;
        // Malformed action JSON throws out to EvaluarTriggerAsync, so the rule is logged as ERROR
        // and its counter is not incremented.
        var accs = JsonSerializer.Deserialize<List<AccionDto>>(json);
        if (accs == null) return;

        foreach (var a in accs)
        {
            // Types match case-insensitively, and a null Tipo falls through to default.
            switch (a.Tipo?.ToUpperInvariant())
            {
                case "NOTIFICAR_USUARIO":
                    // Not wrapped in try, so an exception here stops the remaining actions and
                    // marks the whole rule ERROR.
                    await _notif.EnviarAsync(
                        Param(a, "usuario", ctx, ""),
                        "AUTOMATIZACION",
                        Param(a, "titulo", ctx, "Automatización"),
                        Param(a, "mensaje", ctx, ""),
                        Param(a, "url", ctx, ""),
                        Param(a, "severidad", ctx, "INFO"));
                    break;

                case "ENVIAR_EMAIL":
                    // Usa SmtpEmailService si está disponible
                    if (_smtp != null)
                    {
                        try
                        {
                            // The first active account in the returned order is used. With no
                            // active account, or a blank "para", nothing is sent and nothing is
                            // logged.
                            var accs2 = await _smtp.GetAccountsAsync();
                            var acc = accs2.FirstOrDefault(x => x.IsActive);
                            if (acc != null)
                            {
                                var to = Param(a, "para", ctx, "");
                                // Param has already interpolated the text, so this second pass
                                // also replaces placeholders that appeared inside substituted
                                // context values.
                                var subj = Interpolar(Param(a, "asunto", ctx, ""), ctx);
                                var html = Interpolar(Param(a, "html", ctx, ""), ctx);
                                if (!string.IsNullOrWhiteSpace(to))
                                    await _smtp.SendEmailAsync(acc.AccountId, to, subj, "", html);
                            }
                        }
                        catch (Exception ex2) { _logger.LogWarning(ex2, "Acción ENVIAR_EMAIL falló"); }
                    }
                    break;

                case "INICIAR_CADENCIA":
                    try
                    {
                        // int.Parse throws on text that is not an integer; the catch logs a
                        // warning and the rule still counts as executed. The prospect id comes
                        // from the context, not from the action's params. A missing value becomes
                        // "0", so no insert is made.
                        int idCad = int.Parse(Param(a, "idCadencia", ctx, "0"));
                        int idPros = int.Parse((ctx.GetValueOrDefault("idProspecto")?.ToString() ?? "0"));
                        if (idCad > 0 && idPros > 0)
                        {
                            using var cn = _db.OpenConnection();
                            await cn.ExecuteAsync(@"
                                    INSERT INTO ECRMP_CadenciasInscripciones (IdCadencia, IdProspecto)
                                    VALUES (@c, @p)", new { c = idCad, p = idPros });
                        }
                    }
                    catch (Exception ex3) { _logger.LogWarning(ex3, "Acción INICIAR_CADENCIA falló"); }
                    break;

                default:
                    _logger.LogInformation("Acción no soportada: {Tipo}", a.Tipo);
                    break;
            }
        }
    }

    /// <summary>
    /// The fallback is returned only when the key is absent or null, while a present empty value
    /// yields "". With System.Text.Json each value arrives as a JsonElement, whose ToString gives a
    /// string's text or a number's raw JSON.
    /// </summary>
    private static string Param(AccionDto a, string key, Dictionary<string, object?> ctx, string fallback = "")
    {
        if (a.Params != null && a.Params.TryGetValue(key, out var v) && v != null)
            return Interpolar(v.ToString() ?? "", ctx);
        return fallback;
    }

    /// <summary>
    /// Replaces each "{key}" with the context value's text, and null becomes "". Placeholders
    /// without a matching key stay as written. For example, "Hola {nombre}" with nombre="Ana" gives
    /// "Hola Ana".
    /// </summary>
    private static string Interpolar(string template, Dictionary<string, object?> ctx)
    {
        if (string.IsNullOrEmpty(template)) return "";
        foreach (var kv in ctx)
            template = template.Replace("{" + kv.Key + "}", kv.Value?.ToString() ?? "");
        return template;
    }

    /// <summary>
    /// Shares its name with the public log reader and is told apart by its parameters. Errors are
    /// swallowed so that a failed log write never interrupts trigger evaluation. EntidadId is
    /// stored as null unless the context's "entidadId" parses as an int.
    /// </summary>
    private async Task LogAsync(int idAuto, Dictionary<string, object?> ctx, string estado, string msg)
    {
        try
        {
            using var cn = _db.OpenConnection();
            var entidadTipo = ctx.GetValueOrDefault("entidadTipo")?.ToString();
            int? entidadId = null; if (ctx.TryGetValue("entidadId", out var eid) && int.TryParse(eid?.ToString(), out var ei)) entidadId = ei;
            await cn.ExecuteAsync(@"
                    INSERT INTO ECRMP_AutomatizacionesLog (IdAutomatizacion, EntidadTipo, EntidadId, Estado, Mensaje)
                    VALUES (@id, @et, @ei, @e, @m)",
                new { id = idAuto, et = entidadTipo, ei = entidadId, e = estado, m = msg });
        }
        catch { /* log silencioso */ }
    }

    // ------------------------------------------------------------------
    // CRUD
    // ------------------------------------------------------------------
    public async Task<IEnumerable<AutomatizacionDto>> ListarAsync()
    {
        using var cn = _db.OpenConnection();
        // Active rules come first, newest first within each group.
        return await cn.QueryAsync<AutomatizacionDto>(@"
                SELECT IdAutomatizacion, Nombre, Descripcion, Trigger_Tipo, Trigger_ValorAnt, Trigger_ValorNuevo,
                       Condiciones, Acciones, Activa, EjecucionesTotales, UltimaEjecucion, FechaCreacion
                FROM ECRMP_Automatizaciones
                ORDER BY Activa DESC, FechaCreacion DESC");
    }

    /// <summary>
    /// An id greater than 0 means update, and the same id is returned even if no row matched.
    /// Otherwise the row is inserted and the new identity is read back through OUTPUT INSERTED.
    /// EjecucionesTotales and UltimaEjecucion are never written here.
    /// </summary>
    public async Task<int> GuardarAsync(AutomatizacionDto req)
    {
        using var cn = _db.OpenConnection();
        if (req.IdAutomatizacion > 0)
        {
            await cn.ExecuteAsync(@"
                    UPDATE ECRMP_Automatizaciones SET
                        Nombre = @Nombre, Descripcion = @Descripcion, Trigger_Tipo = @Trigger_Tipo,
                        Trigger_ValorAnt = @Trigger_ValorAnt, Trigger_ValorNuevo = @Trigger_ValorNuevo,
                        Condiciones = @Condiciones, Acciones = @Acciones, Activa = @Activa
                    WHERE IdAutomatizacion = @IdAutomatizacion", req);
            return req.IdAutomatizacion;
        }
        return await cn.ExecuteScalarAsync<int>(@"
                INSERT INTO ECRMP_Automatizaciones
                    (Nombre, Descripcion, Trigger_Tipo, Trigger_ValorAnt, Trigger_ValorNuevo,
                     Condiciones, Acciones, Activa)
                OUTPUT INSERTED.IdAutomatizacion
                VALUES (@Nombre, @Descripcion, @Trigger_Tipo, @Trigger_ValorAnt, @Trigger_ValorNuevo,
                        @Condiciones, @Acciones, @Activa)", req);
    }

    public async Task EliminarAsync(int id)
    {
        using var cn = _db.OpenConnection();
        // Log rows are deleted before the rule so that none remain for a removed id. The two
        // deletes are not in a transaction, so if the second fails the log is already gone.
        await cn.ExecuteAsync("DELETE FROM ECRMP_AutomatizacionesLog WHERE IdAutomatizacion = @id", new { id });
        await cn.ExecuteAsync("DELETE FROM ECRMP_Automatizaciones WHERE IdAutomatizacion = @id", new { id });
    }

    /// <summary>
    /// Returns at most limit rows, newest first.
    /// </summary>
    public async Task<IEnumerable<AutomatizacionLogDto>> LogAsync(int idAutomatizacion, int limit)
    {
        using var cn = _db.OpenConnection();
        return await cn.QueryAsync<AutomatizacionLogDto>(@"
                SELECT TOP (@lim) IdLog, IdAutomatizacion, EntidadTipo, EntidadId, Estado, Mensaje, Fecha
                FROM ECRMP_AutomatizacionesLog
                WHERE IdAutomatizacion = @id
                ORDER BY Fecha DESC", new { id = idAutomatizacion, lim = limit });
    }

    // ------------------------------------------------------------------
    // DTOs internos
    // ------------------------------------------------------------------
    private sealed class CondicionDto
    {
        /// <summary>
        /// Bound from the Condiciones JSON; with default System.Text.Json options the property
        /// names must match case-sensitively.
        /// </summary>
        public string? Campo { get; set; }
        public string? Operador { get; set; }
        public string? Valor { get; set; }
    }

    private sealed class AccionDto
    {
        public string? Tipo { get; set; }
        /// <summary>
        /// Keyed by parameter names such as "usuario", "para" or "idCadencia", read through Param.
        /// </summary>
        public Dictionary<string, object?>? Params { get; set; }
    }
}
