/*
 * Moves one incoming purchase order to another folder within a single transaction. It locks the
 * order, reads its state and invoice tracking, and refuses the move on any failed check. Only when
 * every check passes does it update the order rows and commit. It then writes an audit entry and a
 * log line from the state read before the updates.
 */
using Dapper;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;
using Microsoft.Extensions.Options;
using EnlaceComercialPro.Modulos.Ventas.Modelos;

namespace EnlaceComercialPro.Modulos.Ventas.Servicios.BuzonOC
{
    public partial class BuzonOCService : IBuzonOCService
    {
        public async Task<(bool ok, string? error)> MoverCarpetaAsync(
            int idEntrante, bool esAdmin, string usuario)
        {
            await using var conn = new SqlConnection(_configuracion.GetConexionIBC());
            await conn.OpenAsync();
            // Every early return below leaves the transaction uncommitted, and disposing it rolls
            // back, so a refused move changes nothing.
            await using var tx = (SqlTransaction)await conn.BeginTransactionAsync();

            // The lock name is a fixed prefix plus the order id, so concurrent moves of the same
            // order contend. A negative result means the lock was not granted.
            int bloqueo = await AdquirirBloqueoAsync(conn, tx, Cadenas.Obtener(11833) + idEntrante.ToString());
            if (bloqueo < 0)
            {
                return (ok: false, error: Cadenas.Obtener(11834));
            }

            dynamic estado = await ObtenerEstadoAsync(conn, tx, idEntrante);
            if (estado == null)
            {
                return (ok: false, error: Cadenas.Obtener(11835));
            }

            string carpetaActual = (string)(estado.Carpeta ?? "");
            string costoActual = (string)(estado.Costo ?? "");
            var registros = await ObtenerSeguimientoFacturasAsync(conn, new int[1] { idEntrante }, tx);
            if (registros.Any(f => f.Viva))
            {
                return (ok: false, error: Cadenas.Obtener(11837));
            }

            bool hayTimbradas = registros.Any(f => f.Timbrada);
            if (hayTimbradas || Convert.ToInt32(estado.RebotePendiente) == 1)
            {
                return (ok: false, error: Cadenas.Obtener(11839));
            }

            // Admins skip this check. Other callers must match the stored owner, ignoring case,
            // and a separate message is returned when the owner equals one fixed value.
            if (!esAdmin && !string.Equals(costoActual, usuario, StringComparison.OrdinalIgnoreCase))
            {
                string mensaje = string.Equals(costoActual, Cadenas.Obtener(11757)) ? Cadenas.Obtener(11841) : Cadenas.Obtener(11840);
                return (ok: false, error: mensaje);
            }

            await ActualizarEntranteAsync(conn, tx, idEntrante);
            await ActualizarSeguimientoAsync(conn, tx, idEntrante);
            await ActualizarPartidasAsync(conn, tx, idEntrante);
            await tx.CommitAsync();

            // Uses values read before the updates, so it describes the order as it was before the
            // move.
            string detalle = Cadenas.Obtener(11842) + idEntrante + Cadenas.Obtener(11843) + ((string)estado.Comprador ?? Cadenas.Obtener(11713)) + Cadenas.Obtener(11845) + ((string)estado.Fecha ?? Cadenas.Obtener(6630)) + Cadenas.Obtener(6672) + Cadenas.Obtener(11847) + ((string)estado.Asignada ?? Cadenas.Obtener(6630)) + Cadenas.Obtener(11849) + costoActual + Cadenas.Obtener(11850) + carpetaActual + Cadenas.Obtener(11851) + ((string)estado.MotivoRebote ?? Cadenas.Obtener(6630));
            // Runs after commit and outside the transaction. A failure only logs a warning and the
            // move still counts as done.
            try
            {
                // A 60-character user name keeps only its first 50 characters.
                await RegistrarBitacoraAsync(conn, (usuario.Length > 50) ? usuario.Substring(0, 50) : usuario, detalle);
            }
            catch (Exception ex)
            {
                _logger.LogWarning(ex, Cadenas.Obtener(11853), new object[1] { idEntrante });
            }

            _logger.LogInformation(Cadenas.Obtener(11854), new object[2] { detalle, usuario });
            return (ok: true, error: null);
        }
    }
}
