/*
 * The CFDI reads and writes that ComprasFlujoController's ProcesarCaptura piece (supplier CFDI capture) calls as
 * ComprasCfdiRepository.*, written from that caller: the purchase already holding a UUID is the
 * module's assigned-document look-up (ComprasCfdiRecibidoDatos); the approved mark and the supplier
 * status statements are not in the source (ComprasFlujoOcFacturasSql, compile-only).
 */
using Dapper;
using EnlaceComercialPro.Modulos.Compras.Datos;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Compras.Controllers;

internal static class ComprasCfdiRepository
{
    internal static Task<long?> BuscarCompraPorUuidAsync(SqlConnection conn, string uuidMayus) =>
        ComprasCfdiRecibidoDatos.DocumentoAsignadoAsync(conn, uuidMayus);

    internal static Task<int> MarcarCfdiAprobadoAsync(SqlConnection conn, string uuidMayus) =>
        conn.ExecuteAsync(ComprasFlujoOcFacturasSql.MarcarCfdiAprobado, new { uuid = uuidMayus });

    internal static Task<int> ActualizarEstatusProveedorAsync(SqlConnection conn, int estatus, long proveedorId) =>
        conn.ExecuteAsync(ComprasFlujoOcFacturasSql.EstatusProveedor, new { estatus, proveedorId });
}
