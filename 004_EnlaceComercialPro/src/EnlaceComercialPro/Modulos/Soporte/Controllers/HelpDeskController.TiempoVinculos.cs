/*
 * Serves help desk HTTP actions that first check ticket visibility through PuedeVerTicketAsync and
 * then hand off to the injected _tiempo, _vin, _extras, _repo and _lorlerel services. Most failures
 * come back as JSON with ok = false rather than as exceptions, so clients must check the ok flag
 * and the status code. Logging manual time can also advance the ticket's state, and assigning a
 * team can also assign a member.
 */
using System;
using System.Linq;
using System.Security.Claims;
using System.Threading.Tasks;
using System.IO.Compression;
using System.Net.Http;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Crm.Servicios.ClientesLorlerel;
using EnlaceComercialPro.Modulos.Soporte.Modelos;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Auth;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Notificaciones;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Dapper;

namespace EnlaceComercialPro.Modulos.Soporte.Controllers;

public partial class HelpDeskController : Controller
{
    [HttpPost("tickets/{id:int}/tiempo/manual")]
    public async Task<IActionResult> RegistrarManual(int id, [FromBody] TiempoManualRequest req)
    {
        // A missing body or a non-positive minute count is rejected before any permission lookup,
        // so zero or negative time never reaches the service.
        if (req == null || req.Minutos <= 0)
            return BadRequest(new { ok = false, error = "Datos inválidos." });
        if (!await PuedeVerTicketAsync(id)) return Forbid();
        try
        {
            var idReg = await _tiempo.RegistrarManualAsync(id, IdUsuario(), req, Usuario());
            // The state change is best effort. The empty catch swallows any failure to read or
            // update the ticket, so a time entry that was already saved is still reported as ok.
            try
            {
                var d = await _repo.GetDetalleAsync(id);
                // A null detail or state becomes an empty string, which matches neither keyword.
                // Example: " Cotización " becomes "COTIZACIÓN", which contains "COTIZAC", so the
                // ticket moves to "En desarrollo".
                var est = (d?.Ticket?.Estado ?? "").Trim().ToUpperInvariant();
                if (est.Contains("COTIZAC") || est.Contains("PROPUESTA"))
                    await _repo.CambiarEstadoAsync(id, "En desarrollo", Usuario());
            }
            catch {}
            return Ok(new { ok = true, idLog = idReg });
        }
        catch (Exception) { return BadRequest(new { ok = false, error = "No se pudo registrar el tiempo." }); }
    }
    [HttpGet("tiempo/tipos")]
    public async Task<IActionResult> ListarTipos()
    {
        try { return Ok(new { ok = true, rows = await _tiempo.ListarTiposAsync() }); }
        catch (Exception) { return StatusCode(500, new { ok = false, error = "Error inesperado." }); }
    }
    [HttpPost("tickets/{id:int}/vinculos")]
    public async Task<IActionResult> CrearVinculo(int id, [FromBody] CrearVinculoRequest req)
    {
        if (req == null || req.IdTicketOtro <= 0)
            return BadRequest(new { ok = false, error = "Datos inválidos." });
        // The caller must be able to see both tickets; if either check fails, the action returns
        // Forbid before any link is created.
        if (!await PuedeVerTicketAsync(id)) return Forbid();
        if (!await PuedeVerTicketAsync(req.IdTicketOtro)) return Forbid();
        try
        {
            var idNuevo = await _vin.CrearAsync(id, req.IdTicketOtro, req.Tipo, Usuario());
            return Ok(new { ok = true, idVinculo = idNuevo });
        }
        catch (Exception) { return BadRequest(new { ok = false, error = "No se pudo crear el vínculo." }); }
    }
    [HttpDelete("vinculos/{idVinculo:int}")]
    public async Task<IActionResult> EliminarVinculo(int idVinculo)
    {
        try
        {
            var vin = await _vin.TicketsDeAsync(idVinculo);
            // An unknown link id returns ok false with status 200, not 404.
            if (vin == null) return Ok(new { ok = false });
            // Deletion is allowed if the caller can see at least one of the two linked tickets.
            // Because of short-circuiting, the second check runs only when the first one fails.
            if (!await PuedeVerTicketAsync(vin.Value.Item1) && !await PuedeVerTicketAsync(vin.Value.Item2)) return Forbid();
            var ok = await _vin.EliminarAsync(idVinculo);
            return Ok(new { ok });
        }
        catch (Exception) { return StatusCode(500, new { ok = false, error = "Error inesperado." }); }
    }
    [HttpGet("tickets/{id:int}/vinculos")]
    public async Task<IActionResult> ListarVinculos(int id)
    {
        if (!await PuedeVerTicketAsync(id)) return Forbid();
        try
        {
            var items = await _vin.ListarPorTicketAsync(id);
            return Ok(new { ok = true, rows = items });
        }
        catch (Exception) { return StatusCode(500, new { ok = false, error = "Error inesperado." }); }
    }
    [HttpPatch("tickets/{id:int}/equipos")]
    public async Task<IActionResult> AsignarEquipo(int id, [FromBody] AsignarEquipoReq req)
    {
        if (!await PuedeVerTicketAsync(id)) return Forbid();
        // req is passed on as received, possibly null. Routing below happens only when it carries
        // a positive IdEquipo.
        await _extras.AsignarEquipoAsync(id, req);
        string? miembro = null;
        if (req?.IdEquipo is int eq && eq > 0)
        {
            miembro = await _extras.ElegirMiembroMenosCargadoAsync(eq, id);
            // If the chooser returns a null or blank member, the ticket stays unassigned and
            // ruteadoA is returned as null.
            if (! string.IsNullOrWhiteSpace(miembro)) await _repo.AsignarAsync(id, miembro, Usuario());
        }
        return Json(new { ok = true, ruteadoA = miembro });
    }
    [HttpGet("clientes-lorlerel/buscar")]
    public async Task<IActionResult> BuscarClientes([FromQuery] string? q, [FromQuery] int limite = 20)
    {
        try
        {
            // q and limite go to the search service unchanged, and limite defaults to 20 when the
            // query string omits it.
            var items = await _lorlerel.BuscarAsync(q, limite);
            return Json(new { ok = true, rows = items });
        }
        catch (Exception) { return StatusCode(500, new { ok = false, error = "Error inesperado." }); }
    }
}
