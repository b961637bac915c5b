/*
 * Serves two mobile attendance requests, each opening its own SQL connection and running its
 * checks in a fixed order: first the portal function must be enabled, then the employee must be
 * active. A failed check returns a state code early instead of throwing. The screen-opening path
 * then loads the shift adjusted to a yesterday-to-today window, today's punches, the next punch,
 * the enabled function keys and a face-registration status that falls back to null on error. The
 * order path instead checks today's help-alert count against a cap and asks AsistenciaBodyData for
 * the next punch.
 */
using System;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using static EnlaceComercialPro.Modulos.Asistencia.Servicios.AsistenciaCalculo;
using EnlaceComercialPro.Modulos.Asistencia.Modelos;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Asistencia.Servicios
{
    /// <summary>
    /// El celular del MENSAJERO supervisado (Módulo Asistencia, iteración movil: opciones de asistencia).
    /// Un servicio por operación, cada uno con su propia conexión (acceso concurrente seguro).
    /// Toda la API sale ya armada — el celular solo pinta.
    /// </summary>
    public static class MovilAsistenciaServicio
    {
        /// <summary>Validación y estado del mensajero para abrir la pantalla (una sola ida).</summary>
        public static async Task<InicioAsistApp> InicioAsync(
            string conexion, int expedienteId, DateTime ahora, ILogger? log)
        {
            using var db = new SqlConnection(conexion);
            await db.OpenAsync();

            // MSTS3045502040: sin permiso del portal → la app no entra a Asistencia.
            if (!await AsistenciaData.FuncionDisponibleAsync(
                    db, MSTSConstantesModulo.MSTS3045502040_CONTROL_DE_ASISTENCIA_CONSULTA_MENSAJEROS))
                return new InicioAsistApp { Estado = EstadoAsistApp.SinTablas };

            var emp = await AsistenciaData.ObtenerEmpleadoAsync(db, expedienteId);
            // A missing employee makes emp?.Estatus null, which also differs from "A", so both
            // cases return NoActivo; past this line emp is known to be non-null, which the
            // dereferences below rely on.
            if (emp?.Estatus != "A") return new InicioAsistApp { Estado = EstadoAsistApp.NoActivo };

            // Turno vigente del mensajero, ajustado a la ventana de ayer a hoy.
            DateTime hoy = ahora.Date;
            // The inner call fetches the shift by TurnoId, work centre and expediente, and the
            // outer call adjusts it between two midnights: the previous day's and the current
            // day's, taken from ahora.
            Turno turno = await AsistenciaData.AjustarTurnoAsync(
                db,
                await AsistenciaData.ObtenerTurnoAsync(db, emp.TurnoId, emp.CentroTrabajoId, null, expedienteId),
                expedienteId, hoy.AddDays(-1), hoy);

            // The day is taken from the ahora argument, not the server clock, so the caller
            // decides which date counts as today.
            var checadas = await AsistenciaData.ChecadasDelDiaAsync(
                db, expedienteId, DateOnly.FromDateTime(ahora));
            // The next expected punch and the display list are both derived from the same punch
            // list and the same ahora.
            var (siguiente, vista) = AsistenciaData.ArmarChecadas(checadas, ahora);

            // Listo is only reached after both the permission and the active-employee checks have
            // passed.
            return new InicioAsistApp
            {
                Estado = EstadoAsistApp.Listo, Nombre = emp.Nombre, Planta = emp.Centro,
                Turno = AsistenciaData.DescribirTurno(turno),
                Siguiente = siguiente,
                Checadas = vista,
                // Biblioteca en vivo del catálogo del Módulo Asistencia: si MSTS se reordena
                // o gana un ID nuevo, el móvil ya lo trae actualizado — cero números hardcodeados.
                Funciones = (await AsistenciaData.ObtenerFuncionesAsync(db))
                    .Where(f => f.Value).Select(f => f.Key).ToList(),
                Rostro = await EstadoRostroAsync(db, expedienteId, log)
            };
        }

        /// <summary>Estado del registro de rostro del mensajero; null si no aplica o falla.</summary>
        private static async Task<object?> EstadoRostroAsync(
            SqlConnection db, int expedienteId, ILogger? log)
        {
            try
            {
                // Disponible false yields null, so the client gets no face object either when it
                // does not apply or when the read fails.
                var estado = await RostroSolicitud.EstadoAsync(db, expedienteId);
                return estado.Disponible
                    ? new { registrado = estado.Registrado, solicitud = estado.Solicitud, nota = estado.Nota }
                    : null;
            }
            catch (Exception e)
            {
                // The error is logged only when a logger is supplied, and the screen still opens
                // with Rostro null.
                log?.LogWarning(e, "No se pudo leer el estado de rostro del mensajero.");
                return null;
            }
        }

        /// <summary>Siguiente checada del MENSAJERO para el pedido indicado. El empaquetado
        /// vive en AsistenciaBodyData.</summary>
        public static async Task<(EstadoAsistApp EstadoApp, string? Siguiente)> EnlaceChecadaAsync(
            string conexion, string? empresa, int expedienteId, string? tipoPedido)
        {
            using var db = new SqlConnection(conexion);
            await db.OpenAsync();
            if (!await AsistenciaData.FuncionDisponibleAsync(
                    db, MSTSConstantesModulo.MSTS3045502040_CONTROL_DE_ASISTENCIA_CONSULTA_MENSAJEROS))
                return (EstadoAsistApp.SinTablas, null);

            // This lookup differs from the one in InicioAsync, and its Telefono is passed on to
            // the next-punch call.
            var emp = await AsistenciaData.ObtenerEmpleadoEnlaceAsync(db, expedienteId);
            // The cap check below uses >=, so with a cap of 5 and five alerts already counted
            // today the request returns Tope.
            if (emp?.Estatus != "A") return (EstadoAsistApp.NoActivo, null);

            // Tope diario de avisos de ayuda del mensajero.
            if (await AsistenciaData.AyudaAvisosHoyAsync(db, expedienteId, AsistenciaData.IdModulo)
                    >= AsistenciaData.TopeMensajesAyuda)
                return (EstadoAsistApp.Tope, null);

            // Código de asignación del pedido; vacío → sin código.
            string? codigoAsignacion = AsistenciaEnfoque.Limpio(tipoPedido);
            // Limpio's result is passed through, except that an empty string becomes null, so an
            // empty order type reaches AsistenciaBodyData as null.
            string? siguiente = await AsistenciaBodyData.BioSSiguienteAsistenciaAsync(
                db, empresa, expedienteId,
                codigoAsignacion == "" ? null : codigoAsignacion,
                emp.Telefono, 3, "ASISTENCIA", null);
            return (EstadoAsistApp.Listo, siguiente);
        }
    }
}
