/*
 * The budget helpers that ComprasFlujoController's PresupuestoGuardar piece (POST presupuesto and the plant month check)
 * calls, written from that caller and joined to the module's budget data: monthly budgets per axis on
 * PresupuestosCompras (ComprasPresupuestoDatos), the plant budget and its purchases (ComprasRequisicionesDatos),
 * the purchase log (ComprasBitacoraDatos) and the program's clock (AppTime). The event code of a saved
 * budget is not in the source (compile-only "").
 */
using EnlaceComercialPro.Modulos.Compras.Datos;
using EnlaceComercialPro.Modulos.Compras.Modelos;
using Microsoft.AspNetCore.Http;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Compras.Controllers;

internal static class PresupuestoFlujoDb
{
    internal static Task<bool> ExisteTablaAsync(SqlConnection db) => ComprasPresupuestoDatos.ListoAsync(db);

    internal static Task<decimal?> LeerAprobadoAsync(SqlConnection db, string eje, int id, int anio, int mes) =>
        ComprasPresupuestoDatos.MontoAsync(db, eje, id, anio, mes);

    internal static Task<int> BorrarPresupuestoAsync(SqlConnection db, string eje, int id, int anio, int mes) =>
        ComprasPresupuestoDatos.BorrarAsync(db, eje, id, anio, mes);

    internal static Task<int> UpsertPresupuestoAsync(SqlConnection db, string eje, int id, int anio, int mes,
        decimal monto, string? comentario, string usuario) =>
        ComprasPresupuestoDatos.GuardarAsync(db, eje, id, anio, mes, monto, comentario, usuario);

    internal static Task<decimal?> LeerAprobadoPlantaAsync(SqlConnection db, int idPlanta, int anio, int mes) =>
        ComprasRequisicionesDatos.PresupuestoPlantaMesAsync(db, idPlanta, anio, mes);
}

internal static class PresupuestoCatalogoDb
{
    internal const string EjeArea = AlcancePresupuestoCompras.Sucursal;

    internal static Task<bool> ExisteMappingAsync(SqlConnection db, string eje, int id) => ComprasPresupuestoDatos.EjeExisteAsync(db, eje, id);
}

internal static class PresupuestoConsumoDb
{
    /// <summary>Lo comprado por la planta en [desde, hasta) como una fila de consumo (vacío si no compró).</summary>
    internal static async Task<List<PresupuestoConsumoFila>> LeerConsumoAsync(SqlConnection db, string origen, DateTime desde, DateTime hasta, int idPlanta)
    {
        var compras = await ComprasRequisicionesDatos.ComprasPorPlantaAsync(db, desde, hasta);
        return compras.TryGetValue(idPlanta, out var c)
            ? [new PresupuestoConsumoFila { IdEje = idPlanta, Comprometido = c.gastado }]
            : [];
    }
}

internal static class DescargaFlujoDb
{
    internal static DateTime DateTimeColombia() => AppTime.Now();
}

internal static class EventoValidado
{
    internal const string ComprasFlujoGuardarPresupuesto = "";
}

internal static class H1Auditoria
{
    internal static Task<int> RegistrarAsync(SqlConnection db, string usuario, string evento, string detalle, string? ip, long? ocId) =>
        ComprasBitacoraDatos.RegistrarAsync(db, usuario, evento, ocId ?? 0L, 0L, null, "OK", detalle, ip ?? "");

    internal static string? ObtenerIp(HttpContext ctx) => ctx.GetClientIpAddress();
}
