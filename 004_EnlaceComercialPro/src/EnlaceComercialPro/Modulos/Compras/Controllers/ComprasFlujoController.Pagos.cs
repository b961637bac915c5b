/*
 * Members of ComprasFlujoController that the pieces AutorizarPago, ReenvioBridge and DesautorizarPago (payment authorisation and its
 * withdrawal) and the `Sql` wrapper (Web/Program.cs) call and that stand in no piece, written from
 * their callers: the authorisation core is the built two-level authorisation (AutorizacionVale);
 * the withdrawal undoes what ComprasAutorizacionDatos.MarcarAutorizadaAsync stored (the agenda it
 * created, the agendas it suppressed, the authorisation row), refused once a payment applies the
 * document; a payment's order is its invoice's order. The flow's state-transition table is not in
 * the source: TransicionPermitida is compile-only and allows no transition.
 */
using System.Text.Json;
using EnlaceComercialPro.Modulos.Compras.Datos;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Compras.Controllers;

public partial class ComprasFlujoController
{
    internal static bool TransicionPermitida(int desde, int hacia) => false;

    private Task<IActionResult> AutorizarPagoCore(JsonElement body) => AutorizacionVale(body);

    private async Task<IActionResult> DesautorizarPagoCore(JsonElement body)
    {
        var docId = JsonLong(body, "pago_general_id");
        if (docId <= 0) return BadRequest(new { ok = false, error = "Pago inválido." });
        if (string.IsNullOrWhiteSpace(_connectionString))
            return StatusCode(503, new { ok = false, error = "Sin cadena de conexión." });
        long.TryParse(User?.FindFirst(System.Security.Claims.ClaimTypes.NameIdentifier)?.Value, out var usuarioId);
        try
        {
            using var db = new SqlConnection(_connectionString);
            await db.OpenAsync();
            using var tx = db.BeginTransaction();
            var aut = await ComprasAutorizacionDatos.AutorizacionParaQuitarAsync(db, tx, docId);
            if (aut == null) return Ok(new { ok = false, error = "El pago no está autorizado." });
            if (await ComprasAutorizacionDatos.PagosAplicadosAsync(db, tx, docId) > 0)
                return Ok(new { ok = false, error = "El documento ya tiene pagos aplicados." });
            long? agendaId = aut.AgendaPagoId == null ? null : (long)aut.AgendaPagoId;
            if (agendaId > 0 && aut.CreadaPorECP == true)
                await ComprasAutorizacionDatos.BajaAgendaAsync(db, tx, agendaId.Value, docId, usuarioId);
            var suprimidas = ParseIdsCsv((string?)aut.AgendaSuprimidaNotas);
            if (suprimidas.Count > 0)
                await ComprasAutorizacionDatos.RestaurarAgendasAsync(db, tx, suprimidas, docId);
            await ComprasAutorizacionDatos.BorrarAutorizacionAsync(db, tx, docId);
            tx.Commit();
            return Ok(new { ok = true, docId });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "DesautorizarPago {Id} falló", docId);
            return StatusCode(500, new { ok = false, error = "No se pudo quitar la autorización." });
        }
    }

    private async Task<long> ResolverOcDePagoAsync(long finOpId)
    {
        if (finOpId <= 0 || string.IsNullOrWhiteSpace(_connectionString)) return 0L;
        try
        {
            using var db = new SqlConnection(_connectionString);
            var factura = await ComprasBitacoraDatos.FacturaDePagoAsync(db, finOpId);
            return factura > 0 ? await ResolverOcAsync(factura.Value) : 0L;
        }
        catch (Exception ex) { _logger.LogWarning(ex, "No se pudo resolver la OC del pago {Id}", finOpId); return 0L; }
    }
}
