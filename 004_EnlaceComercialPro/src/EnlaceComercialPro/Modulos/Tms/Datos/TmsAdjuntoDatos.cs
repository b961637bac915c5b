/*
 * Holds the checks used when registering trip expenses: a duplicate file by hash, a fiscal UUID
 * already used, the expense amount, and sharing of an attachment. Each method runs one scalar
 * query on a connection owned by the caller. AdjuntoUrlAsync returns the same kind of value
 * (Documents.AttachedRelativeUrl) that OtrosConMismoAdjuntoAsync compares exactly, so the first
 * can feed the second.
 */
using System.Data;
using System.Threading.Tasks;
using Dapper;

namespace EnlaceComercialPro.Modulos.Tms.Datos
{
    /// <summary>
    /// Static helpers with no state of their own; every query is parameterized through Dapper.
    /// </summary>
    public static class TmsAdjuntoDatos
    {
        /// <summary>
        /// Duplicado PDF por hash. Un gasto actual (no cancelado) del MISMO viaje y del MISMO
        /// operador cuyo adjunto tenga el mismo sha.
        /// </summary>
        public static Task<int> GastoConMismoArchivoAsync(IDbConnection db, int viajeId, string sha, int operadorId) =>
            db.ExecuteScalarAsync<int>(@"SELECT COUNT(1)
                FROM TMS.Gastos g
                JOIN dbo.Documents D ON D.DocumentId = g.IdComprobanteGasto
                  AND D.DocumentType = 14
                  AND D.DocumentStatus NOT IN ('CAN','Cancelado')
                WHERE g.IdViaje = @v AND g.IdOperador = @op AND g.bActivo = 1
                  AND D.AttachedRelativeUrl LIKE '%' + @h + '%';",
                new { v = viajeId, h = "-" + sha + ".", op = operadorId });

        /// <summary>
        /// Gastos vigentes (no cancelados) registrados con el mismo UUID. <paramref name="uuidMayusculas"/>
        /// debe venir ya en MAYUSCULAS.
        /// </summary>
        public static Task<int> GastosConUuidAsync(IDbConnection db, string uuidMayusculas) =>
            db.ExecuteScalarAsync<int>(@"SELECT COUNT(1)
                FROM dbo.Gastos gl
                WHERE EXISTS (SELECT 1 FROM dbo.CFDIBGasto cb
                              WHERE UPPER(LTRIM(RTRIM(cb.CFDIBGastoUUID))) = @u
                                AND cb.CFDIBGastoStatus <> 'Cancelado');",
                new { u = uuidMayusculas });

        /// <summary>
        /// Importe del gasto.
        /// </summary>
        public static Task<decimal> ImporteAsync(IDbConnection db, int gastoId) =>
            db.ExecuteScalarAsync<decimal>(@"SELECT ISNULL(SUM(CFDIBGastoTotal),0) FROM dbo.Gastos g
                JOIN dbo.CFDIBGasto cb ON cb.CFDIBGastoId = g.IdComprobanteGasto WHERE g.Id=@id",
                new { id = gastoId });

        /// <summary>
        /// URL del adjunto de UN gasto.
        /// </summary>
        public static Task<string> AdjuntoUrlAsync(IDbConnection db, int gastoId) =>
            db.QueryFirstOrDefaultAsync<string>(@"SELECT d.AttachedRelativeUrl FROM TMS.Gastos g
                JOIN dbo.Documents d ON d.DocumentId = g.IdComprobanteGasto WHERE g.Id=@id",
                new { id = gastoId });

        /// <summary>
        /// Los otros gastos que comparten el mismo adjunto.
        /// </summary>
        public static Task<int> OtrosConMismoAdjuntoAsync(IDbConnection db, string rel, int gastoId) =>
            db.ExecuteScalarAsync<int>(@"SELECT COUNT(1) FROM TMS.Gastos g
                JOIN dbo.Documents d ON d.DocumentId = g.IdComprobanteGasto
                WHERE d.AttachedRelativeUrl = @rel AND g.Id <> @id", new { rel, id = gastoId });
    }
}
