/*
 * Reads that ComprasFlujoController's ArchivoYTrazabilidad piece calls as EventoIngresos.*, ComprasConsultas.* and
 * EfosConsultas.*, written from their callers and joined to the module's data classes where one does
 * the job (stored XML and its file by UUID, the XML folder, live purchase order, EFOS status). The
 * traceability of an order and the receipt reads are not in the source (ComprasFlujoSql,
 * compile-only), so those do not run here.
 */
using Dapper;
using EnlaceComercialPro.Modulos.Compras.Datos;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Compras.Controllers;

internal static class EventoIngresos
{
    internal static Task<string?> XmlPorUuidAsync(SqlConnection db, string uuid) => ComprasXmlArchivoDatos.XmlGuardadoAsync(db, uuid);
    internal static Task<string?> EventoRutaArchivoPorUuidAsync(SqlConnection db, string uuid) => ComprasXmlArchivoDatos.NombreArchivoAsync(db, uuid);
    internal static Task<string?> CarpetaBaseAsync(SqlConnection db) => ComprasXmlArchivoDatos.RutaXmlFisicaAsync(db);
}

internal static class EfosConsultas
{
    internal static Task<string?> SituacionPorRfcAsync(SqlConnection db, string rfc) => ComprasCfdiRequisitosDatos.EfosSituacionAsync(db, rfc);
}

internal static class ComprasConsultas
{
    internal static Task<bool> OcExisteAsync(SqlConnection db, long ocId) => ComprasAddDatos.EsOcVivaAsync(db, ocId);

    internal static async Task<(List<dynamic> items, List<dynamic> recepciones, List<dynamic> facturas, List<dynamic> pagos, List<dynamic> notas, dynamic? totales)>
        TrazabilidadOcAsync(SqlConnection db, long ocId, string saldoSql)
    {
        using var m = await db.QueryMultipleAsync(ComprasFlujoSql.TrazabilidadOc(saldoSql), new { ocId });
        var items = (await m.ReadAsync()).ToList();
        var recepciones = (await m.ReadAsync()).ToList();
        var facturas = (await m.ReadAsync()).ToList();
        var pagos = (await m.ReadAsync()).ToList();
        var notas = (await m.ReadAsync()).ToList();
        var totales = await m.ReadFirstOrDefaultAsync();
        return (items, recepciones, facturas, pagos, notas, totales);
    }

    internal static async Task<bool> RecepcionExisteAsync(SqlConnection db, long recId) =>
        await db.ExecuteScalarAsync<int?>(ComprasFlujoSql.RecepcionExiste, new { recId }) > 0;

    internal static async Task<List<dynamic>> RecepcionItemsAsync(SqlConnection db, long recId) =>
        (await db.QueryAsync(ComprasFlujoSql.RecepcionItems, new { recId })).ToList();
}
