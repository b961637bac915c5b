/*
 * Prepares a payment for stamping. It takes a named SQL Server application lock per payment, then
 * reads the payment header into a compact record.
 */
using System.Threading.Tasks;
using Dapper;
using RepLec = Kepler.Timbrado.Pagos.RepPagoLectura;

namespace EnlaceComercialPro.Modulos.Facturacion.Datos
{
    /// <summary>
    /// Candado y lectura del Pago REP previos al timbrado.
    /// </summary>
    public static class PagosTimbrarDatos
    {
        /// <summary>
        /// Resumen minimo del REP para el timbrado.
        /// </summary>
        public sealed record RepParaTimbrar(
            bool Existe,
            System.Nullable<System.DateTime> Fecha,
            System.Nullable<long> CurrencyID,
            string? FormaPago,
            int FacturasExt);

        /// <summary>
        /// Builds the lock name from the payment id, so 57 gives "RepLibroBanco:57" and different
        /// payments never block each other.
        /// </summary>
        public static string Recurso(long finOpId) => $"RepLibroBanco:{finOpId}";

        /// <summary>
        /// Returns the sp_getapplock status: 0 or 1 means granted, negative means timeout, deadlock
        /// or error. The wait is capped at 120000 ms. Because the owner is the session, the lock
        /// lasts until it is released or the connection closes, so the same open connection must be
        /// used through stamping.
        /// </summary>
        public static Task<int> CandadoAsync(System.Data.IDbConnection db, string recurso)
            => db.ExecuteScalarAsync<int>(@"declare @c int; exec @c = sp_getapplock @Resource = @res, @LockMode = 'Exclusive', @LockOwner = 'Session', @LockTimeout = 120000; select @c;", new { res = recurso });

        public static async Task<RepParaTimbrar> LeerAsync(System.Data.IDbConnection db, long finOpId)
        {
            // Dapper fills the value tuple by column position. If no row is found, the tuple stays
            // at its defaults, so Existe becomes false and FacturasExt becomes 0.
            var row = await db.QueryFirstOrDefaultAsync<(int Existe, System.DateTime? Fecha, long? CurrencyID, string? FormaPago, int FacturasExt)>(RepLec.CabeceraSQL, new { finOpId });
            return new RepParaTimbrar(row.Existe == 1, row.Fecha, row.CurrencyID, row.FormaPago, row.FacturasExt);
        }
    }
}
