/*
 * Keeps employee records in step with the payroll's employee list. RevisarAsync loads the current
 * payroll cut and compares it with stored snapshots through PlanSinc.Armar. It then records a
 * baseline, pauses, or carries out each planned action inside one transaction. ResolverAsync
 * closes a pending decision chosen by a person, while ConfigurarAsync and ReanudarAsync change the
 * automatic-run settings and then call RevisarAsync. Every writing method checks that the sync
 * tables exist, opens a transaction and asks for the lock named by Candado, backing out when that
 * request returns a negative value. EstadoAsync and NoSePuedeRevisarAsync only read.
 */
using System.Data;
using Dapper;
using EnlaceComercialPro.Modulos.Personal.Datos;
using EnlaceComercialPro.Modulos.Personal.Modelos;
using Microsoft.Data.SqlClient;

using SynoBex.Modulos.Personal.Datos;
using TipoAccionSinc = SynoBex.Modulos.Personal.Modelos.TipoAccionSinc;

namespace EnlaceComercialPro.Modulos.Personal.Servicios
{
    /// <summary>
    /// Sincroniza el expediente con BriteVex Nóminas.
    /// - Aquí la identidad es la CURP; el código de britevex es solo un apuntador.
    /// - Un empleado cuya CURP ya está en el expediente no se duplica: se registra como conflicto o se liga.
    /// </summary>
    public static class SincBritevexMotor
    {
        /// <summary>
        /// Lock name requested by RevisarAsync, ResolverAsync, ConfigurarAsync and ReanudarAsync,
        /// so their transactions queue against each other on the same name.
        /// </summary>
        public const string Candado = "ECP_ImportarBritevex";
        /// <summary>
        /// Origin text handed to the new-record builder for every expediente CrearAsync creates,
        /// including those created while resolving an identity decision.
        /// </summary>
        public const string Origen = "Creado por la sincronización con BriteVex Nóminas";

        /// <summary>
        /// Milliseconds passed with every lock request; every caller treats a negative result as
        /// the lock not obtained and rolls back.
        /// </summary>
        private const int EsperaCandadoMs = 5000;

        /// <summary>
        /// ResolverAsync lowercases the incoming action and then does an exact Contains against
        /// these arrays, so every entry must stay lowercase or it can never be chosen.
        /// </summary>
        public static readonly string[] OpcionesIdentidad = ["ligar", "cambiar en expediente", "ignorar"];
        public static readonly string[] OpcionesCurpDup = ["reingreso", "ignorar"];
        public static readonly string[] OpcionesDesaparecido = ["baja", "ignorar"];

        /// <summary>
        /// Summary of one review. RevisarAsync creates it and EjecutarAccionAsync and CrearAsync
        /// fill it in. Counters grow only when an action actually writes, so skipped links or
        /// retirements and CURP conflicts leave them unchanged and never reach the message.
        /// </summary>
        public sealed class Resultado
        {
            public bool Ok { get; set; }
            public string Mensaje { get; set; } = "";
            /// <summary>true: no había fotos guardadas y la corrida se limitó a registrar lo que ya había.</summary>
            public bool LineaBase { get; set; }
            /// <summary>true: la corrida se pausó en lugar de aplicar el plan.</summary>
            public bool Pausada { get; set; }
            public int Altas { get; set; }
            public int Bajas { get; set; }
            public int Reingresos { get; set; }
            public int Cambios { get; set; }
            public int Ligados { get; set; }
            /// <summary>
            /// Counts only the decisions created in this run, not ones that were already open.
            /// </summary>
            public int Decisiones { get; set; }
            /// <summary>Empleados dados de alta todavía sin un centro de costo equivalente.</summary>
            public List<string> SinCentro { get; } = [];
            /// <summary>Decisiones registradas en esta corrida.</summary>
            public List<string> NuevasDecisiones { get; } = [];
            /// <summary>Expedientes modificados: altas, bajas, reingresos, cambios y ligados.</summary>
            public int Aplicados => Altas + Bajas + Reingresos + Cambios + Ligados;
        }

        /// <summary>
        /// Bundles the shared connection, transaction, company, user and result so every action of
        /// a run writes through the same transaction and adds to the same counters.
        /// </summary>
        private sealed record AccionesCtx(SqlConnection Db, IDbTransaction Tx, string Empresa, string Usuario, Resultado R);

        /// <summary>
        /// Data for a status view, filled by EstadoAsync. When the sync tables are missing, it
        /// comes back with Lista false and every other member at its default.
        /// </summary>
        public sealed class Estado
        {
            public bool Lista { get; set; }
            public bool EsNomina { get; set; }
            public ConfigSincBritevex Config { get; set; } = new();
            /// <summary>
            /// Filled by EstadoAsync from a per-state count over the requested number of days; the
            /// first item of each pair is the key.
            /// </summary>
            public Dictionary<string, int> Conteo { get; set; } = [];
            /// <summary>
            /// Filled from the event query called without a day window or limit.
            /// </summary>
            public List<SincBritevexDatos.EventoFila> Pendientes { get; set; } = [];
            /// <summary>
            /// Events inside the day window, capped at 500 by EstadoAsync.
            /// </summary>
            public List<SincBritevexDatos.EventoFila> Eventos { get; set; } = [];
        }

        /// <summary>
        /// Una corrida: compara el corte de britevex con las fotos guardadas y aplica el plan.
        /// Si no hay fotos, solo registra la línea base.
        /// </summary>
        public static async Task<Resultado> RevisarAsync(string conn, string empresa, string usuario)
        {
            // Ok stays false on every early return, so a caller can tell a refused run apart from
            // one that found no differences.
            var r = new Resultado();
            await using var db = new SqlConnection(conn);
            await db.OpenAsync();

            if (!await SincBritevexDatos.TablasListasAsync(db))
            {
                r.Mensaje = "Las tablas de la sincronización todavía no están listas.";
                return r;
            }
            if (!await SincBritevexDatos.EsBaseNominaAsync(db))
            {
                r.Mensaje = "La base configurada no es una base de BriteVex Nóminas.";
                return r;
            }

            // Config and the payroll list are read before the transaction starts, so reading the
            // payroll does not hold the lock.
            var config = await SincBritevexDatos.ObtenerConfigAsync(db);
            // Entries for which T yields null for the code are dropped, and codes that differ only
            // in letter case collapse into one group that keeps its first entry. Every later step
            // can therefore key by code without duplicates.
            var empleados = (await NominaBritevexDatos.EmpleadosAsync<EmpleadoNominaCpq>(db))
                .Where(e => SincBritevexDatos.T(e.Codigo, 20) != null)
                .GroupBy(e => SincBritevexDatos.T(e.Codigo, 20), StringComparer.OrdinalIgnoreCase)
                .Select(g => g.First())
                .ToList();

            // Snapshots, actions, events, the purge and the run mark all share this transaction.
            // An exception before Commit disposes it uncommitted, so none of the run's writes
            // stay.
            using var tx = db.BeginTransaction();

            if ((await SincBritevexDatos.TryTomarCandadoAsync(db, tx, Candado, EsperaCandadoMs)) < 0)
            {
                tx.Rollback();
                r.Mensaje = "Hay otra corrida en curso; intenta de nuevo en un momento.";
                return r;
            }

            // An empty snapshot set means there is no earlier cut to compare with.
            var fotos = await SincBritevexDatos.FotosAsync(db, tx);
            if (fotos.Count == 0)
            {
                // Baseline run: every current employee is snapshotted and no record is touched.
                // Differences start counting from the next run.
                await SincBritevexDatos.GuardarFotosAsync(db, tx, empleados.Select(ExpedienteDesdeBritevex.Foto));
                await SincBritevexDatos.RegistrarEventoAsync(db, tx, "conflicto", "linea_base", null, null, null,
                    $"Primera corrida: se registraron {empleados.Count} empleado(s) como punto de partida.", null, null, "aplicado", null);
                await SincBritevexDatos.MarcarCorridaAsync(db, tx, null);
                tx.Commit();
                r.Ok = true;
                r.LineaBase = true;
                r.Mensaje = $"Punto de partida registrado: {empleados.Count} empleado(s). Las diferencias se aplican desde la próxima corrida.";
                return r;
            }

            // The planner gets the snapshots, the deduplicated payroll list, the records, the
            // config, the open and closed decisions and today's date as its reference.
            var abiertas = await SincBritevexDatos.DecisionesAbiertasAsync(db, tx);
            var cerradas = await SincBritevexDatos.DecisionesCerradasAsync(db, tx);
            var expedientes = (await SincBritevexDatos.ExpedientesSincAsync(db, tx)).ToList();
            var plan = SincBritevexPlan.Planear(fotos, empleados, expedientes, config, abiertas, cerradas, DateTime.Today);

            // A pause reason stops the run before any action. Snapshots are not rewritten and the
            // run is not marked, so the next run compares against the same old cut.
            if (plan.Pausar != null)
            {
                await SincBritevexDatos.PausarAsync(db, tx, plan.Pausar);
                await SincBritevexDatos.RegistrarEventoAsync(db, tx, "conflicto", "pausa", null, null, null,
                    plan.Pausar, null, null, "aplicado", null);
                await SincBritevexDatos.RegistrarBitacoraAsync(db, usuario, "pausar_automatica", plan.Pausar, null, tx);
                tx.Commit();
                r.Ok = true;
                r.Pausada = true;
                r.Mensaje = plan.Pausar;
                return r;
            }

            var c = new AccionesCtx(db, tx, empresa, usuario, r);
            // Actions run one by one in the planner's order, all on the shared context.
            foreach (var a in plan.Acciones)
                await EjecutarAccionAsync(c, a);

            // Snapshots are rewritten for every current employee except those in Retenidos. A held
            // code keeps its old snapshot, so the next run compares it against the same earlier
            // values.
            await SincBritevexDatos.GuardarFotosAsync(db, tx,
                empleados.Where(e => !plan.Retenidos.Contains(SincBritevexDatos.T(e.Codigo, 20))).Select(ExpedienteDesdeBritevex.Foto));

            // Codes that left the payroll lose their snapshot unless the plan holds them; a held
            // code keeps it for a later run.
            var actuales = empleados.Select(e => SincBritevexDatos.T(e.Codigo, 20)).ToHashSet(StringComparer.OrdinalIgnoreCase);
            foreach (var codigo in fotos.Keys.Where(k => !actuales.Contains(k) && !plan.Retenidos.Contains(k)))
                await SincBritevexDatos.BorrarFotoAsync(db, tx, codigo);

            await SincBritevexDatos.PurgarEventosAsync(db, tx);
            await SincBritevexDatos.MarcarCorridaAsync(db, tx, null);

            // The audit log gets an entry only when at least one record changed or a decision was
            // created.
            if (r.Aplicados + r.Decisiones > 0)
                await SincBritevexDatos.RegistrarBitacoraAsync(db, usuario, "revisar",
                    $"{empresa}: {r.Altas} alta(s), {r.Bajas} baja(s), {r.Reingresos} reingreso(s), {r.Ligados} ligado(s), {r.Cambios} cambio(s), {r.Decisiones} para decidir",
                    null, tx);

            tx.Commit();
            r.Ok = true;
            // Example: Altas 2, Decisiones 1 and the rest 0 give "2 altas, 1 decisión pendiente."
            // because zero counts come back null and are filtered out.
            r.Mensaje = r.Aplicados + r.Decisiones == 0
                ? "Sin diferencias con la nómina."
                : string.Join(", ", new[]
                {
                    Plural(r.Altas, "alta", "altas"),
                    Plural(r.Bajas, "baja", "bajas"),
                    Plural(r.Reingresos, "reingreso", "reingresos"),
                    Plural(r.Ligados, "ligado", "ligados"),
                    Plural(r.Cambios, "cambio", "cambios"),
                    Plural(r.Decisiones, "decisión pendiente", "decisiones pendientes")
                }.Where(s => s != null)) + ".";
            return r;
        }

        /// <summary>
        /// Returns null for zero so the summary can drop that part. For example, 1 gives "1 alta"
        /// and 3 gives "3 altas".
        /// </summary>
        private static string Plural(int n, string uno, string varios)
        {
            if (n != 0)
                return n.ToString() + " " + (n == 1 ? uno : varios);
            return null;
        }

        /// <summary>
        /// Applies one planned action through the shared context. A type not listed in the switch
        /// does nothing and counts nothing.
        /// </summary>
        private static async Task EjecutarAccionAsync(AccionesCtx c, AccionSinc a)
        {
            var db = c.Db;
            var tx = c.Tx;
            var usuario = c.Usuario;

            switch (a.Tipo)
            {
                case TipoAccionSinc.Crear:
                    await CrearAsync(c, a);
                    break;

                case TipoAccionSinc.Ligar:
                    // A zero result from the link call skips the action entirely: no reactivation,
                    // no event and no count.
                    if (await SincBritevexDatos.LigarAsync(db, tx, a.ExpedienteId.Value, a.Codigo, usuario) == 0)
                        break;
                    // Reactivation passes the action's date as it is, which may be null. The
                    // action is then counted as a rehire instead of a link.
                    if (a.Reactivar) await SincBritevexDatos.DevolverAsync(db, tx, a.ExpedienteId.Value, a.Fecha, usuario);
                    await SincBritevexDatos.RegistrarEventoAsync(db, tx, a.Reactivar ? "reingreso" : "ligado", null,
                        a.Codigo, a.ExpedienteId, a.Nombre, a.Detalle, null, null, "aplicado", null);
                    if (a.Reactivar) c.R.Reingresos++; else c.R.Ligados++;
                    break;

                case TipoAccionSinc.Baja:
                    // Baja needs a date on the action. A zero result from the retire call means
                    // nothing is logged or counted.
                    if (await SincBritevexDatos.RetirarAsync(db, tx, a.ExpedienteId.Value, a.Fecha.Value, usuario) == 0)
                        break;
                    await SincBritevexDatos.RegistrarEventoAsync(db, tx, "baja", null, a.Codigo, a.ExpedienteId,
                        a.Nombre, a.Detalle, "activo", "baja " + a.Fecha.Value.ToString("yyyy-MM-dd"), "aplicado", null);
                    c.R.Bajas++;
                    break;

                case TipoAccionSinc.Reingreso:
                    // Unlike Ligar and Baja, the rehire result is not checked, so the event and
                    // the count always follow.
                    await SincBritevexDatos.DevolverAsync(db, tx, a.ExpedienteId.Value, a.Fecha, usuario);
                    await SincBritevexDatos.RegistrarEventoAsync(db, tx, "reingreso", null, a.Codigo, a.ExpedienteId,
                        a.Nombre, a.Detalle, "baja", "activo", "aplicado", null);
                    c.R.Reingresos++;
                    break;

                case TipoAccionSinc.Cambio:
                    {
                        // Una CURP que ya pertenece a otro expediente no se escribe: queda como conflicto.
                        if (a.Campo == "curp" && a.Valor is string curp
                            && await SincBritevexDatos.ExpedienteConCurpAsync(db, tx, curp, a.ExpedienteId.Value) is int otro)
                        {
                            // The conflict is logged as already applied and no counter moves, so
                            // it does not appear in the run summary.
                            await SincBritevexDatos.RegistrarEventoAsync(db, tx, "conflicto", "curp", a.Codigo, a.ExpedienteId, a.Nombre,
                                $"La CURP {curp} ya está en el expediente {otro}; no se aplicó el cambio.", null, null, "aplicado", null);
                            break;
                        }

                        // Only a change that passed the CURP check reaches this point; other
                        // fields never take the check.
                        await SincBritevexDatos.AplicarCambioAsync(db, tx, a.ExpedienteId.Value, a.Campo, a.Valor, usuario);
                        await SincBritevexDatos.RegistrarEventoAsync(db, tx, "cambio", a.Campo, a.Codigo, a.ExpedienteId,
                            a.Nombre, a.Detalle, a.Antes, a.Despues, "aplicado", null);
                        c.R.Cambios++;
                        break;
                    }

                case TipoAccionSinc.Decision:
                    // Nace pendiente: el auxiliar la cierra desde la vista. La clave evita duplicarla.
                    await SincBritevexDatos.RegistrarEventoAsync(db, tx, "decision", a.Campo, a.Codigo, a.ExpedienteId,
                        a.Nombre, a.Detalle, null, null, "pendiente", a.Clave);
                    c.R.Decisiones++;
                    // Lists the decision as "Nombre (Codigo)" so the caller can show which people
                    // need attention.
                    c.R.NuevasDecisiones.Add(a.Nombre + " (" + a.Codigo + ")");
                    break;
            }
        }

        /// <summary>
        /// Creates one expediente from a payroll entry. It then tries to give the expediente a cost
        /// centre and a shift dated from the hire date, and logs one alta event with what was
        /// assigned. It returns early, writing only a conflict event, when the CURP already belongs
        /// to some expediente.
        /// </summary>
        private static async Task CrearAsync(AccionesCtx c, AccionSinc a)
        {
            var db = c.Db;
            var tx = c.Tx;
            var usuario = c.Usuario;
            var emp = a.Empleado;

            var curp = SincBritevexDatos.T(emp.Curp, 18);
            // Passes 0 as the id argument because no expediente exists yet. A non-null result
            // names the record that already holds this CURP.
            if (curp != null && await SincBritevexDatos.ExpedienteConCurpAsync(db, tx, curp, 0) is int existente)
            {
                await SincBritevexDatos.RegistrarEventoAsync(db, tx, "conflicto", "alta", a.Codigo, existente, a.Nombre,
                    $"La CURP {curp} ya está en el expediente {existente}; no se creó otro para el código {a.Codigo}.",
                    null, null, "aplicado", null);
                return;
            }

            var id = await SincBritevexDatos.CrearExpedienteAsync(db, tx,
                ExpedienteDesdeBritevex.Nuevo(emp, c.Empresa, usuario, Origen));
            // The payroll hire date, or today when there is none, with the time part dropped. The
            // centre and shift assignments use it as their start date.
            var ingreso = (ExpedienteDesdeBritevex.FechaIngreso(emp) ?? DateTime.Today).Date;
            // Each piece added below starts with a space because detalle is appended straight
            // after a.Detalle.
            var detalle = "";
            var centro = 0;
            string nombreCentro = null;
            var depto = SincBritevexDatos.T(emp.Departamento, 100);

            // Centres are only assigned when the centre feature is in use. Otherwise the record is
            // created with no centre and is not listed in SinCentro.
            if (await SincBritevexDatos.UsaCentrosAsync(db, tx))
            {
                var centros = (await SincBritevexDatos.CentrosAsync(db, tx)).ToList();
                if (depto != null)
                {
                    // A case-insensitive match on the department name. When nothing matches,
                    // FirstOrDefault gives the default tuple, whose Item1 of 0 sends the code to
                    // the department lookup.
                    centro = centros.FirstOrDefault(x => string.Equals(x.Item2, depto, StringComparison.OrdinalIgnoreCase)).Item1;
                    if (centro == 0)
                        centro = await SincBritevexDatos.CentroPorDeptoAsync(db, tx, depto);
                }
                // Last fallback: with exactly one centre, everyone goes there. For example, with
                // centres [(3, "Ventas")] and department "Almacén", neither lookup matches and
                // centre 3 is used.
                if (centro == 0 && centros.Count == 1)
                    centro = centros[0].Item1;

                if (centro > 0)
                {
                    nombreCentro = centros.FirstOrDefault(x => x.Item1 == centro).Item2;
                    // Whether a centre history row is also written is read from the data layer and
                    // passed in with the hire date.
                    await SincBritevexDatos.AsignarCentroAsync(db, tx, id, centro, usuario, ingreso,
                        await SincBritevexDatos.RegistraHistorialCentroAsync(db, tx));
                    detalle = detalle + " Centro: " + nombreCentro + ".";
                }
                else
                {
                    detalle = detalle + " Sin centro de costo equivalente.";
                    // With no centre, the hire is still counted, but its name is listed so the
                    // caller can report it.
                    c.R.SinCentro.Add(a.Nombre);
                }
            }

            var turno = SincBritevexDatos.T(emp.TurnoCpq, 50);
            // A shift is tried only with a centre assigned, a non-null shift name not starting
            // with "SIN" (case-sensitive), and shifts in use.
            if (centro > 0 && turno != null && !turno.StartsWith("SIN") && await SincBritevexDatos.UsaTurnosAsync(db, tx))
            {
                var idTurno = await SincBritevexDatos.TurnoAsync(db, tx, centro, turno);
                // Both the shift lookup for that centre and the assignability check must return
                // positive values. Otherwise the record keeps no shift and the detail says nothing
                // about it.
                if (idTurno > 0 && await SincBritevexDatos.PuedeAsignarTurnoAsync(db, tx, id, idTurno) > 0)
                {
                    await SincBritevexDatos.AsignarTurnoAsync(db, tx, id, idTurno, ingreso, usuario);
                    detalle = detalle + " Turno: " + turno + ".";
                }
            }

            // The centre name goes in as the after-value of the event and is null when no centre
            // was assigned.
            await SincBritevexDatos.RegistrarEventoAsync(db, tx, "alta", null, a.Codigo, id, a.Nombre,
                a.Detalle + detalle, null, nombreCentro, "aplicado", null);
            c.R.Altas++;
        }

        /// <summary>
        /// Applies a person's choice to one pending decision event. The choice must be one of the
        /// options for the event's subtype. The method marks the event with the choice and its
        /// outcome, logs it, and commits. Every refusal rolls back and returns false with a
        /// message.
        /// </summary>
        public static async Task<(bool Ok, string Mensaje)> ResolverAsync(string conn, string empresa, int eventoId, string accion, string usuario)
        {
            // Normalizes the action, so null becomes "" (never valid) and " Ligar " becomes
            // "ligar".
            accion = (accion ?? "").Trim().ToLowerInvariant();
            await using var db = new SqlConnection(conn);
            await db.OpenAsync();

            if (!await SincBritevexDatos.TablasListasAsync(db))
                return (false, "Las tablas de la sincronización todavía no están listas.");

            // When the database is not a payroll database, the list stays empty. Every identity or
            // duplicate-CURP decision then falls into the code-no-longer-present branch.
            var empleados = await SincBritevexDatos.EsBaseNominaAsync(db)
                ? (await NominaBritevexDatos.EmpleadosAsync<EmpleadoNominaCpq>(db)).ToList()
                : new List<EmpleadoNominaCpq>();

            using var tx = db.BeginTransaction();

            if ((await SincBritevexDatos.TryTomarCandadoAsync(db, tx, Candado, EsperaCandadoMs)) < 0)
            {
                tx.Rollback();
                return (false, "La base de datos no está disponible.");
            }

            var ev = await SincBritevexDatos.EventoAsync(db, tx, eventoId);
            // Only events of type "decision" can be resolved here; a missing id or any other type
            // is refused.
            if (ev == null || ev.Tipo != "decision")
            {
                tx.Rollback();
                return (false, "No se encontró el conflicto.");
            }

            // Same mapping as Opciones. An unknown subtype gets an empty array, so every action
            // for it is refused.
            var opciones = ev.Subtipo switch
            {
                "identidad" => OpcionesIdentidad,
                "curp_duplicada" => OpcionesCurpDup,
                "desaparecido" => OpcionesDesaparecido,
                _ => Array.Empty<string>()
            };
            if (!opciones.Contains(accion))
            {
                tx.Rollback();
                return (false, "Acción no válida para este tipo de conflicto.");
            }

            var codigo = (ev.Codigo ?? "").Trim();
            // Looks up the event's code in the payroll list with the same T call and
            // case-insensitive comparison used by RevisarAsync.
            var emp = empleados.FirstOrDefault(e => string.Equals(SincBritevexDatos.T(e.Codigo, 20), codigo, StringComparison.OrdinalIgnoreCase));
            string mensaje;

            // A vanished-code decision does not need the payroll entry, so it is handled before
            // the check for a missing entry.
            if (ev.Subtipo == "desaparecido")
            {
                if (accion == "baja" && ev.ExpedienteId is int idBaja)
                {
                    // Retires as of today, but only when the event carries an expediente id.
                    // Choosing "baja" on an event without one ends as "Ignorado."
                    await SincBritevexDatos.RetirarAsync(db, tx, idBaja, DateTime.Today, usuario);
                    await SincBritevexDatos.RegistrarEventoAsync(db, tx, "baja", null, codigo, idBaja, ev.Nombre,
                        $"Baja decidida por {usuario}: el código {codigo} ya no está en la nómina.",
                        "activo", "baja " + DateTime.Today.ToString("yyyy-MM-dd"), "aplicado", null);
                    mensaje = "Dado de baja.";
                }
                else
                {
                    mensaje = "Ignorado.";
                }
                // The snapshot is dropped for both baja and ignore.
                await SincBritevexDatos.BorrarFotoAsync(db, tx, codigo);
            }
            else if (emp == null)
            {
                // Whatever was chosen, a code no longer in the payroll only loses its snapshot,
                // and the decision is closed with this message.
                mensaje = "El código " + codigo + " ya no está en la nómina; se descartó su foto.";
                await SincBritevexDatos.BorrarFotoAsync(db, tx, codigo);
            }
            else if (ev.Subtipo == "identidad")
            {
                // The helpers return text instead of throwing, so even a refused identity update
                // still closes the decision with that text.
                if (accion == "ligar")
                    mensaje = await LigarOCrearAsync(db, tx, empresa, usuario, ev.ExpedienteId, emp);
                else if (accion == "cambiar en expediente")
                    mensaje = await ActualizarIdentidadAsync(db, tx, usuario, ev.ExpedienteId, emp);
                else
                    mensaje = "Ignorado.";
                // The snapshot is refreshed from the current payroll entry for every choice,
                // ignore included.
                await SincBritevexDatos.GuardarFotosAsync(db, tx, new[] { ExpedienteDesdeBritevex.Foto(emp) });
            }
            else
            {
                // Only the duplicate-CURP subtype reaches this branch, because the option check
                // already refused any other subtype.
                if (accion == "reingreso" && ev.ExpedienteId is int idLigar)
                {
                    await SincBritevexDatos.LigarCodigoAsync(db, tx, idLigar, codigo, usuario);
                    // Links first, then reactivates only when the payroll status counts as active.
                    // The event is logged as reingreso or ligado to match.
                    var activo = SincBritevexDatos.EsActivo(emp.Estado);
                    if (activo)
                        await SincBritevexDatos.DevolverAsync(db, tx, idLigar, ExpedienteDesdeBritevex.FechaIngreso(emp), usuario);
                    await SincBritevexDatos.RegistrarEventoAsync(db, tx, activo ? "reingreso" : "ligado", null, codigo, idLigar, ev.Nombre,
                        string.Concat(new[] { "Resuelto por ", usuario, ": se ligó el código ", codigo, activo ? " y se reactivó." : "." }),
                        null, null, "aplicado", null);
                    mensaje = "Se ligó el código " + codigo + (activo ? " y se reactivó el expediente." : ".");
                }
                else
                {
                    mensaje = "Ignorado: la CURP sigue duplicada.";
                }
                // Both choices refresh the snapshot from the current payroll entry.
                await SincBritevexDatos.GuardarFotosAsync(db, tx, new[] { ExpedienteDesdeBritevex.Foto(emp) });
            }

            // The stored resolution reads like "ligar: Se ligó a …", with the action followed by
            // the message that is also returned.
            await SincBritevexDatos.MarcarEventoAsync(db, tx, eventoId, accion + ": " + mensaje, usuario);
            await SincBritevexDatos.RegistrarBitacoraAsync(db, usuario, "resolver_conflicto",
                $"{empresa}: evento {eventoId} ({ev.Subtipo}), código {codigo} → {accion}: {mensaje}", null, tx);
            tx.Commit();
            return (true, mensaje);
        }

        /// <summary>
        /// Liga el código con el expediente que ya tiene la CURP; si no hay ninguno, da de alta uno nuevo.
        /// </summary>
        private static async Task<string> LigarOCrearAsync(SqlConnection db, IDbTransaction tx, string empresa, string usuario, int? anterior, EmpleadoNominaCpq emp)
        {
            // Resolves the "ligar" choice and returns the text that closes the decision.
            var codigo = SincBritevexDatos.T(emp.Codigo, 20);
            // The previous record is unlinked before the CURP search, so when that same record
            // holds the CURP it is found again and linked with the new code.
            if (anterior is int previo)
                await SincBritevexDatos.DesligarAsync(db, tx, previo, usuario);

            var curp = SincBritevexDatos.T(emp.Curp, 18);
            // A missing CURP skips the search and always leads to creating a new record.
            if (curp != null && await SincBritevexDatos.ExpedienteConCurpAsync(db, tx, curp, 0) is int id)
            {
                await SincBritevexDatos.LigarCodigoAsync(db, tx, id, codigo, usuario);
                await SincBritevexDatos.RegistrarEventoAsync(db, tx, "ligado", null, codigo, id, ExpedienteDesdeBritevex.NombreCompleto(emp),
                    $"Resuelto por {usuario}: código {codigo} ligado por CURP.", null, null, "aplicado", null);
                return string.Concat(new[] { "Se ligó a ", ExpedienteDesdeBritevex.NombreCompleto(emp), " con el código ", codigo, "." });
            }

            // CrearAsync runs with a throwaway Resultado, so its counters and the SinCentro list
            // are discarded. The CURP check inside it runs again.
            var c = new AccionesCtx(db, tx, empresa, usuario, new Resultado());
            var a = new AccionSinc
            {
                Tipo = TipoAccionSinc.Crear,
                Codigo = codigo,
                Nombre = ExpedienteDesdeBritevex.NombreCompleto(emp),
                Empleado = emp,
                Detalle = $"Resuelto por {usuario}: código {codigo} dado de alta."
            };
            await CrearAsync(c, a);
            return "Se creó el expediente de " + ExpedienteDesdeBritevex.NombreCompleto(emp) + ".";
        }

        /// <summary>
        /// Toma nombre, CURP, NSS y RFC de la nómina y los escribe en el expediente.
        /// </summary>
        private static async Task<string> ActualizarIdentidadAsync(SqlConnection db, IDbTransaction tx, string usuario, int? id, EmpleadoNominaCpq emp)
        {
            // Without an expediente id, nothing is written and this text closes the decision.
            if (id is not int expediente)
                return "El conflicto no trae expediente.";

            var foto = ExpedienteDesdeBritevex.Foto(emp);
            // The record's own id is passed with the CURP. A non-null result names another record,
            // and the method returns before writing any field.
            if (foto.Curp != null && await SincBritevexDatos.ExpedienteConCurpAsync(db, tx, foto.Curp, expediente) is int otro)
                return $"La CURP {foto.Curp} ya está en el expediente {otro}.";

            // The name is always written; CURP, NSS and RFC are written only when the payroll has
            // a non-null value, so empty payroll fields never clear them.
            await SincBritevexDatos.AplicarCambioAsync(db, tx, expediente, "nombre", foto.Nombre, usuario);
            if (foto.Curp != null)
                await SincBritevexDatos.AplicarCambioAsync(db, tx, expediente, "curp", foto.Curp, usuario);
            if (foto.Nss != null)
                await SincBritevexDatos.AplicarCambioAsync(db, tx, expediente, "nss", foto.Nss, usuario);
            if (foto.Rfc != null)
                await SincBritevexDatos.AplicarCambioAsync(db, tx, expediente, "rfc", foto.Rfc, usuario);

            // One event covers all identity fields under the "identidad" subtype instead of one
            // per field.
            await SincBritevexDatos.RegistrarEventoAsync(db, tx, "cambio", "identidad", foto.Codigo, expediente, foto.Nombre,
                "Resuelto por " + usuario + ": identidad tomada de la nómina.", null, null, "aplicado", null);
            return "Se actualizaron los datos de identidad del expediente.";
        }

        public static string[] Opciones(string subtipo)
        {
            // Same subtype-to-options mapping that ResolverAsync uses to check an action; an
            // unknown subtype gets an empty array.
            return subtipo switch
            {
                "identidad" => OpcionesIdentidad,
                "curp_duplicada" => OpcionesCurpDup,
                "desaparecido" => OpcionesDesaparecido,
                _ => Array.Empty<string>()
            };
        }

        public static async Task<Estado> EstadoAsync(string conn, int dias)
        {
            var r = new Estado();
            await using var db = new SqlConnection(conn);
            await db.OpenAsync();
            // Without the sync tables, only Lista stays false and the rest keep defaults.
            if (!await SincBritevexDatos.TablasListasAsync(db)) return r;
            r.Lista = true;
            r.EsNomina = await SincBritevexDatos.EsBaseNominaAsync(db);
            r.Config = await SincBritevexDatos.ObtenerConfigAsync(db);
            r.Conteo = (await SincBritevexDatos.ConteoPorEstadoAsync(db, dias)).ToDictionary(x => x.Item1, x => x.Item2);
            r.Pendientes = (await SincBritevexDatos.EventosAsync(db)).ToList();
            r.Eventos = (await SincBritevexDatos.EventosAsync(db, dias, 500)).ToList();
            return r;
        }

        /// <summary>
        /// Guarda la configuración. Si la corrida automática se activa (o estaba en pausa), cierra las
        /// decisiones abiertas y corre una revisión en seguida.
        /// </summary>
        public static async Task<(bool Ok, string Mensaje, bool TareasAjustadas)> ConfigurarAsync(
            string conn, string empresa, ConfigSincBritevex d, string usuario)
        {
            // Declared outside the connection block so it is known after that block commits and
            // closes its connection, before RevisarAsync opens its own and requests the same lock.
            bool cortarServicio;
            await using (var db = new SqlConnection(conn))
            {
                await db.OpenAsync();

                if (!await SincBritevexDatos.TablasListasAsync(db))
                    return (false, "Las tablas de la sincronización todavía no están listas.", false);
                // The payroll check only applies when turning automatic runs on, so switching them
                // off works on any database.
                if (d.Activa && !await SincBritevexDatos.EsBaseNominaAsync(db))
                    return (false, "La base configurada no es una base de BriteVex Nóminas.", false);

                using var tx = db.BeginTransaction();

                if ((await SincBritevexDatos.TryTomarCandadoAsync(db, tx, Candado, EsperaCandadoMs)) < 0)
                {
                    tx.Rollback();
                    // Only this lock failure returns true as the third value; every other path
                    // returns false.
                    return (false, "La base de datos no está disponible.", true);
                }

                var anterior = await SincBritevexDatos.ObtenerConfigAsync(db, tx);
                // True when activating from off or from paused. For example, previous Activa true
                // and Pausada false with d.Activa true gives false: the settings are saved and no
                // review runs.
                cortarServicio = d.Activa && (!anterior.Activa || anterior.Pausada);

                // Open decisions are closed before a fresh start, so RevisarAsync runs with no
                // carried-over open decisions.
                if (cortarServicio) await SincBritevexDatos.CerrarDecisionesAbiertasAsync(db, tx);

                // The restart flag goes to the save along with the new settings.
                await SincBritevexDatos.GuardarConfigAsync(db, tx, d, cortarServicio, usuario);

                await SincBritevexDatos.RegistrarBitacoraAsync(db, usuario, "configurar_automatica",
                    $"{empresa}: {(d.Activa ? "automática" : "manual")}, altas {d.CrearAltas}, bajas {d.PasarBajas}, cambios {d.ActualizarDatos}, cada {d.IntervaloMin} min",
                    null, tx);
                tx.Commit();
            }

            // A save that does not start or restart automatic runs returns here without a review.
            if (!cortarServicio)
                return (true, d.Activa ? "Corrida automática activada." : "Corrida automática desactivada.", false);

            var r = await RevisarAsync(conn, empresa, usuario);
            // With interval 15 and no differences, the message is "Sin diferencias con la nómina.
            // Se revisará cada 15 min."; a failed review returns only its own message.
            return (r.Ok, r.Ok ? r.Mensaje + " Se revisará cada " + d.IntervaloMin.ToString() + " min." : r.Mensaje, false);
        }

        /// <summary>
        /// Quita la pausa de la corrida automática y corre una revisión en seguida.
        /// </summary>
        public static async Task<(bool Ok, string Mensaje, bool Reactivada)> ReanudarAsync(string conn, string empresa, string usuario)
        {
            await using (var db = new SqlConnection(conn))
            {
                await db.OpenAsync();

                if (!await SincBritevexDatos.TablasListasAsync(db))
                    return (false, "Las tablas de la sincronización todavía no están listas.", false);

                using var tx = db.BeginTransaction();

                if ((await SincBritevexDatos.TryTomarCandadoAsync(db, tx, Candado, EsperaCandadoMs)) < 0)
                {
                    tx.Rollback();
                    return (false, "La base de datos no está disponible.", true);
                }

                // Not paused means nothing changes: the transaction rolls back, yet the call
                // reports Ok with an explanation.
                if (!(await SincBritevexDatos.ObtenerConfigAsync(db, tx)).Pausada)
                {
                    tx.Rollback();
                    return (true, "No está en pausa: no hay nada que reanudar.", false);
                }

                // Open decisions are closed and the pause cleared in one commit. The review that
                // follows can pause the run again if its plan asks for it.
                await SincBritevexDatos.CerrarDecisionesAbiertasAsync(db, tx);
                await SincBritevexDatos.QuitarPausaAsync(db, tx, usuario);
                await SincBritevexDatos.RegistrarBitacoraAsync(db, usuario, "reanudar", empresa + ": corrida automática reanudada", null, tx);
                tx.Commit();
            }

            // Runs after the block above has committed and closed its connection, so the lock
            // request inside RevisarAsync is a fresh one.
            var r = await RevisarAsync(conn, empresa, usuario);
            return (r.Ok, r.Ok ? "Reanudada. " + r.Mensaje : r.Mensaje, false);
        }

        /// <summary>
        /// Devuelve por qué no se puede revisar ahora, o null si se puede.
        /// </summary>
        public static async Task<string> NoSePuedeRevisarAsync(string conn)
        {
            await using var db = new SqlConnection(conn);
            await db.OpenAsync();

            if (!await SincBritevexDatos.TablasListasAsync(db))
                return "Las tablas de la sincronización todavía no están listas.";

            // Reads the config without a transaction or the lock and does not check the database
            // type. A null result means a review may run.
            var config = await SincBritevexDatos.ObtenerConfigAsync(db);
            return !config.Activa
                ? "La corrida automática no está activa."
                : config.Pausada
                    ? "Está en pausa: hay diferencias por revisar. Revisalas y reactívala desde la configuración."
                    : null;
        }
    }
}
