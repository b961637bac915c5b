/*
 * Routes self-invoicing requests under "Facturacion" to AutofacturacionServicio and turns each
 * service result into an HTTP response. Every action hands its inputs to the service unchanged and
 * passes the result to Responder. Responder returns the body as JSON when the result's ComoJson
 * flag is set, and otherwise returns it with the status code the result carries. The download
 * action sends file bytes when the service supplies a file, and otherwise answers through
 * Responder.
 */
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using System.Text.Json;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Facturacion.Modelos;
using EnlaceComercialPro.Modulos.Facturacion.Servicios;

namespace EnlaceComercialPro.Modulos.Facturacion.Controllers;

[Route("Facturacion")]
[Authorize(Policy = "Interno")]
[RequiresPermission("FacturasSDK")]
public class FacturacionController : Controller
{
	private readonly AutofacturacionServicio _svc;

	public FacturacionController(AutofacturacionServicio svc)
	{
		_svc = svc;
	}

	[HttpGet]
	public IActionResult Index() => View("~/Modulos/Facturacion/Views/FacturacionPage.cshtml");

	[HttpGet("ConsultarTicket")]
	public async Task<IActionResult> ConsultarTicket(int folio, decimal total)
	{
		var r = await _svc.ConsultarTicketAsync(folio, total);
		return Responder(r);
	}

	[HttpGet("ConsultarRFC")]
	public async Task<IActionResult> ConsultarRFC(string rfc)
	{
		var r = await _svc.ConsultarRfcAsync(rfc);
		return Responder(r);
	}

	/// <summary>
	/// POST needs a valid antiforgery token, and the body is taken as a raw JsonElement, so its
	/// shape is not checked here before the service receives it.
	/// </summary>
	[HttpPost("GenerarFactura")]
	[ValidateAntiForgeryToken]
	public async Task<IActionResult> GenerarFactura([FromBody] JsonElement model)
	{
		var r = await _svc.GenerarFacturaAsync(model);
		return Responder(r);
	}

	[HttpGet("DescargarCFDI")]
	public async Task<IActionResult> DescargarCFDI(long documentId, string tipo)
	{
		var (archivo, resultado) = await _svc.DescargarCfdiAsync(documentId, tipo);
		// A null file means the service produced no document, so its result becomes the response
		// instead.
		if (archivo is null)
			return Responder(resultado);
		return File(archivo.Bytes, archivo.TipoContenido, archivo.Nombre);
	}

	// ─── helpers ─────────────────────────────────────────────
	private IActionResult Responder(ResultadoAutofactura r) =>
		r.ComoJson ? Json(r.Cuerpo) : StatusCode(r.Estado, r.Cuerpo);
}
