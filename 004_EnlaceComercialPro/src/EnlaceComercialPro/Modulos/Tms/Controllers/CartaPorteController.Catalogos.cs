/*
 * Serves two read-only endpoints for the waybill form. One loads vehicle and location catalogues,
 * plus driver catalogues when TienePermisoTms allows, all over one connection. The other searches
 * documents by a trimmed, escaped search term. Both read the IBC connection string from the
 * accessor and send failures to Db.Log with _logger.
 */
using System.Security.Claims;
using EnlaceComercialPro.Filters;
using EnlaceSuite.Shared.Odbc;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Dapper;

using EnlaceComercialPro.Services;
using EnlaceComercialPro.Modulos.Tms.Modelos;

namespace EnlaceComercialPro.Modulos.Tms.Controllers;

public partial class CartaPorteController : ControllerBase
{
    // GET /api/cartaporte/catalogos
    [HttpGet("catalogos")]
    public async Task<IActionResult> ObtenerCatalogos([FromServices] IConnectionStringAccessor ecp)
    {
        // The lists start empty so the catch can still return whatever loaded before a failure.
        var autos = new List<object>();
        var contribs = new List<object>();
        var opers = new List<object>();

        try
        {
            await using var cn0 = Db.Cnn(ecp.GetConexionIBC(), 1);
            autos = await Db.QSql(cn0, CartaPorteRepository.SqlSelectCatalogoAutotransportes);
            contribs = await Db.QSql(cn0, CartaPorteRepository.SqlSelectCatalogoFiguraTrans);

            // Without the permission, operadores goes back as an empty list.
            if (TienePermisoTms())
            {
                // Catálogo de operadores
                opers = await Db.QSql(cn0, CartaPorteRepository.SqlSelectCatalogoOperadoresTms);
            }

            return Ok(new { ok = true, vehiculos = autos, ubicaciones = contribs, operadores = opers });
        }
        catch (Exception ex)
        {
            Db.Log(_logger, ex, "CartaPorteController.ObtenerCatalogos");
            // A failure still answers 200 with ok=false and any partly filled catalogues, unlike
            // ObtenerDocumentos, which answers 500.
            return Ok(new { ok = false, vehiculos = autos, ubicaciones = contribs, operadores = opers });
        }
    }

    // GET /api/cartaporte/documentos
    [HttpGet("documentos")]
    public async Task<IActionResult> ObtenerDocumentos([FromServices] IConnectionStringAccessor ecp, [FromQuery] string? q = null)
    {
        string? p = (q ?? "").Trim();
        // The search term is capped at 100 characters.
        if (p.Length > 100) p = p.Substring(0, 100);
        // Bracketing [, % and _ makes LIKE treat them literally. "[" is escaped first so the
        // brackets added later are not escaped again. For example, 50% becomes 50[%] before being
        // passed to Db.BuildLike between % wildcards.
        string? like = Db.BuildLike("%", p.Replace("[", "[[]").Replace("%", "[%]").Replace("_", "[_]"), "%", 0);

        try
        {
            await using var cn = Db.Cnn(ecp.GetConexionIBC(), 1);
            // Both the plain trimmed term and the LIKE pattern are passed to the query.
            var data = await Db.QSql(cn, CartaPorteRepository.SqlSelectDocumentosCartaPorte, p, like, 0);

            return Ok(new { ok = true, clientes = data });
        }
        catch (Exception ex)
        {
            Db.Log(_logger, ex, "CartaPorteController.ObtenerDocumentos");
            // The client gets only a generic message, and the exception details are only logged.
            return StatusCode(500, new { ok = false, error = "Error al obtener los documentos" });
        }
    }
}
