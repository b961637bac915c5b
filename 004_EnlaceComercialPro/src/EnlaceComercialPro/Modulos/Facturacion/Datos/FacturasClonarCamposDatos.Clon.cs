/*
 * The members that FacturasSDKController.ClonarDatosSat (ClonarDatosSatAsync) calls, under the names that part
 * uses, joined to the members of this class that do the same work under other names. The client and
 * line reads name the columns that part reads, over the tables this class already uses (Clientes,
 * CFDsFacturacion, PartidasDocumentoSat). The totals recalculation is not in the source:
 * FacturasClonarSql is a compile-only stand-in (every member ""), so it does not run here.
 */
using System.Data;
using Dapper;

namespace EnlaceComercialPro.Modulos.Facturacion.Datos
{
    public static partial class FacturasClonarCamposDatos
    {
        public static Task ActualizarCabeceraAsync(IDbConnection db, IDbTransaction tx, long documentId, CabeceraClon c)
            => CompletarCabeceraAsync(db, tx, documentId, c);

        public static Task<dynamic?> SelectClienteAsync(IDbConnection db, IDbTransaction tx, long clienteId)
            => db.QueryFirstOrDefaultAsync<dynamic?>(@"
SELECT RFC AS Rfc, ISNULL(RegimenFiscalReceptor,'') AS RegimenFiscal, NombreFiscal AS RazonSocial
FROM Clientes WHERE ClienteId = @cli", new { cli = clienteId }, tx);

        public static Task<int> ContarCfdAsync(IDbConnection db, IDbTransaction tx, long documentId)
            => db.ExecuteScalarAsync<int>("SELECT COUNT(1) FROM CFDsFacturacion WHERE DocumentoId = @id", new { id = documentId }, tx);

        public static Sentencia ConstruirInsertCfd(long documentId, HashSet<string> cfdCols, CfdClon c)
            => ArmarInsertarCfd(documentId, cfdCols, c);

        public static Task<int> ActualizarCfdAsync(IDbConnection db, IDbTransaction tx, long documentId, HashSet<string> cfdCols, CfdClon c)
            => CompletarCfdAsync(db, tx, documentId, cfdCols, c);

        // The lines of the document with their ItemId also as PartidaId, the name the clone reads.
        public static async Task<List<dynamic>> SelectPartidasAsync(IDbConnection db, IDbTransaction tx, long documentId)
            => (await db.QueryAsync<dynamic>(
                "SELECT ItemId AS PartidaId, * FROM PartidasDocumentoSat WHERE DocumentoId = @id ORDER BY Origen, ItemId",
                new { id = documentId }, tx)).ToList();

        public static Task<int> EliminarPartidaSatAsync(IDbConnection db, IDbTransaction tx, long itemId)
            => BorrarPartidaSatAsync(db, tx, itemId);

        public static Task<int> RecalcularTotalesAsync(IDbConnection db, IDbTransaction tx, long documentId)
            => db.ExecuteAsync(FacturasClonarSql.RecalcularTotales, new { id = documentId }, tx);
    }

    /* Compile-only stand-in: this statement is not in the source; it answers "". */
    internal static class FacturasClonarSql
    {
        internal static string RecalcularTotales => "";
    }
}
