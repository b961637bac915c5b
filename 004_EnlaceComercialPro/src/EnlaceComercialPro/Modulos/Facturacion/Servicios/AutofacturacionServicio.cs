/*
 * Runs the web self-invoicing flow: it looks up a sale ticket by folio and amount, looks up a tax
 * client by RFC, stamps a CFDI through the bridge service and downloads the stamped XML or PDF.
 * Data access goes through IFiscalRepository. ReglasAutofacturacion supplies the business rules,
 * such as whether a ticket can be invoiced, how the bridge response is read, and file names and
 * content types. GenerarFacturaAsync repeats the ticket check of ConsultarTicketAsync, then marks
 * the sale as in progress in a static set before it posts to the bridge. Each public method
 * catches its own exceptions, logs them and returns a ResultadoAutofactura instead of throwing.
 */
using System.Collections.Concurrent;
using System.Text.Json;
using Microsoft.AspNetCore.Http;
using EnlaceComercialPro.Models;
using EnlaceComercialPro.Modulos.Facturacion.Datos;
using EnlaceComercialPro.Modulos.Facturacion.Modelos;
using EnlaceComercialPro.Services;

namespace EnlaceComercialPro.Modulos.Facturacion.Servicios;

/// <summary>
/// Lógica del flujo de autofacturación web: /Consultar, /Consultarcliente, /Guardar, CFDI.
/// </summary>
public sealed class AutofacturacionServicio
{
    private readonly IFiscalRepository _fiscal;
    private readonly BridgeHttpClientFactory _bridge;
    private readonly ILogger<AutofacturacionServicio> _logger;

    /// <summary>
    /// Holds the sale Ids that are being stamped right now; the byte value is unused. The field is
    /// static because the service is registered as scoped, so each scope gets a new instance, and
    /// the flag has to be shared by all of them in the process.
    /// </summary>
    private static readonly ConcurrentDictionary<int, byte> _timbrandoEnCurso = new();

    public AutofacturacionServicio(
        IFiscalRepository fiscal,
        BridgeHttpClientFactory bridge,
        ILogger<AutofacturacionServicio> log)
    {
        _fiscal = fiscal;
        _bridge = bridge;
        _logger = log;
    }

    /// <summary>
    /// CONSULTAR: busca el ticket por folio y monto y lo valida.
    /// </summary>
    public async Task<ResultadoAutofactura> ConsultarTicketAsync(int folio, decimal total)
    {
        try
        {
            // The amount is part of the lookup, so a correct folio with a different total is
            // reported the same way as a missing ticket.
            var venta = await _fiscal.ObtenerVentaPorFolioAsync(folio, total);
            if (venta is null)
                return ResultadoAutofactura.Json(new { success = false, message = "No se encontró un ticket con ese folio y monto." });
            // A non-null result is the reason the ticket cannot be invoiced, and it is sent back
            // as the message.
            var notaCredito = ReglasAutofacturacion.MotivoNoFacturable(venta.FolioDocumento, venta.RfcCliente);
            if (notaCredito is not null) return ResultadoAutofactura.Json(new { success = false, message = notaCredito });
            return ResultadoAutofactura.Json(new { success = true, venta });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "ConsultarTicketAsync fallo para Folio={Folio}", folio);
            return ResultadoAutofactura.Json(new { success = false, message = "Error al consultar el ticket. Intente de nuevo o contacte a soporte." });
        }
    }

    /// <summary>
    /// CONSULTARCLIENTE: busca el cliente fiscal por RFC.
    /// </summary>
    public async Task<ResultadoAutofactura> ConsultarRfcAsync(string rfc)
    {
        try
        {
            var cliente = await _fiscal.ObtenerClientePorRFCAsync(rfc);
            if (cliente is null)
                return ResultadoAutofactura.Json(new { success = false, message = "No hay un cliente registrado con ese RFC." });
            return ResultadoAutofactura.Json(new { success = true, cliente });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "ConsultarRfcAsync fallo");
            return ResultadoAutofactura.Json(new { success = false, message = "Error consultando el cliente. Intente de nuevo o contacte a soporte." });
        }
    }

    /// <summary>
    /// GUARDAR: re-valida ticket; reusa o registra el cliente; bandera anti doble timbrado; delega al bridge.
    /// </summary>
    public async Task<ResultadoAutofactura> GenerarFacturaAsync(JsonElement model)
    {
        try
        {
            // A missing property or a value of the wrong JSON type throws here and ends in the
            // outer catch as a generic 400, before any flag is taken.
            int folio = model.GetProperty("folio").GetInt32();
            decimal totalPortal = model.GetProperty("total").GetDecimal();

            // The ticket is looked up and checked again rather than carried over from the
            // Consultar step, so the same rules apply to a request that skipped that step.
            var venta = await _fiscal.ObtenerVentaPorFolioAsync(folio, totalPortal);
            if (venta is null) return ResultadoAutofactura.Error(StatusCodes.Status400BadRequest, "No se encontró el ticket.");
            var err = ReglasAutofacturacion.MotivoNoFacturable(venta.FolioDocumento, venta.RfcCliente);
            if (err is not null) return ResultadoAutofactura.Error(StatusCodes.Status400BadRequest, err);
            // TryAdd fails when another request is already stamping the same sale Id. Two
            // concurrent Guardar calls for one ticket therefore produce one bridge request and one
            // 400 rejection.
            if (!_timbrandoEnCurso.TryAdd(venta.Id, 0))
                return ResultadoAutofactura.Error(StatusCodes.Status400BadRequest, "Ya hay un timbrado en proceso para este ticket. Intente en unos segundos.");
            // The finally block releases the flag on every path after it is taken: success, each
            // early return and any exception.
            try
            {
                // A JSON null becomes an empty string, but a property that is absent still throws.
                var fiscal = new FiscalData
                {
                    RFC = model.GetProperty("rfc").GetString() ?? "",
                    Nombre = model.GetProperty("nombre").GetString() ?? "",
                    CodigoPostal = model.GetProperty("codigoPostal").GetString() ?? "",
                    RegimenFiscal = model.GetProperty("regimenFiscal").GetString() ?? "",
                    UsoCFDI = model.GetProperty("usoCfdi").GetString() ?? "",
                    Email = model.GetProperty("email").GetString() ?? ""
                };

                // Si el cliente ya existe se reusa; si no, se registra.
                FiscalData? fiscalCheck = await _fiscal.ObtenerClientePorRFCAsync(fiscal.RFC);
                // When the RFC already exists, only its CustomerID and BusinessEntityID are copied
                // onto the submitted data, and the stored record is not changed here. Otherwise
                // the object returned by the registration replaces the submitted one.
                if (fiscalCheck is null)
                    fiscal = await _fiscal.RegistrarClienteFiscalAsync(fiscal);
                else
                {
                    fiscal.CustomerID = fiscalCheck.CustomerID;
                    fiscal.BusinessEntityID = fiscalCheck.BusinessEntityID;
                }

                var dest = ReglasAutofacturacion.ModuloFactura;
                // Select is deferred, so the product list is built when the body is serialized. A
                // null ProductoId is sent as 0.
                var body = new
                {
                    documentId = (long)venta.Id,
                    clienteId = fiscal.BusinessEntityID,
                    moduleId = dest,
                    serie = "",
                    titulo = "",
                    ordenCompra = "",
                    productos = venta.Detalles.Select(d => new
                    {
                        productoId = d.ProductoId.GetValueOrDefault(),
                        clave = d.CodigoBarras,
                        descripcion = d.Descripcion,
                        cantidad = d.Cantidad,
                        precio = d.PrecioUnitario
                    })
                };

                using var httpClient = _bridge.Create();
                // A bridge call longer than 45 seconds throws and is reported through the outer
                // catch, while the finally still releases the flag.
                httpClient.Timeout = TimeSpan.FromSeconds(45);
                var content = new StringContent(JsonSerializer.Serialize(body), System.Text.Encoding.UTF8, "application/json");
                var response = await httpClient.PostAsync("api/cfdi/generate", content);
                // The body is read before the status check so that a failed response can be logged
                // with its text.
                var respText = await response.Content.ReadAsStringAsync();
                if (!response.IsSuccessStatusCode)
                {
                    _logger.LogError("[AUTOFACTURA] Bridge HTTP {Code} en timbrado. Resp={Resp}",
                        response.StatusCode, respText);
                    return ResultadoAutofactura.Error(StatusCodes.Status400BadRequest, "No se pudo generar la factura. Ya está contemplada para reintentado automático.");
                }
                var dto = ReglasAutofacturacion.LeerRespuestaBridge(respText);
                if (!dto.Ok)
                {
                    _logger.LogError("[AUTOFACTURA] Timbrado fallo Folio={Folio} Op={Op}", folio, dto.MensajeBridge);
                    return ResultadoAutofactura.Error(StatusCodes.Status400BadRequest, dto.Mensaje);
                }
                // When Legible is false, success is still reported, but folio and documentId are
                // left out of the payload.
                if (!dto.Legible)
                    return new ResultadoAutofactura(StatusCodes.Status200OK, new { success = true, message = dto.Mensaje }, false);
                return new ResultadoAutofactura(StatusCodes.Status200OK, new { success = true, message = dto.Mensaje, folio = dto.Folio, documentId = dto.DocumentId }, false);
            }
            finally
            {
                _timbrandoEnCurso.TryRemove(venta.Id, out _);
            }
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "GenerarFacturaAsync fallo");
            return ResultadoAutofactura.Error(StatusCodes.Status400BadRequest, "Ocurrió un error inesperado. Contacte a soporte.");
        }
    }

    /// <summary>Descarga el XML o el PDF de un CFDI ya timbrado.</summary>
    public async Task<(ArchivoCfdi? Archivo, ResultadoAutofactura? Error)> DescargarCfdiAsync(long documentId, string tipo)
    {
        // Exactly one element of the returned pair is non-null: the file on success, the error
        // result otherwise.
        try
        {
            // Ids of zero or below are rejected without querying the repository.
            if (documentId <= 0)
                return (null, ResultadoAutofactura.Error(StatusCodes.Status400BadRequest, "Documento inválido."));

            var rutas = await _fiscal.ObtenerRutasCFDIAsync(documentId);
            if (rutas is null)
                return (null, ResultadoAutofactura.Error(StatusCodes.Status404NotFound, "No se encontró el CFDI solicitado."));

            // tipo only chooses between the two stored paths, and any value that EsXml rejects
            // selects the PDF.
            bool esXml = ReglasAutofacturacion.EsXml(tipo);
            var ruta = esXml ? rutas.XmlPath : rutas.PdfPath;
            // A blank path or a path to a missing file counts as not found, with a message chosen
            // by the requested type.
            if (string.IsNullOrWhiteSpace(ruta) || !File.Exists(ruta))
                return (null, ResultadoAutofactura.Error(StatusCodes.Status404NotFound, ReglasAutofacturacion.ArchivoNoDisponible(esXml)));

            // The whole file is loaded into memory before it is returned.
            var bytes = await File.ReadAllBytesAsync(ruta);
            var archivo = new ArchivoCfdi(bytes, ReglasAutofacturacion.TipoContenido(esXml), ReglasAutofacturacion.NombreArchivoCfdi(rutas.Folio, documentId, esXml));
            return (archivo, null);
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "DescargarCfdiAsync fallo DocumentId={DocumentId} Tipo={Tipo}", documentId, tipo);
            // Unlike GenerarFacturaAsync, unexpected failures here are reported as 500.
            return (null, ResultadoAutofactura.Error(StatusCodes.Status500InternalServerError, "Error al descargar el archivo. Intente de nuevo o contacte a soporte."));
        }
    }
}
