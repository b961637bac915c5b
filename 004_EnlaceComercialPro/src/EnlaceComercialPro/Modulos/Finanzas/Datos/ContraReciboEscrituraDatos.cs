/*
 * Holds the write and locking commands for counter-receipts. Most take an IDbTransaction, which
 * must be the one open on db. BloquearClienteAsync takes a per-customer application lock owned by
 * the transaction, so it lasts until commit or rollback, and ExisteBloqueandoAsync holds the
 * receipt row the same way. The remaining methods check conflicts, insert or update the master
 * row, replace its mark rows in tbCR_MarcasFactura, and append or strip a tag in the Folio column
 * of vwParaCR. MarcarFacturaAsync and the QuitarMarca methods are the two halves of that tagging,
 * so a tag that is appended must later be removed with matching text.
 */
using Dapper;
using EnlaceComercialPro.Modulos.Finanzas.Modelos;
using EnlaceComercialPro.Models;
using System.Data;

namespace EnlaceComercialPro.Modulos.Finanzas.Datos
{
    public static class ContraReciboEscrituraDatos
    {
        public static async Task<List<FacturaCandidataCR>> CandidatasFolioAsync(
            IDbConnection db, IDbTransaction t, string folio, string folioLimpio, long clienteId)
        {
            // Candidates are invoices of this customer whose folio matches raw or without hyphens,
            // ordered by reception date and then Folio2. The query runs inside the caller's
            // transaction, and the rows are returned as a list.
            string sql = @"
SELECT
DocumentId      AS DocumentId,
Folio           AS Folio,
MiEmpresaID     AS ClienteId,
ClienteNombre   AS ClienteNombre,
Serie           AS Serie,
Folio2          AS Folio2,
FechaRecepcionD AS FechaRecepcionD,
Pagos_str       AS Pagos_str
FROM Paquete_EB.vwParaCR WITH (NOLOCK)
WHERE (Folio = @folio OR REPLACE(Folio,'-','') = @folioLimpio)
  AND MiEmpresaID = @cli
ORDER BY FechaRecepcionD ASC, Folio2 ASC;";
            var rows = await db.QueryAsync<FacturaCandidataCR>(sql, new { folio, folioLimpio, cli = clienteId }, t);
            return rows.ToList();
        }
        public static Task<int> FacturasDeOtroClienteAsync(IDbConnection db, IDbTransaction? t, string folio, string folioLimpio, long clienteId)
        {
            // A count above zero means the same folio also belongs to an invoice of another
            // customer.
            const string CHECK_OTRO_CLIENTE = @"SELECT COUNT(1) FROM Paquete_EB.vwParaCR WITH (NOLOCK)
WHERE (Folio = @folio OR REPLACE(Folio,'-','') = @folioLimpio) AND MiEmpresaID <> @cli;";
            return db.ExecuteScalarAsync<int>(CHECK_OTRO_CLIENTE, new { folio, folioLimpio, cli = clienteId }, t);
        }

        public static Task<IEnumerable<DetalleMarcaCR>> DetallesAsync(IDbConnection db, IDbTransaction? t, int idCR)
        {
            const string CHECK_DETALLES = @"SELECT DocumentId, Folio, ClienteId
FROM tbCR_MarcasFactura WHERE IdCR = @idCR;";
            return db.QueryAsync<DetalleMarcaCR>(CHECK_DETALLES, new { idCR }, t);
        }
        public static Task QuitarMarcaAsync(IDbConnection db, IDbTransaction? t, long documentId, string marcaConPipe, string marca)
        {
            // The pipe-prefixed text is removed first so the second statement does not leave a
            // stray pipe behind. For example, with marcaConPipe "|X" and marca "X", "A1|X" becomes
            // "A1" in the first statement and the second finds nothing to remove. REPLACE removes
            // every occurrence.
            const string QUITAR_MARCA = @"
UPDATE Paquete_EB.vwParaCR
SET Folio = REPLACE(Folio, @marcaConPipe, '')
WHERE DocumentId = @doc AND Folio LIKE '%' + @marcaConPipe + '%';
UPDATE Paquete_EB.vwParaCR
SET Folio = REPLACE(Folio, @marca, '')
WHERE DocumentId = @doc AND Folio LIKE '%' + @marca + '%';";
            return db.ExecuteAsync(QUITAR_MARCA, new { doc = documentId, marcaConPipe, marca }, t);
        }
        public static Task QuitarMarcaPorFolioAsync(IDbConnection db, IDbTransaction? t, string folio, string folioLimpio, long clienteId, string marcaConPipe, string marca)
        {
            // Does the same removal as QuitarMarcaAsync, but picks the invoices by folio (raw or
            // without hyphens) and customer instead of by document id.
            const string QUITAR_MARCA_POR_FOLIO = @"
UPDATE Paquete_EB.vwParaCR
  SET Folio = REPLACE(Folio, @marcaConPipe, '')
  WHERE (Folio = @folio OR REPLACE(Folio,'-','') = @folioLimpio) AND MiEmpresaID = @cli
    AND Folio LIKE '%' + @marcaConPipe + '%';
UPDATE Paquete_EB.vwParaCR
  SET Folio = REPLACE(Folio, @marca, '')
  WHERE (Folio = @folio OR REPLACE(Folio,'-','') = @folioLimpio) AND MiEmpresaID = @cli
    AND Folio LIKE '%' + @marca + '%';";
            return db.ExecuteAsync(QUITAR_MARCA_POR_FOLIO, new { folio, folioLimpio, cli = clienteId, marcaConPipe, marca }, t);
        }

        // ----------------------------------
        // Verificar bloqueo de cliente
        // ----------------------------------
        public static Task<int> BloquearClienteAsync(IDbConnection db, IDbTransaction t, long clienteId)
        {
            // sp_getapplock returns 0 or 1 when the lock is granted and a negative value when it
            // is not. The resource name embeds the customer id, so transactions on the same
            // customer run one at a time. The lock is owned by the transaction and is released at
            // commit or rollback.
            const string BLOQUEAR_CLIENTE = @"
DECLARE @resultado int;
EXEC @resultado = sp_getapplock @Resource = @k, @LockMode = 'Exclusive', @LockOwner = 'Transaction';
SELECT @resultado;";
            return db.ExecuteScalarAsync<int>(
                new CommandDefinition(BLOQUEAR_CLIENTE, new { k = $"ContraRecibos_BloqueoCliente_{clienteId}" }, transaction: t)
            );
        }

        public static Task<int> ExisteBloqueandoAsync(IDbConnection db, IDbTransaction t, int id)
        {
            // HOLDLOCK keeps the shared lock on the receipt row until the transaction ends, so the
            // row cannot be changed or deleted while the caller works. Returns 1 when the receipt
            // exists and 0 otherwise.
            const string BLOQUEANDO_SQL = @"
SELECT CASE WHEN EXISTS(
    SELECT 1
    FROM tbMaestroContraRecibos M WITH (HOLDLOCK)
    WHERE M.Id = @id
) THEN 1 ELSE 0 END;";
            return db.ExecuteScalarAsync<int>(
                new CommandDefinition(BLOQUEANDO_SQL, new { id }, t)
            );
        }
        public static Task<int> PagosRegistradosAsync(IDbConnection db, IDbTransaction t, int id)
        {
            // Counts the receipt's rows in tbCR_MarcasFactura.
            const string PAGOS_REGISTRADOS_SQL = @"SELECT COUNT(1) FROM tbCR_MarcasFactura WITH (NOLOCK) WHERE IdCR = @id;";
            return db.ExecuteScalarAsync<int>(PAGOS_REGISTRADOS_SQL, new { id }, t);
        }

        public static Task<DateTime?> FechaAsync(IDbConnection db, IDbTransaction? t, int id)
        {
            // Returns null when no receipt has that id.
            const string SELECT_FECHA = @"SELECT FechaCR FROM tbMaestroContraRecibos WHERE Id = @id;";
            return db.QueryFirstOrDefaultAsync<DateTime?>(SELECT_FECHA, new { id }, t);
        }
        public static Task<long?> ClienteAsync(IDbConnection db, IDbTransaction? t, int id)
        {
            const string SELECT_CLIENTE = @"SELECT BusinessEntityID FROM tbMaestroContraRecibos WHERE Id = @id;";
            return db.ExecuteScalarAsync<long?>(SELECT_CLIENTE, new { id }, t);
        }
        // ----------------------------------
        // Buscar si existe otro CR donde la factura ya esté amarrada
        // ----------------------------------
        public static Task<int?> OtroCrConFacturaAsync(
            IDbConnection db,
            IDbTransaction t,
            int id,
            long documentId,
            long clienteId,
            string folioCap,
            string folioBd,
            string folioCompleto)
        {
            // Looks for a different receipt that already holds this document. The document id must
            // match, and so must either the customer or one of the three folio forms. Returns that
            // receipt's id, or null when there is none.
            return db.QueryFirstOrDefaultAsync<int?>(
                new CommandDefinition(
        @"
SELECT TOP 1 IdCR 
FROM tbCR_MarcasFactura
WHERE IdCR <> @id
   AND ( DocumentId = @doc AND (ClienteId = @cli OR Folio = @folioCap OR Folio = @folioBd OR Folio = @folioCompleto) );
",
                    new
                    {
                        id,
                        doc = documentId,
                        cli = clienteId,
                        folioCap,
                        folioBd,
                        folioCompleto
                    },
                    t
                )
            );
        }

        public static Task ActualizarAsync(IDbConnection db, IDbTransaction t, MaestroContraRecibo data, int id)
        {
            // Changes only the customer, date and plant. The folio and the file fields keep their
            // stored values.
            string actualizarSql = @"
UPDATE tbMaestroContraRecibos
SET
    BusinessEntityID = @BusinessEntityID,
    FechaCR          = @FechaCR,
    Planta           = @Planta
WHERE id = @id;";
            return db.ExecuteAsync(
                 new CommandDefinition(actualizarSql,
                     new
                     {
                         data.BusinessEntityID,
                         data.FechaCR,
                         data.Planta,
                         id
                     }, transaction: t)
            );
        }


        public static Task<int> InsertarAsync(IDbConnection db, IDbTransaction t, MaestroContraRecibo data)
        {
            // SCOPE_IDENTITY runs in the same batch, so it returns the id generated by this
            // INSERT. Dapper fills the parameters from the properties of data with matching names,
            // and QuerySingleAsync throws unless exactly one row comes back.
            string insertarSql = @"
INSERT INTO tbMaestroContraRecibos (
    folio,
    BusinessEntityID,
    FechaCR,
    Planta,
    rutaArchivo,
    nombreArchivo
) VALUES (
@folio,
@BusinessEntityID,
@FechaCR,
@Planta,
@rutaArchivo,
@nombreArchivo
);
SELECT CAST(SCOPE_IDENTITY() AS int);";
            return db.QuerySingleAsync<int>(
                new CommandDefinition(insertarSql, data, transaction: t
            ));
        }
        // ----------------------------------
        public static Task BorrarDetallesAsync(IDbConnection db, IDbTransaction t, int id)
        {
            // Removes every mark row of the receipt. This does not strip the tags that
            // MarcarFacturaAsync appended in vwParaCR.
            return db.ExecuteAsync(
             new CommandDefinition(
            @"DELETE FROM  tbCR_MarcasFactura WHERE IdCR = @id;
",
                 new { id },
                 t));
        }

        public static Task BorrarAsync(IDbConnection db, IDbTransaction t, int id)
        {
            // Deletes only the master row. Mark rows are removed separately with
            // BorrarDetallesAsync.
            const string BORRAR_BASE = @"DELETE FROM tbMaestroContraRecibos WHERE id = @id;";
            return db.ExecuteAsync(new CommandDefinition(BORRAR_BASE, new { id }, transaction: t));
        }

        public static Task InsertarDetalleAsync(IDbConnection db, IDbTransaction t, string folio, int id, string planta, int orden, long documentId)
        {
            return db.ExecuteAsync(
                new CommandDefinition(
            @"
INSERT INTO tbCR_MarcasFactura ( Folio, IdCR, Posicion, DocumentId, ClienteId, Planta )
SELECT 
                @Folio,
                @id,
                @Orden,
                @doc, 
                ( SELECT TOP 1 MiEmpresaID FROM Paquete_EB.vwParaCR WITH (NOLOCK) WHERE DocumentId = @doc ),
                @Planta;",
                    new { Folio = folio, id, Planta = planta, Orden = orden, doc = documentId },
                    t )
            );
        }

        public static Task MarcarFacturaAsync(IDbConnection db, IDbTransaction t, long documentId, int id, string fechaStr)
        {
            // Appends "|CR#" and the receipt id to the invoice's folio each time it is called. For
            // example, "A100" with id 7 becomes "A100|CR#7". CONCAT treats a NULL folio as empty,
            // which gives "|CR#7".
            return db.ExecuteAsync(
                    new CommandDefinition(
                @"
UPDATE Paquete_EB.vwParaCR
SET Folio = CONCAT(Folio, '|CR#', @id)
WHERE DocumentId = @doc;",
                new { doc = documentId, id, fechaStr },
                t)
            );
        }
    }
}
