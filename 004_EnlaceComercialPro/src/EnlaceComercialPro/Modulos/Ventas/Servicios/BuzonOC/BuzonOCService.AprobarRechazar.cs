/*
 * Approves or rejects one incoming order by id, each on its own connection. Approval checks the
 * approval schema, marks the row approved, writes an audit entry, then marks approved documents
 * processed. Rejection marks the row rejected and writes an audit entry only when a row changed.
 */
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;
using System.Linq;
using System.Threading.Tasks;

namespace EnlaceComercialPro.Modulos.Ventas.Servicios.BuzonOC
{
    public partial class BuzonOCService : IBuzonOCService
    {
        public async Task<(bool ok, string? mensaje)> AprobarAsync(int idEntrante, string? usuario)
        {
            await using var conn = new SqlConnection(_conexiones.GetConexionIBC());
            await conn.OpenAsync();

            // Without the approval schema nothing is written and a failure message is returned.
            if (!await TieneEsquemaAprobacionAsync(conn, null)) return (false, nsj.dltz(11821));

            var filas = await MarcarAprobadoAsync(conn, idEntrante, Truncar(usuario, (int)nsh.dltr(2949)));
            // Zero affected rows means the id was not updated, so no audit entry or processing
            // follows.
            if (filas == 0) return (false, nsj.dltz(11943));

            await RegistrarBitacoraAsync(conn, idEntrante, nsj.dltz(11944), nsj.dltz(11945), usuario, null);
            // Runs only after the approval audit entry, scoped to this id.
            await MarcarProcesadosEnIbcAsync(conn, idEntrante);
            return (true, null);
        }

        private async Task MarcarProcesadosEnIbcAsync(SqlConnection conn, int? soloId)
        {
            // When not synchronized, nothing is marked and no entries are written.
            if (!await EstaSincronizadoAsync(conn, null))
            {
                return;
            }

            var tieneEsquema = await TieneEsquemaAprobacionAsync(conn, null);
            var aprobados = (await MarcarAprobadosProcesadosAsync(conn, tieneEsquema, soloId)).ToList();
            // Only goods-document rows get an audit entry and a log line; the entry text depends
            // on TipoDocto, with a formatted fallback for other types.
            foreach (var aprobado in aprobados.Where(x => EsTramoDocumentoMercancia(x.CveDocum, x.TipoDocto)))
            {
                await RegistrarBitacoraAsync(conn, aprobado.IdEntrante, nsj.dltz(11946),
                    aprobado.TipoDocto == nsj.dltz(11814) ? nsj.dltz(11949)
                    : aprobado.TipoDocto == nsj.dltz(11808) ? nsj.dltz(11948)
                    : string.Format(nsj.dltz(11947), aprobado.TipoDocto), nsj.dltz(5738), null);
                _logger.LogInformation(nsj.dltz(11950), aprobado.IdEntrante, aprobado.CveDocum, aprobado.TipoDocto);
            }
        }

        public async Task<bool> RechazarAsync(int idEntrante, string motivo, string? usuario)
        {
            await using var conn = new SqlConnection(_conexiones.GetConexionIBC());

            var filas = await MarcarRechazadoAsync(conn, idEntrante, Truncar(motivo, (int)nsh.dltr(5341)), Truncar(usuario, (int)nsh.dltr(2949)));
            // The audit entry gets the full reason, while the stored one was truncated.
            if (filas > 0)
            {
                await RegistrarBitacoraAsync(conn, idEntrante, nsj.dltz(11951), motivo, usuario, null);
            }
            return filas > 0;
        }
    }
}
