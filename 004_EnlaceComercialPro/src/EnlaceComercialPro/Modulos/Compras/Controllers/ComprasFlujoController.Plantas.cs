/*
 * Members of ComprasFlujoController that the AsignarPlanta piece (receiving plant of a purchase order) calls and that
 * stand in no piece, written from their callers and joined to the module's plant data
 * (ComprasPlantaDatos): the order must be live, the plant comes from the plant catalogue, linking goes
 * through the catalogue's MERGE and unlinking clears the order's plant. The order's flow id and the
 * per-plant quantities of the batch action have no statement in the source (ComprasFlujoSql,
 * compile-only), so the batch does not run here. The authorisation schema check is the built one.
 */
using System.Collections.Concurrent;
using System.Text.Json;
using Dapper;
using EnlaceComercialPro.Modulos.Compras.Datos;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Compras.Controllers;

public partial class ComprasFlujoController
{
    private static readonly ConcurrentDictionary<string, bool> _autSchemaOk = new();

    private static Task<bool> AsegurarSchemaAutorizacionesAsync(SqlConnection db, SqlTransaction? tx) =>
        AutorizacionSchemaOkAsync(db, tx);

    private static Task<int?> ObtenerEstadoOcAsync(SqlConnection db, long ocId) => ComprasPlantaDatos.OcVivaAsync(db, ocId);

    private static async Task<dynamic?> ObtenerPlantaAsync(SqlConnection db, int idPlanta)
    {
        var p = await ComprasPlantaDatos.PlantaAsync(db, idPlanta);
        if (p == null) return null;
        return new { Nombre = (string?)p.name, Codigo = (int?)p.code, ClienteOrigenId = (int?)p.clienteOrigenId };
    }

    private static async Task GuardarPlantaOcAsync(SqlConnection db, long ocId, int idPlanta, string nombre, int? codigo, string usuario)
    {
        if (idPlanta > 0)
        {
            var p = await ObtenerPlantaAsync(db, idPlanta);
            await ComprasPlantaDatos.LigarOcPlantaAsync(db, ocId, idPlanta, nombre, (int?)p?.ClienteOrigenId, usuario);
        }
        else
            await db.ExecuteAsync("UPDATE dbo.orden_compra SET planta_id = NULL WHERE id = @ocId", new { ocId });
    }

    /// <summary>Asigna la planta a la OC: { ordCompra, planta }.</summary>
    private async Task<IActionResult> AsignarPlantaCore(JsonElement body)
    {
        var ocId = JsonLong(body, "ordCompra");
        var plantaId = (int)JsonLong(body, "planta");
        if (ocId <= 0 || plantaId <= 0) return BadRequest(new { ok = false, error = "ordCompra y planta son requeridos." });
        try
        {
            using var db = new SqlConnection(_connectionString);
            await db.OpenAsync();
            if (!(await ObtenerEstadoOcAsync(db, ocId)).HasValue) return NotFound(new { ok = false, error = "OC no encontrada." });
            var planta = await ObtenerPlantaAsync(db, plantaId);
            if (planta == null) return NotFound(new { ok = false, error = "Planta no encontrada." });
            string nombre = planta.Nombre ?? "";
            await GuardarPlantaOcAsync(db, ocId, plantaId, nombre, (int?)planta.Codigo, User?.Identity?.Name ?? "");
            return Ok(new { ok = true, idPlanta = plantaId, planta = nombre, Estatus = "Asignada" });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "[Compras.AsignarPlanta] error inesperado.");
            return StatusCode(500, new { ok = false, error = "Error interno." });
        }
    }

    private static async Task<long> ObtenerIdFlujoOcAsync(SqlConnection db, long ocId) =>
        await db.ExecuteScalarAsync<long?>(ComprasFlujoSql.FlujoDeOc, new { ocId }) ?? 0L;

    private static Task<double?> ObtenerCantidadPlantaAsync(SqlConnection db, long plantaId, long idFlujo, SqlTransaction? tx) =>
        db.ExecuteScalarAsync<double?>(ComprasFlujoSql.CantidadPlantaFlujo, new { plantaId, idFlujo }, tx);

    private static Task<int> GuardarCantidadPlantaAsync(SqlConnection db, long idFlujo, long plantaId, double cantidad, string nota) =>
        db.ExecuteAsync(ComprasFlujoSql.CantidadPlantaFlujoGuardar, new { idFlujo, plantaId, cantidad, nota });
}

/// <summary>The ERP connection the receiving-plant actions open (the AsignarPlanta piece): the flow's own connection string.</summary>
internal static class TransferirMercanciaController
{
    internal static SqlConnection OpenErp(string cs) => new(cs);
}
