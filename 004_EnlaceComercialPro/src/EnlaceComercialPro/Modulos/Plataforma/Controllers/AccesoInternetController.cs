/*
 * Lets administrator roles read and change internet access under api/admin/acceso-internet, and
 * hands all the work to AccesoInternetServicio. GET passes the service's status JSON straight
 * through. POST forwards the body with the caller's name and remote IP. When the service returns
 * null, both actions answer 200 with ok false, so clients must check ok.
 */
using System.ServiceProcess;
using System.Text.Json;
using System.IO.Compression;
using System.Net.Sockets;
using EnlaceComercialPro.Modulos.Plataforma.Modelos;
using EnlaceComercialPro.Modulos.Plataforma.Datos;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.RateLimiting;
using CoreConfiguration = Microsoft.Extensions.Configuration.IConfiguration;
using CoreHostEnvironment = Microsoft.AspNetCore.Hosting.IWebHostEnvironment;
using Microsoft.AspNetCore.Http;
using Microsoft.Data.SqlClient;
using Microsoft.Win32;
using UglyToad.PdfPig;

namespace EnlaceComercialPro.Modulos.Plataforma.Controllers;

/// <summary>
/// Any one of the three listed roles grants both actions.
/// </summary>
[Route("api/admin/acceso-internet")]
[ApiController]
[Authorize(Roles = "Admin,SuperAdmin,Administrador")]
public class AccesoInternetController : ControllerBase
{
    private readonly AccesoInternetServicio _svc;
    public AccesoInternetController(AccesoInternetServicio svc) { _svc = svc; }

    [HttpGet]
    public async Task<IActionResult> Estado()
    {
        var json = await _svc.EstadoAsync();
        return json == null ? Ok(new { ok = false, error = "No se pudo consultar el estado." }) : Content(json, "application/json");
    }

    /// <summary>
    /// Beyond the role check, POST needs an antiforgery token and is throttled by HeavyOpPolicy.
    /// </summary>
    [HttpPost]
    [ValidateAntiForgeryToken]
    [EnableRateLimiting("HeavyOpPolicy")]
    public async Task<IActionResult> Accion([FromBody] PeticionAccesoInternet p)
    {
        // The name or the IP may be null, and they are passed on unchanged.
        var (json, error) = await _svc.EjecutarAsync(p, User.Identity?.Name, HttpContext.Connection.RemoteIpAddress?.ToString());
        return json == null ? Ok(new { ok = false, error }) : Content(json, "application/json");
    }
}
