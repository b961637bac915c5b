/*
 * Serves the attendance endpoints of one tenant: it assigns supervisors to attendance rules, reads
 * and saves who may authorize manual edits, lists payroll and closing periods, handles holiday
 * shift swaps and re-measures a closed period's pre-payroll. Most actions open their own
 * SqlConnection, using the connection string that _clientes resolves for either the current tenant
 * slug or the company that owns a rule. Configuration lives in JSON in NominaConfig Id=1
 * (RegionalAutoJson). The manual-edit helpers share one CfgManual that CfgManualAsync produces,
 * and admins and staff bypass every authorization check through SinAutorizacionManual. Swap logic
 * is passed to PermutaServicio, with controller callbacks for employee lookup and day persistence.
 */
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Security.Claims;
using System.Text.Json;
using System.Threading.Tasks;
using Dapper;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Modulos.Asistencia.Modelos;
using EnlaceComercialPro.Modulos.Asistencia.Servicios;
using EnlaceComercialPro.Modulos.Nomina.Servicios;
using EnlaceComercialPro.Modulos.Nomina.Controllers;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers
{
    public partial class AsistenciaController : ControllerBase
    {
        // ── Gestión de encargados por regla (Admin/jefe) — capturaban un JSON
        // a mano. Mismo JSON {"encargados":[ids]} cuyo destino lee
        // AsistenciaJobs NotifEncargados. AsistenciaConfigurarEncargados.

        /// <summary>
        /// Guarda el JSON de encargados de una regla.
        /// </summary>
        [HttpPost("encargados/guardar")]
        [ValidateAntiForgeryToken]
        [RequiresPermission("Nomina", "Empleados.AsistenciaConfig")]
        public async Task<IActionResult> GuardarEncargados([FromBody] EncargadosDto d)
        {
            // Only these two table names get past this check, so d.Tabla can be placed directly
            // into the SQL text further down; a non-positive Id is rejected before any lookup.
            if ((d.Tabla != "NominaConfigReglas" && d.Tabla != "NominaConfigReglasChec") || d.Id <= 0)
                return Mal("Petición inválida");
            // Autoridad SOBRE la regla (no sobre la clase de empresa): operador de
            // la empresa dueña de la regla, o NominaAcceder con acceso a la empresa.
            var ruta = await NominaController.EmpresaDeReglaNominaAsync(HttpContext, d.Tabla, d.Id);
            // A null route means the caller has no authority over the company that owns this rule,
            // so the request is refused before any connection is opened.
            if (ruta is null) return Forbid();
            // Ids are deduplicated and sorted, and a null list becomes empty. For example, [5,3,5]
            // becomes [3,5] and serializes as {"encargados":[3,5]}; an empty list clears the
            // supervisors.
            var ids = (d.Ids ?? new List<int>()).Distinct().OrderBy(x => x).ToList();
            var json = JsonSerializer.Serialize(new { encargados = ids });
            // The limit applies to the serialized text and is checked before the database is
            // touched, so an oversized list never reaches a query.
            if (json.Length > 4000) return Mal("El JSON de encargados es demasiado grande");

            // The connection targets the rule's owning company (ruta), not the session tenant used
            // by the other actions.
            var connStr = await _clientes.GetConnectionStringAsync(ruta);
            await using var db = new SqlConnection(connStr);
            await db.OpenAsync();
            // El config adaptativo hace que estas tablas pueden no existir en un
            // cliente legado: se COMPRUEBA antes de escribir (no se asume).
            var existe = await db.QuerySingleAsync<int>(
                "SELECT CASE WHEN OBJECT_ID(@t,'U') IS NULL OR OBJECT_ID('NominaConfig','U') IS NULL THEN 0 ELSE 1 END", new { t = d.Tabla });
            if (existe == 0) return Mal("Esta tabla/configuración no existe en la empresa");

            // ¿La regla está embebida en un preset? El escritor NO destruye el
            // vínculo: desembebe la regla a su tabla propia, asigna los
            // encargados y la deja atada al preset para seguir actualizándose.
            // (Servidores: par de apoyo aprobado.)
            int? configId = null; string? ruleKey = null;
            // Only the servers rule table can be embedded in a preset. When the preset JSON in
            // NominaConfig Id=1 resolves this rule, configId and ruleKey are set, and they
            // redirect both the earlier-value read and the write to NominaConfigRulesServidores.
            if (EnlaceComercialPro.Modulos.Nomina.Servicios.CalculoServiciosRules.EsServidores(d.Tabla))
            {
                var pj = await db.QueryFirstOrDefaultAsync<string>(
                    "SELECT RegionalAutoJson FROM NominaConfig WHERE Id=1;");
                if (EnlaceComercialPro.Modulos.Nomina.Controllers.NominaController.PresetReglaParseServidores(pj, d.Id,
                        out var cidP, out var rkP))
                { configId = cidP; ruleKey = rkP; }
            }

            // No destruye precedencia visual no vista: si la regla ya tenia
            // encargados, se muestran y se pide confirmar el reemplazo.
            if (Despacho.TextosIguales(d.ReemplazarTodo, nsj.dltz(32392), StringComparison.OrdinalIgnoreCase, 1))
            {
                string q;
                if (configId is not null)
                    q = $"SELECT EncargadosJson FROM NominaConfigRulesServidores WHERE NominaConfigId=@cid AND RuleKey=@rk;";
                else
                    q = $"SELECT {nsj.dltz(13379)} FROM {d.Tabla} WHERE {nsj.dltz(27829)} = @id;";
                // The anonymous parameter object must match the query chosen above: cid/rk for the
                // embedded row, id for the rule's own table.
                var prev = await db.QueryFirstOrDefaultAsync<string>(q, configId is not null
                    ? new { cid = configId.Value, rk = ruleKey! }
                    : new { id = d.Id });
                var previos = EnlaceComercialPro.Modulos.Calidad.Servicios.NominaReglasEncargados
                    .LeerEncargadosIds(prev);
                var prevSet = new HashSet<int>(previos);
                // Set split example: stored [3,7], requested [3,5] gives quedan [3], nuevos [5],
                // quitados [7].
                var quedan = ids.Where(x => prevSet.Contains(x)).ToList();
                var nuevos = ids.Where(x => !prevSet.Contains(x)).ToList();
                var quitados = previos.Where(x => !ids.Contains(x)).ToList();
                // An identical list returns success without any write.
                if (nuevos.Count == 0 && quitados.Count == 0)
                    return Ok(new { ok = true, mensaje = "Sin cambios: la lista ya es esa." });
                // Any removal produces a 409 that lists kept, added and removed ids, so the client
                // can confirm the replacement; additions alone (stored [3], requested [3,5]) fall
                // through to the write.
                if (quitados.Count > 0)
                {
                    return Conflict(new
                    {
                        ok = false,
                        required = "ConfirmacionReemplazarEncargados",
                        mensaje = "Esta regla ya tenía encargados.",
                        quedan,
                        nuevos,
                        quitados,
                        protegidos = quedan.Concat(quitados).ToArray()
                    });
                }
            }

            var reemplazar = Despacho.TextosDistintos(d.ReemplazarTodo, nsj.dltz(32393), 1);

            // For embedded rules the installer receives the connection string and JSON and does
            // the whole write itself; a false result becomes a 400, and the local SQL updates
            // below are skipped.
            if (configId is not null)
            {
                // Regla embebida: DESEMBEBE (idempotente) y guarda encargados PRIMERO;
                // solo si todo queda instalado se sella la action; si falla, rollback.
                var instalado = await EnlaceComercialPro.Modulos.Nomina.Controllers.NominaController
                    .DesembeberReglaServidoresInstalarAsync(ruta, configId.Value, ruleKey!, connStr, reemplazar, json);
                if (!instalado) return Mal("No se pudo asignar encargados a la regla.");
                return Ok(new { ok = true,
                    mensaje = $"Encargados de {EnlaceComercialPro.Modulos.Plataforma.Servicios.GuiaUsuario.Tabla(d.Tabla)} actualizados. La regla es ahora MANUAL (se desenlazó de su preset)." });
            }

            // Escribe la columna MINIMA probada en la instancia real. La CN trae el
            // timeout de aplicacion (se corta en segundos acotados a conexiones y
            // conserva la app arriba); CommandTimeout/CommandText = contrato tecnico.
            if (reemplazar)
                await db.ExecuteAsync($"UPDATE {d.Tabla} SET EncargadosJson=@j WHERE {nsj.dltz(27874)}=@id;", new { j = json, id = d.Id });
            else
            {
                var prevJ = await db.QueryFirstOrDefaultAsync<string>(
                    $"SELECT EncargadosJson FROM {d.Tabla} WHERE {nsj.dltz(27874)}=@id;", new { id = d.Id });
                var union = EnlaceComercialPro.Modulos.Calidad.Servicios.NominaReglasEncargados
                    .LeerEncargadosIds(prevJ).Concat(ids).Distinct().OrderBy(x => x).ToList();
                await db.ExecuteAsync(
                    $"UPDATE {d.Tabla} SET EncargadosJson=@j WHERE {nsj.dltz(27874)}=@id;",
                    new { j = JsonSerializer.Serialize(new { encargados = union }), id = d.Id });
            }
            // The success message names the table through GuiaUsuario.Tabla, so the user sees a
            // readable label instead of the raw table name.
            return Ok(new { ok = true, mensaje = $"Encargados de {EnlaceComercialPro.Modulos.Plataforma.Servicios.GuiaUsuario.Tabla(d.Tabla)} actualizados." });
        }

        /// <summary>
        /// Read-only: returns the flat config fields, the collaborated questions and whether the
        /// caller is an admin, for the session tenant.
        /// </summary>
        [HttpGet("config-manual")]
        [NonAction]
        public async Task<IActionResult> ConfigManual()
        {
            var connStr = await _clientes.GetConnectionStringAsync(_tenant.ClientSlug);
            await using var db = new SqlConnection(connStr);
            await db.OpenAsync();
            var preguntas = await ParamControlService.LeerColaboradasAsync(
                db, nsj.dltz(4931), HttpContext, nsj.dltz(18678));
            // Goes through CfgManualAsync, so this read can also perform the one-time copy of the
            // older config.
            var cfg = await CfgManualAsync(db);
            return Ok(new { cfg.Activa, cfg.Dias, cfg.Quien, cfg.Autoriza, cfg.Propia, cfg.Explicacion,
                preguntas, admin = EsAdminAsist() });
        }

        /// <summary>
        /// Saves the manual-edit section for the session tenant as a versioned parameter through
        /// ParamControlService.
        /// </summary>
        [HttpPost("config-manual")]
        [ValidateAntiForgeryToken]
        [RequiresPermission("Nomina", "Empleados.AsistenciaConfig")]
        public async Task<IActionResult> GuardarConfigManualParam([FromBody] CfgManualDto d)
        {
            // NOTA importante: ModifManualAllow/MinutosEdicion NO se juntan aquí;
            // controlan el acceso de EDITAR la instancia y siguen siendo
            // solo-admin global en RegAbrir, fuera del alcance de esta
            // sección (que solo aplica al ámbito Manual).
            var connStr = await _clientes.GetConnectionStringAsync(_tenant.ClientSlug);
            // The connection is opened before serialization because GuardarAsync writes through
            // it.
            await using var db = new SqlConnection(connStr);
            await db.OpenAsync();
            // A blank Quien or Autoriza is replaced by a fixed default and non-blank values are
            // trimmed, so the stored JSON always holds both keys; the result is then normalized
            // under the collaborated key.
            var json = ParamControlService.NormalizarColaborado(
                System.Text.Json.JsonSerializer.Serialize(new
                {
                    Activa = d.Activa,
                    Dias = d.Dias,
                    Quien = string.IsNullOrWhiteSpace(d.Quien)
                        ? nsj.dltz(20428) : d.Quien.Trim(),
                    Autoriza = string.IsNullOrWhiteSpace(d.Autoriza)
                        ? nsj.dltz(23173) : d.Autoriza.Trim(),
                    Propia = d.Propia,
                    Explicacion = d.Explicacion
                }), nsj.dltz(18678));
            // The questions are normalized together with the Activa flag; a null result is stored
            // as an empty JSON array ("[]").
            var preguntas = ParamControlService.NormalizarPreguntasActiva(
                d.Preguntas, d.Activa);
            // Parámetro versionado: aplica solo a empresa actual + jefes
            // futuros; cambiarlo ya no abre Preview Manual para correcciones.
            await ParamControlService.GuardarAsync(
                HttpContext, db, nsj.dltz(4931), json, nsj.dltz(21640),
                nsj.dltz(18678), preguntas: preguntas 
                    ?? "[]", preguntasParamKey: nsj.dltz(23855));
            // The response holds only a fixed confirmation; the client re-reads through
            // ConfigManual to see the normalized values.
            return Ok(new { ok = true, mensaje = nsj.dltz(32373) });
        }

        /// <summary>
        /// Both bounds are optional and passed through unchanged to _periodosNomina.Listar.
        /// </summary>
        [Microsoft.AspNetCore.Mvc.HttpGet("periodos-nomina")]
        [RequiresPermission("Nomina", "Empleados.Asistencia")]
        public async Task<IActionResult> PeriodosNomina(
            [FromQuery] DateTime? desde, [FromQuery] DateTime? hasta)
            => Ok(_periodosNomina.Listar(desde, hasta));

        /// <summary>
        /// Returns the closing period built by PeriodoCierreAsync; any exception becomes a 500 with
        /// a generic message.
        /// </summary>
        [Microsoft.AspNetCore.Mvc.HttpGet("periodo")]
        [RequiresPermission("Nomina", "Empleados.Asistencia")]
        public async Task<IActionResult> Periodo(
            [FromQuery] DateTime? desde, [FromQuery] DateTime? hasta,
            [FromQuery] int? centro)
        {
            // ── Periodo de CIERRE (sustento de la nomina, opcion B) ──
            try
            {
                // The context in HttpContext.Items is read by reflection through Despacho.PropiedadPorNombre; the
                // first branch runs only when that lookup yields a non-blank string.
                var ctxV = HttpContext.Items["NominaContexto"];
                if (ctxV != null && Despacho.PropiedadPorNombre(ctxV!.GetType(), nsj.dltz(23419))?.GetValue(ctxV) is string ra && !string.IsNullOrWhiteSpace(ra))
                {
                    // Regla del recibo = regla de aplicar.
                    var pol1 = EnlaceComercialPro.Modulos.Nomina.Log.DescansosPolicy.Resolver(ra);
                    var (f130, f230) = EnlaceComercialPro.Modulos.Asistencia.Servicios.AsistenciaCalculo.FactoresJornada(pol1);
                    // Derecho 2026: la sede manda sobre el patron federal.
                    var pl1 = EnlaceComercialPro.Modulos.Plataforma.Servicios.RegionalCalculo.ParsearRaw(ra);
                    var pv1 = EnlaceComercialPro.Modulos.Plataforma.Servicios.RegionalCalculo.DerechoParaDia(
                        pl1.Parametros, pl1.TramosLabel, desde ?? _tiempo.HoyLocal);
                    // Worked fallback: a regional entitlement for the day gives Vacaciones plus
                    // PrimaVacacional, truncated to int. Without one, an object under the key
                    // gives the two read values (defaults 16 and 25, so 41 when both are missing),
                    // and no object gives 16.
                    int precargaCierre;
                    string seccion = nsj.dltz(17941), clave = nsj.dltz(19616);
                    if (pv1 is not null)
                    {
                        precargaCierre = (int)(pv1.Value.Parametros.Vacaciones + pv1.Value.Parametros.PrimaVacacional);
                    }
                    else
                    {
                        var jqC = System.Text.Json.JsonDocument.Parse(
                            EnlaceComercialPro.Modulos.Asistencia.Servicios.ConfiguracionActiva.Interpretar(ra, seccion));
                        var rqC = jqC.RootElement.TryGetProperty(clave, out var vq) ? vq : (System.Text.Json.JsonElement?)null;
                        precargaCierre = rqC is { ValueKind: System.Text.Json.JsonValueKind.Object } qc
                            ? EnlaceComercialPro.Modulos.Calidad.Servicios.NominaConfigLector.Int(qc, nsj.dltz(16737), 16) +
                              EnlaceComercialPro.Modulos.Calidad.Servicios.NominaConfigLector.Int(qc, nsj.dltz(16738), 25)
                            : 16;
                    }
                    var reglasCierre = new EnlaceComercialPro.Modulos.Asistencia.Servicios.AsistenciaCalculo.ReglasCalculo(
                        RedondeoBono: Despacho.TextosDistintos(EnlaceComercialPro.Modulos.Asistencia.Servicios.ConfiguracionActiva.Interpretar(ra, seccion, out _),
                            nsj.dltz(22417), 1),
                        DiasVacaciones: precargaCierre, Plan: f130, Plan2: f230);
                    var cCons = await _clientes.GetConnectionStringAsync(_tenant.ClientSlug);
                    await using var dbC = new SqlConnection(cCons);
                    await dbC.OpenAsync();
                    // Ref. PERIODO-CIERRE: fechas = ventana opcional; por DEFECTO
                    // ninguna → el periodo completo.
                    var (cierre, sobrantes) = await PeriodoCierreAsync(desde, null);
                    return Ok(new { periodo = cierre, sobrantes });
                }
                // Without a usable context string the same closing period is produced, with no
                // regional rules computed.
                var cConsSin = await _clientes.GetConnectionStringAsync(_tenant.ClientSlug);
                await using var dbCSin = new SqlConnection(cConsSin);
                await dbCSin.OpenAsync();
                // Ref. PERIODO-CIERRE — ventana completa explícita para todo el cierre.
                var (cierreSin, sobrantesSin) = await PeriodoCierreAsync(desde, null);
                return Ok(new { periodo = cierreSin, sobrantes = sobrantesSin });
            }
            catch { return StatusCode(500, "El cierre en ventana completa no se pudo generar. Revisa desde/hasta y vuelve a intentar."); }
        }

        // ════════ Permutas de día festivo ════════
        [Microsoft.AspNetCore.Mvc.HttpPost("permutas/guardar")]
        [Microsoft.AspNetCore.Mvc.ValidateAntiForgeryToken]
        [RequiresPermission("Nomina", "Empleados.Asistencia")]
        public async Task<IActionResult> GuardarPermuta(
            [FromBody] PermutaDto d)
        {
            // All validation and persistence happen in PermutaServicio; the controller adds the
            // requesting user, the employee lookup callback and the period service.
            var r = await PermutaServicio.GuardarAsync(new PermutaServicio.PermutaUpsert
            {
                Desde = d.Desde, Hasta = d.Hasta, IdA = d.IdA, IdB = d.IdB,
                DiaExtra = d.DiaExtra, DiaDado = d.DiaDado, Notas = d.Notas, UsuarioSolicita = Usuario
            }, BuscarEmpleado, _periodosNomina);
            // An unchanged result is mapped by decision: the service's reason is used when
            // present, a period block goes through Bloque, and any other decision gets a generic
            // 400.
            if (!r.cambio)
                return r.dec switch
                {
                    PermutaServicio.DecisionUpsert.NoImportan   => Mal("La mejora no aplica (reparar/borrar)"),
                    PermutaServicio.DecisionUpsert.Invalida     => Mal(r.razon ?? "Parámetros inválidos"),
                    PermutaServicio.DecisionUpsert.Empleado     => Mal(r.razon ?? "Empleado no encontrado"),
                    PermutaServicio.DecisionUpsert.Incompatible => Mal(r.razon ?? "Turnos incompatibles"),
                    PermutaServicio.DecisionUpsert.Periodo      => Bloque(r.periodo!),
                    _                                           => Mal("Datos incorrectos")
                };
            // The compensation event is appended only after a successful save, before the
            // response, and records the range and both days.
            await EnlaceComercialPro.Modulos.Nomina.Servicios.NominaSyvalixGuard.AppendEventoAsync(_clientes, _tenant,
                "EMPLEADOS.ASISTENCIA", r.idx,
                "COMPENSACION", $"Jornada {FechaMx(r.diaExtra)} autorizada para {r.nombreA}",
                new { d.Desde, d.Hasta, r.diaExtra, r.diaDado }, Usuario);
            // diaExtra is returned as yyyy-MM-dd for the client, while the message uses FechaMx.
            return Ok(new { ok = true, id = r.idx, diaExtra = r.diaExtra.ToString("yyyy-MM-dd"),
                mensaje = $"Permuta guardada: {FechaMx(r.diaExtra)} se compensa a {r.nombreA}." });
        }

        /// <summary>
        /// Listing is done by PermutaServicio with ParseEstado as the state parser; both bounds are
        /// optional.
        /// </summary>
        [HttpGet("permutas")]
        [RequiresPermission("Nomina", "Empleados.Asistencia")]
        public async Task<IActionResult> Permutas([FromQuery] DateTime? desde, [FromQuery] DateTime? hasta)
        {
            // Compatibilidad interna: la fuente de verdad ya vive en PermutaServicio.
            return Ok(await PermutaServicio.ListarAsync(desde, hasta, ParseEstado));
        }


        [Microsoft.AspNetCore.Mvc.HttpPost("permutas/resolver")]
        [NonAction]
        [Microsoft.AspNetCore.Mvc.ValidateAntiForgeryToken]
        [RequiresPermission("Nomina", "Empleados.Asistencia")]
        public async Task<IActionResult> ResolverPermuta(
            [FromBody] PermutaAccionDto d)
        {
            // The lambda lets the service persist the days with its own connection and transaction
            // while the row layout stays here.
            var (status, body) = await PermutaServicio.ResolverAsync(
                d.Id, d.Aprobar, d.Nota, Usuario,
                (db, tx, id, a, b, dias) => GuardarDiasPermutaAsync(db, tx, id, a, b, dias));
            // Rd turns the service's status and body into the HTTP result.
            return Rd(status, body);
        }


        [Microsoft.AspNetCore.Mvc.HttpPost("permutas/cancelar")]
        [Microsoft.AspNetCore.Mvc.ValidateAntiForgeryToken]
        [RequiresPermission("Nomina", "Empleados.Asistencia")]
        public async Task<IActionResult> CancelarPermuta(
            [FromBody] PermutaAccionDto d)
        {
            // Cancelling is decided entirely by the service from the id and the current user.
            var (status, body) = await PermutaServicio.CancelarAsync(d.Id, Usuario);
            return Rd(status, body);
        }



        /// <summary>Recálculo verificable de la prenómina.
        /// Paridad con un cierre firmado: el Resumen ya NO filtra los
        /// excluidos y se anexan los empleados sin vínculo de proyecto.</summary>
        [HttpGet("cierre/{id:int}/prenomina")]
        public async Task<IActionResult> PrenominaFirma(int id, [FromQuery] bool verificar = false)
        {
            // Any failure while loading, measuring or registering becomes a 500 with a generic
            // message.
            try
            {
                var connStr = await _clientes.GetConnectionStringAsync(_tenant.ClientSlug);
                await using var db = new SqlConnection(connStr);
                await db.OpenAsync();
                var (row, sem, err) = await CierreParaFirmaAsync(db, id); if (err != null) return err;
                if(sem==null) return NotFound("Periodo no encontrado");
                // Clon ESTRUCTURAL AISLADO (no se muta la semana real ni se
                // asume por plantilla): misma ventana/empleados/centro; lo
                // único que cambia es la jornada aplicada. Las reglas de
                // Parcial+Jornada NO son de la plantilla — son del RECIBO.
                EnlaceComercialPro.Modulos.Asistencia.Servicios.AsistenciaCalculo.ReglasCalculo reglasP;
                {
                    // The day selector depends on the current time: at or before
                    // CambioDomingoUtcSeg (compared as int seconds) the original id is used, later
                    // the new one.
                    var domDjP = (int)_tiempo.Ahora.ToUnixTimeSeconds() <= EnlaceComercialPro.Modulos.Nomina.Log.DescansosPolicy.CambioDomingoUtcSeg
                        ? EnlaceComercialPro.Modulos.Nomina.Log.DescansosPolicy.DomIdOriginal
                        : EnlaceComercialPro.Modulos.Nomina.Log.DescansosPolicy.DomIdNuevo;
                    var ramP = await EnlaceComercialPro.Modulos.Nomina.Servicios.NominaReglasApply.RaModulo(db);
                    // A policy that cannot be resolved falls back to a default Politica, so
                    // FactoresJornada always gets a value.
                    var polP = EnlaceComercialPro.Modulos.Nomina.Log.DescansosPolicy.ResolverConReconocimiento(ramP, domDjP) ?? new EnlaceComercialPro.Modulos.Nomina.Log.DescansosPolicy.Politica();
                    var (hrMultP, jm200P) = EnlaceComercialPro.Modulos.Asistencia.Servicios.AsistenciaCalculo.FactoresJornada(polP);
                    var laP = System.Text.Json.JsonDocument.Parse(
                        EnlaceComercialPro.Modulos.Asistencia.Servicios.ConfiguracionActiva.Interpretar(ramP, "Descansos"));
                    var rqP2 = laP.RootElement.TryGetProperty("RecesoJornada", out var vq2) ? vq2 : (System.Text.Json.JsonElement?)null;
                    // Same fallback as the closing period: 16 plus 25, giving 41 when the keys are
                    // missing inside the object, 16 when there is no object, and a regional
                    // entitlement for the week's centre overrides both.
                    int precargaP = rqP2 is { ValueKind: System.Text.Json.JsonValueKind.Object } qp
                        ? EnlaceComercialPro.Modulos.Calidad.Servicios.NominaConfigLector.Int(qp, "DiasAntiguedadAnio1", 16)
                          + EnlaceComercialPro.Modulos.Calidad.Servicios.NominaConfigLector.Int(qp, "DiasAnioAdicional", 25)
                        : 16;
                    // Derecho 2026: la sede del RECIBO (el centro de esta
                    // prenómina) manda sobre el patrón federal.
                    var pvP = EnlaceComercialPro.Modulos.Plataforma.Servicios.RegionalCalculo.DerechoPorRef(
                        ramP, sem.Centro, _tiempo.HoyLocal);
                    if (pvP is not null)
                        precargaP = (int)(pvP.Value.Parametros.Vacaciones + pvP.Value.Parametros.PrimaVacacional);
                    // Matches the centre against fixed codes; the result selects the prenómina
                    // rule variant together with EsTecnicaDestino.
                    static bool EsAcSnapshot(string? c) =>
                        c is "AC" or "AGUASCALIENTES" ||
                        c == nsj.dltz(4302) || c == nsj.dltz(4303);

                    var reglBase = new EnlaceComercialPro.Modulos.Asistencia.Servicios.AsistenciaCalculo.ReglasCalculo(
                        RedondeoBono: Despacho.TextosDistintos(EnlaceComercialPro.Modulos.Asistencia.Servicios.ConfiguracionActiva.Interpretar(ramP, "Descansos", out _), "Redondeo", 1),
                        DiasVacaciones: precargaP, Plan: hrMultP, Plan2: jm200P,
                        ConsolidarSFT12: EnlaceComercialPro.Modulos.Nomina.Negocio.ConsolidarSFT12.UsarConsolidacionHistorica(sem.Fin, DateTime.UtcNow.Date));
                    // The final rules are derived from the base rules, so both flags must be
                    // settled before this call.
                    reglasP = EnlaceComercialPro.Modulos.Asistencia.Servicios.AsistenciaCalculo.ReglasPrenomina(
                        reglBase, EsTecnicaDestino(ramP), EsAcSnapshot(sem.Centro));
                    // El clon DEBE correr en el alcance del cierre.
                    EnlaceComercialPro.Services.Cumplimiento.NominaPeriodo.Asignar(
                        EnlaceComercialPro.Services.Cumplimiento.NominaPeriodo.Preliminar(sem.Inicio, sem.Fin));
                }
                // ── Medición del SNAPSHOT del cierre ──
                // Toma ÚNICA: el Snapshot ya está FIJO (mismos empleados/centro/
                // ventana, corte inmutable).
                var medicion = (await CalcularMedicionSnapshotAsync(
                    db, id, sem, null, reglasP, null, _tiempo, _clientes, _tenant)).ToExpandoObject();
                // The pre-payroll is registered after measuring, with no rows or context, and
                // before the result is returned.
                await CierrePrenominaService.RegistrarPrenominaAsync(db, id, sem, rows: null, hh: null, ctx: null);
                return Ok(medicion);
            }
            catch { return StatusCode(500, "No se pudo verificar el recibo en este momento. Intenta de nuevo."); }
        }
    }
}
