/*
 * Enrolls prospects in follow-up sequences, cancels the ones whose contacts replied by e-mail, and
 * runs each due step, on a fixed timer. ExecuteAsync wakes every five minutes and calls
 * ProcesarCicloAsync only inside the working window. ProcesarCicloAsync opens one connection and
 * passes it to every helper, so all queries in a cycle share it. For each pending enrollment it
 * finds the next step by Orden and checks that DiasOffset days have passed since enrollment. It
 * then claims the step with a guarded UPDATE before EjecutarPasoAsync sends a WhatsApp or an
 * e-mail or records an activity through RegistrarActividadAsync.
 */
using EnlaceComercialPro.Services.Crm;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Dapper;
using EnlaceComercialPro.Modulos.Crm.Servicios.Outbox;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Modulos.Soporte.Servicios;
using EnlaceComercialPro.Services;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Hosting;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Cadencias
{
    /// <summary>
    /// BackgroundService que avanza las inscripciones activas de cadencias. Cada ciclo:
    /// 1. Inscribe prospectos nuevos en la cadencia de su etapa comercial.
    /// 2. Cancela las inscripciones de prospectos que respondieron por correo después de inscribirse.
    /// 3. Procesa pasos cuyo tiempo ya llegó: ejecuta la acción, avanza, o cierra al terminar la cadencia.
    ///
    /// Sólo corre de lunes a sábado dentro del horario laboral.
    /// </summary>
    public class CadenciaProcessorService : BackgroundService
    {
        private readonly ILogger<CadenciaProcessorService> _log;
        /// <summary>
        /// The hosted service lives for the whole application, so scoped services such as the CRM
        /// context are resolved from a fresh scope each cycle rather than injected.
        /// </summary>
        private readonly IServiceScopeFactory _scopes;

        public CadenciaProcessorService(ILogger<CadenciaProcessorService> logger, IServiceScopeFactory scopes)
        {
            _log = logger;
            _scopes = scopes;
        }

        protected override async Task ExecuteAsync(CancellationToken stoppingToken)
        {
            _log.LogInformation("=== CadenciaProcessorService - Iniciando ===");

            // The first cycle waits 20 seconds after start; a stop request during this wait ends
            // the service without running any cycle.
            try { await Task.Delay(TimeSpan.FromSeconds(20), stoppingToken); } catch (OperationCanceledException) { return; }

            while (!stoppingToken.IsCancellationRequested)
            {
                try
                {
                    // This scope only serves the HayConexionCrm check; ProcesarCicloAsync creates
                    // its own scope and connection.
                    using var scope = _scopes.CreateScope();
                    var ctx = scope.ServiceProvider.GetRequiredService<ICrmDbContext>();
                    // Local server time decides the window: Monday to Saturday, from 9:00 up to
                    // 20:59, so a tick at 21:00 or on any Sunday does nothing.
                    var now = DateTime.Now;
                    var rangoEjecucion = now.DayOfWeek != DayOfWeek.Sunday
                                         && now.Hour >= 9 && now.Hour < 21;

                    if (rangoEjecucion && ctx.HayConexionCrm)
                        await ProcesarCicloAsync(stoppingToken);
                }
                catch (OperationCanceledException) { break; }
                catch (Exception ex)
                {
                    // Any other failure is logged and the loop keeps going, so one bad cycle never
                    // stops the service.
                    _log.LogError(ex, "Error en ciclo de cadencias");
                }

                // The five minute pause comes after the cycle's work, so cycles start five minutes
                // plus processing time apart.
                try { await Task.Delay(TimeSpan.FromMinutes(5), stoppingToken); } catch (OperationCanceledException) { break; }
            }
        }

        private async Task ProcesarCicloAsync(CancellationToken ct)
        {
            using var scope = _scopes.CreateScope();
            var ctx = scope.ServiceProvider.GetRequiredService<ICrmDbContext>();
            using var c = ctx.OpenConnection();

            // A result of 0 from this function skips the whole cycle, enrollment and cancellation
            // included.
            if (await c.ExecuteScalarAsync<int>("SELECT dbo.UFN_RebackfillProspectosCatalogo()") == 0)
            {
                _log.LogDebug("Cadencias: catálogo no disponible, ciclo omitido");
                return;
            }

            // Failures while enrolling or cancelling are only logged as a warning; step processing
            // below still runs in the same cycle.
            try
            {
                // ── 1) Inscribir nuevos prospectos ─────────────────────────────────
                var inscripcionDisponible = await c.ExecuteScalarAsync<int>(
                    "SELECT CASE WHEN OBJECT_ID('dbo.SP_CADENCIA_INSCRIBIR_NUEVOS', 'P') IS NOT NULL THEN 1 ELSE 0 END");
                // The enrollment procedure is executed only when it exists in the database.
                if (inscripcionDisponible == 1)
                {
                    // The logged count is the affected-row total Dapper reports for the procedure
                    // call.
                    var inscritos = await c.ExecuteAsync("EXEC dbo.SP_CADENCIA_INSCRIBIR_NUEVOS");
                    if (inscritos > 0) _log.LogInformation("Cadencias: {N} prospectos inscritos", inscritos);
                }

                // ── Pre-cargar última respuesta por prospecto (en lote, no por paso) ──
                var prospectos = (await c.QueryAsync<(int Id, string? Correo, DateTime InscritoEn)>(@"
                    SELECT p.IdProspecto AS Id,
                           CASE WHEN p.IdContacto IS NOT NULL THEN (SELECT TOP 1 Email FROM Contacto WHERE IdContacto = p.IdContacto) ELSE p.Correo END AS Correo,
                           COALESCE(i.InscritoEn, DATEADD(DAY, -1, SYSUTCDATETIME())) AS InscritoEn
                      FROM Prospecto p
                      LEFT JOIN dbo.CADENCIA_Inscripcion i
                        ON i.IdProspecto = p.IdProspecto AND i.Estatus = 'EN_CURSO'
                     WHERE p.IdCadencia IS NOT NULL")).ToList();

                if (prospectos.Count > 0)
                {
                    // All addresses go to the lookup in one call, nulls included, instead of one
                    // query per step; the result maps an address to its latest received mail.
                    var ultimo = await scope.ServiceProvider.GetRequiredService<ISoporteConsultasService>()
                        .UltimoCorreoRecibidoPorRemitenteAsync(prospectos.Select(x => x.Correo).ToList());

                    // A prospect counts as replied only when the latest received mail is later
                    // than InscritoEn: enrolled on Monday with a mail on Tuesday is cancelled, a
                    // mail from the previous week is not. Prospects without an EN_CURSO enrollment
                    // take one day ago as InscritoEn, but the UPDATE below finds no EN_CURSO row
                    // for them.
                    var respondidos = prospectos
                        .Where(x => x.Correo != null && ultimo.TryGetValue(x.Correo, out var dt) && dt > x.InscritoEn)
                        .Select(x => x.Id)
                        .ToArray();

                    // Cancelar inscripciones de quienes ya respondieron
                    int cancelados = 0;
                    // Ids are sent in chunks of 500 so each IN list expanded by Dapper stays
                    // bounded; the Estatus filter makes repeated cancellation of the same prospect
                    // a no-op.
                    foreach (var batch in respondidos.Chunk(500))
                    {
                        cancelados += await c.ExecuteAsync(@"
                            UPDATE dbo.CADENCIA_Inscripcion
                               SET Estatus = 'CANCELADA',
                                   MotivoCancelacion = 'RESPONDIO_EMAIL',
                                   TerminadoEn = SYSUTCDATETIME()
                             WHERE IdProspecto IN @ids AND Estatus = 'EN_CURSO'",
                            new { ids = batch });
                    }
                    if (cancelados > 0)
                        _log.LogInformation("Cadencias: {N} prospectos cancelados por respuesta", cancelados);
                }
            }
            catch (Exception ex)
            {
                _log.LogWarning(ex, "Error inscribiendo o cancelando prospectos de cadencias");
            }

            // ── 2) Procesar pasos pendientes ───────────────────────────────────
            var pendientes = (await c.QueryAsync<dynamic>(
                "EXEC dbo.SP_CADENCIA_OBTENER_PASOS_PENDIENTES")).ToList();

            if (pendientes.Count == 0)
            {
                _log.LogDebug("Cadencias: sin pasos pendientes");
                return;
            }

            // GetService returns null when a service is not registered; EjecutarPasoAsync checks
            // each one and falls back to recording an activity.
            var outbox  = scope.ServiceProvider.GetService<IOutboxService>();
            var notif   = scope.ServiceProvider.GetService<INotificacionesService>();
            var wa      = scope.ServiceProvider.GetService<IWhatsAppService>();
            // Steps are loaded once per sequence and cycle, so enrollments in the same sequence
            // share one query.
            var cache   = new Dictionary<int, List<PasoCadencia>>();

            int procesados = 0;

            foreach (var item in pendientes)
            {
                // On stop, the remaining pending rows are left for a later cycle.
                if (ct.IsCancellationRequested) break;
                try
                {
                    // These casts throw if the column is null; the per-item catch logs it and
                    // moves on to the next enrollment.
                    int idInscripcion    = (int)item.IdInscripcion;
                    int idCadencia       = (int)item.IdCadencia;
                    int idProspecto      = (int)item.IdProspecto;
                    DateTime inscritoEn  = (DateTime)item.InscritoEn;
                    int pasosEjecutados  = (int)item.PasosEjecutados;
                    // The as string casts give null for missing values, which the step code treats
                    // as blank.
                    string? correo       = item.Correo as string;
                    string? asignado     = item.Asignado as string;
                    string? telefono     = item.Telefono as string;
                    string? nombre       = item.Nombre as string;
                    string? empresa      = item.Empresa as string;

                    if (!cache.TryGetValue(idCadencia, out var pasos))
                    {
                        pasos = (await c.QueryAsync<PasoCadencia>(@"
                            SELECT Orden, DiasOffset, TipoAccion, Asunto, Cuerpo
                              FROM dbo.CADENCIA_Paso
                             WHERE IdCadencia = @c
                             ORDER BY Orden",
                            new { c = idCadencia })).ToList();
                        cache[idCadencia] = pasos;
                    }

                    // Convert.ToInt32 accepts whatever numeric type the procedure returns for
                    // UltimoOrdenPaso.
                    int? ultOrden = item.UltimoOrdenPaso == null ? null : Convert.ToInt32(item.UltimoOrdenPaso);
                    // Without a stored last order, it is derived from the count of executed steps:
                    // with PasosEjecutados 2 and orders 10, 20, 30 it takes pasos[1], so ultOrden
                    // is 20 and the next step is 30. Math.Min keeps the index in range when the
                    // count exceeds the step list.
                    if (!ultOrden.HasValue && pasosEjecutados > 0 && pasos.Count > 0)
                        ultOrden = pasos[Math.Min(pasosEjecutados, pasos.Count) - 1].Orden;

                    // With no last order, the first step in Orden is chosen; otherwise the first
                    // one with a greater Orden.
                    var paso = pasos.FirstOrDefault(px => !ultOrden.HasValue || px.Orden > ultOrden.Value);
                    if (paso == null)
                    {
                        // When no step follows, the enrollment is closed through
                        // CancelarPorConversionAsync and nothing is sent.
                        await CancelarPorConversionAsync(c, idInscripcion);
                        continue;
                    }

                    // Offsets count from enrollment, not from the previous step: enrolled Monday
                    // 10:00 with DiasOffset 3 is due Thursday 10:00. A step not yet due is skipped
                    // and checked again next cycle.
                    var vence = inscritoEn.AddDays(paso.DiasOffset);
                    if (vence > DateTime.UtcNow)
                        continue;

                    // ── Reclamar el paso (avance optimista) ──
                    int nuevo = pasosEjecutados + 1;
                    // Delay up to five minutes is stored as 0; a step run 90 minutes after it was
                    // due stores 90. The cap keeps the cast inside int.
                    int atraso = 0;
                    var demora = DateTime.UtcNow - vence;
                    if (demora > TimeSpan.FromMinutes(5))
                        atraso = (int)Math.Min(demora.TotalMinutes, int.MaxValue);

                    // The step is claimed before it runs: the UPDATE succeeds only while
                    // PasosEjecutados still equals the value read and the enrollment is EN_CURSO,
                    // so a concurrent run or a cancellation earlier in this cycle leaves 0 rows.
                    var reclamado = await c.ExecuteAsync(@"
                        UPDATE dbo.CADENCIA_Inscripcion
                           SET PasosEjecutados = @n,
                               UltimoOrdenPaso = @orden,
                               UltimoPasoEn    = SYSUTCDATETIME(),
                               MinutosAtraso   = @atraso
                         WHERE IdInscripcion = @id
                           AND PasosEjecutados = @ejec
                           AND Estatus = 'EN_CURSO'",
                        new { n = nuevo, orden = paso.Orden, id = idInscripcion, ejec = pasosEjecutados, atraso });
                    // A failed claim means the step belongs to someone else or the enrollment
                    // ended, so it is not executed. If the action below throws, the claim is
                    // already stored and the next cycle moves on to the following step.
                    if (reclamado == 0)
                        continue;

                    // ── Ejecutar la acción del paso ──
                    await EjecutarPasoAsync(c, outbox, notif, wa, idProspecto, correo, asignado, telefono, paso, nombre, empresa);

                    // ── Cerrar la inscripción si era el último paso ──
                    if (!pasos.Any(px => px.Orden > paso.Orden))
                    {
                        // When no step has a greater Orden, the enrollment is marked COMPLETADA
                        // right after the last action.
                        await c.ExecuteAsync(@"
                            UPDATE dbo.CADENCIA_Inscripcion
                               SET Estatus     = 'COMPLETADA',
                                   TerminadoEn = SYSUTCDATETIME()
                             WHERE IdInscripcion = @id",
                            new { id = idInscripcion });
                    }

                    procesados++;
                }
                catch (Exception ex)
                {
                    // The nullable cast lets the log entry be written even when IdInscripcion
                    // could not be read as int.
                    _log.LogError(ex, "Error procesando paso de cadencia IdInscripcion={IdInscripcion}", (int?)item.IdInscripcion);
                }
            }

            if (procesados > 0)
                _log.LogInformation("Cadencias: {N} pasos procesados", procesados);
        }

        // ══════════════════════════════════════════════════════════════════════
        //  HELPERS
        // ══════════════════════════════════════════════════════════════════════

        private class PasoCadencia
        {
            /// <summary>
            /// Dapper fills these properties by column name; the query keeps the list in ascending
            /// Orden, which the next-step lookup and the last-step check rely on.
            /// </summary>
            public int Orden { get; set; }
            public int DiasOffset { get; set; }
            public string? TipoAccion { get; set; }
            public string? Asunto { get; set; }
            public string? Cuerpo { get; set; }
        }

        private async Task EjecutarPasoAsync(
            System.Data.IDbConnection c,
            IOutboxService? outbox,
            INotificacionesService? notif,
            IWhatsAppService? wa,
            int idProspecto,
            string? correo,
            string? asignado,
            string? telefono,
            PasoCadencia paso,
            string? nombre = null,
            string? empresa = null)
        {
            // ── Expandir variables → placeholders en la plantilla ──
            var ctx = new Dictionary<string, string?>(StringComparer.OrdinalIgnoreCase) {
                ["nombre"]           = nombre,
                ["nombre_corto"]     = string.IsNullOrWhiteSpace(nombre) ? null : nombre.Trim().Split(' ', StringSplitOptions.None)[0],
                ["empresa"]          = empresa,
                ["correo"]           = correo,
                ["telefono"]         = telefono,
                ["asignado"]         = asignado,
                ["fecha_inscripcion"]= DateTime.Now.ToString("dd/MM/yyyy"),
            };

            // A blank subject becomes NOTA before rendering, so every activity and message has a
            // subject.
            string asunto = RenderTemplate(string.IsNullOrWhiteSpace(paso.Asunto) ? "NOTA" : paso.Asunto, ctx);
            string mensaje = RenderTemplate(paso.Cuerpo ?? "", ctx);

            // Action types are compared in upper case, so tarea and TAREA behave the same.
            string tipo = (paso.TipoAccion ?? "").ToUpperInvariant();

            if (tipo == "WA_PLANTILLA")
            {
                // For WhatsApp templates, Asunto holds the template name and Cuerpo the
                // parameters; neither goes through RenderTemplate.
                string plantilla = (paso.Asunto ?? "").Trim();
                string parametros = string.IsNullOrWhiteSpace(paso.Cuerpo) ? "(sin cuerpo)" : paso.Cuerpo.Trim();
                bool enviado = false;

                // ── Supresión: si ya está en dictaminación por WA, no se manda plantilla ──
                if (await SectorTieneWaDictaminacionAsync(c, telefono))
                {
                    await RegistrarActividadAsync(c, idProspecto, "WA",
                        "WA_REC: [suprimido - ya dictaminación WA por INF/I-A]",
                        $"[Suprimido: ya tiene WA por INF o I-A] Plantilla: {plantilla}.", asignado);
                }
                else
                {
                    // A send is tried only with a phone number, the WhatsApp service and a
                    // template name; otherwise enviado stays false and the failure activity is
                    // recorded.
                    if (!string.IsNullOrWhiteSpace(telefono) && wa != null && !string.IsNullOrWhiteSpace(plantilla))
                    {
                        try
                        {
                            enviado = await wa.SendTemplateMessageAsync(telefono!, plantilla, parametros);
                        }
                        catch (Exception ex) { _log.LogWarning(ex, "Error enviando WA template {T} a {Tel}", plantilla, telefono); }
                    }

                    // A successful send records no activity here; only suppression or failure
                    // does.
                    if (!enviado)
                        await RegistrarActividadAsync(c, idProspecto, "WA",
                            $"No enviado: {(string.IsNullOrWhiteSpace(paso.Asunto) ? "(sin plantilla)" : paso.Asunto)}",
                            "No se pudo enviar la plantilla de WhatsApp.", asignado);
                }
            }
            else if (tipo == "WHATSAPP")
            {
                // Plain WhatsApp text uses the rendered body, or the subject when the body is
                // blank.
                string texto = string.IsNullOrWhiteSpace(mensaje) ? asunto : mensaje;
                bool enviado = false;

                // ── Supresión: si ya está en dictaminación por WA, no se manda texto ──
                if (await SectorTieneWaDictaminacionAsync(c, telefono))
                {
                    await RegistrarActividadAsync(c, idProspecto, "WA",
                        "WA_REC: [suprimido - ya dictaminación WA por INF/I-A]",
                        $"[Suprimido: ya tiene WA por INF o I-A]\n\n{texto}", asignado);
                }
                else
                {
                    if (!string.IsNullOrWhiteSpace(telefono) && wa != null)
                    {
                        try
                        {
                            enviado = await wa.SendTextMessageAsync(telefono!, texto);
                        }
                        catch (Exception ex) { _log.LogWarning(ex, "Error enviando WA a {Tel}", telefono); }
                    }

                    // The failure activity keeps the rendered body, which may be empty even when
                    // the subject was sent as text.
                    if (!enviado)
                        await RegistrarActividadAsync(c, idProspecto, "WA",
                            $"No enviado: {asunto}", $"WhatsApp no enviado.\n\n{mensaje}", asignado);
                }
            }
            else if (tipo == "EMAIL")
            {
                // The e-mail is queued under SISTEMA with PermiteBaja set; no activity is recorded
                // here when queuing happens.
                if (!string.IsNullOrWhiteSpace(correo) && outbox != null)
                {
                    await outbox.EncolarEmailAsync(new EncolarEmailRequest
                    {
                        Destinatario  = correo!,
                        Asunto        = asunto,
                        CuerpoTexto   = mensaje,
                        IdProspecto   = idProspecto,
                        PermiteBaja   = true
                    }, "SISTEMA");
                }
                else
                {
                    await RegistrarActividadAsync(c, idProspecto, "EMAIL",
                        $"No enviado: {asunto}",
                        $"Correo no enviado (sin correo o sin servicio de envío).\n\n{mensaje}", asignado);
                }
            }
            else if (tipo == "TAREA")
            {
                // Tasks and calls are not carried out; they become activities for the assignee.
                await RegistrarActividadAsync(c, idProspecto, "TAREA", asunto, mensaje, asignado);
            }
            else if (tipo == "LLAMADA")
            {
                await RegistrarActividadAsync(c, idProspecto, "LLAMADA", asunto, mensaje, asignado);
            }
            else if (tipo == "NOTIFICACION")
            {
                // ── Campanita (operador) ──
                if (!string.IsNullOrWhiteSpace(asignado) && notif != null)
                    await notif.EnviarAsync(asignado, "crm", asunto, mensaje, null, "Generica", "Comercial", idProspecto);
                else
                    await RegistrarActividadAsync(c, idProspecto, "NOTA", asunto, mensaje, asignado);
            }
            else
            {
                // Unknown or blank action types, and notifications without an assignee or a
                // notification service, are stored as NOTA activities.
                await RegistrarActividadAsync(c, idProspecto, "NOTA", asunto, mensaje, asignado);
            }
        }

        private static string RenderTemplate(string template, Dictionary<string, string?> ctx)
        {
            // Templates without any opening brace are returned as they are, with no replacement.
            if (string.IsNullOrEmpty(template) || template.IndexOf("{", StringComparison.Ordinal) < 0)
                return template ?? "";
            // Each key is replaced in both {{key}} and {key} forms, double braces first so
            // {{nombre}} does not end as a value wrapped in braces; with nombre Ana López, Hola
            // {{nombre_corto}} becomes Hola Ana. Replace is case-sensitive, so {Nombre} stays as
            // written, and null values become empty.
            foreach (var kv in ctx)
            {
                string v = kv.Value ?? "";
                template = template
                    .Replace("{{" + kv.Key + "}}", v)
                    .Replace("{" + kv.Key + "}", v);
            }
            return template;
        }

        /// <summary>True si el teléfono del prospecto ya tiene dictaminación reciente por WA.
        /// Compara los 10 últimos dígitos del teléfono. Si el teléfono no tiene al menos
        /// 10 dígitos, no suprime; si la consulta falla, suprime.</summary>
        private static async Task<bool> SectorTieneWaDictaminacionAsync(
            System.Data.IDbConnection c, string? telefono)
        {
            // Formatting is dropped and only digits are kept, so +52 (55) 1234-5678 gives
            // 525512345678 and the last ten are 5512345678.
            var soloDigitos = new string((telefono ?? "").Where(char.IsDigit).ToArray());
            // Numbers with fewer than ten digits never suppress a message and are not looked up.
            if (soloDigitos.Length < 10) return false;
            var ultimos10 = soloDigitos.Substring(soloDigitos.Length - 10);
            try
            {
                var resultado = await c.ExecuteScalarAsync<int>(
                    "SELECT dbo.SECTOR_TieneWaDictaminacionReciente(@l)",
                    new { l = ultimos10 });
                return resultado > 0;
            }
            catch
            {
                // Any failure of the lookup counts as suppressed, so a message is withheld rather
                // than sent.
                return true;
            }
        }

        /// <summary>Inserta una fila en TB_Actividad con el caller conectado.</summary>
        private static async Task RegistrarActividadAsync(
            System.Data.IDbConnection c, int idProspecto,
            string tipo, string? asunto, string? notas, string? asignado)
        {
            // Activities without an assignee are recorded under SISTEMA.
            await c.ExecuteAsync(
                "EXEC dbo.SP_ACTIVIDAD_Insertar @IdProspecto=@ip, @Tipo=@tipo, " +
                "@Asunto=@asunto, @Notas=@notas, @Asignado=@creado",
                new {
                    ip = idProspecto, tipo,
                    asunto, notas,
                    creado = string.IsNullOrWhiteSpace(asignado) ? "SISTEMA" : asignado
                });
        }

        private static async Task CancelarPorConversionAsync(
            System.Data.IDbConnection c, int idInscripcion)
        {
            // Unlike the step claim, this UPDATE has no status condition and overwrites whatever
            // state the enrollment has.
            await c.ExecuteAsync(@"
                UPDATE dbo.CADENCIA_Inscripcion
                   SET Estatus           = 'CANCELADA',
                       MotivoCancelacion = 'CONVERTIDO_OPERACION',
                       TerminadoEn       = SYSUTCDATETIME()
                 WHERE IdInscripcion = @id",
                new { id = idInscripcion });
        }
    }
}
