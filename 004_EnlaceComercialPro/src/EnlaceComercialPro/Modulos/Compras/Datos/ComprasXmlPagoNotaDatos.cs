/*
 * Three single-call lookups on the caller's connection: UUID strings for a list of ids, an integer
 * scalar for a UUID, and a supplier id by RFC.
 */
using Dapper;
using System.Data;

namespace EnlaceComercialPro.Modulos.Compras.Datos;

public static class ComprasXmlPagoNotaDatos
{
    /// <summary>
    /// Dapper expands ids into one parameter per element. The case-insensitive set makes later
    /// lookups ignore letter case and merges UUIDs that differ only in case.
    /// </summary>
    public static async Task<HashSet<string>> UuidsDeFacturasAsync(IDbConnection db, List<long> ids) =>
        (await db.QueryAsync<string>(VentasSql.ComprasXmlPagoNota.UuidsDeFacturas, new { ids })).ToHashSet(StringComparer.OrdinalIgnoreCase);
    /// <summary>
    /// An empty result reads as 0, because ExecuteScalarAsync&lt;int&gt; returns the default value.
    /// </summary>
    public static Task<int> UuidLigadoAOtroAsync(IDbConnection db, string uuid, long docPropio, long finOpPropio) =>
        db.ExecuteScalarAsync<int>(VentasSql.ComprasXmlPagoNota.UuidLigadoAOtro,
            new { u = uuid, doc = docPropio, fo = finOpPropio });
    public static Task<long?> ProveedorPorRfcAsync(IDbConnection db, string rfc) =>
        db.QueryFirstOrDefaultAsync<long?>(VentasSql.ComprasPortal.ProveedorPorRfc, new { rfc });
}
