/*
 * Handles the edit page for one counter-receipt. It loads the header row by id and refuses any
 * non-staff user whose partner id does not match the row's PartnerId. It then pulls the
 * delivery-note lines out of the header's raw XML. Header fields are copied into plain strings
 * with empty fallbacks so both outputs can share them. If a template file exists, the data is
 * HTML-encoded into an anonymous model and rendered with Scriban; otherwise, or if rendering
 * throws, it goes to the contrarecibo_siguiente view.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Threading.Tasks;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Models;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;
using Scriban;

namespace EnlaceComercialPro.Modulos.Finanzas.Controllers
{
    public partial class ContraReciboController : Controller
    {
        [NonAction] // no route template in the source
        public async Task<IActionResult> Edit(int id)
        {
            using var conn = new SqlConnection(_connectionString);
            
            // A missing header returns 404 before any permission check runs.
            dynamic? cabecera = await ObtenerCabeceraAsync(conn, id);
            if (cabecera == null) return NotFound("Contra-Recibo no existe");
            
            if (!EsInterno())
            {
                // Validacón: Alguien no del staff solo puede editar la información de ContraRecibo en los cuales esté su usuario
                long? myPartnerId = User.PartnerId();
                // The cast needs the dynamic row to implement IDictionary<string, object>, and a
                // null PartnerId becomes 0.
                long targetId = Convert.ToInt64(((IDictionary<string, object>)cabecera)["PartnerId"] ?? 0L);
                // A user with no partner id is always forbidden.
                if (!myPartnerId.HasValue || targetId != myPartnerId.Value) return Forbid();
            }
            
            string empresaEmisora = await ObtenerEmpresaEmisoraAsync(conn);
            List<RemisionLinea> remisiones = new List<RemisionLinea>();
            // An extraction failure is only logged, so the page still renders with an empty line
            // list.
            try
               { remisiones = RemisionXmlService.ExtraerRemisiones((string)cabecera.XmlRaw); }
                catch (Exception ex) { _logger.LogError(ex, "Error extrayendo remisiones si las hubiere del Contra-Recibo {cr}", id); }
            // The `as` cast gives null when the value is not a DateTime, so the date fallbacks
            // below apply.
            DateTime? fecha = cabecera.FechaRecepcion as DateTime?;
            string folio = cabecera.DocFolio?.ToString() ?? "";
            string proveedor = cabecera.PartnerName?.ToString() ?? "";
            string siguienteEstado = cabecera.SiguienteEstado?.ToString() ?? "";
            string comentario = cabecera.Comentario?.ToString() ?? "";
            
            const string JSON_PROCESSOR_STEP = "";
            const string JINJA_STYLESHEET = "";
            string rutaPlantilla = Path.Combine(JSON_PROCESSOR_STEP, JINJA_STYLESHEET);
            if (System.IO.File.Exists(rutaPlantilla))
            {
                decimal totalGeneral = 0m;
                var items = remisiones.Select((RemisionLinea l, int index) =>
                {
                    decimal itemTotal = l.Cantidad * l.PrecioUnitario;
                    totalGeneral += itemTotal;
                    return new
                    {
                        fila = index + 1,
                        cantidad = l.Cantidad,
                        codigo = WebUtility.HtmlEncode(l.Codigo),
                        descripcion = WebUtility.HtmlEncode(l.Descripcion),
                        precio_unitario = l.PrecioUnitario.ToString("N2"),
                        subtotal = itemTotal.ToString("N2")
                    };
                }).ToList();
                var modelo = new
                {
                    maestro = new
                    {
                        id_pedido = id,
                        cliente = WebUtility.HtmlEncode(folio),
                        empresa_emisora = WebUtility.HtmlEncode(empresaEmisora ?? ""),
                        planta = WebUtility.HtmlEncode(proveedor),
                        fecha_pedido = fecha?.ToString("yyyy-MM-dd") ?? DateTime.Now.ToString("yyyy-MM-dd"),
                        hora_pedido = fecha?.ToString("dd/MM/yyyy") ?? "",
                        estatus = WebUtility.HtmlEncode(siguienteEstado),
                        notas = WebUtility.HtmlEncode(comentario)
                    },
                    items = items,
                    total_general = totalGeneral.ToString("N2")
                };
                // A read or render error is logged, and control falls through to the Razor view
                // below.
                try
                {
                    string plantilla = await System.IO.File.ReadAllTextAsync(rutaPlantilla);
                    string json = await Template.Parse(plantilla).RenderAsync(modelo);
                    return Content(json, "application/json");
                }
                catch (Exception ex)
                {
                    _logger.LogError(ex, "Error al generar la vista del Contra-Recibo desde la plantilla");
                }
            }
            
            // Only this path passes the unencoded header values, through ViewBag, with the raw
            // lines as the model.
            ViewBag.Id = id;
            ViewBag.FechaRecepcion = fecha;
            ViewBag.SiguienteEstado = siguienteEstado;
            ViewBag.EmpresaEmisora = empresaEmisora ?? "";
            ViewBag.DocFolio = folio;
            ViewBag.PartnerName = proveedor;
            ViewBag.Notas = comentario;
            return View("contrarecibo_siguiente", remisiones);
        }
    }
}
