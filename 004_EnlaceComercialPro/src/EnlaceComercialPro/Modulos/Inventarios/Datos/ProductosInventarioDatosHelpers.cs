/*
 * The movement check of ProductosInventarioDatos.GuardarFlagsAsync, written from its caller: the
 * same check ProductosEdicionDatos runs inside the caller's transaction.
 */
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Inventarios.Datos;

internal static class ProductosInventarioDatosHelpers
{
    internal static class FolioUlidHelpers
    {
        internal static Task<bool> ProductoTieneMovimientosAsync(SqlConnection cn, long id, SqlTransaction tx) =>
            ProductosEdicionDatos.TieneMovimientosAsync(cn, id, tx);
    }
}
