/*
 * Exposes HTTP GET endpoints that help fill in a Carta Porte by searching sales or purchase
 * invoices and by returning freight products, the transfer module and the issuer's RFC and name.
 * The two search actions clean the query the same way: trim it, cap its length, try to read it as
 * a series/folio pair and build an escaped LIKE pattern. They then pass every form of the query to
 * a data helper. Each action opens its own connection from the injected accessor and shares it
 * across its helper calls. Errors are logged through the class's `_logger`.
 */
using EnlaceComercialPro.Modulos.Tms.Modelos;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Tms.Controllers;

public partial class CartaPorteController : ControllerBase
{
    // ---------------------------------------------------------------
    // BÚSQUEDA DE FACTURAS
    // ---------------------------------------------------------------

    /// <summary>
    /// Busca facturas de venta por serie/folio, cliente o texto libre para
    /// auto-llenar una Carta Porte.
    /// </summary>
    [HttpGet("buscar-facturas")]
    public async Task<IActionResult> BuscarFacturas(
        [FromQuery] string? q,
        [FromServices] IConnectionStringAccessor ecp,
        [FromQuery] long clienteBeid)
    {
        var term = (q ?? "").Trim();
        // Keeps only the first 100 characters, so a 150-character query is searched as its first
        // 100.
        if (term.Length > 100) term = term[..100];

        // These stay null unless the query reads as a series/folio pair; the raw term and LIKE
        // pattern are still sent either way, so free-text search always applies.
        string? serie = null;
        long? folio = null;
        var m = RxSerieFolio.Match(term);
        // A regex match alone is not enough: if group 2 overflows a long (for example 25 digits),
        // TryParse fails and neither series nor folio is set.
        if (m.Success && long.TryParse(m.Groups[2].Value, out var f))
        {
            // The series is upper-cased with the invariant culture, so "abc" is sent as "ABC"
            // whatever the server locale.
            serie = m.Groups[1].Value.ToUpperInvariant();
            folio = f;
        }
        // Escapa los comodines de LIKE ([, %, _)
        var likeTerm = "%" + term.Replace("[", "[[]").Replace("%", "[%]").Replace("_", "[_]") + "%";

        try
        {
            // The connection is disposed when the try block ends, including when a helper throws.
            using var con = new SqlConnection(ecp.GetConexionIBC());

            // A `clienteBeid` of zero or below is sent as 0. A missing series is sent as an empty
            // string rather than null.
            var resultado = await BuscarFacturasVentaAsync(
                con, clienteBeid > 0 ? clienteBeid : 0L, term, likeTerm, serie ?? "", folio);

            return Ok(new { ok = true, documentos = resultado });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "CartaPorte: Error buscando facturas");
            // Only a generic message reaches the client; the exception details go to the log
            // alone.
            return StatusCode(StatusCodes.Status500InternalServerError,
                new { ok = false, error = "Error al buscar facturas." });
        }
    }

    /// <summary>
    /// Busca facturas de compra por serie/folio, proveedor o texto libre para
    /// trasladar sus datos a una Carta Porte.
    /// </summary>
    [HttpGet("buscar-facturas-compra")]
    public async Task<IActionResult> BuscarFacturasCompra(
        [FromQuery] string? q,
        [FromServices] IConnectionStringAccessor ecp,
        [FromQuery] long clienteBeid)
    {
        var term = (q ?? "").Trim();
        if (term.Length > 100) term = term[..100];

        string? serie = null;
        long? folio = null;
        var m = RxSerieFolio.Match(term);
        if (m.Success && long.TryParse(m.Groups[2].Value, out var f))
        {
            serie = m.Groups[1].Value.ToUpperInvariant();
            folio = f;
        }
        // "[" must be escaped before "%" and "_", or the brackets added for them would be escaped
        // again; "A_1%" becomes "%A[_]1[%]%".
        var likeTerm = "%" + term.Replace("[", "[[]").Replace("%", "[%]").Replace("_", "[_]") + "%";

        try
        {
            using var con = new SqlConnection(ecp.GetConexionIBC());
            // The transfer module is read first on the same connection and passed to the purchase
            // search.
            var moduloTraslado = await ObtenerModuloTrasladoAsync(con);

            var resultado = await BuscarFacturasCompraAsync(
                con, moduloTraslado, clienteBeid > 0 ? clienteBeid : 0L, term, likeTerm, serie ?? "", folio);

            return Ok(new { ok = true, documentos = resultado });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "CartaPorte: Error buscando facturas de compra");
            return StatusCode(StatusCodes.Status500InternalServerError,
                new { ok = false, error = "Error al buscar facturas." });
        }
    }

    // ---------------------------------------------------------------
    // CATÁLOGOS
    // ---------------------------------------------------------------

    /// <summary>
    /// Productos de flete para la Carta Porte, junto con el módulo de traslado
    /// y los datos del emisor.
    /// </summary>
    [HttpGet("catalogo-productos")]
    public async Task<IActionResult> CatalogoProductos([FromServices] IConnectionStringAccessor ecp)
    {
        try
        {
            using var con = new SqlConnection(ecp.GetConexionIBC());
            var moduloTraslado = await ObtenerModuloTrasladoAsync(con);
            var prods = await ObtenerProductosFleteAsync(con);

            var conf = await ObtenerConfigCartaPorteAsync(con);

            // Null product or issuer fields are sent as empty strings, so the client never
            // receives null for them.
            return Ok(new
            {
                ok = true,
                moduloTraslado,
                productosFlete = prods.Select(p => new
                {
                    id = p.ProductId,
                    clave = p.Clave ?? "",
                    nombre = p.Nombre ?? "",
                    claveProdServ = p.ClaveProdServ ?? "",
                }),
                emisor = new { rfc = conf.Rfc ?? "", nombre = conf.Nombre ?? "" },
            });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "CartaPorte: Error cargando catálogo de productos");
            return StatusCode(StatusCodes.Status500InternalServerError,
                new { ok = false, error = "Error al cargar catálogos." });
        }
    }

    /// <summary>RFC y nombre del emisor para la Carta Porte.</summary>
    [HttpGet("config-carta-porte")]
    public async Task<IActionResult> ConfigCartaPorte([FromServices] IConnectionStringAccessor ecp)
    {
        try
        {
            using var con = new SqlConnection(ecp.GetConexionIBC());
            var conf = await ObtenerConfigCartaPorteAsync(con);
            return Ok(new { ok = true, rfc = conf.Rfc ?? "", nombre = conf.Nombre ?? "" });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "CartaPorte: Error leyendo config carta porte");
            // Unlike the other actions, a failure here still returns 200, with `ok` false and
            // empty RFC and name. Callers must therefore check `ok`, not the status code.
            return Ok(new { ok = false, rfc = "", nombre = "" });
        }
    }
}
