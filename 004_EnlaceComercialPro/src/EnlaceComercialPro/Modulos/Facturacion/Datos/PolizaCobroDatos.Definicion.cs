/*
 * The members that PolizaCobroDefinicion calls, under the names it uses, joined to the members of
 * this class that do the same work under other names; the account reads run over the ledger-account
 * table this class already uses (dbo.CuentaContable, and the customer's CuentaID on dbo.Cliente).
 */
using System.Data;
using Dapper;
using EnlaceComercialPro.Services.Contabilidad;
using static EnlaceComercialPro.Services.PolizaDefinitionEngine;

namespace EnlaceComercialPro.Modulos.Facturacion.Datos;

public static partial class PolizaCobroDatos
{
    public static Task<CobroInfo?> ObtenerCobroInfoAsync(IDbConnection db, IDbTransaction tx, long finOpId) => CobroAsync(db, tx, finOpId);

    public static Task<List<Servicios.PolizaCobroReglas.FacturaPagada>> ObtenerFacturasPagadasAsync(IDbConnection db, IDbTransaction? tx, long finOpId)
        => FacturasPagadasAsync(db, tx, finOpId);

    public static Task<List<Servicios.PolizaCobroReglas.Partida>> ObtenerPartidasAsync(IDbConnection db, IDbTransaction? tx, int defId)
        => PartidasAsync(db, tx, defId);

    public static Task<List<string>> ObtenerCuentasHijasBancoAsync(IDbConnection db, IDbTransaction? tx, string prefijo, string segmento)
        => CuentasPorSegmentoAsync(db, tx, prefijo, segmento);

    // The account as written in the catalogue; null when it does not exist.
    public static Task<string?> ObtenerCuentaAsync(IDbConnection db, IDbTransaction? tx, string cuenta) =>
        db.QueryFirstOrDefaultAsync<string?>(
            "SELECT CuentaCompleta FROM dbo.CuentaContable WHERE CuentaCompleta = @c", new { c = cuenta }, tx);

    // Account, name and catalogue id of an entry line; null when the account does not exist.
    public static Task<PolizaLinea?> ResolverCuentaContableAsync(IDbConnection db, string cuenta, IDbTransaction? tx) =>
        db.QueryFirstOrDefaultAsync<PolizaLinea?>(
            "SELECT CuentaCompleta AS Cuenta, Descripcion AS NombreCta, CuentaID AS CatalogID FROM dbo.CuentaContable WHERE CuentaCompleta = @c",
            new { c = cuenta }, tx);

    // The customer's own receivable account; a customer without one is a configuration error.
    public static async Task<string> ObtenerCuentaPorDefectoClienteAsync(IDbConnection db, long clienteId, string? cliente, string? rfc,
        int nivel, string raiz, IDbTransaction? tx)
    {
        var cuenta = await db.QueryFirstOrDefaultAsync<string?>(
            "SELECT cc.CuentaCompleta FROM dbo.Cliente c JOIN dbo.CuentaContable cc ON cc.CuentaID = c.CuentaID WHERE c.ClienteID = @clienteId",
            new { clienteId }, tx);
        return !string.IsNullOrWhiteSpace(cuenta) ? cuenta.Trim()
            : throw new PolizaConfiguracionException($"El cliente '{cliente}' ({rfc}) no tiene cuenta contable configurada bajo '{raiz}'.");
    }
}
