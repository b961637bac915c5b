/*
 * SqlHelper members that ComprasFlujoController's PresupuestoAprobacion piece calls, written from that caller and joined to
 * the module's data classes: the price-submission review (ComprasPrecioSubmitDatos: the submission, its
 * lock, rejecting its pending lines, its notes, the pending list), the monthly budget copy
 * (ComprasPresupuestoDatos, table PresupuestosCompras) and the purchase log (ComprasBitacoraDatos).
 */
using Dapper;
using EnlaceComercialPro.Modulos.Compras.Datos;
using Microsoft.AspNetCore.Http;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Compras.Controllers;

internal static partial class SqlHelper
{
    /// <summary>
    /// Returns whatever ComprasPrecioSubmitDatos.ExisteAsync reports for the submission id, on the
    /// bare connection with no transaction.
    /// </summary>
    internal static Task<bool> EstaEnEstadoAsync(SqlConnection cn, long submitId) => ComprasPrecioSubmitDatos.ExisteAsync(cn, submitId);

    /// <summary>
    /// Forwards to TomarLockAsync inside the caller's transaction, so the lock and any later writes
    /// on that tx commit or roll back together.
    /// </summary>
    internal static Task<bool> SetearApprobState(SqlConnection cn, SqlTransaction tx, long submitId) =>
        ComprasPrecioSubmitDatos.TomarLockAsync(cn, tx, submitId);

    /// <summary>
    /// Passes the item ids and user through to RechazarRenglonesAsync in the same transaction and
    /// returns its int result unchanged.
    /// </summary>
    internal static Task<int> RegistrarEventosLog(SqlConnection cn, SqlTransaction tx, long submitId, long[] itemIds, string usuario) =>
        ComprasPrecioSubmitDatos.RechazarRenglonesAsync(cn, tx, submitId, itemIds, usuario);

    internal static Task<int> GuardarNotasSubmit(SqlConnection cn, SqlTransaction tx, long submitId, string notas) =>
        ComprasPrecioSubmitDatos.GuardarMotivoAsync(cn, tx, submitId, notas);

    internal static Task<List<dynamic>> CargarListaPendientes(SqlConnection cn, bool todos) => ComprasPrecioSubmitDatos.EnviosAsync(cn, todos);

    /// <summary>Año de 4 dígitos y mes 1-12.</summary>
    internal static bool EsMesValido(int anio, int mes) => anio is >= 1000 and <= 9999 && mes is >= 1 and <= 12;

    /// <summary>
    /// The &amp;&amp; short-circuits, so when ListoAsync returns false the query never runs and the
    /// result is false. The CASE yields exactly 0 or 1, so the result is true only when at least
    /// one row matches Alcance, Anio and Mes.
    /// </summary>
    internal static async Task<bool> PresupuestoOrigenTieneData(SqlConnection cn, string eje, int anio, int mes) =>
        await ComprasPresupuestoDatos.ListoAsync(cn)
        && await cn.ExecuteScalarAsync<int>("SELECT CASE WHEN EXISTS (SELECT 1 FROM PresupuestosCompras WHERE Alcance=@e AND Anio=@a AND Mes=@m) THEN 1 ELSE 0 END;",
            new { e = eje, a = anio, m = mes }) == 1;

    /// <summary>
    /// This takes the same arguments as PresupuestoCopiar and differs only in calling
    /// CopiarSobrescribirAsync rather than CopiarInsertarAsync.
    /// </summary>
    internal static Task<int> PresupuestoActualizarDestino(SqlConnection cn, SqlTransaction tx, string eje, int anioOrigen, int mesOrigen,
        int anioDestino, int mesDestino, string usuario) =>
        ComprasPresupuestoDatos.CopiarSobrescribirAsync(cn, tx, eje, anioOrigen, mesOrigen, anioDestino, mesDestino, usuario);

    internal static Task<int> PresupuestoCopiar(SqlConnection cn, SqlTransaction tx, string eje, int anioOrigen, int mesOrigen,
        int anioDestino, int mesDestino, string usuario) =>
        ComprasPresupuestoDatos.CopiarInsertarAsync(cn, tx, eje, anioOrigen, mesOrigen, anioDestino, mesDestino, usuario);

    /// <summary>
    /// A null ocId is logged as 0 and a null ip as an empty string. The status is always "OK", and
    /// the two fixed slots get 0L and null.
    /// </summary>
    internal static Task<int> LogEventoDebug(SqlConnection cn, string usuario, string accion, string detalle, string? ip, long? ocId) =>
        ComprasBitacoraDatos.RegistrarAsync(cn, usuario, accion, ocId ?? 0L, 0L, null, "OK", detalle, ip ?? "");

    internal static string? CalcularIp(HttpContext ctx) => ctx.GetClientIpAddress();
}
