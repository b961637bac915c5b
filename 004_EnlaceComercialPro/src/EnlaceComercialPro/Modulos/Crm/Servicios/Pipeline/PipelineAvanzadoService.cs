/*
 * Moves CRM prospects between pipeline stages, lists their stage history and applies bulk actions,
 * all through Dapper queries on connections from the injected context. Each stage code is first
 * validated against the stage catalogue, which yields a normalized code plus its won or lost
 * flags. The closing and reopening rules, the record update and the history insert then run in one
 * transaction. Only after that commit is the automation trigger fired, through an engine resolved
 * lazily and cached. Bulk stage changes call the single-prospect method once per id, while
 * reassignment and notes share a second transaction.
 */
using EnlaceComercialPro.Modulos.Crm.Servicios.Pipeline;
using EnlaceComercialPro.Services.Crm;
using Dapper;
using System.Data;
using Microsoft.Extensions.Logging;
using EnlaceComercialPro.Modulos.Crm.Modelos;
using EnlaceComercialPro.Modulos.Crm.Servicios.Automatizacion;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Pipeline
{
    /// <summary>
    /// Motor del pipeline avanzado — validación del catálogo, bitácora de etapas,
    /// cierres y acciones masivas, sobre clbt_etapas/clbt_etapas_hist/clbt_motivos_cierre.
    /// </summary>
    public class PipelineAvanzadoService : IPipelineAvanzadoService
    {
        private readonly ICrmDbContext _db;
        private readonly IServiceProvider? _services;
        /// <summary>
        /// Not readonly because ObtenerEngine caches the engine here on first successful
        /// resolution; the test constructor fills it directly instead.
        /// </summary>
        private IAutomationEngineService? _engine;
        private readonly ILogger _logger;

        /// <summary>
        /// Codes accepted as stages, and treated as won or lost, even without an active catalogue
        /// row; the comparer ignores case.
        /// </summary>
        private static readonly HashSet<string> legacyCodigos = new HashSet<string>(StringComparer.OrdinalIgnoreCase)
        {
            "GANADO", "PERDIDO"
        };

        /// <summary>
        /// Used by dependency injection: the automation engine is not taken here but resolved from
        /// the provider on first use.
        /// </summary>
        public PipelineAvanzadoService(ICrmDbContext db, IServiceProvider sp, ILogger<PipelineAvanzadoService> logger)
        { _db = db; _services = sp; _logger = logger; }

        /// <summary>Test seam: inyecta el engine de automatización directamente (sin DI).</summary>
        internal PipelineAvanzadoService(ICrmDbContext db, IAutomationEngineService? engine, ILogger logger)
        { _db = db; _engine = engine; _logger = logger; }

        /// <summary>
        /// Result of a catalogue lookup: the normalized code, whether it may be used, and its
        /// closing flags.
        /// </summary>
        private sealed class EtapaInfo
        {
            public string Codigo { get; set; } = "";
            public bool Valida { get; set; }
            public bool EsGanada { get; set; }
            public bool EsPerdida { get; set; }
            /// <summary>
            /// A stage counts as closing when it is either won or lost; the bulk action rejects
            /// such stages.
            /// </summary>
            public bool EsCierre => EsGanada || EsPerdida;
        }

        /// <summary>Consulta contra el catálogo; el código se normaliza a MAYÚSCULAS. Sin etapa
        /// activa en el catálogo, se aceptan los códigos legacy que no figuren como cierre.</summary>
        private static async Task<EtapaInfo> ConsultarEtapaAsync(
            IDbConnection c, string? etapa, IDbTransaction? tx = null)
        {
            // Normalizes before querying, so " ganado " is looked up as "GANADO"; null becomes the
            // empty string.
            var codigo = (etapa ?? "").Trim().ToUpperInvariant();
            // Aggregates every catalogue row with this code into one row of counts, so duplicates
            // add up rather than failing.
            var fila = await c.QueryFirstOrDefaultAsync<(int Tot, int Act, int Gan, int Per, int Cierre)>(
                "SELECT COUNT(*) Tot, SUM(CAST(Activa AS INT)) Act, SUM(CAST(EsGanada AS INT)) Gan, " +
                "SUM(CAST(EsPerdida AS INT)) Per, SUM(CAST(EsCierre AS INT)) Cierre FROM clbt_etapas WHERE Codigo = @e",
                new { e = codigo }, tx);
            return new EtapaInfo
            {
                Codigo = codigo,
                Valida = fila.Act > 0 || (fila.Cierre == 0 && legacyCodigos.Contains(codigo)),
                EsGanada = fila.Gan > 0 || string.Equals(codigo, "GANADO", StringComparison.OrdinalIgnoreCase),
                EsPerdida = fila.Per > 0 || string.Equals(codigo, "PERDIDO", StringComparison.OrdinalIgnoreCase)
            };
        }

        /// <summary>Solo lectura (sin transacción) — fuente única para que el lote masivo valide
        /// con la MISMA normalización que CambiarEtapaAsync. Lanza
        /// <see cref="PipelineReglaException"/> si el código es inválido (longitud/[A-Z0-9_] o inactivo).</summary>
        private static async Task<EtapaInfo> ValidarEtapaAsync(
            IDbConnection c, string etapa)
        {
            var codigo = (etapa ?? "").Trim().ToUpperInvariant();
            // Format check before any query: 1 to 30 characters of A–Z, 0–9 or underscore after
            // upper-casing, so "en_proceso" passes and "EN-PROCESO" or a 31-character code is
            // rejected.
            if (codigo.Length == 0 || codigo.Length > 30 || !System.Text.RegularExpressions.Regex.IsMatch(codigo, @"^[A-Z0-9_]+$"))
                throw new PipelineReglaException("Código de etapa inválido.");
            var info = await ConsultarEtapaAsync(c, codigo);
            if (!info.Valida) throw new PipelineReglaException("La etapa no existe o está inactiva.");
            return info;
        }

        /// <summary>
        /// Returns the cached engine or asks the provider once per call until it succeeds; a
        /// provider error is logged at debug level and yields null, so a missing engine only means
        /// no trigger fires.
        /// </summary>
        private IAutomationEngineService? ObtenerEngine()
        {
            if (_engine != null) return _engine;
            try { _engine = _services?.GetService(typeof(IAutomationEngineService)) as IAutomationEngineService; }
            catch (Exception ex) { _logger?.LogDebug(ex, "[PipelineAvanzado] engine no resoluble"); }
            return _engine;
        }

        // ---------------------------------------------------------------
        // CambiarEtapaAsync
        // ---------------------------------------------------------------
        public async Task<CambioEtapaResultado> CambiarEtapaAsync(int idProspecto, string nuevaEtapa, string usuario,
            int? idMotivoCierre = null, bool esGerente = false, bool motivoPerdidaPorDefecto = false,
            bool dispararTrigger = true)
        {
            // Blank input fails before a connection is opened; other bad codes fail in
            // ValidarEtapaAsync, also before the transaction starts.
            if (string.IsNullOrWhiteSpace(nuevaEtapa)) throw new PipelineReglaException("nuevaEtapa requerida.");
            CambioEtapaResultado resultado;
            using (var conn = _db.OpenConnection())
            {
                var nueva = await ValidarEtapaAsync(conn, nuevaEtapa);   // normalizado + validado
                using var tx = conn.BeginTransaction();
                try
                {
                    // Reads the current state inside the transaction; the monthly status takes
                    // precedence over Estatus, and the days in stage are measured here because the
                    // update below resets FechaEstatus.
                    var registro = await conn.QueryFirstOrDefaultAsync<dynamic>(
                        "SELECT COALESCE(EstatusMensual,Estatus,'') EstadoActual, AsignadoA, VinculosOpcionalesJson, " +
                        "DATEDIFF(DAY, FechaEstatus, GETDATE()) DiasEnEtapa FROM clbt_direccion WHERE Id = @id",
                        new { id = idProspecto }, tx);
                    if (registro == null) throw new PipelineReglaException("Prospecto no encontrado.");
                    string anterior = (string)registro.EstadoActual;
                    string asignado = (string)registro.AsignadoA;
                    bool sinVinculos = registro.VinculosOpcionalesJson == null;
                    int? dias = registro.DiasEnEtapa == null ? null : (int?)Convert.ToInt32(registro.DiasEnEtapa);

                    // Same stage after trimming and ignoring case: nothing is written, no history
                    // row is added and the method returns before the trigger block.
                    if (string.Equals((anterior ?? "").Trim(), nueva.Codigo, StringComparison.OrdinalIgnoreCase))
                    {
                        tx.Commit();
                        return new CambioEtapaResultado
                        {
                            Cambio = false, EtapaAnterior = anterior, EtapaNueva = nueva.Codigo,
                            EsGanada = nueva.EsGanada, EsPerdida = nueva.EsPerdida, AsignadoA = asignado
                        };
                    }

                    // Reopening rule: leaving a won stage for a non-won one needs a manager, or no
                    // clbt_CPFs rows for this prospect whose status is not CERRADO.
                    var previa = await ConsultarEtapaAsync(conn, anterior, tx);
                    if (previa.EsGanada && !nueva.EsGanada && !esGerente)
                    {
                        if (await conn.ExecuteScalarAsync<int>("SELECT COUNT(*) FROM clbt_CPFs WHERE IdProspecto=@id AND Estatus<>'CERRADO'", new { id = idProspecto }, tx) > 0)
                            throw new PipelineReglaException("VINCULACION_OBLIGATORIA");
                    }

                    // Stays null unless a valid closing reason applies, so moving to an ordinary
                    // stage writes null over any earlier reason.
                    int? motivo = null;
                    if (nueva.EsPerdida)
                    {
                        // With the default flag, a missing reason becomes the first active
                        // lost-type reason coded OTRO, ordered by Orden; if none exists the next
                        // check still throws.
                        if (idMotivoCierre == null && motivoPerdidaPorDefecto)
                            idMotivoCierre = await conn.QueryFirstOrDefaultAsync<int?>(
                                "SELECT TOP 1 Id FROM clbt_motivos_cierre WHERE Activo=1 AND Tipo='perdido' AND Codigo='OTRO' ORDER BY Orden", null, tx);
                        if (idMotivoCierre == null)
                            throw new PipelineReglaException("Se requiere un motivo de cierre para pasar el prospecto a PERDIDO.");
                        if (!await MotivoValidoAsync(conn, tx, idMotivoCierre.Value, "perdido"))
                            throw new PipelineReglaException("El motivo de cierre no existe, está inactivo o no corresponde a una pérdida.");
                        motivo = idMotivoCierre;
                    }
                    else if (nueva.EsGanada && idMotivoCierre != null)
                    {
                        if (!await MotivoValidoAsync(conn, tx, idMotivoCierre.Value, "por_cobrar"))
                            throw new PipelineReglaException("El motivo de cierre no existe, está inactivo o no corresponde a un cierre ganado.");
                        motivo = idMotivoCierre;
                    }

                    // The update must come before the history insert, because that insert copies
                    // IdMotivoCierre and AsignadoA from the just-updated row.
                    await conn.ExecuteAsync(
                        "UPDATE clbt_Direccion SET Estatus = @e, IdMotivoCierre = @m, FechaEstatus = GETDATE() WHERE Id = @id",
                        new { id = idProspecto, e = nueva.Codigo, m = motivo }, tx);
                    // The insert is driven by a SELECT on the prospect row and returns the new
                    // history id through OUTPUT INSERTED.
                    int idHist = await conn.ExecuteScalarAsync<int>(
                        "INSERT INTO clbt_etapas_hist (IdProspecto, EtapaAnterior, EtapaNueva, IdMotivoCierre, Usuario, FechaCambio, Nota, AsignadoA, DiasEnEtapa) " +
                        "OUTPUT INSERTED.Id " +
                        "SELECT @id, @ant, @nueva, d.IdMotivoCierre, @u, GETDATE(), NULL, d.AsignadoA, @dias FROM clbt_direccion d WHERE d.Id=@id",
                        new { id = idProspecto, ant = anterior, nueva = nueva.Codigo, u = usuario, dias }, tx);
                    tx.Commit();

                    resultado = new CambioEtapaResultado
                    {
                        Cambio = true, IdHist = idHist, EtapaAnterior = anterior, EtapaNueva = nueva.Codigo,
                        EsGanada = nueva.EsGanada, EsPerdida = nueva.EsPerdida, AsignadoA = asignado,
                        SugerirVincular = nueva.EsGanada & sinVinculos
                    };
                }
                catch { tx.Rollback(); throw; }
            }
            // Runs after commit and after the connection is closed, so the trigger sees the
            // committed change and a trigger error cannot undo it.
            if (dispararTrigger)
            {
                var engine = ObtenerEngine();
                if (engine != null)
                {
                    try
                    {
                        // The returned task is discarded; the call passes the event name, a
                        // payload describing the change, and the previous and new codes.
                        _ = engine.EvaluarTriggerAsync("lead.cambioEtapa", new Dictionary<string, object?>
                        {
                            ["idProspecto"] = idProspecto, ["asignadoA"] = resultado.AsignadoA ?? "",
                            ["etapaAnterior"] = resultado.EtapaAnterior ?? "", ["etapaNueva"] = resultado.EtapaNueva,
                            ["usuario"] = usuario, ["entidadTipo"] = "prospecto", ["entidadId"] = idProspecto,
                        }, resultado.EtapaAnterior ?? "", resultado.EtapaNueva);
                    }
                    catch (Exception ex) { _logger?.LogWarning(ex, "[PipelineAvanzado] CambiarEtapaAsync trigger falló (prospecto {Id})", idProspecto); }
                }
            }
            return resultado;
        }

        /// <summary>
        /// True when an active reason with this id and type exists; runs on the caller's
        /// transaction.
        /// </summary>
        private static async Task<bool> MotivoValidoAsync(IDbConnection c, IDbTransaction? tx, int idMotivo, string tipo)
        {
            var cuenta = await c.ExecuteScalarAsync<int>(
                "SELECT COUNT(*) FROM clbt_motivos_cierre WHERE Id=@idMotivo AND Activo=1 AND Tipo=@tipo", new { idMotivo, tipo }, tx);
            return cuenta > 0;
        }

        // ---------------------------------------------------------------
        // HistorialAsync
        // ---------------------------------------------------------------
        public async Task<IEnumerable<EtapaHistorialDto>> HistorialAsync(int idProspecto)
        {
            using var c = _db.OpenConnection();
            // Left joins keep history rows whose reason or stage code has no catalogue match, and
            // the display names fall back to the catalogue code, then to the stored code.
            var historial = await c.QueryAsync<EtapaHistorialDto>(
                @"SELECT h.Id, h.EtapaAnterior, h.EtapaNueva, h.Usuario, h.FechaCambio, h.Nota,
                         h.IdMotivoCierre, m.Codigo MotivoCodigo,
                         COALESCE(a.Nombre,a.Codigo,h.EtapaNueva) EtapaNuevaNombre,
                         COALESCE(b.Nombre,b.Codigo,h.EtapaAnterior) EtapaAnteriorNombre
                  FROM clbt_etapas_hist h
                  LEFT JOIN clbt_motivos_cierre m ON m.Id = h.IdMotivoCierre
                  LEFT JOIN clbt_etapas a ON a.Codigo = h.EtapaNueva
                  LEFT JOIN clbt_etapas b ON b.Codigo = h.EtapaAnterior
                  WHERE h.IdProspecto = @id ORDER BY h.FechaCambio DESC, h.Id DESC",
                new { id = idProspecto });
            return historial;
        }

        // ---------------------------------------------------------------
        // AccionMasivaAsync
        // ---------------------------------------------------------------
        public async Task<int> AccionMasivaAsync(BulkAccionReq req, string usuario, string? soloDe = null, string? empOrigen = null)
        {
            // Null request, null list or empty list returns 0 without opening a connection.
            if (req?.Ids == null || req.Ids.Count == 0) return 0;
            List<int> ids;
            using (var conn = _db.OpenConnection())
            {
                // Duplicates are removed first, so Ids [3, 3, 7] becomes [3, 7] and each prospect
                // is processed once.
                ids = req.Ids.Distinct().ToList();
                if (soloDe != null)
                {
                    // The optional filters narrow the list in turn, first to prospects whose
                    // Estatus equals soloDe, then to those whose IdEmpOrigen matches; an empty
                    // result ends the call with 0.
                    ids = (await conn.QueryAsync<int>("SELECT Id FROM clbt_Direccion WHERE Id IN @ids AND Estatus = @soloDe", new { ids, soloDe })).ToList();
                    if (ids.Count == 0) return 0;
                }
                if (empOrigen != null)
                {
                    ids = (await conn.QueryAsync<int>("SELECT Id FROM clbt_Direccion WHERE Id IN @ids AND IdEmpOrigen = @empOrigen", new { ids, empOrigen })).ToList();
                    if (ids.Count == 0) return 0;
                }
                if (!string.IsNullOrWhiteSpace(req.NuevoEstatus))
                {
                    // Validated once for the whole batch with the same normalization as the single
                    // change, and the normalized code is written back into the request.
                    var val = await ValidarEtapaAsync(conn, req.NuevoEstatus);
                    if (val.EsCierre) throw new PipelineReglaException("BULK_USA_CIERRES: el cambio de etapa masivo no admite GANADO/PERDIDO.");
                    req.NuevoEstatus = val.Codigo;
                }
            }
            var okIds = new HashSet<int>();
            if (!string.IsNullOrWhiteSpace(req.NuevoEstatus))
            {
                // Each prospect changes stage in its own transaction; the manager exemption
                // applies only when no soloDe filter was given.
                foreach (int id in ids)
                {
                    // Only ids whose stage really changed count toward the result.
                    try { var chg = await CambiarEtapaAsync(id, req.NuevoEstatus!, usuario, esGerente: soloDe == null, motivoPerdidaPorDefecto: false); if (chg.Cambio) okIds.Add(id); }
                    catch (PipelineReglaException ex) { _logger?.LogInformation("[PipelineAvanzado] Bulk etapa omite prospecto {Id}: {Msg}", id, ex.Message); }
                }
            }
            // Without reassignment or note, the result is the number of prospects whose stage
            // changed.
            if (string.IsNullOrWhiteSpace(req.AsignarA) && string.IsNullOrWhiteSpace(req.AgregarNota)) return okIds.Count;
            // Reassignment and notes share one transaction on a second connection; a rollback here
            // does not undo the stage changes already committed.
            using var conn2 = _db.OpenConnection();
            using var tx = conn2.BeginTransaction();
            try
            {
                // OUTPUT returns only the rows actually updated, so ids that no longer exist are
                // not counted.
                if (!string.IsNullOrWhiteSpace(req.AsignarA))
                    foreach (int id in await conn2.QueryAsync<int>(
                        "UPDATE clbt_Direccion SET AsignadoA = @u, BulkAssignAt = GETDATE() " +
                        "OUTPUT INSERTED.Id WHERE Id IN @ids", new { u = req.AsignarA, ids }, tx))
                        okIds.Add(id);
                // A note row is inserted for every id in the list, each one counted.
                if (!string.IsNullOrWhiteSpace(req.AgregarNota))
                    foreach (int id in ids)
                    {
                        await conn2.ExecuteAsync(
                            "INSERT INTO clbt_Interacciones (IdProspecto, Tipo, Fecha, Usuario, Notas) VALUES (@id, 'Nota', GETDATE(), @u, @t)",
                            new { id, t = req.AgregarNota, u = usuario }, tx);
                        okIds.Add(id);
                    }
                tx.Commit();
                // The set counts each prospect once even when several actions touched it, so a
                // stage change plus a note on the same id adds 1.
                return okIds.Count;
            }
            catch { tx.Rollback(); throw; }
        }
    }
}
