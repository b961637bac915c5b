/*
 * Runs the purchasing module's short SQL steps between a purchase document and its electronic
 * receipt (CFDI), each as one Dapper call on a connection the caller supplies, using statement
 * text held in SqlSql. Receipts are always identified by a UUID the caller has already
 * upper-cased, and every method forwards it unchanged as a parameter. The methods never open or
 * close the connection or start a transaction, so the caller must group several of them if they
 * need to succeed or fail together. Lookups return null when no row matches, except
 * TotalYPagadoAsync, whose value tuple comes back as (0, 0) in that case.
 */
using System.Data;
using Dapper;
namespace EnlaceComercialPro.Modulos.Compras.Datos;
/// <summary>
/// Tramos cortos de SQL de Compras: consultas del documento y del CFDI y las
/// ligas entre ambos.
/// </summary>
public static class ComprasCadenaDatos
{
    /// <summary>
    /// Id de la factura de un documento que no está borrado, o nulo.
    /// </summary>
    public static Task<long?> DocumentoVivoDelCfdiAsync(
        IDbConnection db, string uuidMayus)
        => db.QueryFirstOrDefaultAsync<long?>(SqlSql.ComprasDocumentoVivoDelCfdi,
            new { u = uuidMayus });
    /// <summary>
    /// Borra el CFDI sin documento: primero sus conceptos y luego el propio CFDI.
    /// </summary>
    public static async Task BorrarCfdiSinDocumentoAsync(IDbConnection db, string uuidMayus)
    {
        // Concept rows are deleted first, before the receipt they belong to, and both deletes use
        // the same upper-case UUID.
        await db.ExecuteAsync(SqlSql.ComprasBorrarConceptosDelDocumentoFantasma,
            new { u = uuidMayus });
        // This runs as a separate statement, so if it fails the concept deletion above has already
        // run unless the caller's transaction rolls it back.
        await db.ExecuteAsync(SqlSql.ComprasBorrarCfdiSinDocumento,
            new { u = uuidMayus });
    }
    /// <summary>
    /// Recuerda el tipo de documento del proveedor para el módulo.
    /// </summary>
    public static Task<int> RecordarTipoDocAsync(
        IDbConnection db, int modulo, long provId)
        => db.ExecuteAsync(SqlSql.ComprasRecordarTipoDoc, new { m = modulo, p = provId });
    /// <summary>
    /// Actualiza las líneas indicadas: el <c>RefId</c> cuando lo hay y, con UUID,
    /// libera <c>IdCfdi</c>. Sin nada que cambiar no hace nada.
    /// </summary>
    public static async Task MarcarReferenciaAsync(
        IDbConnection db, List<long> ids, bool hasRef, string refTxt,
        string uuidMayus)
    {
        // Collects SET fragments so only the requested columns are touched; for example, hasRef
        // true with a non-empty UUID yields both fragments joined by SeparadorSets.
        var sets = new List<string>();
        if (hasRef) sets.Add(SqlSql.ComprasLineasSetRefId);
        // An empty UUID skips releasing IdCfdi, and uuidMayus must not be null because Length is
        // read directly.
        if (uuidMayus.Length > 0) sets.Add(SqlSql.ComprasLineasSetIdCfdiNull);
        // With hasRef false and an empty UUID there is nothing to set, so no statement is sent.
        if (sets.Count == 0) return;
        // All three values are bound even when a fragment does not use them, and Dapper expands IN
        // @ids into one parameter per id in the list.
        await db.ExecuteAsync(
            $"UPDATE XFACTURACP SET {string.Join(SqlSql.SeparadorSets, sets)} WHERE IdFactura IN @ids",
            new { r = refTxt, u = uuidMayus, ids });
    }
    /// <summary>
    /// Liga el CFDI con la factura.
    /// </summary>
    public static Task<int> LigarCfdiAFacturaAsync(
        IDbConnection db, long facId, string uuidMayus)
        => db.ExecuteAsync(SqlSql.ComprasLigarCfdiAFactura,
            new { facId, uuid = uuidMayus });
    /// <summary>
    /// Asigna a las líneas el producto homologado del proveedor para el CFDI.
    /// </summary>
    public static Task<int> ProductoPorHomologacionAsync(
        IDbConnection db, long provId, string uuidMayus)
        => db.ExecuteAsync(SqlSql.ComprasProductoPorHomologacion,
            new { prov = provId, uuid = uuidMayus });
    /// <summary>
    /// Asigna producto y gasto a las líneas de la factura a partir del CFDI.
    /// </summary>
    public static Task<int> ProductoYGastoDeLaFacturaAsync(
        IDbConnection db, string uuidMayus, long facId)
        => db.ExecuteAsync(SqlSql.ComprasProductoYGastoDeLaFactura,
            new { uuid = uuidMayus, facId });
    /// <summary>
    /// Total y suma de los pagos de la factura.
    /// </summary>
    public static Task<(decimal, decimal)> TotalYPagadoAsync(
        IDbConnection db, long facId)
        => db.QueryFirstOrDefaultAsync<(decimal, decimal)>(SqlSql.ComprasTotalYPagado,
            new { d = facId });
    /// <summary>
    /// Iguala el total de la factura con el del CFDI.
    /// </summary>
    public static Task<int> IgualarTotalAsync(
        IDbConnection db, decimal dif, decimal totalCfdi, long facId,
        decimal totalPrevio)
        => db.ExecuteAsync(SqlSql.ComprasIgualarTotal,
            new { dif, t = totalCfdi, d = facId, prev = totalPrevio });
    /// <summary>
    /// Ajusta los importes de la factura con el delta y el IEPS contra el total
    /// del CFDI.
    /// </summary>
    public static Task<int> AjustarImportesAsync(
        IDbConnection db, decimal delta, decimal ieps, long facId,
        decimal cfdiTotal)
        => db.ExecuteAsync(SqlSql.ComprasAjustarImportes,
            new { delta, ieps, d = facId, cfdiTotal });
    /// <summary>
    /// Módulo del documento, o nulo si el documento no está vivo.
    /// </summary>
    public static Task<int?> ModuloVivoAsync(IDbConnection db, long docId)
        => db.QueryFirstOrDefaultAsync<int?>(SqlSql.ComprasModuloVivo,
            new { d = docId });
    /// <summary>
    /// Proveedor del documento, o nulo si no existe.
    /// </summary>
    public static Task<long?> ProveedorDelDocumentoAsync(IDbConnection db, long docId)
        => db.QueryFirstOrDefaultAsync<long?>(
            SqlSql.ComprasProveedorDeDocumento, new { d = docId });
    /// <summary>
    /// Cuenta de la OC en pesos.
    /// </summary>
    public static Task<int> OcEnPesosAsync(IDbConnection db, long ocId)
        => db.ExecuteScalarAsync<int>(SqlSql.ComprasOcEnPesos, new { d = ocId });
    /// <summary>
    /// Totales de lo recibido en la OC, o nulo si no hay fila.
    /// </summary>
    public static Task<Modulos.Compras.Modelos.BaseRecibidaFila?> BaseRecibidaAsync(
        IDbConnection db, long ocId)
        => db.QueryFirstOrDefaultAsync<Modulos.Compras.Modelos.BaseRecibidaFila>(
            SqlSql.ComprasBaseRecibida, new { d = ocId });
}
