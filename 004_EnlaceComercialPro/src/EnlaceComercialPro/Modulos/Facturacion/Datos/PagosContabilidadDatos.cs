/*
 * Reads the accounting data used to build or inspect the journal entry for a payment receipt: the
 * existing entry and its lines, catalog accounts, the receipt header, client and bank accounts
 * used before, and VAT totals by rate. Methods taking an IDbTransaction run on the caller's
 * transaction, so they see rows it has written but not yet committed.
 */
using System.Data;
using Dapper;

namespace EnlaceComercialPro.Modulos.Facturacion.Datos;

/// <summary>Lecturas para la póliza contable de un CP.</summary>
public static class PagosContabilidadDatos
{
    /// <summary>
    /// Treats a NULL Eliminado as not deleted; returns null when the receipt has no entry.
    /// </summary>
    public static Task<dynamic?> PolizaDelCobroAsync(IDbConnection db, long documentId) =>
        db.QueryFirstOrDefaultAsync(@"
            SELECT TOP 1 Id, FECHA, CONCEPTO, TEXTO, TIPO_POLIZA
            FROM contabilidad.POLIZA
            WHERE ComprobanteId = @documentId AND (Eliminado = 0 OR Eliminado IS NULL);", new { documentId });

    public static Task<IEnumerable<dynamic>> MovimientosAsync(IDbConnection db, long polizaId) => db.QueryAsync(@"
            SELECT D.CUENTAID, D.DEBEHABER, D.VALOR, D.VALORME, D.TIPO_DE_CAMBIO, D.TEXTO
            FROM contabilidad.POLIZADETALLE D WHERE D.POLIZAID = @pid ORDER BY D.ID;", new { pid = polizaId });

    /// <summary>
    /// Mayor is the name of the parent account reached through C.MAYOR; it is null when there is
    /// none.
    /// </summary>
    public static Task<dynamic?> CuentaCatalogoAsync(IDbConnection db, string alias, IDbTransaction tx) =>
        db.QueryFirstOrDefaultAsync(@"
            SELECT C.Tasa_iva, C.NombreCuenta, cc.NombreCuenta AS Mayor, C.Grupo
            FROM contabilidad.CUENTAS C
            LEFT JOIN contabilidad.CUENTAS cc ON C.MAYOR = cc.ID
            WHERE C.ALIAS = @alias;", new { alias }, tx);

    /// <summary>
    /// Matches entries whose TEXTO starts with exo:{finOpId} not followed by a digit, so finOpId 5
    /// finds exo:5 but not exo:57. Only type D entries with the given reference id count. Deleted entries are
    /// not excluded, and the highest Id wins.
    /// </summary>
    public static Task<FacturasPolizaDatos.PolizaExistente?> PolizaExistenteAsync(IDbConnection db, long finOpId, int defId, IDbTransaction tx) =>
        db.QueryFirstOrDefaultAsync<FacturasPolizaDatos.PolizaExistente>(
            @"SELECT TOP 1 Id, RegisteredAt, Eliminado FROM contabilidad.POLIZA
               WHERE TEXTO LIKE @refExpected + N'%' AND TEXTO NOT LIKE @refExpected + N'[0-9]%' AND POLIZAREFERENCIAID = @defId
                 AND TIPO_POLIZA = N'D' ORDER BY Id DESC;", new { refExpected = $"exo:{finOpId}", defId }, tx);

    /// <summary>
    /// ImpTot reads 0 when Impuestos is null.
    /// </summary>
    public static Task<dynamic?> CobroParaPolizaAsync(IDbConnection db, long id, IDbTransaction tx) => db.QueryFirstOrDefaultAsync(@"
                    SELECT TasaOCuota AS Tasa, Serie, Folio, FechaEmision, ReceptorNombre, ClienteId,
                           COALESCE(Impuestos, 0) AS ImpTot
                    FROM etr.Documents WHERE Id = @id;", new { id }, tx);

    public static Task<string?> CuentaClienteUsadaAsync(IDbConnection db, long clienteId, string prefijoClientes, IDbTransaction tx) =>
        db.QueryFirstOrDefaultAsync<string>(
            @"SELECT C.ALIAS FROM contabilidad.POLIZADETALLE D INNER JOIN contabilidad.CUENTAS C ON C.ID = D.CUENTAID
              WHERE D.CLIENTEID = @bid AND C.ALIAS LIKE @pref;", new { bid = clienteId, pref = prefijoClientes + "%" }, tx);

    public static Task<IEnumerable<string>> CuentasBancoUsadasAsync(IDbConnection db, long bankId, string prefijoBancos, IDbTransaction tx) =>
        db.QueryAsync<string>(
            @"SELECT C.ALIAS FROM contabilidad.POLIZADETALLE D INNER JOIN contabilidad.CUENTAS C ON C.ID = D.CUENTAID
              WHERE C.ALIAS LIKE @pref AND C.ALIAS NOT LIKE N'%-IVA'
                AND SUBSTRING(C.ALIAS, LEN(@pref)+1, LEN(C.ALIAS)) <> N'-IVA'
                AND SUBSTRING(C.ALIAS, LEN(@pref), 1) NOT IN (N'A', N'B');",
            new { bankId, pref = prefijoBancos + "%" }, tx);

    public static Task<IEnumerable<string>> CuentasBancoPorNombreAsync(IDbConnection db, long bankId, string prefijoBancos, IDbTransaction tx) =>
        db.QueryAsync<string>(
            $@"SELECT TOP 1 C.ALIAS FROM contabilidad.CUENTAS C
               WHERE C.ALIAS LIKE @pref AND C.NombreCuenta = (SELECT Banco FROM finanzas.CuentasBancarias WHERE Id = @bankId);",
            new { bankId, pref = prefijoBancos + "%" }, tx);

    /// <summary>
    /// Groups by rate at six decimals and reports it as a percentage: Impuesto 0.16 rows of 100.00
    /// and 60.50 give (16, 160.50). Zero rates are skipped, and the columns map to the tuple by
    /// position.
    /// </summary>
    public static Task<IEnumerable<(double tasa, decimal importe)>> IvaPorTasaAsync(IDbConnection db, long id, IDbTransaction tx) =>
        db.QueryAsync<(double, decimal)>(@"
                    SELECT CONVERT(decimal(5,2), CONVERT(decimal(10,6), Impuesto) * 100), SUM(CONVERT(decimal(18,2), Importe))
                    FROM etr.DocumentTaxes WHERE DocumentoId = @id AND Impuesto > 0 GROUP BY CONVERT(decimal(10,6), Impuesto);", new { id }, tx);
}
