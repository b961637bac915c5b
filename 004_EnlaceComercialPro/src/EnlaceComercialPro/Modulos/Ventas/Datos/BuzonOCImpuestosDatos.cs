/*
 * Reads tax types with their rates, withholdings for a set of ids, and a folio with its digit for
 * a beid, each as one SqlEBOImpuestos query that can join the caller's transaction.
 */
using System.Data;
using Dapper;

namespace EnlaceComercialPro.Modulos.Ventas.Datos;

public static class BuzonOCImpuestosDatos
{
    public static Task<IEnumerable<(int Mod, string? Tipo, decimal? Tasa)>> TiposAsync(
        IDbConnection c, IDbTransaction? tx = null) =>
        c.QueryAsync<(int Mod, string? Tipo, decimal? Tasa)>(SqlEBOImpuestos.Tipos, transaction: tx);

    public static Task<IEnumerable<(int Mod, int Id, string? Nombre, decimal Tasa)>> RetencionesAsync(
        IDbConnection c, int[] ids, IDbTransaction? tx = null) =>
        c.QueryAsync<(int Mod, int Id, string? Nombre, decimal Tasa)>(SqlEBOImpuestos.Retenciones, new { ids }, tx);

    /// <summary>
    /// With no row the default tuple comes back, so both Folio and Digito are null.
    /// </summary>
    public static Task<(int? Folio, string? Digito)> UltimaTimbradaAsync(
        IDbConnection c, int beid, IDbTransaction? tx = null) =>
        c.QueryFirstOrDefaultAsync<(int? Folio, string? Digito)>(
            SqlEBOImpuestos.UltimaTimbrada, new { beid }, tx);
}
