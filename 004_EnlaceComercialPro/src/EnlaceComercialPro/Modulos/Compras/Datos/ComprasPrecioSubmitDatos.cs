/*
 * Static helpers run Dapper SQL on SQL Server for price submission headers (SubmitPreciosCompra)
 * and their lines (tmpPreciosCompra, joined through ClienteAlma). The read methods list headers,
 * fetch one header or list a submission's lines without a transaction. Every method that changes
 * data takes the caller's transaction, so its work shares the lock that TomarLockAsync takes in
 * that same transaction. The lock is released only when the transaction ends, so reading pending
 * lines, claiming or rejecting them, counting results and setting the final state all happen under
 * it. The Resultado column holds each line's state; here lines move from PENDIENTE to EN_PROCESO
 * or RECHAZADO, while OK and ERROR are only counted.
 */
using System.Data;
using System.Globalization;
using Dapper;
using EnlaceComercialPro.Modulos.Compras.Modelos;

namespace EnlaceComercialPro.Modulos.Compras.Datos;

/// <summary>
/// Acceso a datos de SubmitPreciosCompra y sus renglones (tmpPreciosCompra), para la bandeja
/// del "Submit de precios".
/// </summary>
public static class ComprasPrecioSubmitDatos
{
    /// <summary>Encabezados del submit, pendientes arriba y despues los mas recientes.
    /// todas=false: solo pendientes; todas=true: todos, incluidos Aplicados/Rechazados.</summary>
    public static async Task<List<dynamic>> EnviosAsync(IDbConnection db, bool todas)
    {
        // When todas is true, filtro is null, and a null interpolates as empty text, so no WHERE
        // clause is added.
        string? filtro = todas ? null : @"WHERE S.Aplicado IS NULL AND S.Rechazado IS NULL";
        // TOP (500) is applied after ordering. The CASE puts headers with neither Aplicado nor
        // Rechazado set first, then sorts by FechaSubmit descending, using CreadoEn when
        // FechaSubmit is null, with Id breaking ties. With todas=true and many headers, older
        // finished headers are the ones cut off. NullIf turns a blank or all-space client name
        // into NULL.
        var list = await db.QueryAsync<dynamic>($@"
            SELECT TOP (500) S.Id, S.PdvNum, NullIf(LTrim(RTrim(Isnull(D.NOMBRECLIENTE,''))),'') AS PdvNombre,
               S.FechaSubmit, S.FechaAplicado, S.FechaRechazado, S.Usuario, S.Folio, S.TotalItems, S.TotalPrecios,
               S.UltimaActividad, S.Estado, S.Observaciones, S.Aplicado, S.Rechazado, S.CreadoEn, S.Motivo
            FROM SubmitPreciosCompra S
            LEFT JOIN isem_Folioscompra F ON F.Id = S.Folio
            LEFT JOIN CLIENTES_ENLACE D ON D.NUMEROCLIENTE=S.PdvNum
            {filtro}
            ORDER BY (CASE WHEN S.Aplicado IS NULL AND S.Rechazado IS NULL THEN 0 ELSE 1 END),
                     ISNULL(S.FechaSubmit,S.CreadoEn) DESC, S.Id DESC");
        // Turns the query result into a list.
        return list.ToList();
    }

    /// <summary>Cabecera de un submit + metadatos del folio de orden generado.</summary>
    public static Task<dynamic> CabeceraDetalleAsync(IDbConnection db, long id) => db.QueryFirstOrDefaultAsync<dynamic>(@"
            SELECT S.Id, S.PdvNum, NullIf(LTrim(RTrim(Isnull(D.NOMBRECLIENTE,''))),'') AS PdvNombre,
                   S.FechaSubmit, S.FechaAplicado, S.FechaRechazado, S.Usuario, S.Folio, S.TotalItems, S.TotalPrecios,
                   S.UltimaActividad, S.Estado, S.Observaciones, S.Aplicado, S.Rechazado, S.CreadoEn,
                   F.FolioOrden, isnull(F.Contenido,'') AS FolioContenido
            FROM SubmitPreciosCompra S
            LEFT JOIN isem_Folioscompra F ON F.Id = S.Folio
            LEFT JOIN CLIENTES_ENLACE D ON D.NUMEROCLIENTE=S.PdvNum
            WHERE S.Id=@id", new { id });

    /// <summary>Renglones del submit (tabla tmpPreciosCompra) con el resultado por renglon guardado,
    /// el producto de catalogo ligado y el motivo de rechazo del submit.</summary>
    public static async Task<List<object>> RenglonesDetalleAsync(IDbConnection db, long id, long supplierId)
    {
        // Although the join to SubmitPreciosCompra is a RIGHT JOIN, the WHERE on tmp.ClienteAlma
        // drops every row without a line, so a submission with no lines returns an empty list.
        // SinCatalogo is 1 only for a non-blank CodigoProveedor with no catalog product for that
        // supplier. For example, code 'A12' with no match gives 1, and a blank code gives 0. The
        // header's Estado and Motivo repeat on every line.
        var detRows = await db.QueryAsync<object>(@"
            SELECT tmp.Id, tmp.Linea AS [#], ISNULL(tmp.CodigoBarras,'') AS Marbete,
                   ISNULL(tmp.CodigoProveedor,'') AS CodProducto, ISNULL(tmp.Descripcion,'') AS Descripcion,
                   ISNULL(tmp.Costo,0) AS Precio, ISNULL(tmp.Cantidad,0) AS Cantidad,
                   ISNULL(tmp.Especial,0) AS Especial, ISNULL(tmp.Comprado,0) AS Comprado,
                   ISNULL(tmp.Total,0) AS Total, CONVERT(char(10),tmp.FECHA,23) AS FECHA,
                   P.Descripcion AS ProductoCatalogo,
                   CAST(CASE WHEN LTRIM(RTRIM(ISNULL(tmp.CodigoProveedor,'')))<>'' AND P.Id IS NULL THEN 1 ELSE 0 END AS bit) AS SinCatalogo,
                   S.Estado AS SubmitEstado, ISNULL(tmp.Resultado,'') AS Resultado, ISNULL(tmp.ErrorMotivo,'') AS ErrorMotivo,
                   ISNULL(S.Motivo,'') AS RechazoMotivo
            FROM tmpPreciosCompra tmp RIGHT JOIN SubmitPreciosCompra S ON S.Id=tmp.ClienteAlma
            LEFT JOIN ProductosComprasEnlace P ON P.SupplierId=@supplierId AND P.CodigoInterno=tmp.CodigoProveedor
            WHERE tmp.ClienteAlma=@id ORDER BY tmp.Linea", new { id, supplierId });
        // Returns the rows as plain objects, in line order.
        return detRows.ToList();
    }

    /// <summary>Cabecera tipada de un submit.</summary>
    public static Task<PrecioSubmitCabecera> CabeceraAsync(IDbConnection db, long submitId) => db.QueryFirstOrDefaultAsync<PrecioSubmitCabecera>(@"
            SELECT Id, PdvNum, FechaSubmit, FechaAplicado, FechaRechazado, Usuario, Folio, TotalItems, TotalPrecios,
                   UltimaActividad, Estado, Observaciones, Aplicado, Rechazado, CreadoEn, Motivo
            FROM SubmitPreciosCompra
            WHERE Id=@submitId", new { submitId });

    /// <summary>Verifica que el submit exista (para responder 404 antes de operar).</summary>
    public static async Task<bool> ExisteAsync(IDbConnection db, long submitId)
        => await db.QueryFirstOrDefaultAsync<long?>("SELECT Id FROM SubmitPreciosCompra WHERE Id=@submitId", new { submitId }) is not null;

    /// <summary>
    /// Lock pesimista del submit.
    /// Devuelve true si la transaccion adquirio el lock (se puede procesar); false si otro usuario
    /// ya tiene bloqueado el submit (el llamador debe abortar, sin modificar nada y devolver 409).
    /// </summary>
    public static async Task<bool> TomarLockAsync(IDbConnection db, IDbTransaction tx, long submitId)
    {
        // LockTimeout=0 makes sp_getapplock return at once instead of waiting. The resource name
        // is built with invariant formatting, so submission 42 always locks "SubmitPrecio:42". Two
        // transactions on the same submission therefore collide, while different submissions do
        // not. With LockOwner='Transaction', the lock lasts until tx commits or rolls back, so tx
        // must be open on db.
        var r = await db.ExecuteScalarAsync<int>(
            "DECLARE @r int; exec @r = sp_getapplock @Resource=@res, @LockMode='Exclusive', @LockOwner='Transaction', @LockTimeout=0; SELECT @r;",
            new { res = "SubmitPrecio:" + submitId.ToString(CultureInfo.InvariantCulture) }, tx);
        // Zero or positive codes mean the lock was granted. Negative codes mean it was not
        // granted, for example because another transaction already holds it.
        return r >= 0;
    }

    /// <summary>
    /// Renglones PENDIENTE del submit (todos o solo los ids indicados), leidos dentro del mismo lock.
    /// </summary>
    public static async Task<List<PrecioSubmitItemAplicar>> PendientesAsync(IDbConnection db, IDbTransaction tx, long submitId, long[] ids)
    {
        // An empty ids array selects every pending line. A non-empty array narrows the set through
        // Dapper's list expansion of IN @ids. Ids from another submission, or lines that are no
        // longer PENDIENTE, are simply left out.
        string filtroIds = ids.Length > 0 ? "AND Id IN @ids" : "";
        // PrecioDescuento is aliased to PrecioConDescuento so the column maps onto that property
        // of PrecioSubmitItemAplicar.
        var list = await db.QueryAsync<PrecioSubmitItemAplicar>($@"
            SELECT Id, ClienteAlma, Linea, Fecha, Departamento, ClaveProveedor, CodigoBarras,
                   CodigoProveedor, Descripcion, Costo, Descuento, Cantidad, Especial, Comprado,
                   PrecioDescuento AS PrecioConDescuento, PrecioContado, Total, PrecioProveedor
            FROM tmpPreciosCompra WHERE ClienteAlma=@submitId AND Resultado='PENDIENTE' {filtroIds};", new { submitId, ids }, tx);
        // Reads within tx, so the result reflects the state under the lock.
        return list.ToList();
    }

    /// <summary>Reclama un renglon PENDIENTE (lo marca EN_PROCESO) y registra la actividad del usuario en el submit.</summary>
    public static Task<int> ReclamarRenglonAsync(IDbConnection db, IDbTransaction tx, long id, long submitId, string usuario)
        => db.ExecuteAsync(
            "UPDATE tmpPreciosCompra SET Resultado='EN_PROCESO' WHERE Id=@id " +
            "AND ClienteAlma=@submitId AND Resultado='PENDIENTE'; " +
            "UPDATE SubmitPreciosCompra SET UltimaActividad=GETDATE(), UltimoUsuario=@usuario WHERE Id=@submitId;",
            new { id, submitId, usuario }, tx);

    /// <summary>Rechaza renglones pendientes (todos o solo los ids indicados) y deja rastro de actividad del usuario.</summary>
    public static Task<int> RechazarRenglonesAsync(IDbConnection db, IDbTransaction tx, long submitId, long[] ids, string usuario)
    {
        // Uses the same id rule as PendientesAsync: an empty array means all pending lines of the
        // submission.
        string filtroIds = ids.Length > 0 ? "AND Id IN @ids" : "";
        // The fixed reason is appended to any existing ErrorMotivo, with a space only when one is
        // already present, and the result is cut to 255 characters. For example, 'Sin costo'
        // becomes 'Sin costo Marbete ya registrado con precio diferente.'. The returned count
        // covers both UPDATE statements, so it includes the header row.
        return db.ExecuteAsync($@"
            UPDATE SubmitPreciosCompra SET UltimaActividad=GETDATE(), UltimoUsuario=@usuario
            WHERE Id=@submitId;
            UPDATE tmpPreciosCompra SET Resultado='RECHAZADO', ErrorMotivo=LEFT(ISNULL(ErrorMotivo,'') + CASE WHEN LEN(ISNULL(ErrorMotivo,''))>0 THEN ' ' ELSE '' END + 'Marbete ya registrado con precio diferente.',255)
            WHERE ClienteAlma=@submitId AND Resultado='PENDIENTE' {filtroIds};",
            new { submitId, ids, usuario }, tx);
    }

    /// <summary>Guarda el motivo de rechazo del submit completo (pantalla Envios PDV).</summary>
    public static Task<int> GuardarMotivoAsync(IDbConnection db, IDbTransaction tx, long submitId, string motivo)
        => db.ExecuteAsync(
            "UPDATE SubmitPreciosCompra SET Motivo=@motivo, UltimaActividad=GETDATE() WHERE Id=@submitId",
            new { motivo, submitId }, tx);

    /// <summary>Conteo por resultado, para decidir el estado final del submit (al terminar el proceso).</summary>
    public static async Task<(int ok, int rech, int err)> ContarPorEstadoAsync(IDbConnection db, long submitId, IDbTransaction tx)
    {
        // Each count runs inside tx, so it sees the lines this transaction has changed.
        int ok = await db.ExecuteScalarAsync<int>("SELECT COUNT(*) FROM tmpPreciosCompra WHERE ClienteAlma=@submitId AND Resultado='OK'", new { submitId }, tx);
        // Counts the rejected lines.
        int rech = await db.ExecuteScalarAsync<int>("SELECT COUNT(*) FROM tmpPreciosCompra WHERE ClienteAlma=@submitId AND Resultado='RECHAZADO'", new { submitId }, tx);
        // Counts the lines marked ERROR.
        int err = await db.ExecuteScalarAsync<int>("SELECT COUNT(*) FROM tmpPreciosCompra WHERE ClienteAlma=@submitId AND Resultado='ERROR'", new { submitId }, tx);
        // Lines still PENDIENTE or EN_PROCESO fall into none of the three counts.
        return (ok, rech, err);
    }

    /// <summary>Estado final del submit (PROCESADO/PARCIAL/RECHAZADO).</summary>
    public static Task<int> ActualizarEstadoAsync(IDbConnection db, long submitId, string est, string usuario, IDbTransaction? tx)
        => db.ExecuteAsync(
            "UPDATE SubmitPreciosCompra SET Estado=@est, UltimaActividad=GETDATE(), UltimoUsuario=@usuario, " +
            "Aplicado=CASE WHEN @est IN ('PROCESADO','PARCIAL') THEN 1 ELSE Aplicado END, " +
            "FechaAplicado=CASE WHEN @est IN ('PROCESADO','PARCIAL') THEN GETDATE() ELSE FechaAplicado END," +
            "Rechazado=CASE WHEN @est='RECHAZADO' THEN 1 ELSE Rechazado END," +
            /* FechaRechazado solo se sella en el momento que el submit queda RECHAZADO completo */
            "FechaRechazado=CASE WHEN @est='RECHAZADO' THEN GETDATE() ELSE FechaRechazado END " +
            "WHERE Id=@submitId",
            new { est, usuario, submitId }, tx);
}
