/*
 * The look-ups the ProxyBridge piece of ComprasFlujoController takes through `using static ComprasFlujoServicio`
 * (the budget summary of a requisition's POs) and the warehouse-entry steps it names
 * (MigracionEntradas, TrazasHelpers), written from its calls: joined to ComprasRequisicionesDatos
 * where it holds the read; the rest over the compile-only holder ComprasFlujoOcFacturasSql.
 */
using Dapper;
using EnlaceComercialPro.Modulos.Compras.Datos;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Compras.Servicios
{
    public static class ComprasFlujoServicio
    {
        internal static Task<(string, decimal, bool)> CabeceraOcAsync(SqlConnection db, long oc) =>
            db.QueryFirstOrDefaultAsync<(string, decimal, bool)>(ComprasFlujoOcFacturasSql.CabeceraOc, new { oc });

        internal static Task<List<long>> FacturasDeOcAsync(SqlConnection db, long oc) => ComprasRequisicionesDatos.FacturasDeOcAsync(db, oc);

        internal static Task<decimal> TotalFacturadoAsync(SqlConnection db, List<long> facs) =>
            db.ExecuteScalarAsync<decimal>(ComprasFlujoOcFacturasSql.TotalFacturado, new { facs });

        internal static Task<decimal?> PrecioOcAsync(SqlConnection db, long oc, int producto) => ComprasRequisicionesDatos.PrecioEnOcAsync(db, oc, producto);

        internal static Task<decimal?> PrecioFacturadoAsync(SqlConnection db, List<long> facs, int producto) =>
            ComprasRequisicionesDatos.PrecioFacturadoAsync(db, facs, producto);
    }
}

namespace EnlaceComercialPro.Modulos.Compras
{
    internal static class MigracionEntradas
    {
        internal static Task<(int, int, int)> ConteosAlmacenAsync(SqlConnection db, long submitId, SqlTransaction tx) =>
            db.QueryFirstOrDefaultAsync<(int, int, int)>(ComprasFlujoOcFacturasSql.ConteosAlmacen, new { submitId }, tx);
    }

    internal static class TrazasHelpers
    {
        internal static Task<int> RegistrarOperacionAsync(SqlConnection db, long submitId, string tipo, string usuario, SqlTransaction tx) =>
            db.ExecuteAsync(ComprasFlujoOcFacturasSql.RegistrarOperacion, new { submitId, tipo, usuario }, tx);
    }
}
