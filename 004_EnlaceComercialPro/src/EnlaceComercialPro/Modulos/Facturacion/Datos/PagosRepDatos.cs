/*
 * Dapper queries over a connection supplied by the caller that read payment complement data. Two
 * invoice lookups share one base SELECT. Each adds a customer filter and then either a document id
 * or a folio with hyphens removed, returning rows with an open balance. The other reads fetch the
 * origin payment of a clone, count clones whose complement is not cancelled, and list clones with
 * a computed real balance. The class holds no state, so calls can come in any order.
 */
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using Dapper;

namespace EnlaceComercialPro.Modulos.Facturacion.Datos
{
    /// <summary>
    /// Datos (Dapper) para el detalle del Pago REP.
    /// </summary>
    public static class PagosRepDatos
    {
        /// <summary>
        /// Row shape for both invoice lookups; Dapper fills it by matching the column aliases
        /// produced by Chip.
        /// </summary>
        public sealed class FacturaPagoRow
        {
            public long DocumentID { get; set; }
            public string? FolioCompleto { get; set; }
            /// <summary>
            /// Holds CC2.ID when that complement has a cancellation in progress and is enabled,
            /// otherwise 0, so any nonzero value means a cancellation is in progress.
            /// </summary>
            public int CancelacionEnProceso { get; set; }
            public int Cancelada { get; set; }
            public long? CurrencyID { get; set; }
            public int? DocumentTypeID { get; set; }
            public string? Uuid { get; set; }
            public string? MetodoPago { get; set; }
            /// <summary>
            /// Sum of the linked, non-cancelled, non-deleted amounts that point at the complement,
            /// rounded to two decimals, and 0 when there are none; for example 100.255 plus 50
            /// gives 150.26.
            /// </summary>
            public decimal Saldo { get; set; }
        }

        /// <summary>
        /// Returns a list rather than a single row because the joins over references and dispatches
        /// can yield several rows.
        /// </summary>
        public static async Task<List<FacturaPagoRow>> FacturaPorIdAsync(IDbConnection db, long clienteId, long docId)
        {
            // Concatenating with the const Chip gives one constant string; the appended text
            // starts with 'and' because Chip ends inside its WHERE clause.
            const string SQL = Chip + @"
and disp.businessEntityID = @clienteId and disp.uSaldoPorcobrar > 0 and disp.uSaldoPorcobrar = 2
and disp.DocumentID = @docId";
            return (await db.QueryAsync<FacturaPagoRow>(SQL, new { clienteId, docId })).ToList();
        }

        /// <summary>
        /// Shared base query. It joins the complement to its payment references, the referenced
        /// invoice, the complement that owns the reference, the customer and the dispatch. It keeps
        /// only live, transferred, unpaid, uncancelled debit invoices. Callers must append their
        /// own filters, starting with 'and'.
        /// </summary>
        private const string Chip = @"SELECT 
ccfdi1.id as DocumentID,  ccfdi1.FolioCompleto
,ISNULL(CC2.ID,0)AS CancelacionEnProceso
,CASE WHEN (ccfdi1.StatusInDico = 0 AND CFDICanceladoManualmente = 1) THEN (SELECT name FROM ccompdropdowns WHERE ID = (SELECT MAX(ID) FROM ccompdropdowns WHERE sectionID = 44)) ELSE (SELECT name FROM ccompdropdowns WHERE ID = ccfdi1.StatusInDico) END AS Cancelada
,ccfdi1.CurrencyID, ccfdi1.DocumentTypeID, ccfdi1.TimbreFiscalUUID as Uuid , ccfdi1.FormaPago as MetodoPago
,ROUND(ISNULL((SELECT SUM (amount) FROM concavoirdoctosfin WHERE PayableReceivableID = ccfdi1.ID AND linked = 1 AND Cancelado = 0 AND eliminado = 0), 0), 2) AS Saldo 
from CCOMPCFDICOMPLEMENTOPAGO cc 
join CCOMPFINANCIALOPERATIONCFDISREF r1 on r1.ID = cc.FinancialOperationCFDI 
join concavoirdoctosfin cd1 on cd1.ID = r1.InvoiceID 
join CCOMPCFDICOMPLEMENTOPAGO ccfdi1 on ccfdi1.ID = r1.CompPagoComplemenID 
LEFT JOIN CCOMPCFDICOMPLEMENTOPAGO CC2 ON CC2.ID = R1.CompPagoComplemenID AND CC2.CancelacionEnProceso = 1 AND CC2.Habilitado = 1 
join businessentities be1 on be1.ID = cd1.businessEntityID 
join CCOMPDISPATCH disp on disp.DocumentID = cc.ID 
WHERE ccfdi1.Eliminado = 0 AND disp.bantransferred = 1 AND ccfdi1.Status = 1 AND cd1.eliminado = 0 and cd1.Cancelado = 0 and cd1.DebitCredit = 1 
AND cd1.IsPaid = 0 AND cd1.Status = 1";

        public static async Task<List<FacturaPagoRow>> FacturasPorFolioAsync(IDbConnection db, long clienteId, string folio)
        {
            // Matches Serie concatenated with Folio after removing hyphens, so serie 'A-' with
            // folio '120' matches only when @folio is 'A120'; callers must pass the folio without
            // hyphens.
            const string SQL = Chip + @"
and disp.businessEntityID = @clienteId and disp.uSaldoPorcobrar > 0 and disp.uSaldoPorcobrar = 2
and REPLACE(ccfdi1.Serie + ccfdi1.Folio, '-', '') = @folio";
            return (await db.QueryAsync<FacturaPagoRow>(SQL, new { clienteId, folio })).ToList();
        }

        /// <summary>
        /// Row for the origin payment of a clone, read from concavoirdoctosfin.
        /// </summary>
        public sealed class ClonOrigenRow
        {
            public long Id { get; set; }
            public long? BusinessEntityID { get; set; }
            public decimal Amount { get; set; }
            public int Cancelado { get; set; }
            public int Eliminado { get; set; }
            public long? ModuleID { get; set; }
            public int? DocumentTypeID { get; set; }
        }

        /// <summary>Pago origen de un clon.</summary>
        public static Task<ClonOrigenRow?> ClonOrigenAsync(IDbConnection db, long finOpId)
            => db.QueryFirstOrDefaultAsync<ClonOrigenRow>(
                @"SELECT BusinessEntityID, Amount, Cancelado, Eliminado, ModuleID, DocumentTypeID
      FROM concavoirdoctosfin WHERE ID = @finOpId", new { finOpId });

        /// <summary>Clones vivos (REP sin cancelar) del origen.</summary>
        public static Task<int> ClonesVivosAsync(IDbConnection db, long finOpId)
            => db.ExecuteScalarAsync<int>(
                @"SELECT COUNT(1) FROM concavoirdoctosfin c
      JOIN ccompcfdicomplementopago com ON com.ID = c.PayableReceivableID
      WHERE c.TipoPagoClon = CAST(@tag AS VARCHAR(32))
        AND com.IsCanceled = 0
        AND c.cancelado = 0 AND c.eliminado = 0",
                new { tag = ("" + finOpId.ToString()) });

        /// <summary>
        /// Row for each clone. SaldoReal combines returned amounts from live documents with the MXN
        /// totals of transferred dispatches, rounded to two decimals.
        /// </summary>
        public sealed class ClonLigaRow
        {
            public long DocumentID { get; set; }
            public string? Folio { get; set; }
            public decimal Importe { get; set; }
            public long? BusinessEntityID { get; set; }
            public long? ModuleID { get; set; }
            public int Cancelada { get; set; }
            public int Eliminada { get; set; }
            public string? Uuid { get; set; }
            public decimal SaldoReal { get; set; }
        }

        /// <summary>Clones del origen.</summary>
        public static async Task<List<ClonLigaRow>> ClonLigasAsync(IDbConnection db, long finOpId)
            => (await db.QueryAsync<ClonLigaRow>(@"SELECT c.ID DocumentID, com.FolioCompleto Folio, c.Amount Importe,
       c.BusinessEntityID, c.ModuleID, c.Cancelado Cancelada, c.Eliminado Eliminada,
       c.TimbreFiscalUUID Uuid,
       ROUND((SELECT SUM(rc.monto) FROM devolucioncomprasporventas_invoices rc
              JOIN comDocuments ing ON ing.ID = rc.documentoID AND ing.Cancelado = 0 AND ing.Eliminado = 0
              WHERE rc.dicoID = c.ID AND rc.cancelado = 0 AND rc.eliminado = 0)
             + ISNULL((SELECT SUM(h.MXN) FROM CCOMPDISPATCH disp
                       JOIN ccomphotlist h ON h.DocumentID = disp.DocumentID AND h.Eliminado = 0
                       WHERE disp.bantransferred = 1 AND disp.CitempayrolldetID = c.ID), 0), 2) SaldoReal
      FROM concavoirdoctosfin c
      JOIN ccompcfdicomplementopago com ON com.ID = c.PayableReceivableID
      WHERE c.TipoPagoClon = CAST('1' + CAST(@finOpId AS VARCHAR(32)) AS VARCHAR(32))
      ORDER BY c.ID",
                new { finOpId })).ToList();
    }
}
