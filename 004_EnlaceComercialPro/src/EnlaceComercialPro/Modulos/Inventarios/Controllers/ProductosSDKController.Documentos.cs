/*
 * Serves a product's document listing, applies bulk feature changes and validates tax catalogue
 * keys (its two tool pages stand in ProductosSDKViewController.cs). The document endpoint clamps the limit, resolves the
 * caller's depot scope, then queries items and per-state counts and sums them into a total. Bulk
 * changes are filtered, their tax keys checked inside the caller's transaction, and the remaining
 * known fields applied, with skipped rows turned into one message. Key validation checks format
 * before existence, taking the existence checks as delegates.
 */
using System.Data;
using System.Text.RegularExpressions;
using Dapper;
using EnlaceComercialPro.Filters;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Inventarios.Controllers;

/// <summary>
/// API para gestión de productos en Aspel SAE (embebido).
/// Agregar productos, stock y precios individualmente o en carga masiva.
/// </summary>
public partial class ProductosSDKController : ControllerBase
{
    /// <summary>
    /// Documentos en los que aparece un producto, con conteo de vivos, cancelados y borrados.
    /// </summary>
    [HttpGet("{id:long}/documentos")]
    public async Task<IActionResult> GetDocumentosProducto(long id, int limit)
    {
        // A limit of 0 or below becomes 1 and 1000 becomes 500, so the query never asks for zero
        // or unbounded rows.
        limit = Math.Clamp(limit, 1, 500);
        try
        {
            // The depot scope goes straight into the query, so the listing and the counts both
            // follow it.
            var (almacen, almacenes) = await ScopeDepotsAsync();
            var (items, conteos) = await ConsultarDocumentosProductoAsync(_connectionString, id, limit, almacen, almacenes);

            // A missing state key reads as 0, so with 5 live, 2 cancelled and no deleted entry the
            // total is 7, while mostrados can be lower because it is capped by limit.
            var vivos = conteos.GetValueOrDefault("vivos");
            var cancelados = conteos.GetValueOrDefault("cancelados");
            var borrados = conteos.GetValueOrDefault("borrados");

            return Ok(new
            {
                ok = true,
                productId = id,
                total = vivos + cancelados + borrados,
                mostrados = items.Count,
                vivos,
                cancelados,
                borrados,
                items
            });
        }
        catch (Exception ex)
        {
            // The full exception is only logged; the client always gets the same generic message.
            _logger.LogError(ex, "Error consultando documentos del producto {ProductId}", id);
            return StatusCode(500, new { ok = false, error = "Error interno al consultar los documentos del producto." });
        }
    }

    /// <summary>
    /// Aplica cambios masivos de características. Devuelve un mensaje de error o null si todo fue bien.
    /// </summary>
    private static async Task<string> AplicarCambiosCaractAsync(MasivoCaractReq req, SqlConnection db, SqlTransaction tx, string where, object whereArgs)
    {
        // A null list counts as empty, and entries with a blank field name are dropped before any
        // other check.
        var cambios = (req.Cambios ?? new List<CaractCambio>())
            .Where(c => !string.IsNullOrWhiteSpace(c.Campo))
            .ToList();

        // Only the first entry for each key is considered.
        var prodServ = cambios.FirstOrDefault(c => c.Campo == "CVE_PRODSERV");
        var unidad = cambios.FirstOrDefault(c => c.Campo == "CVE_UNIDAD");

        // An empty tax key in the list is rejected, whereas leaving the field out of the list
        // leaves the key unchanged.
        if (prodServ != null && string.IsNullOrWhiteSpace(prodServ.ValorTexto))
            return "La clave de producto/servicio SAT no puede quedar vacía.";
        if (unidad != null && string.IsNullOrWhiteSpace(unidad.ValorTexto))
            return "La clave de unidad SAT no puede quedar vacía.";

        // The catalogue is queried only when a tax key is in the batch, and the lookup runs inside
        // the same transaction.
        if (prodServ != null || unidad != null)
        {
            var errorSat = await ValidarClavesSatAsync(db, prodServ?.ValorTexto, unidad?.ValorTexto, tx);
            if (errorSat != null)
                return errorSat;
        }

        // These fields are never written as plain values; a costing change only sets the
        // adjustment flag below.
        var sensibles = new[] { "TIPO_COSTEO", "CON_SERIE", "CON_LOTE" };
        // Fields missing from CamposCaract are ignored without an error, and each value is parsed
        // using the type mapped to its field.
        var campos = cambios
            .Where(c => CamposCaract.ContainsKey(c.Campo) && !sensibles.Contains(c.Campo))
            .Select(c => (c.Campo, ParseValor(c.ValorTexto, CamposCaract[c.Campo])))
            .ToList();

        // A batch that holds only sensitive or unknown fields returns here and changes nothing.
        if (campos.Count == 0)
            return null;

        var costeo = cambios.FirstOrDefault(c => c.Campo == "TIPO_COSTEO");
        // The flag is set only when a costing entry is present and parses to something other than
        // 3, so "1" sets it and "3" does not.
        var ajustarCosteo = costeo != null && !(Convert.ToInt64(ParseValor(costeo.ValorTexto, "int")) == 3L);

        var (conExistencia, omitidos) = await EjecutarCambiosCaractAsync(db, tx, where, whereArgs, campos, ajustarCosteo);

        // Only one message is returned, so when some products have stock, the count of omitted
        // ones is not reported.
        if (conExistencia > 0)
            return $"{conExistencia} producto(s) no se pudieron actualizar porque tienen existencias.";
        if (omitidos > 0)
            return $"{omitidos} producto(s) fueron omitidos al aplicar los cambios.";

        return null;
    }
}
