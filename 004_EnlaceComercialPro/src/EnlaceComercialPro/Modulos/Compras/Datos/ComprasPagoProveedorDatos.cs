/*
 * Runs read-only Dapper queries for supplier payments on a connection the caller opens and owns.
 * FacturasPorPagarAsync lists a supplier's invoices. The other lookups take a list of document IDs
 * and return results keyed by DocumentID, so a caller can load a payment's invoices and then merge
 * authorization, authorizers and current balances by ID. No state is shared, and the methods can
 * be called in any order.
 */
using Dapper;
using EnlaceComercialPro.Modulos.Compras.Modelos;
using System.Data;

namespace EnlaceComercialPro.Modulos.Compras.Datos;

/// <summary>
/// Acceso a datos de Pago a Proveedor sobre SIIWEB/PRO. Solo lecturas. Conexión la aporta la página con el módulo COMPRAS (comprasSiiWeb).
/// </summary>
public static class ComprasPagoProveedorDatos
{
    public static async Task<bool> PlantaExisteAsync(IDbConnection db, int idPlanta)
    {
        // COUNT(1) is never NULL, so the scalar always maps to an int, and any count above zero
        // means the plant exists.
        var n = await db.ExecuteScalarAsync<int>("SELECT COUNT(1) FROM dbo.CatPlantas WHERE IDPlanta=@id", new { id = idPlanta });
        return n != 0;
    }

    /// <summary>Facturas del proveedor. Si autOk=true se filtra por el autorizador localizado (única subconsulta SQL estable); si no, lista completa. Orden CxP B2: DocumentDate DESC, DocumentFolio DESC.</summary>
    public static async Task<List<object>> FacturasPorPagarAsync(IDbConnection db, bool autOk, string folioF, string saldoRealF, long provId)
    {
        // An invoice counts as authorized when an active link (origin module 1, source type 3,
        // destination type 13) exists for the same plant and database in the document's own
        // LoginYear and LoginMonth. When autOk is false the clause is empty and every invoice is
        // listed.
        var filtroAut = autOk ? " AND D.DocumentID IN (SELECT SV.FuenteID FROM dbo.SisVinculos SV WHERE SV.ModuloOrigen=1 AND SV.TipoFuente=3 AND SV.TipoDestino=13 AND SV.Estatus=1 AND SV.PlantaID=P.IDPlanta AND SV.BaseDatosID=P.SiigoExpress_Id AND SV.AnioOperacion=D.LoginYear AND SV.MesOperacion=D.LoginMonth)" : "";
        // folioF and saldoRealF are SQL expressions inserted verbatim into the select list, so
        // they can refer to aliases D, T, P and N.
        var sql =
            $"SELECT TRY_CONVERT(UNIQUEIDENTIFIER,D.DocumentUID) AS UID, D.DocumentID, D.LoginYear, D.LoginMonth, D.DocumentDate AS Fecha, {folioF} AS Folio, "
            + $"CAST(D.DocumentTotal AS decimal(18,2)) AS Total, {saldoRealF} AS Saldo, D.DocumentTotal AS TotalTxt, D.DocId, D.CurrencyId, P.BUCODE AS Planta, P.IDPlanta, N.ReferenceName AS Proveedor "
            + "FROM dbo.CpTBDocuments D LEFT JOIN dbo.CpTBTransaction T ON T.TransactionId=D.TransactionId "
            + "INNER JOIN dbo.SisBasesDeDatos P ON P.SiigoExpress_Id=D.SoftwareId INNER JOIN dbo.CpTBThirds N ON D.ThirdId=N.ThirdId "
            + $"WHERE D.SoftwareId>0 AND D.ThirdId=@provId AND D.DocetailID_Fuente = 3{filtroAut} "
            + "ORDER BY D.DocumentDate DESC, D.DocumentFolio DESC";
        // Rows come back as Dapper dynamic rows typed as object, so callers read columns by alias
        // name.
        var lista = await db.QueryAsync<object>(sql, new { provId });
        return lista.ToList();
    }

    public static async Task<Dictionary<long, FacturaPagoFila>> FacturasDelPagoAsync(IDbConnection db, List<long> ids, string folioF)
    {
        // Saldo is fixed at zero here because current balances are read separately by SaldosAsync.
        var sql = "SELECT TRY_CONVERT(UNIQUEIDENTIFIER,D.DocumentUID) AS UID, D.DocumentID, D.LoginYear, D.LoginMonth, "
            + "D.DocumentDate AS Fecha, " + folioF + " AS Folio, "
            + "CAST(D.DocumentTotal AS decimal(18,2)) AS Total, CAST(0 AS decimal(18,2)) AS Saldo, D.DocumentTotal AS TotalTxt, "
            + "D.DocId, D.CurrencyId, NULL AS NombreMoneda, P.BUCODE AS Planta, P.IDPlanta, N.ReferenceName AS Proveedor "
            + "FROM dbo.CpTBDocuments D LEFT JOIN dbo.CpTBTransaction T ON T.TransactionId=D.TransactionId "
            + "INNER JOIN dbo.SisBasesDeDatos P ON P.SiigoExpress_Id=D.SoftwareId INNER JOIN dbo.CpTBThirds N ON D.ThirdId=N.ThirdId WHERE D.DocumentID IN @ids";
        var lista = await db.QueryAsync<FacturaPagoFila>(sql, new { ids });
        // ToDictionary throws if two rows share a DocumentID, for example when the joins match one
        // document twice. An empty ids list yields an empty dictionary.
        return lista.ToDictionary(x => x.DocumentID);
    }

    public static async Task<HashSet<long>> AutorizadasAsync(IDbConnection db, List<long> ids)
    {
        // Unlike the filter in FacturasPorPagarAsync, the period here is compared with the plant's
        // current SiigoExpress year and month, and the plant must be active. A link made in an
        // earlier period is therefore not returned.
        var l = await db.QueryAsync<long>("SELECT DISTINCT SV.FuenteID FROM dbo.SisVinculos SV INNER JOIN dbo.SisBasesDeDatos P ON P.IDPlanta=SV.PlantaID AND P.SiigoExpress_Id=SV.BaseDatosID WHERE SV.FuenteID IN @ids AND SV.ModuloOrigen=1 AND SV.TipoFuente=3 AND SV.TipoDestino=13 AND SV.Estatus=1 AND P.Estatus=1 AND SV.AnioOperacion=P.SiigoExpress_Year AND SV.MesOperacion=P.SiigoExpress_Month", new { ids });
        return l.ToHashSet();
    }

    /// <summary>
    /// Returns one row per matching link, so an invoice can appear several times. The LEFT JOIN
    /// keeps links whose user has no Accesos row, leaving Nombre and Username null.
    /// </summary>
    public static Task<IEnumerable<FacturaAutorizadorFila>> AutorizadoresAsync(IDbConnection db, List<long> ids)
        => db.QueryAsync<FacturaAutorizadorFila>("SELECT S.FuenteID, S.SisUsuarioID, A.Nombre, A.Username FROM dbo.SisVinculos S INNER JOIN dbo.SisBasesDeDatos P ON P.IDPlanta=S.PlantaID AND P.SiigoExpress_Id=S.BaseDatosID LEFT JOIN dbo.Accesos A ON A.UserID=S.SisUsuarioID WHERE S.FuenteID IN @ids AND S.ModuloOrigen=1 AND S.TipoFuente=3 AND S.TipoDestino=13 AND S.Estatus=1 AND P.Estatus=1 AND S.AnioOperacion=P.SiigoExpress_Year AND S.MesOperacion=P.SiigoExpress_Month", new { ids });

    /// <summary>Saldos actuales (con aplicaciones).</summary>
    public static async Task<Dictionary<long, decimal>> SaldosAsync(IDbConnection db, List<long> ids, string saldoRealF)
    {
        var lista = await db.QueryAsync<FacturaSaldoFila>("SELECT DocumentID, CAST(" + saldoRealF + " AS decimal(18,2)) AS Saldo FROM dbo.CpTBDocuments D WHERE DocumentID IN @ids", new { ids });
        // IDs with no matching document are absent from the dictionary rather than mapped to zero.
        return lista.ToDictionary(x => x.DocumentID, x => x.Saldo);
    }
}
