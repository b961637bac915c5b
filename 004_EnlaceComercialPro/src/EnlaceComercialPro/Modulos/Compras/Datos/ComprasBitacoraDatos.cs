/*
 * Static Dapper calls that write and read the purchasing audit log, none of them taking a
 * transaction parameter. Besides the two inserts, ModuloYOrigenAsync labels a document
 * FACTURA_PROVEEDOR when it is in the invoice table and NOTA_CARGO_PROVEEDOR otherwise. It builds
 * OrigenId from the OriginTypeId of the payment head reached through one payment body row, so 3
 * gives 'ORIGEN-3', NULL falls back to 'ORIGEN-7', and a document with no payment returns null.
 * Other helpers find a charge note's related invoice and a payment operation's invoice, check that
 * the log table exists, and list an order's ten newest entries.
 */
using EnlaceComercialPro.Modulos.Compras.Modelos;
using System;
using System.Data;
using System.Collections.Generic;
using Microsoft.Data.SqlClient;
using System.Threading.Tasks;
using Dapper;
using System.Linq;

namespace EnlaceComercialPro.Modulos.Compras.Datos
{   // Datos de la bitácora de compras — recibe el IDbConnection ABIERTO
    // y no lo cierra.

    public static class ComprasBitacoraDatos
    {
        /// <summary>
        /// Inserts one entry with every value passed as a parameter; monto, resultado and detalle
        /// may be null, and the call returns the rows inserted, 1 on success.
        /// </summary>
        public static async Task<int> RegistrarAsync(
            IDbConnection db, string usuario, string accion, long oc, long doc,
            decimal? monto, string? resultado, string? detalle, string ip)
            => await db.ExecuteAsync(
                "INSERT INTO dbo.ECP_COMPRAS_BITACORA (Usuario, Accion, OCId, DocumentoOPId, " +
                "Monto, Resultado, Detalle, IP) VALUES (@usuario, @accion, @oc, @doc, @monto, @res, @det, @ip)",
                new { usuario, accion, oc, doc, monto, res = resultado, det = detalle, ip });

        /// <summary>
        /// Variant for order-level entries with no document: DocumentoOPId is fixed at 0 and
        /// Resultado at 'OK', and the server converts the amount to decimal(38,16) before inserting
        /// it.
        /// </summary>
        public static async Task<int> RegistrarRespuestaProveedorAsync(
            IDbConnection db, string usuario, string accion, long ocId,
            decimal monto, string detalle, string ip)
            => await db.ExecuteAsync(
                "INSERT INTO dbo.ECP_COMPRAS_BITACORA (Usuario, Accion, OCId, DocumentoOPId, " +
                "Monto, Resultado, Detalle, IP) VALUES (@u, @a, @oc, 0, " +
                "CONVERT(decimal(38,16), @m), 'OK', @d, @ip)",
                new { u = usuario, a = accion, oc = ocId, m = monto, d = detalle, ip });

        // Mapeo doc → modulo y origen de un pago.
        public static async Task<ModSrcRow?> ModuloYOrigenAsync(IDbConnection db, long docId)
            => await db.QueryFirstOrDefaultAsync<ModSrcRow>(
                "SELECT " +
                "CASE WHEN EXISTS (SELECT 1 FROM dbo.ECP_DOCUMENTOS_FINANZAS_PROVEEDOR WHERE IDDocumentoFinProveedorOP = @d) " +
                "THEN N'FACTURA_PROVEEDOR' ELSE N'NOTA_CARGO_PROVEEDOR' END AS ModuloNombre, " +
                "COALESCE('ORIGEN-' + CAST(OriginTypeId AS NVARCHAR(12)), N'ORIGEN-7') AS OrigenId " +
                "FROM dbo.ECP_PAGOS_PROVEEDORES_HEAD " +
                "WHERE IDPagoProveedorOP = (SELECT TOP (1) PagoProveedorHeadId " +
                "FROM dbo.ECP_PAGOS_PROVEEDORES_BODY WHERE DocumentoProveedorOPId = @d)",
                new { d = docId });

        // La factura relacionada con una nota de cargo.
        public static async Task<long?> FacturaRelacionadaDeNotaAsync(IDbConnection db, long notaId)
            => await db.QueryFirstOrDefaultAsync<long?>(
                "SELECT TOP (1) IDDocumentoFinProveedorOP FROM dbo.ECP_VistaDocumentosFinProveedor " +
                "WHERE RelacionadoCon = @d", new { d = notaId });

        // Factura asociada a una operación financiera de pago.
        public static async Task<long?> FacturaDePagoAsync(IDbConnection db, long finOpId)
            => await db.QueryFirstOrDefaultAsync<long?>(
                "SELECT TOP (1) CAST(idfinanzas AS BIGINT) FROM CPRS_FINANZAS " +
                "WHERE IDFinOperationSP = @f AND TipoFinOperacion = N'P'", new { f = finOpId });

        // Verifica que la tabla de bitácora exista.
        public static async Task<bool> TablaListaAsync(IDbConnection db)
            => await db.ExecuteScalarAsync<int>(
                "SELECT CASE WHEN OBJECT_ID(N'dbo.ECP_COMPRAS_BITACORA') IS NOT NULL " +
                "THEN 1 ELSE 0 END") != 0;

        // Últimas acciones registradas de una OC.
        public static async Task<List<object>> UltimasDeOcAsync(IDbConnection db, long ocId)
            => (await db.QueryAsync<object>(
                "SELECT TOP (10) IDBitacora, FechaAccion, Usuario, Accion, OCId, DocumentoOPId, " +
                "Monto, Resultado, Detalle FROM dbo.ECP_COMPRAS_BITACORA " +
                "WHERE OCId = @ocId ORDER BY FechaAccion DESC", new { ocId })).ToList();
    }
}
