/*
 * Loads, with the caller's connection and transaction, the data needed to build entries for a
 * customer receipt: the receipt header with its bank and customer ledger accounts, the invoices it
 * settles, the ordered template lines, and ledger-account lookups. Each method runs one
 * independent query and keeps no state, so they can be called in any order.
 */
using System.Data;
using Dapper;
using EnlaceComercialPro.Modulos.Facturacion.Servicios;

namespace EnlaceComercialPro.Modulos.Facturacion.Datos;

// Lecturas de Dapper para las pólizas de cobro; este archivo sólo recupera
// los datos con la transacción dada.

public static partial class PolizaCobroDatos
{
    /// <summary>
    /// Dapper fills this positional record by matching the query's column aliases to the
    /// constructor parameters, so renaming a parameter means renaming its alias in CobroAsync;
    /// there, all joins are LEFT, so a receipt without bank or customer still yields a row with
    /// nulls, and only a missing operation yields null.
    /// </summary>
    public sealed record CobroInfo(string Descripcion, string? Banco, string? SegmentoBanco,
        string? SegmentoCliente, string? Cliente, long ClienteId, string? ClienteRfc);

    // Cobro (FinOperacion): descripción + banco + cliente.
    public static Task<CobroInfo?> CobroAsync(IDbConnection db, IDbTransaction tx, long finOpId) =>
        db.QueryFirstOrDefaultAsync<CobroInfo>(@"
            SELECT o.Descripcion,
                   b.Nombre            AS Banco,
                   cb.CuentaCompleta   AS SegmentoBanco,
                   cc.CuentaCompleta   AS SegmentoCliente,
                   c.RazonSocial       AS Cliente,
                   c.ClienteID         AS ClienteId,
                   c.ClienteRFC        AS ClienteRfc
            FROM dbo.FinOperacion o
            LEFT JOIN dbo.Bancos b          ON b.BancoID  = o.BancoID
            LEFT JOIN dbo.CuentaContable cb ON cb.CuentaID = b.CuentaID
            LEFT JOIN dbo.Cliente c         ON c.ClienteID = o.ClienteID
            LEFT JOIN dbo.CuentaContable cc ON cc.CuentaID = c.CuentaID
            WHERE o.FinOperacionID = @finOpId", new { finOpId }, tx);

    // Facturas (CxC PAGADA) que este cobro liquida.
    public static async Task<List<PolizaCobroReglas.FacturaPagada>> FacturasPagadasAsync(
        IDbConnection db, IDbTransaction? tx, long finOpId)
    {
        // Inner joins drop any invoice whose customer, customer account, collecting user or that
        // user's cash account is missing. The branch parameter row and its limited account are
        // left-joined and come back null when absent. Only invoices flagged EsFacturaV40 whose
        // linked operation is PAGADA are kept.
        var rows = await db.QueryAsync<PolizaCobroReglas.FacturaPagada>(@"
            SELECT fv.FolioRegistro AS Folio,
                   fv.FolioSerie AS Serie,
                   ccb.CuentaCompleta AS SegmentoCuentaPorCobrar,
                   cajeroCC.CuentaCompleta AS SegmentoCajeroCaja,
                   cajeroCC.Descripcion AS DescCajero,
                   ing.CxC_TERMTA_PUC_PolizaIngreso AS TermtaParam,
                   ing.CxC_CAMCON_PUC_PolizaIngreso AS CamconParam,
                   ing.CxC_SUCDIF_PUC_PolizaIngreso AS SucdifParam,
                   limCC.CuentaCompleta AS SegmentoLimitadoCC
            FROM dbo.FinOperacion fo
            JOIN dbo.Venta fv          ON fv.FolioID    = fo.FolioID
            JOIN dbo.FinOperacion cpp  ON cpp.Serie     = fv.FolioSerie
                                      AND cpp.FolioNumero = fv.FolioRegistro
            JOIN dbo.Pedido cp         ON cp.PedidoID   = cpp.PedidoID
            JOIN dbo.Cliente cc        ON cc.ClienteID  = cp.ClienteID
            JOIN dbo.CuentaContable ccb ON ccb.CuentaID = cc.CuentaID
            JOIN dbo.Usuarios cu       ON cu.UsuarioID  = fv.UsuarioCobroID
            JOIN dbo.CuentaContable cajeroCC ON cajeroCC.CuentaID = cu.CuentaPucCajaID
            LEFT JOIN dbo.ParametroIntegracionPolizas ing ON ing.SucursalID = fv.SucursalID
            LEFT JOIN dbo.CuentaContable limCC ON limCC.CuentaID = ing.CuentaLimitadoCID
            WHERE fo.FinOperacionID = @finOpId AND fv.EsFacturaV40 = 1
                                         AND cpp.EstadoOperacion = 'PAGADA'", new { finOpId }, tx);
        // Materialized as a list, which is empty when the receipt settles no qualifying invoice or
        // does not exist.
        return rows.ToList();
    }

    // Partidas del patrón, en orden estable.
    public static async Task<List<PolizaCobroReglas.Partida>> PartidasAsync(
        IDbConnection db, IDbTransaction? tx, int defId)
    {
        // Rows come back ascending by OrdenPartida; a definition with no lines yields an empty
        // list, not null.
        var rows = await db.QueryAsync<PolizaCobroReglas.Partida>(@"
            SELECT OrdenPartida AS Orden, SegmentoFijo AS Fijo, ConceptoBase AS Concepto, Naturaleza,
                   TipoOrigen AS TipoOrigen, CuentaDefaultID AS CuentaDefault,
                   ParamPolizaIngresoCampo AS ParamCampo
            FROM dbo.PolizaDefinicionPatronPartida
            WHERE PolizaDefinicionID = @defId
            ORDER BY OrdenPartida", new { defId }, tx);
        return rows.ToList();
    }

    // ¿Hay cuentas contables con ese prefijo?
    public static async Task<bool> HayCuentasConPrefijoAsync(
        IDbConnection db, IDbTransaction? tx, string prefijo)
    {
        // Counts accounts whose CuentaCompleta starts with prefijo; any % or _ inside prefijo acts
        // as a LIKE wildcard.
        var n = await db.ExecuteScalarAsync<int>(
            "SELECT COUNT(*) FROM dbo.CuentaContable WHERE CuentaCompleta LIKE @P + '%'",
            new { p = prefijo + "%" }, tx);
        // One matching account is enough to return true.
        return n > 0;
    }

    // Cuentas con un segmento intermedio exacto.
    public static async Task<List<string>> CuentasPorSegmentoAsync(
        IDbConnection db, IDbTransaction? tx, string prefijo, string segmento)
    {
        // The pattern requires at least two more slash-separated parts after the prefix. PARSENAME
        // then reads the second part from the right once slashes become dots, e.g. 1105/02/001
        // gives 02. Accounts with more than four parts make PARSENAME return NULL and never match.
        var rows = await db.QueryAsync<string>(
            @"SELECT CuentaCompleta
              FROM dbo.CuentaContable
              WHERE CuentaCompleta LIKE @pref
                AND PARSENAME(REPLACE(CuentaCompleta, '/', '.'), 2) = @seg",
            new { pref = prefijo + "/%/%", seg = segmento }, tx);
        // Null or empty codes are dropped and the rest trimmed before Distinct, so codes differing
        // only in surrounding spaces collapse to one. With no ORDER BY, the result order is not
        // fixed.
        return rows.Where(s => !string.IsNullOrEmpty(s)).Select(s => s.Trim()).Distinct().ToList();
    }

    // Alias de una cuenta.
    public static Task<string?> AliasDeCuentaAsync(IDbConnection db, IDbTransaction? tx, string cuenta) =>
        db.QueryFirstOrDefaultAsync<string>(
            "SELECT Alias FROM dbo.CuentaContable WHERE CuentaCompleta = @C",
            new { c = cuenta }, tx);
}
