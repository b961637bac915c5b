/*
 * Serves stock-card report endpoints that first look up the caller's assigned branches and then
 * pass the query to KardexReportesServicio. Movement and analysis requests resolve an allowed
 * warehouse from those branches and the optional depotId, and refuse with the resolver's own
 * status when it is not permitted. Service failures are logged with a section name and answered
 * with one generic 500 body. An audit record holding a field name with its previous and new values
 * is declared alongside.
 */
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Inventarios.Modelos;
using EnlaceComercialPro.Modulos.Inventarios.Servicios;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.RateLimiting;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Inventarios.Controllers {

/// <summary>Reportes de Kardex por producto, limitados a las sucursales y almacenes asignados al usuario.</summary>
[ApiController, Route("api/reportes/kardex"), Authorize(Policy = "Interno"),
 RequiresModule("MOD_REPORTES_ECP", "MOD_COMERCIAL"),
 RequiresPermission("Reportes.*"), EnableRateLimiting("HeavyOpPolicy")]public class KardexReportesController:ControllerBase {
    private readonly KardexReportesServicio _kardex;
    private readonly ILogger<KardexReportesController>_log;
    public KardexReportesController(KardexReportesServicio kardex, ILogger<KardexReportesController>log){ _kardex=kardex; _log=log; }
    /// <summary>
    /// Only the section label goes to the log with the exception. The client always gets the same
    /// fixed message, so exception details never reach the response.
    /// </summary>
    private ObjectResult Error(Exception ex,string que){ _log.LogError(ex,"Fallo reporte de Kardex {Seccion}.",que);return StatusCode(StatusCodes.Status500InternalServerError,new{mensaje="Kardex: no se pudo concluir."}); }
    /// <summary>
    /// The status code and message come from the resolution itself, so each refusal reason keeps
    /// its own HTTP status.
    /// </summary>
    private ObjectResult Rechazo(ResolucionAlmacenKardex r)=>StatusCode(r.Estado,new{mensaje=r.Mensaje});

    /// <summary>Catálogo de productos registrados</summary>
    [HttpGet("buscar-productos"), RequiresPermission("Reportes.Kardex")]public async Task<IActionResult>BuscarProductos([FromQuery]string q="",[FromQuery]int max=20){ if(await _kardex.SucursalesAsync(User) is{ Count:0}) return Ok(Array.Empty<object>());try{ return Ok(await _kardex.BuscarProductosAsync(q,max)); }catch(Exception ex){return Error(ex,"selector de producto");} }
    /// <summary>Almacenes de las sucursales asignadas al usuario</summary>
    [HttpGet("almacenes"), RequiresPermission("Reportes.Kardex")]public async Task<IActionResult>Almacenes(){try{return Ok(await _kardex.AlmacenesAsync(await _kardex.SucursalesAsync(User)));}
    catch(Exception ex){return Error(ex,"lista de almacenes de catálogos");}}
    /// <summary>Movimientos de Kardex de un producto, con rango de fechas y almacén opcionales</summary>
    [HttpGet("movimientos"), RequiresPermission("Reportes.Kardex")]public async Task<IActionResult>KardexMovimientos([FromQuery]long productoId,[FromQuery]DateTime?from=null,[FromQuery]DateTime?to=null,[FromQuery]long?depotId=null){
        // The request is rejected before any branch lookup or service call, and zero and negative
        // ids both count as missing.
        if(productoId<=0) return BadRequest(new{mensaje="producto_requerido"});
        bool rango=from.HasValue||to.HasValue;
        // A range needs both ends and a strictly earlier start, so only from, only to, or from
        // equal to to all give rango_invalido. With neither, both stay null and the service picks
        // the range.
        if(rango&&(!from.HasValue||!to.HasValue||from.Value>=to.Value)) return BadRequest(new{mensaje="rango_invalido"});
        // The branch lookup and resolution run outside the try, so their exceptions are not turned
        // into the logged 500 from Error.
        ResolucionAlmacenKardex r=KardexReportesServicio.ResolverAlmacen(await _kardex.SucursalesAsync(User),depotId); if(!r.Permitido) return Rechazo(r);
        try{
            MovimientosKardex salida=await _kardex.MovimientosAsync(productoId,from,to,r.Almacen);
            // The headers are set before Ok so they go out with the body. As 1 or 0, they tell the
            // client whether the service applied its default range and whether it cut the rows
            // short.
            Response.Headers["X-Kardex-Rango-Default"]=salida.RangoDefault?"1":"0";Response.Headers["X-Kardex-Truncado"]=salida.Truncado?"1":"0";
            return Ok(salida.Filas);
        }catch(Exception ex){return Error(ex,"movimientos_kardex");}
    }
    /// <summary>Análisis del historial de un producto.</summary>
    [HttpGet("analisis"), RequiresPermission("Reportes.Kardex")]public async Task<IActionResult>KardexAnalisis([FromQuery]long productoId,[FromQuery]int diasHistorial=90,[FromQuery]long?depotId=null){
        if(productoId<=0) return BadRequest(new{mensaje="producto_requerido"});
        ResolucionAlmacenKardex r=KardexReportesServicio.ResolverAlmacen(await _kardex.SucursalesAsync(User),depotId); if(!r.Permitido) return Rechazo(r);
        // diasHistorial reaches the service unchecked, with 90 when the query omits it.
        try{ return Ok(await _kardex.AnalisisAsync(productoId,diasHistorial,r.Almacen)); }catch(Exception ex){return Error(ex,"metricas_kardex");}
    }
    /// <summary>Clientes mas relevantes de un producto.</summary>
    [HttpGet("clientes"), RequiresPermission("Reportes.Kardex")]public async Task<IActionResult>KardexClientes([FromQuery]long productoId,[FromQuery]int dias=365,[FromQuery]int top=20){
        if(productoId<=0) return BadRequest(new{mensaje="producto_requerido"});
        // A user with no assigned branch gets 403 here, while the product search answers the same
        // case with an empty list.
        if(await _kardex.SucursalesAsync(User) is{ Count:0}) return StatusCode(StatusCodes.Status403Forbidden,new{mensaje="ubicacion_no_asignada"});
        try{ return Ok(await _kardex.ClientesAsync(productoId,dias,top)); }catch(Exception ex){return Error(ex,"clientes_kardex");}
    }

}
/// <summary>Campo auditado con valor anterior y posterior</summary>
public sealed partial class BitacoraProductoCambio{
 /// <summary>
 /// Campo starts as an empty string, so a record made with the parameterless constructor never
 /// holds null there.
 /// </summary>
 public string Campo{get;set;}="";public string? Anterior{get;set;}
 public string? Nuevo{get;set;}
 public BitacoraProductoCambio(){}
 /// <summary>
 /// Builds a change entry from values of any type, storing each side through Serializar so Anterior
 /// and Nuevo hold text.
 /// </summary>
 public BitacoraProductoCambio(string campo,object? anterior,object? nuevo){ Campo=campo; Anterior=Serializar(anterior); Nuevo=Serializar(nuevo); }
}}
