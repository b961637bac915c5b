/*
 * Builds JSON-ready anonymous objects for the staff module: a board with one row per employee, and
 * a full file for a single employee. Each public method first opens the records database and stops
 * early when ConfiguradoAsync reports false. It then loads the schema flags with
 * ExpedientesEsquemaExport.CargarAsync, which decide which optional data is queried and shown, and
 * closes that connection. Only after that does it ask the central database about companion-app
 * access. App lookup failures never fail the request; they turn into "unknown" or "unavailable"
 * values.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Linq;
using System.Threading.Tasks;
using Dapper;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;
using EnlaceComercialPro.Modulos.Personal.Modelos;
using static EnlaceComercialPro.Modulos.Personal.Servicios.ExpedientesConsultas;

namespace EnlaceComercialPro.Modulos.Personal.Servicios {
    public static class ExpedientesTableroService {

        /// <summary>
        /// Formats as yyyy-MM-dd. A null date stays null, so the JSON gets null rather than an
        /// empty string.
        /// </summary>
        private static string? Fecha(DateTime? d) => d?.ToString("yyyy-MM-dd");

        /// <summary>
        /// Returns null when the module is not configured. The caller's hoy is passed through to
        /// Resumen, so summary flags are judged against that date.
        /// </summary>
        public static async Task<object?> TableroAsync(string conn, string central, string empresa, DateTime hoy, ILogger log) {
            EsquemaExpedientes s;
            List<ExpedienteFila> filas;
            // The records connection lives in this block so it is disposed before the central
            // database is contacted.
            await using (var cn = new SqlConnection(conn)) {
                await cn.OpenAsync();
                if (!await ExpedientesConsultas.ConfiguradoAsync(cn))
                    return null;
                s = await ExpedientesEsquemaExport.CargarAsync(cn);
                filas = await ExpedientesConsultas.TableroEmpleadosAsync(cn, s);
            }
            // A null set means access could not be determined, as opposed to an empty set, which
            // means nobody has access.
            var conApp = await ConAplicativoAsync(central, empresa, log);
            // In the rows, app is null when access is unknown and true or false otherwise; Resumen
            // receives the same null. docs takes Item1 of Avance, the count of documents held, to
            // be read against docsDe. turnoDelCentro is true only when the row's own Turno is null
            // but TurnoCentro is set.
            return new
            {
                lista = true,
                esquema = new { s.Centros, s.Turnos, s.Codigo, s.Sinc },
                app = conApp != null,
                docsDe = ExpedienteReglas.TotalRequeridos,
                filas = filas.Select(f => new
                {
                    id = f.Id, nombre = f.NombreCompleto, codigo = f.Codigo,
                    curp = f.Curp, nss = f.Nss, rfc = f.Rfc, puesto = f.Puesto, depto = f.Departamento,
                    periodo = f.Periodicidad, ingreso = Fecha(f.FechaIngreso),
                    estatus = f.Activo ? "Activo" : "Baja", baja = Fecha(f.FechaBaja),
                    centroId = f.CentroId, centro = f.Centro,
                    turnoId = f.TurnoId, turno = f.TurnoEfectivo,
                    turnoDelCentro = f.Turno == null && f.TurnoCentro != null,
                    docs = ExpedienteReglas.Avance(ExpedienteReglas.Tipos(f.DocTipos)).Item1,
                    app = conApp == null ? null : (bool?)conApp.Contains(f.Id),
                    pend = ExpedientesConsultas.Pendientes(f, s).Select(p => new { clave = p.Clave, texto = p.Texto, tono = p.Tono }),
                    kpi = ExpedientesConsultas.Resumen(f, s, conApp?.Contains(f.Id), hoy),
                }).ToList(),
            };
        }

        /// <summary>
        /// Returns null when either argument is blank, when the mapping table does not exist, or
        /// when any exception occurs. Exceptions are logged as warnings and never rethrown.
        /// </summary>
        static async Task<HashSet<int>?> ConAplicativoAsync(string central, string empresa, ILogger log) {
            if (string.IsNullOrWhiteSpace(central) || string.IsNullOrWhiteSpace(empresa))
                return null;
            try {
                await using var cn = new SqlConnection(central);
                await cn.OpenAsync();
                if (!await LoginCommands.TablaExisteAsync(cn, LoginCommands.NombreTablaMapeo))
                    return null;
                return await ExpedientesConsultas.IdsConAccesoMapeadoAsync(cn, empresa);
            } catch (Exception ex) {
                log.LogWarning(ex, "Tablero: no se pudo consultar el mapeo a usuarios.");
                return null;
            }
        }

        /// <summary>
        /// The tuple distinguishes three outcomes: (false, null) means the module is not
        /// configured, (true, null) means there is no employee with this id, and (true, file) is
        /// success.
        /// </summary>
        public static async Task<(bool ok, object? ficha)> FichaAsync(string conn, string central, string empresa, int id, ILogger log) {
            var centros = new List<PeriodoCentroExp>();
            var sinc = new List<EventoSincExpediente>();
            bool activa = false, pausada = false;
            EsquemaExpedientes s;
            ExpedienteFila? f;
            IEnumerable<object> documentos;
            List<DocumentoHistoria> eventos;
            await using (var cn = new SqlConnection(conn)) {
                await cn.OpenAsync();
                if (!await ExpedientesConsultas.ConfiguradoAsync(cn))
                    return (false, null);
                s = await ExpedientesEsquemaExport.CargarAsync(cn);
                f = await ExpedientesConsultas.FichaEmpleadoAsync(cn, s, id);
                if (f == null) return (true, null);
                documentos = await ExpedientesConsultas.DocumentosEmpleadoAsync(cn, id);
                eventos = await ExpedientesConsultas.HistoriaEmpleadoAsync(cn, id);
                // Centre periods are queried only when both the Periodos and Centros flags are
                // set; otherwise Historia receives an empty list.
                if (s.Periodos && s.Centros)
                    centros = await ExpedientesConsultas.PeriodosCentroEmpleadoAsync(cn, id);
                // Sync events load only under the Sinc flag. activa and pausada stay false unless
                // the configuration table exists.
                if (s.Sinc) {
                    sinc = await ExpedientesConsultas.SincEventosEmpleadoAsync(cn, id);
                    if (await LoginCommands.TablaExisteAsync(cn, ConfigCommands.NombreTabla)) {
                        var cfg = await ExpedientesSincBritevexConfig.ObtenerAsync(cn);
                        activa = cfg.Activa; pausada = cfg.Pausada;
                    }
                }
            }
            var app = await EstadoAplicativoEmpleadoAsync(central, empresa, id, log);
            // Avance yields documents held, documents expected and the missing ones, unpacked here
            // into avance.
            var (tiene, de, faltan) = ExpedienteReglas.Avance(ExpedienteReglas.Tipos(f.DocTipos));
            // camposBritevex is an empty array whenever the employee has no Codigo; otherwise it
            // lists every key of SincBritevexPlan.Campos.
            return (true, new
            {
                expediente = f,
                esquema = new { s.Centros, s.Turnos, s.Codigo, s.Sinc },
                documentos,
                tiposDocumento = ExpedienteReglas.Documentos.Select(d => new
                {
                    clave = d.Clave, nombre = d.Nombre, requerido = d.Requerido
                }),
                avance = new { tiene, de, faltan },
                pendientes = ExpedientesConsultas.Pendientes(f, s).Select(p => new { clave = p.Clave, texto = p.Texto, tono = p.Tono }),
                historia = ExpedientesConsultas.Historia(f, centros, sinc, eventos).Select(h => new { fecha = h.Fecha, titulo = h.Titulo, detalle = h.Detalle, tono = h.Tono }),
                camposBritevex = string.IsNullOrWhiteSpace(f.Codigo) ? Array.Empty<string>() : SincBritevexPlan.Campos.Keys.ToArray(),
                sinc = new { activa, pausada },
                app,
            });
        }

        /// <summary>
        /// Falls back to disponible = false in the same cases as ConAplicativoAsync. activo needs a
        /// positive user id plus both flags, so usuario 0 with activo and permitido true still
        /// yields false.
        /// </summary>
        static async Task<object> EstadoAplicativoEmpleadoAsync(string central, string empresa, int id, ILogger log) {
            if (string.IsNullOrWhiteSpace(central) || string.IsNullOrWhiteSpace(empresa))
                return new { disponible = false };
            try {
                await using var cn = new SqlConnection(central);
                await cn.OpenAsync();
                if (!await LoginCommands.TablaExisteAsync(cn, LoginCommands.NombreTablaMapeo))
                    return new { disponible = false };
                var (usuario, activo, permitido, dispositivos, ultimoUso) = await ExpedientesConsultas.EstadoAplicativoAsync(cn, empresa, id);
                return new { disponible = true, activo = usuario > 0 && activo && permitido, dispositivos, ultimoUso };
            }
            catch (Exception ex) {
                log.LogWarning(ex, "Expedientes: no se pudo consultar el aplicativo del empleado {Id}.", id);
                return new { disponible = false };
            }
        }
    }
}
