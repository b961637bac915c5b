/*
 * Exposes an HTTP API under api/facturas-sdk for invoices and other commercial documents, customer
 * histories, centralized customers, sellers and agents, and renders, downloads and emails document
 * PDFs. Most actions are thin pass-throughs: they forward query and path values to one
 * FacturasSDKDataAccess call and return its result with 200. A null result becomes 404, and
 * exceptions, where caught, become 500 with the data layer's custom message. The three
 * centralized-document actions share one pipeline: load the header, lines and customer; add
 * article properties to each line; rewrite prices net of VAT; overlay user claims and HttpContext
 * items on the customer data; pick a template by document type; then render HTML, build PDF bytes
 * or email them. The email action also resolves SMTP settings per owner and writes a log row
 * whatever the send result.
 */
namespace EnlaceComercialPro.Controllers
{
    using System;
    using System.Linq;
    using Dapper;
    using EnlaceComercialPro.DataAccess;
    using EnlaceComercialPro.Filters;
    using Microsoft.AspNetCore.Authorization;
    using Microsoft.AspNetCore.Hosting;
    using Microsoft.AspNetCore.Mvc;
    using System.Collections.Generic;
    using System.Threading.Tasks;
    using System.Security.Claims;
    using EnlaceComercialPro.Services;

    [ApiController]
    [Route("api/facturas-sdk")]
    [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
    [RequiresModule("MOD_FACTURAS_SDK", "MOD_SDK_ERP", "MOD_COMERCIAL")]
    public partial class FacturasSDKController : ControllerBase
    {
        /// <summary>
        /// Data layer used by most actions; besides queries it supplies raw connections, custom
        /// error messages, error logging and email logging.
        /// </summary>
        private readonly FacturasSDKDataAccess _dataAccess;
        /// <summary>
        /// Used only by SincronizarManual, which starts its forced sync on a background task.
        /// </summary>
        private readonly FacturasSDKSyncService _syncService;
        /// <summary>
        /// Read only for EnvironmentName in EnviarDocumentoPorEmail, to decide how a forced demo
        /// recipient is handled.
        /// </summary>
        private readonly IWebHostEnvironment _env;
        /// <summary>
        /// Supplies per-owner mail subject and SMTP overrides; read only in
        /// EnviarDocumentoPorEmail.
        /// </summary>
        private readonly PdfDesignerDataAccess _pdfDesignerDataAccess;

        /// <summary>
        /// All four dependencies come from dependency injection and are stored as given, with no
        /// null checks.
        /// </summary>
        public FacturasSDKController(FacturasSDKDataAccess dataAccess, FacturasSDKSyncService syncService, IWebHostEnvironment env, PdfDesignerDataAccess pdfDesignerDataAccess)
        {
            _dataAccess = dataAccess;
            _syncService = syncService;
            _env = env;
            _pdfDesignerDataAccess = pdfDesignerDataAccess;
        }

        /// <summary>
        /// Paged document listing. A missing documentGroup is sent as -1, the same value the series
        /// endpoint uses by default, so the data layer never receives null for it; pagina starts at
        /// 1 with 50 rows per page by default, and historialScope is 0 unless a wrapper action
        /// fixes it.
        /// </summary>
        [HttpGet("documentos")]
        public async Task<IActionResult> Documentos(
            [FromQuery] int? documentGroup,
            [FromQuery] DateTime? fechaDesde,
            [FromQuery] DateTime? fechaHasta,
            [FromQuery] string? series,
            [FromQuery] string? estado,
            [FromQuery] int? clienteId,
            [FromQuery] string? busqueda,
            [FromQuery] string? abreviaturaTipo,
            [FromQuery] int pagina = 1,
            [FromQuery] int registrosPorPagina = 50,
            [FromQuery] int historialScope = 0)
        {
            // Filtering and paging happen in the data layer; its result object is returned
            // unchanged with 200, so an empty page is still a success.
            var result = await _dataAccess.ObtenerFacturasPaginadoAsync(
                documentGroup ?? -1,
                fechaDesde,
                fechaHasta,
                series,
                estado,
                clienteId,
                busqueda,
                abreviaturaTipo,
                pagina,
                registrosPorPagina,
                historialScope);

            return Ok(result);
        }

        /// <summary>
        /// Same listing as Documentos with historialScope fixed at 1; every other filter is
        /// forwarded unchanged, so any new parameter on Documentos has to be threaded through here
        /// as well.
        /// </summary>
        [HttpGet("documentos-abiertos")]
        public async Task<IActionResult> DocumentosAbiertos(
            [FromQuery] int? documentGroup,
            [FromQuery] DateTime? fechaDesde,
            [FromQuery] DateTime? fechaHasta,
            [FromQuery] string? series,
            [FromQuery] string? estado,
            [FromQuery] int? clienteId,
            [FromQuery] string? busqueda,
            [FromQuery] string? abreviaturaTipo,
            [FromQuery] int pagina = 1,
            [FromQuery] int registrosPorPagina = 50)
        {
            return await Documentos(documentGroup, fechaDesde, fechaHasta, series, estado, clienteId, busqueda, abreviaturaTipo, pagina, registrosPorPagina, 1);
        }

        /// <summary>
        /// Same listing as Documentos with historialScope fixed at 2, again forwarding every filter
        /// positionally.
        /// </summary>
        [HttpGet("documentos-historico")]
        public async Task<IActionResult> DocumentosHistorico(
            [FromQuery] int? documentGroup,
            [FromQuery] DateTime? fechaDesde,
            [FromQuery] DateTime? fechaHasta,
            [FromQuery] string? series,
            [FromQuery] string? estado,
            [FromQuery] int? clienteId,
            [FromQuery] string? busqueda,
            [FromQuery] string? abreviaturaTipo,
            [FromQuery] int pagina = 1,
            [FromQuery] int registrosPorPagina = 50)
        {
            return await Documentos(documentGroup, fechaDesde, fechaHasta, series, estado, clienteId, busqueda, abreviaturaTipo, pagina, registrosPorPagina, 2);
        }

        /// <summary>
        /// The int route constraint means a non-numeric segment does not match this action; a null
        /// detail is mapped to 404.
        /// </summary>
        [HttpGet("{idDocumento:int}")]
        public async Task<IActionResult> Detalle(int idDocumento)
        {
            var documento = await _dataAccess.ObtenerDetalleAsync(idDocumento);
            if (documento == null)
            {
                return NotFound();
            }

            return Ok(documento);
        }

        [HttpGet("cliente/{clienteId:int}/historial")]
        public async Task<IActionResult> HistorialCliente(
            int clienteId,
            [FromQuery] DateTime? fechaDesde,
            [FromQuery] DateTime? fechaHasta,
            [FromQuery] string? estado,
            [FromQuery] string? busqueda,
            [FromQuery] int pagina = 1,
            [FromQuery] int registrosPorPagina = 50)
        {
            // Customer id comes from the path and every other filter is an optional query value
            // passed straight to the data layer, which also does the paging.
            var result = await _dataAccess.ObtenerHistorialClienteAsync(
                clienteId, fechaDesde, fechaHasta, estado, busqueda, pagina, registrosPorPagina);
            return Ok(result);
        }

        [HttpGet("series")]
        public async Task<IActionResult> Series([FromQuery] int documentGroup = -1)
        {
            // documentGroup defaults to -1 when omitted, matching the value Documentos substitutes
            // for a missing group.
            var data = await _dataAccess.ObtenerSeriesAsync(documentGroup);
            return Ok(data);
        }

        [HttpGet("estados")]
        public async Task<IActionResult> Estados()
        {
            // Returns whatever list of estado values the data layer provides, with no filtering
            // here.
            var data = await _dataAccess.ObtenerEstadosAsync();
            return Ok(data);
        }

        [HttpGet("diagnostico")]
        public async Task<IActionResult> Diagnostico()
        {
            // Only two fields of the diagnostic result, HayPendientes and MensajesError, are
            // exposed, renamed to camel case in an anonymous object.
            var resultado = await _dataAccess.DiagnosticarLockingCirService.ObtenerPendientesCirControlAsync();
            return Ok(new
            {
                hayPendientes = resultado.HayPendientes,
                mensajesError = resultado.MensajesError
            });
        }

        /// <summary>
        /// Diagnostic lookup of one document by its code, returning the result of
        /// DiagnosticarDocumento as info together with the row produced by a detail query run
        /// directly against a second connection.
        /// </summary>
        [HttpGet("diagnostico/{clave}")]
        public async Task<IActionResult> Diagnostico2(string clave)
        {
            var docInfo = await DiagnosticarDocumento(clave);
            
            // Prueba exacta del query que usa ObtenerDetalleAsync
            var detalleConn = await _dataAccess.ConexionAlternativa();
            using (detalleConn)
            {
                // Selects at most one row. When aTipoAbrev is null the abbreviation is derived
                // from aTipoDocumento codes 11 to 17, with '?' for any other code. The customer
                // join is a LEFT JOIN, so a document without a matching customer still returns;
                // clienteNombre falls back to the customer's aRazonSocial only when the document's
                // own name is null, and estadoTexto is [COBRADO] when either the aCobrado flag or
                // the customer's aEstado matches.
                string detalleQ = @"
                        SELECT TOP 1
                            d.acodigo,
                            d.acodigo as idDocumento,
                            ISNULL(d.acodigo, '') as clave,
                            ISNULL(d.aTipoAbrev, CASE d.aTipoDocumento WHEN 11 THEN 'PV' WHEN 12 THEN 'AL' WHEN 13 THEN 'VT' WHEN 14 THEN 'DV' WHEN 15 THEN 'FA' WHEN 16 THEN 'NC' WHEN 17 THEN 'ND' ELSE '?' END) as tipoAbrev,
                            ISNULL(d.aSerie, '') as serie,
                            ISNULL(d.aNumero, '') as numero,
                            ISNULL(d.aNumeroDoc, '') as numeroDoc,
                            d.aFecha as fecha,
                            ISNULL(d.aNombreCliente, c.aRazonSocial) as clienteNombre,
                            ISNULL(d.aCIFNIFReceptor, '') as clienteCif,
                            d.aTotalBase as totalBase,
                            d.aTotalDocumentoIva as totalIva,
                            d.aTotalDocumentoLiquido as total,
                            CASE WHEN (d.aCobrado = 'T' OR c.aEstado = '1') THEN '[COBRADO]' ELSE '[PENDIENTE]' END as estadoTexto
                        FROM [{0}].[dbo].[Documentos{1}] d
                        LEFT JOIN [{0}].[dbo].[Clientes{1}] c ON d.aCodCliente = c.aCODIGOCLIENTE
                        WHERE d.aCodigo = @cod
                        ORDER BY d.aAños DESC
                        ";
                var detalleConn2 = await _dataAccess.ConexionAlternativa();
                using (detalleConn2)
                {
                    // The route value is URL-decoded before being bound as the @cod parameter, so
                    // an encoded code such as one containing %2F is compared in its decoded form;
                    // when the same code exists in several years, ORDER BY aAños DESC with TOP 1
                    // keeps the row with the highest year value.
                    var resultadoDetalle = await detalleConn2.QueryFirstOrDefaultAsync(detalleQ, new { cod = System.Net.WebUtility.UrlDecode(clave) });
                    return Ok(new { info = docInfo, detalleQueryResult = resultadoDetalle });
                }
            }
        }

        [HttpGet("cliente/{clienteId:int}/detalle")]
        public async Task<IActionResult> DetalleCliente(int clienteId)
        {
            // Customer detail by numeric id; a null result is mapped to 404.
            var detalle = await _dataAccess.ObtenerDetalleClienteAsync(clienteId);
            if (detalle == null)
            {
                return NotFound();
            }

            return Ok(detalle);
        }

        [HttpGet("cliente/{clienteId:int}/vencimientos")]
        public async Task<IActionResult> HistorialVencimientos(int clienteId, [FromQuery] DateTime? fechaDesde, [FromQuery] DateTime? fechaHasta, [FromQuery] string? codigoCliente, [FromQuery] string? nombreCliente)
        {
            // codigoCliente and nombreCliente are packed into one anonymous object handed to the
            // data layer with the id; either may be null when not sent in the query string.
            var clientIdentifier = new { codigoCliente, nombreCliente };
            var result = await _dataAccess.ObtenerHistorialVencimientosAsync(clienteId, fechaDesde, fechaHasta, clientIdentifier);
            return Ok(result);
        }

        [HttpGet("cliente/{clienteId:int}/pvd")]
        public async Task<IActionResult> HistorialPVD(int clienteId)
        {
            try
            {
                // PVD history is keyed by the customer's code, not its id, so the id is resolved
                // first. An unknown id, giving a null or empty code, yields 200 with an empty list
                // here, whereas the pedidos and albaranes histories answer 404 in the same case.
                var clientCode = await _dataAccess.ObtenerCodigoClienteAsync(clienteId);
                if (string.IsNullOrEmpty(clientCode))
                    return Ok(new List<object>());
                var result = await _dataAccess.ObtenerHistorialPVDAsync(clientCode);
                return Ok(result);
            }
            catch (Exception ex)
            {
                // Any failure in the code lookup or the history query becomes 500 carrying the
                // data layer's custom message rather than the exception.
                return StatusCode(500, new { message = _dataAccess.ObtenerMensajePersonalizado(ex) });
            }
        }

        [HttpGet("cliente/{clienteId:int}/presupuestos")]
        public async Task<IActionResult> HistorialPresupuestos(int clienteId, [FromQuery] decimal? totalMin, [FromQuery] decimal? totalMax)
        {
            try
            {
                // totalMin and totalMax are both optional bounds, forwarded as nullable decimals
                // without any check that min is below max.
                var result = await _dataAccess.ObtenerHistorialPresupuestosAsync(clienteId, totalMin, totalMax);
                return Ok(result);
            }
            catch (Exception ex)
            {
                return StatusCode(500, new { message = _dataAccess.ObtenerMensajePersonalizado(ex) });
            }
        }

        [HttpGet("cliente/{clienteId:int}/rappels")]
        public async Task<IActionResult> HistorialRappels(int clienteId)
        {
            try
            {
                // Rappel history by customer id; failures map to 500 like the other history
                // actions.
                var result = await _dataAccess.ObtenerHistorialRappelsAsync(clienteId);
                return Ok(result);
            }
            catch (Exception ex)
            {
                return StatusCode(500, new { message = _dataAccess.ObtenerMensajePersonalizado(ex) });
            }
        }

        [HttpGet("cliente/{clienteId:int}/presupuestos/{anoClave}")]
        public async Task<IActionResult> DetallePresupuesto(int clienteId, string anoClave)
        {
            // Budget detail is fetched by the anoClave path segment alone and returned with 200;
            // there is no not-found mapping here.
            var result = await _dataAccess.ObtenerDetallePresupuestoAsync(anoClave);
            return Ok(result);
        }

        [HttpGet("cliente/{clienteId:int}/pvd/{ano}/{serie}/{numeroSerie}")]
        public async Task<IActionResult> DetallePVD(int clienteId, string ano, string serie, string numeroSerie)
        {
            // PVD detail addressed by year, series and series number, each taken as a string path
            // segment and forwarded unchanged.
            var result = await _dataAccess.ObtenerDetallePVDAsync(ano, serie, numeroSerie);
            return Ok(result);
        }

        [HttpGet("cliente/{clienteId:int}/rappels/{codigoCampania}")]
        public async Task<IActionResult> DequanoVexppel(int clienteId, string codigoCampania)
        {
            // Rappel detail is looked up by the campaign code from the path.
            var result = await _dataAccess.ObtenerDequanoVexppelAsync(codigoCampania);
            return Ok(result);
        }

        [HttpGet("cliente/{clienteId:int}/pedidos")]
        public async Task<IActionResult> HistorialPedidos(int clienteId)
        {
            try
            {
                // Resolves the customer id to its code before querying; an unresolved code returns
                // 404 with "Cliente no encontrado" and no history query runs.
                var clientCode = await _dataAccess.ObtenerCodigoClienteAsync(clienteId);
                if (string.IsNullOrEmpty(clientCode))
                    return NotFound(new { message = "Cliente no encontrado" });
                var result = await _dataAccess.ObtenerHistorialPedidosAsync(clientCode);
                return Ok(result);
            }
            catch (Exception ex)
            {
                return StatusCode(500, new { message = _dataAccess.ObtenerMensajePersonalizado(ex) });
            }
        }

        [HttpGet("cliente/{clienteId:int}/albaranes")]
        public async Task<IActionResult> HistorialAlbaranes(int clienteId)
        {
            try
            {
                // Same id-to-code resolution and 404 rule as HistorialPedidos, applied to the
                // albaranes history.
                var clientCode = await _dataAccess.ObtenerCodigoClienteAsync(clienteId);
                if (string.IsNullOrEmpty(clientCode))
                    return NotFound(new { message = "Cliente no encontrado" });
                var result = await _dataAccess.ObtenerHistorialAlbaranesAsync(clientCode);
                return Ok(result);
            }
            catch (Exception ex)
            {
                return StatusCode(500, new { message = _dataAccess.ObtenerMensajePersonalizado(ex) });
            }
        }

        [HttpGet("cliente/{clienteId:int}/vendedores")]
        public async Task<IActionResult> HistorialVendedores(int clienteId)
        {
            // Seller history is queried directly by customer id, without the code resolution step
            // the pedidos and albaranes actions use.
            var result = await _dataAccess.ObtenerHistorialVendedoresAsync(clienteId);
            return Ok(result);
        }

        [HttpGet("cliente/{clienteId:int}/pedidos/{serie}/{numeroSerie}")]
        public async Task<IActionResult> DetallePedido(int clienteId, string serie, string numeroSerie)
        {
            // Order detail is located by series and series number only.
            var result = await _dataAccess.ObtenerDetallePedidoAsync(serie, numeroSerie);
            return Ok(result);
        }

        [HttpGet("cliente/{clienteId:int}/albaranes/{serie}/{numeroSerie}")]
        public async Task<IActionResult> DetalleAlbaran(int clienteId, string serie, string numeroSerie)
        {
            // Albarán detail, looked up with the same series and number shape as DetallePedido.
            var result = await _dataAccess.ObtenerDetalleAlbaranAsync(serie, numeroSerie);
            return Ok(result);
        }

        [HttpPost("cambiar-estado/{documentKey}")]
        public async Task<IActionResult> CambiarEstado(string documentKey, bool cobrado, bool confirmado, [FromBody] string? motivoExcepcion)
        {
            // documentKey comes from the path, cobrado and confirmado are simple values bound from
            // the query string, and motivoExcepcion is read from the body, so the client must send
            // it as a quoted JSON string. A false result from the data layer becomes 400 with a
            // generic message.
            var exito = await _dataAccess.CambiarEstadoFacturaAsync(documentKey, cobrado, confirmado, motivoExcepcion);
            if (!exito)
                return BadRequest(new { message = "Error al cambiar el estado de la factura." });

            return Ok(new { success = true });
        }

        [HttpGet("documentos-sage")]
        public async Task<IActionResult> DocumentosSageHistorial(
            [FromQuery] string? codigoClientePropietario,
            [FromQuery] int tipoDocumento = -1,
            [FromQuery] int estado = -1,
            [FromQuery] DateTime? fechaDesde = null,
            [FromQuery] DateTime? fechaHasta = null,
            [FromQuery] string? busqueda = null,
            [FromQuery] int pagina = 1,
            [FromQuery] int registrosPorPagina = 50)
        {
            // A missing or blank owner code is rejected with 400 before any query runs;
            // tipoDocumento and estado default to -1 when omitted.
            if (string.IsNullOrWhiteSpace(codigoClientePropietario))
                return BadRequest(new { message = "codigoClientePropietario es requerido" });

            // The owner code, filters and paging values all go to one centralized query, and its
            // paged result is returned unchanged.
            var resultado = await _dataAccess.ObtenerDocumentosSageCentralizadoAsync(
                codigoClientePropietario, tipoDocumento, estado, fechaDesde, fechaHasta, busqueda, pagina, registrosPorPagina);

            return Ok(resultado);
        }

        /// <summary>
        /// Builds the full view model for one centralized document: header, adjusted lines, due
        /// dates, merged customer data, template, logo, PDF configuration and, when a template
        /// exists, its HTML rendering. A missing header returns 404 before any other query, and any
        /// exception outside the inner try blocks returns 500.
        /// </summary>
        [HttpGet("documentos-sage/{idDocumento}")]
        public async Task<IActionResult> DetalleDocumentoSage(
            int idDocumento,
            [FromQuery] string codigoClientePropietario)
        {
            try
            {
                var detalle = await _dataAccess.ObtenerDetalleDocumentoSageCentralizadoAsync(idDocumento, codigoClientePropietario);
                
                if (detalle == null)
                    return NotFound(new { message = "Documento no encontrado" });

                // Lines and due dates are fetched separately, each filtered by the same document
                // id and owner code.
                var lineas = await _dataAccess.ObtenerLineasDocumentoSageAsync(idDocumento, codigoClientePropietario);
                var vencimientos = await _dataAccess.ObtenerVencimientosDocumentoSageAsync(idDocumento, codigoClientePropietario);
                // The customer is looked up by the document's customer code, with a null code
                // passed as an empty string; a null customer leaves the merged dictionary without
                // customer fields.
                var cliente = await _dataAccess.ObtenerClienteCentralizadoAsync(detalle.aCodCliente ?? "", codigoClientePropietario);

                // Para cada línea, extraer propiedades RenviVo (peso, volumen, bultos) de aPropiedadesNumericas
                var lineasConPropiedades = new List<object>();
                // One property lookup runs per line and each is awaited in turn, so a document
                // with 40 lines makes 40 extra calls.
                foreach (var linea in lineas)
                {
                    var propiedades = await _dataAccess.ExtraerPropiedadesRenviVoDelSageCentralizadoAsync(linea.aArticulo);
                    // Properties are read by fixed keys and a missing key gives 0. litros reads
                    // the same volume key as volumen, so both carry the same number. precioSinIva
                    // is base divided by units when units are positive, for example base 100 and 8
                    // units give 12.5, otherwise 0.
                    lineasConPropiedades.Add(new
                    {
                        // Campos base del DTO
                        aCodigo = linea.aCodigo,
                        aArticulo = linea.aArticulo,
                        aDescripcion = linea.aDescripcion,
                        aUnidades = linea.aUnidades,
                        aPrecioUnitario = linea.aPrecioUnitario,
                        aDescuento = linea.aDescuento,
                        aBaseImponible = linea.aBaseImponible,
                        aTipoIva = linea.aTipoIva,
                        aIVA = linea.aIVA,
                        aTotal = linea.aTotal,
                        aAlmacen = linea.aAlmacen,
                        aOrden = linea.aOrden,
                        // Propiedades RenviVo extraídas de aPropiedadesNumericas
                        peso = propiedades.TryGetValue("RenviVo_PARAMETRO_PROP_NUM_PESO", out var peso) ? peso : 0,
                        volumen = propiedades.TryGetValue("RenviVo_PARAMETRO_PROP_NUM_VOLUMEN", out var vol) ? vol : 0,
                        bultos = propiedades.TryGetValue("RenviVo_PARAMETRO_PROP_NUM_BULTOS", out var bultos) ? bultos : 0,
                        precioSinIva = (linea.aUnidades > 0 ? (linea.aBaseImponible / linea.aUnidades) : 0),
                        precio = linea.aPrecioUnitario,
                        litros = propiedades.TryGetValue("RenviVo_PARAMETRO_PROP_NUM_VOLUMEN", out var litros) ? litros : 0
                    });
                }

                // Combinar cliente con email, nombre, apellidos, localidad y provincia
                var clienteConEmail = new Dictionary<string, object?>();
                
                // Agregar todo el objeto clientes centralizados (si existe)
                if (cliente != null)
                {
                    // The customer is flattened by a JSON round trip into a name/value dictionary
                    // so later steps can add and overwrite keys; the copied values arrive as
                    // JsonElement instances, and any serialization failure is swallowed, leaving
                    // the dictionary as it was.
                    try
                    {
                        var clienteJson = System.Text.Json.JsonSerializer.Serialize(cliente);
                        var clienteDict = System.Text.Json.JsonSerializer.Deserialize<Dictionary<string, object?>>(clienteJson) ?? new Dictionary<string, object?>();
                        foreach (var kvp in clienteDict)
                        {
                            clienteConEmail[kvp.Key] = kvp.Value;
                        }
                    }
                    catch { }
                }
                
                // Obtener datos completos de la empresa del usuario actual
                var rucCliente = HttpContext.Items["CodigoClientePropietario"]?.ToString();
                // These claim values, together with rucCliente from HttpContext.Items, override
                // customer fields below; each override applies only when its value is non-empty,
                // so a missing claim keeps whatever the customer record supplied.
                var empresa = User.FindFirst("Empresa")?.Value;
                var razonSocial = User.FindFirst("RazonSocial")?.Value;
                var nombreFirma = User.FindFirst("Name")?.Value;
                
                // Agregar/sobrescribir campos de empresa con los datos completos del usuario
                if (!string.IsNullOrEmpty(razonSocial))
                    clienteConEmail["aRazonSocial"] = razonSocial;
                if (!string.IsNullOrEmpty(empresa))
                    clienteConEmail["aNombre"] = empresa;
                if (!string.IsNullOrEmpty(rucCliente))
                    clienteConEmail["aRucCliente"] = rucCliente;
                
                // Añadir datos de contacto del usuario para la firma
                if (!string.IsNullOrEmpty(nombreFirma))
                    clienteConEmail["NombreFirma"] = nombreFirma;

                // The document's own email, when present, replaces any email key copied from the
                // customer record.
                if (!string.IsNullOrEmpty(detalle.ClienteEmail))
                {
                    clienteConEmail["email"] = detalle.ClienteEmail;
                }

                // Usar localidad y provincia del vendedor del usuario, no del cliente
                // Los datos del vendedor vienen de los claims (LocalidadVendedor y ProvinciaVendedor)
                clienteConEmail["localidad"] = User.FindFirst("LocalidadVendedor")?.Value ?? "";
                // In this action localidad and provincia are always overwritten from the user's
                // claims, with empty strings as fallback, whereas the PDF and email actions take
                // them from the customer record.
                clienteConEmail["provincia"] = User.FindFirst("ProvinciaVendedor")?.Value ?? "";
                
                // Asignar nombre y apellidos del usuario para la plantilla
                clienteConEmail["nombre"] = User.FindFirst("Nombre")?.Value ?? "";
                // nombre and apellidos are set only in this action, from the user's claims with an
                // empty-string fallback; the PDF and email actions do not add them.
                clienteConEmail["apellidos"] = User.FindFirst("Apellidos")?.Value ?? "";

                // Calcular totales desde las líneas en lugar de usar los campos directos
                // que están mal mapeados en el DTO (aImporteNetoIVA contiene total en lugar de base imponible)
                var totalBaseImponible = lineas.Sum(x => x.aBaseImponible ?? 0);
                
                // Ajustar las líneas: mostrar PRECIO sin IVA
                var lineasAjustadas = new List<object>();
                
                // totalBaseImponible is summed from the raw lines' aBaseImponible, with null
                // counted as 0, before this rewrite, so it can differ from the sum of the rounded
                // line totals. Each anonymous line becomes a mutable dictionary by a JSON round
                // trip, while the numbers are read from the original object by reflection so they
                // keep their decimal type.
                foreach (var linea in lineasConPropiedades)
                {
                    // Convertir a diccionario manipulable
                    var lineaJson = System.Text.Json.JsonSerializer.Serialize(linea);
                    var lineaDict = System.Text.Json.JsonSerializer.Deserialize<Dictionary<string, object?>>(lineaJson) ?? new Dictionary<string, object?>();
                    
                    // Obtener valores
                    var precioUnitarioBruto = linea is { } l && l.GetType().GetProperty("aPrecioUnitario")?.GetValue(l) is decimal ? (decimal)l.GetType().GetProperty("aPrecioUnitario")!.GetValue(l)! : 0m;
                    // A value is taken only when the property holds a boxed decimal. A null or
                    // non-decimal value falls back to 0 for price and VAT and to 1 for units, so a
                    // line without units is treated as one unit.
                    var ivaLinea = linea is { } lIva && lIva.GetType().GetProperty("aIVA")?.GetValue(lIva) is decimal ? (decimal)lIva.GetType().GetProperty("aIVA")!.GetValue(lIva)! : 0m;
                    var unidades = linea is { } lUnd && lUnd.GetType().GetProperty("aUnidades")?.GetValue(lUnd) is decimal ? (decimal)lUnd.GetType().GetProperty("aUnidades")!.GetValue(lUnd)! : 1m;
                    
                    // Calcular PRECIO SIN IVA = (PrecioUnitarioBruto × Unidades - IVA Linea) / Unidades
                    var totalBrutoLinea = precioUnitarioBruto * unidades;
                    // Worked example: a gross unit price of 12.10, 10 units and line VAT of 21.00
                    // give 121.00 minus 21.00 = 100.00, divided by 10 = 10.00 net per unit. Zero
                    // units skip the division and give 0.
                    var precioUnitarioSinIVA = unidades != 0 ? (totalBrutoLinea - ivaLinea) / unidades : 0m;
                    
                    // Calcular TOTAL LÓGICO de la línea basado en precio x unidades
                    // Esto asegura que (Base + IVA) === (Precio x Unidades)
                    var totalLogicoLinea = Math.Round(precioUnitarioSinIVA * unidades, 2);

                    // Actualizar valores en el diccionario
                    lineaDict["aPrecioUnitario"] = precioUnitarioSinIVA;
                    // Base, TotalLineaIva and aTotal all receive the same net amount, rounded to
                    // two places (10.00 × 10 = 100.00 in the example), so the template's line
                    // totals add up to the net base.
                    lineaDict["aBaseImponible"] = totalLogicoLinea;
                    lineaDict["TotalLineaIva"] = totalLogicoLinea; 
                    lineaDict["aTotal"] = totalLogicoLinea; // ¡CRÍTICO! El total debe ser sin IVA en este sistema
                    
                    // Agregar propiedades de mermas si el año es anterior a 2024
                    var ano = ExtraerAnoDelDocumento(detalle.aCodigo ?? "");
                    // The year comes from the document code through ExtraerAnoDelDocumento. Before
                    // 2024 the merma values are read from the line, and TieneMermas is true when
                    // either is positive; otherwise all three keys are still written as zero or
                    // false, so the template always finds them.
                    if (ano < 2024)
                    {
                        var mermaUnidades = linea is { } lMermaU && lMermaU.GetType().GetProperty("MermaUnidades")?.GetValue(lMermaU) is decimal ? (decimal)lMermaU.GetType().GetProperty("MermaUnidades")!.GetValue(lMermaU)! : 0m;
                        var mermaImporte = linea is { } lMermaI && lMermaI.GetType().GetProperty("MermaImporte")?.GetValue(lMermaI) is decimal ? (decimal)lMermaI.GetType().GetProperty("MermaImporte")!.GetValue(lMermaI)! : 0m;
                        lineaDict["MermaUnidades"] = mermaUnidades;
                        lineaDict["MermaImporte"] = mermaImporte;
                        lineaDict["TieneMermas"] = (mermaUnidades > 0 || mermaImporte > 0);
                    }
                    else
                    {
                        lineaDict["MermaUnidades"] = 0m;
                        lineaDict["MermaImporte"] = 0m;
                        lineaDict["TieneMermas"] = false;
                    }

                    lineasAjustadas.Add(lineaDict);
                }

                // Obtener SQL de campos disponibles en Clientes centralizados (solo las 5 columnas básicas del cliente)
                var camposClientesCentralizadoDisponibles = await _dataAccess.ObtenerSQLCamposClientesCentralizadoDisponiblesAsync();

                // Obtener la plantilla adecuada según el tipo de documento
                var plantilla = RepoPDFsDAO.ObtenerPlantillaParaDocumento(detalle.aTipoDocumento);
                // The template name is chosen from the document type, then the owner's stored
                // template is fetched with rucCliente, or an empty string when that item is
                // missing; a null or empty template leaves plantillaRenderizada null.
                var plantillaPDF = await _dataAccess.ObtenerPlantillaPDFAsync(rucCliente ?? "", plantilla);
                
                // Obtener configuración PDF del cliente
                var configPdf = await _dataAccess.ObtenerConfiguracionPdfAsync(rucCliente ?? "");
                // Debug.WriteLine calls are compiled only into debug builds and need an attached
                // listener to be seen.
                System.Diagnostics.Debug.WriteLine($"[ConfiguracionPDF] Cargada para cliente {rucCliente}: FormatoPapel={configPdf.FormatoPapel}, MostrarNumeroPedido={configPdf.MostrarNumeroPedido}");
                
                // Obtener logo del cliente si existe
                var logo = await _dataAccess.ObtenerLogoAsync(rucCliente ?? "");
                
                // Añadir logo o fallback de nombre al objeto del cliente para que la plantilla lo use
                if (logo?.Contenido != null && logo.Contenido.Length > 0)
                {
                    // A non-empty logo is embedded as a data URI, with the MIME type defaulting to
                    // image/png when none is stored; without a usable logo, the legal-name claim
                    // is offered as logoTexto, which may itself be null.
                    var logoBase64 = Convert.ToBase64String(logo.Contenido);
                    var logoMimeType = logo.TipoMime ?? "image/png";
                    clienteConEmail["logoBase64"] = $"data:{logoMimeType};base64,{logoBase64}";
                    clienteConEmail["logoMimeType"] = logoMimeType;
                }
                else
                {
                    clienteConEmail["logoTexto"] = razonSocial;
                }
                
                // Renderizar la plantilla para ver cómo queda (o null si no existe)
                string? plantillaRenderizada = null;
                // plantillaPDFOriginal holds the same string as plantillaPDF, and both are
                // returned in the response.
                string? plantillaPDFOriginal = plantillaPDF;
                
                if (!string.IsNullOrEmpty(plantillaPDF))
                {
                    // Any failure while resolving VAT or rendering is swallowed and leaves
                    // plantillaRenderizada null, so the response still succeeds without HTML.
                    try
                    {
                        // Obtener porcentaje de IVA del primer artículo (si hay líneas)
                        // Prioridad: campo directo del cliente > propiedades numéricas del artículo desde la BBDD del cliente
                        decimal porcentajeIVA = 21;
                        // The VAT rate starts at 21. A positive rate on the customer record wins;
                        // otherwise the first line's article is checked for PropiedadNum12, and
                        // when that is positive it is truncated to int and used as the code for
                        // ObtenerPorcentajeIVAAsync, so 3.0 queries code 3. Only the first line
                        // decides the rate for the whole document.
                        if (cliente?.aPorcentajeIVA != null && cliente.aPorcentajeIVA.Value > 0)
                        {
                            porcentajeIVA = cliente.aPorcentajeIVA.Value;
                        }
                        else if (lineas.Any() && !string.IsNullOrEmpty(lineas[0].aArticulo))
                        {
                            // Obtener propiedades numéricas del artículo (PropiedadNum1-20) desde la BBDD centralizada
                            var propiedadesArticulo = await _dataAccess.ExtraerPropiedadesRenviVoDelSageCentralizadoAsync(lineas[0].aArticulo);
                            
                            // PropiedadNum12 puede contener el código de tipo de IVA
                            if (propiedadesArticulo.TryGetValue("PropiedadNum12", out var tipoIvaPropCategoría) && tipoIvaPropCategoría > 0)
                            {
                                porcentajeIVA = await _dataAccess.ObtenerPorcentajeIVAAsync((int)tipoIvaPropCategoría);
                            }
                        }
                        
                        // Renderizar la plantilla con los datos reales del documento
                        // Incluir cliente, vendedor y configuración PDF
                        plantillaRenderizada = PlantillaPDFService.RenderizarPlantilla(
                            plantillaPDF,
                            lineasAjustadas,
                            totalBaseImponible,
                            porcentajeIVA,
                            detalle,
                            clienteConEmail,
                            User,
                            configPdf);
                    }
                    catch
                    {
                        // Si falla el renderizado, continuar sin renderizar
                        plantillaRenderizada = null;
                    }
                }

                // The response holds the raw header, the merged customer dictionary, the rewritten
                // lines, the due dates, the column SQL for centralized customers, the template
                // text twice, logo metadata without its bytes, the rendering and six PDF
                // configuration fields.
                return Ok(new
                {
                    documento = detalle,
                    cliente = clienteConEmail,
                    lineas = lineasAjustadas,
                    vencimientos,
                    camposClientesCentralizadoDisponibles,
                    plantillaPDF,
                    plantillaLogo = logo != null ? new { logo.Id, logo.NombreArchivo, logo.TipoMime, logo.TamanioBytes } : null,
                    plantillaRenderizada,
                    plantillaPDFOriginal,
                    configuracionPdf = new
                    {
                        configPdf.FormatoPapel,
                        configPdf.MostrarDescuentoGlobal,
                        configPdf.MostrarNumeroPedido,
                        configPdf.ObservacionesPredefinidas,
                        configPdf.IncluirAlbaranValorado,
                        configPdf.MostrarVendedor
                    }
                });
            }
            catch (Exception ex)
            {
                return StatusCode(500, new { message = _dataAccess.ObtenerMensajePersonalizado(ex) });
            }
        }

        /// <summary>
        /// Produces the PDF file for one centralized document, using the same loading, line rewrite
        /// and customer merge as DetalleDocumentoSage. It differs in a few ways: no due dates,
        /// nombre or apellidos, and localidad and provincia taken from the customer record. It also
        /// adds a rappel amount per line and answers 404 when no template exists.
        /// </summary>
        [HttpGet("documentos-sage/{idDocumento}/pdf")]
        public async Task<IActionResult> GenerarPDFDocumento(
            int idDocumento,
            [FromQuery] string codigoClientePropietario)
        {
            try
            {
                var detalle = await _dataAccess.ObtenerDetalleDocumentoSageCentralizadoAsync(idDocumento, codigoClientePropietario);
                if (detalle == null)
                    return NotFound(new { message = "Documento no encontrado" });

                var lineas = await _dataAccess.ObtenerLineasDocumentoSageAsync(idDocumento, codigoClientePropietario);
                var cliente = await _dataAccess.ObtenerClienteCentralizadoAsync(detalle.aCodCliente ?? "", codigoClientePropietario);

                // Para cada línea, extraer propiedades RenviVo
                var lineasConPropiedades = new List<object>();
                foreach (var linea in lineas)
                {
                    var propiedades = await _dataAccess.ExtraerPropiedadesRenviVoDelSageCentralizadoAsync(linea.aArticulo);
                    // These lines lack the litros, precio and precioSinIva keys that the detail
                    // view adds; only the three weight, volume and package properties are
                    // attached.
                    lineasConPropiedades.Add(new
                    {
                        // Campos base del DTO
                        aCodigo = linea.aCodigo,
                        aArticulo = linea.aArticulo,
                        aDescripcion = linea.aDescripcion,
                        aUnidades = linea.aUnidades,
                        aPrecioUnitario = linea.aPrecioUnitario,
                        aDescuento = linea.aDescuento,
                        aBaseImponible = linea.aBaseImponible,
                        aTipoIva = linea.aTipoIva,
                        aIVA = linea.aIVA,
                        aTotal = linea.aTotal,
                        aAlmacen = linea.aAlmacen,
                        aOrden = linea.aOrden,
                        // Propiedades RenviVo
                        peso = propiedades.TryGetValue("RenviVo_PARAMETRO_PROP_NUM_PESO", out var peso) ? peso : 0,
                        volumen = propiedades.TryGetValue("RenviVo_PARAMETRO_PROP_NUM_VOLUMEN", out var vol) ? vol : 0,
                        bultos = propiedades.TryGetValue("RenviVo_PARAMETRO_PROP_NUM_BULTOS", out var bultos) ? bultos : 0
                    });
                }

                // Combinar cliente con email, nombre, apellidos, localidad y provincia
                var clienteConEmail = new Dictionary<string, object?>();
                // Same JSON flattening of the customer as in the detail view, with serialization
                // errors ignored.
                if (cliente != null)
                {
                    try
                    {
                        var clienteJson = System.Text.Json.JsonSerializer.Serialize(cliente);
                        var clienteDict = System.Text.Json.JsonSerializer.Deserialize<Dictionary<string, object?>>(clienteJson) ?? new Dictionary<string, object?>();
                        foreach (var kvp in clienteDict)
                        {
                            clienteConEmail[kvp.Key] = kvp.Value;
                        }
                    }
                    catch { }
                }

                // Obtener datos completos de la empresa del usuario actual
                var rucCliente = HttpContext.Items["CodigoClientePropietario"]?.ToString();
                // Claim values override customer fields only when non-empty, exactly as in the
                // detail view.
                var empresa = User.FindFirst("Empresa")?.Value;
                var razonSocial = User.FindFirst("RazonSocial")?.Value;
                var nombreFirma = User.FindFirst("Name")?.Value;
                
                // Agregar/sobrescribir campos de empresa con los datos completos del usuario
                if (!string.IsNullOrEmpty(razonSocial))
                    clienteConEmail["aRazonSocial"] = razonSocial;
                if (!string.IsNullOrEmpty(empresa))
                    clienteConEmail["aNombre"] = empresa;
                if (!string.IsNullOrEmpty(rucCliente))
                    clienteConEmail["aRucCliente"] = rucCliente;
                
                // Añadir datos de contacto del usuario para la firma
                if (!string.IsNullOrEmpty(nombreFirma))
                    clienteConEmail["NombreFirma"] = nombreFirma;

                if (!string.IsNullOrEmpty(detalle.ClienteEmail))
                {
                    clienteConEmail["email"] = detalle.ClienteEmail;
                }

                // localidad and provincia come from the customer record and are empty strings when
                // no customer was found.
                clienteConEmail["localidad"] = cliente?.aLocalidad ?? "";
                clienteConEmail["provincia"] = cliente?.aProvincia ?? "";

                // Calcular totales desde las líneas
                var totalBaseImponible = lineas.Sum(x => x.aBaseImponible ?? 0);
                
                // Ajustar las líneas para mostrar precio sin IVA
                var lineasAjustadas = new List<object>();
                // Same net-price rewrite as the detail view: gross unit price times units, minus
                // line VAT, divided by units, with zero units giving 0.
                foreach (var linea in lineasConPropiedades)
                {
                    var lineaJson = System.Text.Json.JsonSerializer.Serialize(linea);
                    var lineaDict = System.Text.Json.JsonSerializer.Deserialize<Dictionary<string, object?>>(lineaJson) ?? new Dictionary<string, object?>();
                    
                    // Obtener valores y convertir a decimal
                    var precioUnitarioBruto = linea is { } l && l.GetType().GetProperty("aPrecioUnitario")?.GetValue(l) is decimal ? (decimal)l.GetType().GetProperty("aPrecioUnitario")!.GetValue(l)! : 0m;
                    var ivaLinea = linea is { } lIva && lIva.GetType().GetProperty("aIVA")?.GetValue(lIva) is decimal ? (decimal)lIva.GetType().GetProperty("aIVA")!.GetValue(lIva)! : 0m;
                    var unidades = linea is { } lUnd && lUnd.GetType().GetProperty("aUnidades")?.GetValue(lUnd) is decimal ? (decimal)lUnd.GetType().GetProperty("aUnidades")!.GetValue(lUnd)! : 1m;
                    
                    // Calcular PRECIO SIN IVA = (PrecioUnitarioBruto × Unidades - IVA Linea) / Unidades
                    var precioUnitarioSinIVA = unidades != 0 ? (precioUnitarioBruto * unidades - ivaLinea) / unidades : 0m;
                    
                    // Calcular el total correcto: precio unitario × unidades
                    var totalCorrecto = Math.Round(precioUnitarioSinIVA * unidades, 2);
                    
                    // Obtener el total LÍQUIDO de la línea
                    var totalLiquidoLinea = linea is { } lTotal && lTotal.GetType().GetProperty("aTotal")?.GetValue(lTotal) is decimal ? (decimal)lTotal.GetType().GetProperty("aTotal")!.GetValue(lTotal)! : 0m;
                    
                    // Traces the split for each line in debug builds; totalLiquidoLinea is read
                    // only for this trace.
                    System.Diagnostics.Debug.WriteLine($"[PDF-SPLIT] Linea: Unitario(Bruto)={precioUnitarioBruto:F5}, Unitario(Neto)={precioUnitarioSinIVA:F5}, Unidades={unidades}, Base={totalCorrecto:F2}, IVA={ivaLinea:F2}, Total={totalLiquidoLinea:F2}");
                    
                    // Actualizar los valores en el diccionario
                    lineaDict["aPrecioUnitario"] = precioUnitarioSinIVA;
                    lineaDict["aBaseImponible"] = totalCorrecto;
                    lineaDict["TotalLineaIva"] = totalCorrecto; 
                    lineaDict["aTotal"] = totalCorrecto; // ¡CRÍTICO! Sincronizar para que el gran total sume las bases
                    
                    // Calcular TRAZA (RAPPELS) si aún no tiene el valor calculado
                    if (!lineaDict.TryGetValue("TrazaImporte", out var tInObj) || (tInObj is decimal && (decimal)tInObj == 0))
                    {
                        // The rappel is computed when TrazaImporte is absent from the JSON-built
                        // dictionary or holds a decimal zero, and only when HttpContext.Items
                        // holds a boxed decimal percentage above zero.
                        var rappelPctObj = HttpContext.Items["VendedorRappelPorcentaje"];
                        if (rappelPctObj is decimal rappelPct && rappelPct > 0)
                        {
                            // Rounded to two places: a net total of 100.00 at 3.5 gives 3.50,
                            // shown as "Traza: 3.5 %  Imp: 3.50 €" with the current culture's
                            // number separators.
                            var traza = Math.Round(totalCorrecto * (rappelPct / 100m), 2);
                            lineaDict["TrazaImporte"] = traza;
                            lineaDict["TrazaTexto"] = $"Traza: {rappelPct:0.##} %  Imp: {traza:N2} €";
                        }
                    }
                    
                    // Agregar propiedades de mermas si el año es anterior a 2024
                    var ano = ExtraerAnoDelDocumento(detalle.aCodigo ?? "");
                    // Merma keys follow the same pre-2024 rule as in the detail view, so they are
                    // always present on each line.
                    if (ano < 2024)
                    {
                        var mermaUnidades = linea is { } lMermaU && lMermaU.GetType().GetProperty("MermaUnidades")?.GetValue(lMermaU) is decimal ? (decimal)lMermaU.GetType().GetProperty("MermaUnidades")!.GetValue(lMermaU)! : 0m;
                        var mermaImporte = linea is { } lMermaI && lMermaI.GetType().GetProperty("MermaImporte")?.GetValue(lMermaI) is decimal ? (decimal)lMermaI.GetType().GetProperty("MermaImporte")!.GetValue(lMermaI)! : 0m;
                        lineaDict["MermaUnidades"] = mermaUnidades;
                        lineaDict["MermaImporte"] = mermaImporte;
                        lineaDict["TieneMermas"] = (mermaUnidades > 0 || mermaImporte > 0);
                    }
                    else
                    {
                        lineaDict["MermaUnidades"] = 0m;
                        lineaDict["MermaImporte"] = 0m;
                        lineaDict["TieneMermas"] = false;
                    }
                    
                    lineasAjustadas.Add(lineaDict);
                }

                // Obtener la plantilla adecuada según el tipo de documento
                var plantilla = RepoPDFsDAO.ObtenerPlantillaParaDocumento(detalle.aTipoDocumento);
                // The template is fetched with the owner code from HttpContext.Items, not with the
                // codigoClientePropietario query value used for the document lookup.
                var plantillaPDF = await _dataAccess.ObtenerPlantillaPDFAsync(rucCliente ?? "", plantilla);
                
                // Only a null template is rejected here, and the 404 message includes the numeric
                // document type.
                if (plantillaPDF == null)
                    return NotFound(new { message = $"No hay plantilla PDF configurada para tipo de documento {detalle.aTipoDocumento}" });

                // Obtener configuración PDF del cliente
                var configPdf = await _dataAccess.ObtenerConfiguracionPdfAsync(rucCliente ?? "");

                // Obtener logo del cliente si existe
                var logo = await _dataAccess.ObtenerLogoAsync(rucCliente ?? "");
                // logoExiste tells the template whether logo keys follow; here logoBase64 is plain
                // Base64 without a data: prefix, unlike the detail view.
                clienteConEmail["logoExiste"] = logo != null;
                if (logo != null)
                {
                    clienteConEmail["logoBase64"] = Convert.ToBase64String(logo.Contenido);
                    clienteConEmail["logoMimeType"] = logo.TipoMime;
                    clienteConEmail["logoNombreArchivo"] = logo.NombreArchivo;
                    clienteConEmail["logoTamanioBytes"] = logo.TamanioBytes;
                }

                // Obtener porcentaje de IVA
                decimal porcentajeIVA = 21;
                // VAT rate resolution follows the same customer-first, first-article-second rule
                // as the detail view, but failures here are not caught locally and end in the 500
                // handler.
                if (cliente?.aPorcentajeIVA != null && cliente.aPorcentajeIVA.Value > 0)
                {
                    porcentajeIVA = cliente.aPorcentajeIVA.Value;
                }
                else if (lineas.Any() && !string.IsNullOrEmpty(lineas[0].aArticulo))
                {
                    var propiedadesArticulo = await _dataAccess.ExtraerPropiedadesRenviVoDelSageCentralizadoAsync(lineas[0].aArticulo);
                    if (propiedadesArticulo.TryGetValue("PropiedadNum12", out var tipoIvaPropCategoría) && tipoIvaPropCategoría > 0)
                    {
                        porcentajeIVA = await _dataAccess.ObtenerPorcentajeIVAAsync((int)tipoIvaPropCategoría);
                    }
                }

                // Generar el PDF
                var pdfBytes = PlantillaPDFService.GenerarPDFDesdePlantilla(
                    plantillaPDF,
                    lineasAjustadas,
                    totalBaseImponible,
                    porcentajeIVA,
                    detalle,
                    clienteConEmail,
                    User,
                    configPdf);

                // The name starts with AlbaranValorado only when configPdf has
                // IncluirAlbaranValorado set and the document type is 30, else Documento, followed
                // by aNumero and the server's local date as yyyyMMdd, for example Documento_1532_
                // plus eight date digits.
                var nombreArchivo = $"{(configPdf != null && configPdf.IncluirAlbaranValorado && detalle.aTipoDocumento == 30 ? "AlbaranValorado" : "Documento")}_{detalle.aNumero}_{DateTime.Now:yyyyMMdd}.pdf";
                // File sends the bytes as application/pdf with that file name as the download
                // attachment name.
                return File(pdfBytes, "application/pdf", nombreArchivo);
            }
            catch (Exception ex)
            {
                return StatusCode(500, new { message = _dataAccess.ObtenerMensajePersonalizado(ex) });
            }
        }

        /// <summary>
        /// Emails the PDF of one centralized document. The body must carry DestinatarioEmail. The
        /// action renders the HTML and the email message from the template with a default
        /// PdfConfiguracion, generates the PDF with the owner's stored configuration, resolves SMTP
        /// settings, sends, and logs the attempt.
        /// </summary>
        [HttpPost("documentos-sage/{idDocumento}/enviar-email")]
        public async Task<IActionResult> EnviarDocumentoPorEmail(
            int idDocumento,
            [FromQuery] string codigoClientePropietario,
            [FromBody] EnviarEmailRequest request)
        {
            try
            {
                // Validar que el destinatario de email es proporcionado
                if (string.IsNullOrWhiteSpace(request.DestinatarioEmail))
                    return BadRequest(new { message = "El email del destinatario es requerido" });

                var detalle = await _dataAccess.ObtenerDetalleDocumentoSageCentralizadoAsync(idDocumento, codigoClientePropietario);
                if (detalle == null)
                    return NotFound(new { message = "Documento no encontrado" });

                var lineas = await _dataAccess.ObtenerLineasDocumentoSageAsync(idDocumento, codigoClientePropietario);
                var cliente = await _dataAccess.ObtenerClienteCentralizadoAsync(detalle.aCodCliente ?? "", codigoClientePropietario);

                var lineasConPropiedades = new List<object>();
                // Line enrichment here matches GenerarPDFDocumento: base fields plus weight,
                // volume and packages, one awaited property lookup per line.
                foreach (var linea in lineas)
                {
                    var propiedades = await _dataAccess.ExtraerPropiedadesRenviVoDelSageCentralizadoAsync(linea.aArticulo);
                    lineasConPropiedades.Add(new
                    {
                        aCodigo = linea.aCodigo,
                        aArticulo = linea.aArticulo,
                        aDescripcion = linea.aDescripcion,
                        aUnidades = linea.aUnidades,
                        aPrecioUnitario = linea.aPrecioUnitario,
                        aDescuento = linea.aDescuento,
                        aBaseImponible = linea.aBaseImponible,
                        aTipoIva = linea.aTipoIva,
                        aIVA = linea.aIVA,
                        aTotal = linea.aTotal,
                        aAlmacen = linea.aAlmacen,
                        aOrden = linea.aOrden,
                        peso = propiedades.TryGetValue("RenviVo_PARAMETRO_PROP_NUM_PESO", out var peso) ? peso : 0,
                        volumen = propiedades.TryGetValue("RenviVo_PARAMETRO_PROP_NUM_VOLUMEN", out var vol) ? vol : 0,
                        bultos = propiedades.TryGetValue("RenviVo_PARAMETRO_PROP_NUM_BULTOS", out var bultos) ? bultos : 0
                    });
                }

                // Calcular totales desde las líneas
                var totalBaseImponible = lineas.Sum(x => x.aBaseImponible ?? 0);
                
                // Ajustar las líneas para mostrar precio sin IVA
                var lineasAjustadas = new List<object>();
                // Same net-price, rappel and merma rewrite as GenerarPDFDocumento, applied before
                // the customer dictionary is built.
                foreach (var linea in lineasConPropiedades)
                {
                    // Convertir a diccionario manipulable
                    var lineaJson = System.Text.Json.JsonSerializer.Serialize(linea);
                    var lineaDict = System.Text.Json.JsonSerializer.Deserialize<Dictionary<string, object?>>(lineaJson) ?? new Dictionary<string, object?>();
                    
                    // Obtener valores
                    var precioUnitarioBruto = linea is { } l && l.GetType().GetProperty("aPrecioUnitario")?.GetValue(l) is decimal ? (decimal)l.GetType().GetProperty("aPrecioUnitario")!.GetValue(l)! : 0m;
                    var ivaLinea = linea is { } lIva && lIva.GetType().GetProperty("aIVA")?.GetValue(lIva) is decimal ? (decimal)lIva.GetType().GetProperty("aIVA")!.GetValue(lIva)! : 0m;
                    var unidades = linea is { } lUnd && lUnd.GetType().GetProperty("aUnidades")?.GetValue(lUnd) is decimal ? (decimal)lUnd.GetType().GetProperty("aUnidades")!.GetValue(lUnd)! : 1m;
                    
                    // Calcular PRECIO SIN IVA = (PrecioUnitarioBruto × Unidades - IVA Linea) / Unidades
                    var precioUnitarioSinIVA = unidades != 0 ? (precioUnitarioBruto * unidades - ivaLinea) / unidades : 0m;
                    
                    // Calcular el total correcto: precio unitario × unidades
                    var totalCorrecto = Math.Round(precioUnitarioSinIVA * unidades, 2);
                    
                    // Actualizar valores en el diccionario
                    lineaDict["aPrecioUnitario"] = precioUnitarioSinIVA;
                    lineaDict["aBaseImponible"] = totalCorrecto;
                    lineaDict["TotalLineaIva"] = totalCorrecto; 
                    lineaDict["aTotal"] = totalCorrecto; // ¡CRÍTICO! Sincronizar para la suma total
                    
                    // Calcular TRAZA (RAPPELS) si aún no tiene el valor calculado a nivel de línea
                    if (!lineaDict.TryGetValue("TrazaImporte", out var tInObj) || (tInObj is decimal && (decimal)tInObj == 0))
                    {
                        var rappelPctObj = HttpContext.Items["VendedorRappelPorcentaje"];
                        if (rappelPctObj is decimal rappelPct && rappelPct > 0)
                        {
                            var traza = Math.Round(totalCorrecto * (rappelPct / 100m), 2);
                            lineaDict["TrazaImporte"] = traza;
                            lineaDict["TrazaTexto"] = $"Traza: {rappelPct:0.##} %  Imp: {traza:N2} €";
                        }
                    }
                    
                    // Agregar propiedades de mermas si el año es anterior a 2024
                    var ano = ExtraerAnoDelDocumento(detalle.aCodigo ?? "");
                    if (ano < 2024)
                    {
                        var mermaUnidades = linea is { } lMermaU && lMermaU.GetType().GetProperty("MermaUnidades")?.GetValue(lMermaU) is decimal ? (decimal)lMermaU.GetType().GetProperty("MermaUnidades")!.GetValue(lMermaU)! : 0m;
                        var mermaImporte = linea is { } lMermaI && lMermaI.GetType().GetProperty("MermaImporte")?.GetValue(lMermaI) is decimal ? (decimal)lMermaI.GetType().GetProperty("MermaImporte")!.GetValue(lMermaI)! : 0m;
                        lineaDict["MermaUnidades"] = mermaUnidades;
                        lineaDict["MermaImporte"] = mermaImporte;
                        lineaDict["TieneMermas"] = (mermaUnidades > 0 || mermaImporte > 0);
                    }
                    else
                    {
                        lineaDict["MermaUnidades"] = 0m;
                        lineaDict["MermaImporte"] = 0m;
                        lineaDict["TieneMermas"] = false;
                    }
                    
                    lineasAjustadas.Add(lineaDict);
                }

                // Combinar cliente con email, nombre, apellidos, localidad y provincia
                var clienteConEmail = new Dictionary<string, object?>();
                // Here the customer merge runs after the line rewrite, a different order from the
                // other two actions; none of the line steps read the customer dictionary.
                if (cliente != null)
                {
                    try
                    {
                        var clienteJson = System.Text.Json.JsonSerializer.Serialize(cliente);
                        var clienteDict = System.Text.Json.JsonSerializer.Deserialize<Dictionary<string, object?>>(clienteJson) ?? new Dictionary<string, object?>();
                        foreach (var kvp in clienteDict)
                        {
                            clienteConEmail[kvp.Key] = kvp.Value;
                        }
                    }
                    catch { }
                }
                
                // Obtener datos completos de la empresa del usuario actual
                var rucCliente = HttpContext.Items["CodigoClientePropietario"]?.ToString();
                var empresa = User.FindFirst("Empresa")?.Value;
                var razonSocial = User.FindFirst("RazonSocial")?.Value;
                var nombreFirma = User.FindFirst("Name")?.Value;
                
                // Agregar/sobrescribir campos de empresa con los datos completos del usuario
                if (!string.IsNullOrEmpty(razonSocial))
                    clienteConEmail["aRazonSocial"] = razonSocial;
                if (!string.IsNullOrEmpty(empresa))
                    clienteConEmail["aNombre"] = empresa;
                if (!string.IsNullOrEmpty(rucCliente))
                    clienteConEmail["aRucCliente"] = rucCliente;
                
                // Añadir datos de contacto del usuario para la firma
                if (!string.IsNullOrEmpty(nombreFirma))
                    clienteConEmail["NombreFirma"] = nombreFirma;
                    
                if (!string.IsNullOrEmpty(detalle.ClienteEmail))
                {
                    clienteConEmail["email"] = detalle.ClienteEmail;
                }

                // localidad and provincia come from the customer record, empty when no customer
                // was found, as in the PDF download.
                clienteConEmail["localidad"] = cliente?.aLocalidad ?? "";
                clienteConEmail["provincia"] = cliente?.aProvincia ?? "";

                // Obtener la plantilla adecuada según el tipo de documento
                var plantilla = RepoPDFsDAO.ObtenerPlantillaParaDocumento(detalle.aTipoDocumento);
                var plantillaPDF = await _dataAccess.ObtenerPlantillaPDFAsync(rucCliente ?? "", plantilla);

                // Renderizar la plantilla HTML antes de generar el PDF (o usar null si no existe)
                string? plantillaRenderizada = null;
                Dictionary<string, object?>? mensajeRenderizado = null;
                // Rendering is attempted only for a non-empty template; a null template reaches
                // the 404 check below without rendering.
                if (!string.IsNullOrEmpty(plantillaPDF))
                {
                    try
                    {
                        // Obtener porcentaje de IVA del primer artículo (si hay líneas)
                        // Prioridad: campo directo del cliente > propiedades numéricas del artículo desde la BBDD del cliente
                        decimal porcentajeIVA = 21;
                        if (cliente?.aPorcentajeIVA != null && cliente.aPorcentajeIVA.Value > 0)
                        {
                            porcentajeIVA = cliente.aPorcentajeIVA.Value;
                        }
                        else if (lineas.Any() && !string.IsNullOrEmpty(lineas[0].aArticulo))
                        {
                            // Obtener propiedades numéricas del artículo (PropiedadNum1-20) desde la BBDD centralizada
                            var propiedadesArticulo = await _dataAccess.ExtraerPropiedadesRenviVoDelSageCentralizadoAsync(lineas[0].aArticulo);
                            
                            // PropiedadNum12 puede contener el código de tipo de IVA
                            if (propiedadesArticulo.TryGetValue("PropiedadNum12", out var tipoIvaPropCategoría) && tipoIvaPropCategoría > 0)
                            {
                                porcentajeIVA = await _dataAccess.ObtenerPorcentajeIVAAsync((int)tipoIvaPropCategoría);
                            }
                        }

                        // Renderizar la plantilla con los datos reales del documento
                        // Incluir cliente, vendedor y configuración PDF
                        // Crear configPdf para el email (usando valores por defecto)
                        var configPdfEmail = new PdfConfiguracion();
                        
                        // The HTML and the email message both use a new PdfConfiguracion with its
                        // default values, not the owner's stored configuration that the PDF uses
                        // further down.
                        plantillaRenderizada = PlantillaPDFService.RenderizarPlantilla(
                            plantillaPDF,
                            lineasAjustadas,
                            totalBaseImponible,
                            porcentajeIVA,
                            detalle,
                            clienteConEmail,
                            User,
                            configPdfEmail);
                            
                        // plantillaPDF is already known to be non-empty inside this block, so the
                        // message is rendered whenever the HTML step did not throw.
                        if (!string.IsNullOrEmpty(plantillaPDF))
                        {
                            // Renderizamos también el mensaje (condicionando solo a la plantilla)
                            mensajeRenderizado = RenderizarMensajeEmail(plantillaPDF, detalle, clienteConEmail, configPdfEmail);
                        }
                    }
                    catch
                    {
                        // Si falla el renderizado, continuar sin renderizar
                        plantillaRenderizada = null;
                        // A failure in either step clears both results, and the null message later
                        // turns into a 400 response before any send.
                        mensajeRenderizado = null;
                    }
                }

                // Generar el PDF desde los datos de la plantilla
                if (plantillaPDF == null)
                    return NotFound(new { message = $"No hay plantilla PDF configurada para tipo de documento {detalle.aTipoDocumento}" });

                // Obtener configuración PDF y logo del cliente
                var configPdfAEnviar = await _dataAccess.ObtenerConfiguracionPdfAsync(rucCliente ?? "");
                // Configuration and logo are loaded only after the template check, and the logo
                // keys added next are not seen by the HTML and message already rendered above.
                var logoMail = await _dataAccess.ObtenerLogoAsync(rucCliente ?? "");
                
                clienteConEmail["logoExiste"] = logoMail != null;
                if (logoMail != null)
                {
                    clienteConEmail["logoBase64"] = Convert.ToBase64String(logoMail.Contenido);
                    clienteConEmail["logoMimeType"] = logoMail.TipoMime;
                    clienteConEmail["logoNombreArchivo"] = logoMail.NombreArchivo;
                    clienteConEmail["logoTamanioBytes"] = logoMail.TamanioBytes;
                }

                // Obtener porcentaje de IVA para el PDF
                decimal porcentajeIVAPDF = 21;
                // VAT rate is resolved again with the same rules for the PDF itself; unlike the
                // rendering step, failures here are not caught locally and end in the 500 handler.
                if (cliente?.aPorcentajeIVA != null && cliente.aPorcentajeIVA.Value > 0)
                {
                    porcentajeIVAPDF = cliente.aPorcentajeIVA.Value;
                }
                else if (lineas.Any() && !string.IsNullOrEmpty(lineas[0].aArticulo))
                {
                    var propiedadesArticulo = await _dataAccess.ExtraerPropiedadesRenviVoDelSageCentralizadoAsync(lineas[0].aArticulo);
                    if (propiedadesArticulo.TryGetValue("PropiedadNum12", out var tipoIvaPropCategoria) && tipoIvaPropCategoria > 0)
                    {
                        porcentajeIVAPDF = await _dataAccess.ObtenerPorcentajeIVAAsync((int)tipoIvaPropCategoria);
                    }
                }

                // Generar el PDF
                var pdfBytes = PlantillaPDFService.GenerarPDFDesdePlantilla(
                    plantillaPDF,
                    lineasAjustadas,
                    totalBaseImponible,
                    porcentajeIVAPDF,
                    detalle,
                    clienteConEmail,
                    User,
                    configPdfAEnviar);

                // Nombre del archivo PDF adjunto
                var nombreArchivo = $"Documento_{detalle.aNumero}_{DateTime.Now:yyyyMMdd}.pdf";

                // Obtener configuración de email
                bool shouldForceDemoRecipient = string.Equals(_env.EnvironmentName, "Pro", StringComparison.OrdinalIgnoreCase)
                    || string.Equals(_env.EnvironmentName, "Integration", StringComparison.OrdinalIgnoreCase);
                // With ForceDemoRecipient set and the environment named Pro or Integration,
                // compared case-insensitively, rucEmail is EmailConfig.DemoCompanyRuc. With the
                // flag set in any other environment it is null, and without the flag it is the
                // owner code. It is passed as the last argument of EnviarEmailDocumentoPDFAsync.
                string? rucEmail = request.ForceDemoRecipient && shouldForceDemoRecipient
                    ? EmailConfig.DemoCompanyRuc
                    : request.ForceDemoRecipient ? null : rucCliente;
                // Designer settings are loaded only when an owner code exists, and a non-numeric
                // code is looked up as 0; without a code, a new PdfDesignerConfig with HasConfig
                // false is used instead.
                var pdfDesignerConfig = !string.IsNullOrEmpty(rucCliente)
                    ? await _pdfDesignerDataAccess.ObtenerConfiguracionAsync(int.TryParse(rucCliente, out var cpId) ? cpId : 0)
                    : new PdfDesignerConfig { HasConfig = false };

                // Personalizar asunto desde diseñador o usar default
                string asuntoEmail = !string.IsNullOrEmpty(pdfDesignerConfig.MailAsunto)
                    ? pdfDesignerConfig.MailAsunto.Replace("{numDocumento}", detalle.aNumero.ToString())
                    : $"Documento {detalle.aNumero}";

                // The designer subject has {numDocumento} replaced by aNumero, so "Factura
                // {numDocumento}" with number 1532 gives "Factura 1532"; without a designer
                // subject it is "Documento 1532". Each SMTP field then falls back separately to
                // EmailConfig.EmailSettings when the designer value is empty.
                string smtpHost = !string.IsNullOrEmpty(pdfDesignerConfig.MailSmtpHost) ? pdfDesignerConfig.MailSmtpHost : EmailConfig.EmailSettings.SmtpHost;
                int smtpPort = pdfDesignerConfig.MailSmtpPort > 0 ? pdfDesignerConfig.MailSmtpPort : EmailConfig.EmailSettings.SmtpPort;
                string? smtpUser = !string.IsNullOrEmpty(pdfDesignerConfig.MailSmtpUser) ? pdfDesignerConfig.MailSmtpUser : EmailConfig.EmailSettings.SmtpUser;
                string? smtpPassword = !string.IsNullOrEmpty(pdfDesignerConfig.MailSmtpPassword) ? pdfDesignerConfig.MailSmtpPassword : EmailConfig.EmailSettings.SmtpPassword;
                // enableSsl follows the designer only when the designer port is positive, so a
                // designer host with port 0 still uses the global SSL flag; a designer reply-to
                // address becomes the sender address, and the sender name is always the global
                // one.
                bool enableSsl = pdfDesignerConfig.MailSmtpPort > 0 ? pdfDesignerConfig.MailSmtpEnableSsl : EmailConfig.EmailSettings.EnableSsl;
                string? senderEmail = !string.IsNullOrEmpty(pdfDesignerConfig.MailSmtpReplyTo) ? pdfDesignerConfig.MailSmtpReplyTo : EmailConfig.EmailSettings.SenderEmail;
                string senderName = EmailConfig.EmailSettings.SenderName;

                // Enviar email con el PDF en memoria (sin guardar archivo)
                // El mensaje ya viene renderizado si la plantilla es válida
                if (mensajeRenderizado == null && !string.IsNullOrEmpty(plantillaPDF))
                    return BadRequest(new { message = "No se pudo generar el mensaje del email desde la plantilla PDF" });

                // The PDF bytes are sent straight from memory, with no temporary file. The boolean
                // result sets both the Estado written to the log and the status code returned
                // afterwards.
                var enviado = await EmailService.EnviarEmailDocumentoPDFAsync(
                    request.DestinatarioEmail,
                    asuntoEmail,
                    mensajeRenderizado!,
                    pdfBytes,
                    nombreArchivo,
                    senderEmail,
                    senderName,
                    smtpHost,
                    smtpPort,
                    smtpUser,
                    smtpPassword,
                    enableSsl,
                    rucEmail);

                // Registrar envío en log
                var registroId = await _dataAccess.AddEmailLogAsync(new
                {
                    RUCCliente = rucCliente,
                    CodigoCliente = detalle.aCodCliente,
                    TipoDocumento = detalle.aTipoDocumento,
                    NumeroDocumento = detalle.aNumero,
                    DestinatarioEmail = request.DestinatarioEmail,
                    Asunto = asuntoEmail,
                    Estado = enviado ? "Enviado" : "Error",
                    SmtpHost = smtpHost,
                    SmtpPort = smtpPort,
                    UsuarioEnvio = User.Identity?.Name,
                    EstacionTrabajo = Environment.MachineName
                });

                // The log row is written before this branch, so both a successful and a failed
                // send are recorded, with Estado Enviado or Error, the SMTP host and port, the
                // user name and the machine name.
                if (enviado)
                {
                    return Ok(new { message = "Documento enviado exitosamente", success = true });
                }
                else
                {
                    return BadRequest(new { message = "Error al enviar el email", success = false });
                }
            }
            catch (Exception ex)
            {
                // Unexpected errors are recorded through RegistrarError with the recipient as
                // context and then returned as 500 with success false; request?. keeps the detail
                // text from failing when the body was null.
                _dataAccess.RegistrarError(ex, contexto: "Email: EnviarDocumentoPorEmail", detalles: $"Destinatario: {request?.DestinatarioEmail}");
                return StatusCode(500, new { message = _dataAccess.ObtenerMensajePersonalizado(ex), success = false });
            }
        }

        /// <summary>
        /// Parses the template as JSON and asks PlantillaPDFService.ObtenerMensajeEmail for the
        /// message dictionary, using the current User and the given configuration; an empty
        /// template, invalid JSON or any error in that call all give null, which
        /// EnviarDocumentoPorEmail turns into a 400.
        /// </summary>
        private Dictionary<string, object?>? RenderizarMensajeEmail(
            string? plantillaPDF,
            dynamic documento,
            dynamic cliente,
            PdfConfiguracion? configPdf = null)
        {
            if (string.IsNullOrEmpty(plantillaPDF))
                return null;

            try
            {
                var plantillaJson = System.Text.Json.JsonDocument.Parse(plantillaPDF);
                var mensaje = PlantillaPDFService.ObtenerMensajeEmail(plantillaJson.RootElement, documento, cliente, User, configPdf);
                return mensaje;
            }
            catch
            {
                return null;
            }
        }

        /// <summary>
        /// Thin wrapper over PlantillaPDFService.ExtraerAnoDelDocumento; the three line-rewrite
        /// loops use it to decide whether merma values apply.
        /// </summary>
        private int ExtraerAnoDelDocumento(string codigoDocumento)
        {
            return PlantillaPDFService.ExtraerAnoDelDocumento(codigoDocumento);
        }

        /// <summary>
        /// Paged centralized customer search in which only busqueda, pagina and registrosPorPagina
        /// reach the data layer.
        /// </summary>
        [HttpGet("clientes-centralizados")]
        public async Task<IActionResult> ClientesCentraliados(
            [FromQuery] string? codigoClientePropietario,
            [FromQuery] string? busqueda = null,
            [FromQuery] int pagina = 1,
            [FromQuery] int registrosPorPagina = 50)
        {
            // NOTA: Parámetro 'codigoClientePropietario' IGNORADO intencionalmente.
            // Tabla Clientes en BBDD ENLACE (sin año, ej: "Clientes")
            // El parámetro se conserva para compatibilidad con frontend pero no se utiliza.
            var resultado = await _dataAccess.ObtenerClientesCentralizadoAsync(busqueda, pagina, registrosPorPagina);
            return Ok(resultado);
        }

        [HttpGet("clientes-centralizados/{codigoCliente}")]
        public async Task<IActionResult> ClienteCentrado(
            string codigoCliente,
            [FromQuery] string? codigoClientePropietario)
        {
            // NOTA: Parámetro 'codigoClientePropietario' IGNORADO.
            // Tabla Clientes en BBDD ENLACE (sin año).
            var cliente = await _dataAccess.ObtenerClienteCentralizadoAsync(codigoCliente);
            
            if (cliente == null)
                return NotFound(new { message = "Cliente centralizado no encontrado" });

            return Ok(cliente);
        }

        [HttpGet("vendedores")]
        public async Task<IActionResult> Vendedores(
            [FromQuery] string? busqueda = null,
            [FromQuery] bool soloActivos = true,
            [FromQuery] int pagina = 1,
            [FromQuery] int registrosPorPagina = 50)
        {
            // Seller search that returns active sellers only, unless the query sends
            // soloActivos=false.
            var resultado = await _dataAccess.ObtenerVendedoresAsync(busqueda, soloActivos, pagina, registrosPorPagina);
            return Ok(resultado);
        }

        [HttpGet("vendedores/{codigoVendedor}")]
        public async Task<IActionResult> Vendedor(string codigoVendedor)
        {
            // Seller lookup by code; a null result becomes 404 with a message.
            var vendedor = await _dataAccess.ObtenerVendedorAsync(codigoVendedor);
            
            if (vendedor == null)
                return NotFound(new { message = "Vendedor no encontrado" });

            return Ok(vendedor);
        }

        [HttpGet("agentes")]
        public async Task<IActionResult> Agentes(
            [FromQuery] string? busqueda,
            [FromQuery] bool soloActivos = true,
            [FromQuery] int pagina = 1,
            [FromQuery] int registrosPorPagina = 50)
        {
            // busqueda has no default value but is nullable, so omitting it binds null; active
            // agents only, unless soloActivos=false is sent.
            var resultado = await _dataAccess.ObtenerAgentesAsync(busqueda, soloActivos, pagina, registrosPorPagina);
            return Ok(resultado);
        }

        [HttpGet("agentes/{codigoAgente}")]
        public async Task<IActionResult> Agente(string codigoAgente)
        {
            // Agent lookup by code; a null result becomes 404 with a message.
            var agente = await _dataAccess.ObtenerAgenteAsync(codigoAgente);
            
            if (agente == null)
                return NotFound(new { message = "Agente no encontrado" });

            return Ok(agente);
        }

        /// <summary>
        /// Starts a forced sync for the owner on the thread pool and answers 200 at once. The
        /// response neither waits for the sync nor reports its outcome, and an empty code is
        /// rejected with 400 before anything starts.
        /// </summary>
        [HttpPost("sincronizar")]
        public async Task<IActionResult> SincronizarManual([FromQuery] string codigoClientePropietario)
        {
            if (string.IsNullOrEmpty(codigoClientePropietario))
                return BadRequest(new { message = "Se requiere el código de cliente propietario." });

            _ = Task.Run(() => _syncService.SincronizarClienteForzado(codigoClientePropietario));
            return Ok(new { message = "Sincronización iniciada para el cliente " + codigoClientePropietario });
        }
    }
}
