/*
 * Exposes the purchase-order inbox over HTTP. Each action reads its route, query or body input,
 * does cheap checks locally, and hands the real work to the injected IBuzonOCService. The
 * service's results become 200, 400, 404, 409 or 500 responses. Uploads are checked file by file,
 * so one bad PDF never aborts the batch. Invoice generation first turns the request into per-line
 * maps through ArmarFactura before calling the service, while the mailbox configuration actions
 * skip the service, open their own SQL connection and check EsquemaListoAsync before reading or
 * writing. Unexpected exceptions are logged and answered with a generic message, never the
 * exception text.
 */
using EnlaceComercialPro.Common;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Ventas.Modelos;
using EnlaceComercialPro.Modulos.Ventas.Servicios.BuzonOC;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Ventas.Controllers;

/// <summary>
/// Buzón de OC del cliente: recibe órdenes de compra en PDF (subidas a mano o
/// leídas del buzón de correo) y deja que el usuario las revise, concilie sus
/// renglones contra el catálogo de productos y genere la factura.
///
/// Seguridad: (a) autenticación de cliente interno obligatoria, (b) permiso de
/// Convertidor, (c) rate limit en las operaciones pesadas.
/// </summary>
[ApiController]
[Route("api/buzon-oc")]
[Authorize(Policy = "Interno")]
[ModuloActivo("MOD_BUZON_OC")]
[RequiresModule("MOD_CONVERTIDOR", new[] { "MOD_FACTURAS_SDK", "MOD_COMERCIAL" }, SoloLicencia = true)]
[RequiresPermission("Convertidor", "FacturasSDK")]
public class BuzonOCController : ControllerBase
{
    // Holds the persistence and business rules for OCs; every action except the mailbox
    // configuration and manual-check ones delegates to it.
    private readonly IBuzonOCService _svc;
    // Receives the error entries written in each catch block, tagged with a [BuzonOC] prefix and
    // the OC id where one exists.
    private readonly ILogger<BuzonOCController> _log;

    // Roles con permiso de administración del buzón.
    private const string RolesAdmin = "Admin,Administrador,SuperAdmin";

    // Límites de subida: 10 MB por archivo y 10 archivos por lote.
    private const int MaxArchivos = 10;
    // 10 × 1024 × 1024 = 10,485,760 bytes; the long literal keeps the request-size sum above in 64
    // bits: 10 × 10,485,760 + 1,048,576 = 105,906,176 bytes.
    private const long MaxBytes = 10L * 1024 * 1024;

    // Both dependencies arrive by constructor injection; the mailbox actions get theirs per call
    // through FromServices instead.
    public BuzonOCController(IBuzonOCService svc, ILogger<BuzonOCController> log)
    {
        _svc = svc;
        _log = log;
    }

    // Name recorded as the actor in service calls and logs; when the principal has no name the
    // literal "sistema" is used, so the actor is never null.
    private string Usuario => User?.Identity?.Name ?? "sistema";

    // ===================== Subida de OC =====================
    /// <summary>Recibe archivos PDF de OC y los guarda en el buzón. Cada archivo se
    /// valida por separado (extensión, tamaño y encabezado %PDF-); los rechazados se
    /// reportan en el resultado sin detener el resto del lote.</summary>
    [HttpPost("subir")]
    [ValidateAntiForgeryToken]
    // 10 archivos × 10 MB (cuota por lote) + 1 MB de margen para el multipart.
    [RequestSizeLimit(MaxBytes * MaxArchivos + 1024 * 1024)]
    [Microsoft.AspNetCore.RateLimiting.EnableRateLimiting("UploadPolicy")]
    public async Task<IActionResult> Subir(List<IFormFile>? archivos)
    {
        // A missing form field binds to null; turning it into an empty list lets the emptiness
        // check below handle both cases the same way.
        archivos ??= new List<IFormFile>();
        // Null and zero-length parts are dropped before counting, so a batch of eleven entries of
        // which two are empty still passes the ten-file limit.
        archivos = archivos.Where(f => f != null && f.Length > 0).ToList();
        if (archivos.Count == 0)
            return BadRequest(new { message = "Adjunta al menos un archivo de OC (PDF o XLSX)." });
        if (archivos.Count > MaxArchivos)
            return BadRequest(new { message = $"Máximo {MaxArchivos} archivos por lote." });

        var resultados = new List<BuzonResultadoSubida>();
        foreach (var archivo in archivos)
        {
            // Nombre seguro (sin rutas) y validación de tamaño ANTES de leer.
            var nombre = Path.GetFileName(archivo.FileName ?? "oc.pdf");
            // Path.GetFileName strips any directory part the client sends, e.g. "dir/oc.pdf"
            // becomes "oc.pdf"; a name ending in a separator yields an empty string and falls back
            // to the default.
            if (nombre.Length == 0) nombre = "oc.pdf";
            // The extension is compared case-insensitively, so "OC.PDF" passes; a rejection adds
            // an error entry and moves on to the next file instead of returning.
            if (!nombre.EndsWith(".pdf", StringComparison.OrdinalIgnoreCase))
            {
                resultados.Add(new BuzonResultadoSubida { Archivo = nombre,
                    Error = "No es un PDF (solo se aceptan archivos .pdf)." });
                continue;
            }
            // Length comes from the uploaded part, so oversized files are rejected before their
            // content is copied into memory.
            if (archivo.Length > MaxBytes)
            {
                resultados.Add(new BuzonResultadoSubida { Archivo = nombre,
                    Error = "El PDF excede el tamaño máximo (10 MB)." });
                continue;
            }

            // The whole file is buffered because both the signature check and the service take a
            // byte array; the 10 MB check above bounds this buffer.
            byte[] bytes;
            using (var ms = new MemoryStream())
            {
                await archivo.CopyToAsync(ms);
                bytes = ms.ToArray();
            }
            // A renamed file can carry a .pdf extension, so the first five bytes must also match
            // the PDF header, checked by EsPdf.
            if (!EsPdf(bytes))
            {
                resultados.Add(new BuzonResultadoSubida { Archivo = nombre,
                    Error = "El archivo no es un PDF válido." });
                continue;
            }

            try
            {
                // A successful file contributes the service's own result object; results keep
                // upload order, mixed with the error entries built locally.
                resultados.Add(await _svc.RecibirAsync(bytes, nombre, Usuario));
            }
            catch (Exception ex)
            {
                // Un PDF corrupto o inesperado en el lote no debe botar el endpoint
                // ni perder la recepción de los que sí parsearon bien.
                _log.LogError(ex, "[BuzonOC] Error procesando {Archivo}", nombre);
                resultados.Add(new BuzonResultadoSubida { Archivo = nombre,
                    Error = "Error al leer el PDF (archivo corrupto o no reconocido como OC)." });
            }
        }
        // Always 200 once the batch is accepted: per-file failures live in each entry's Error
        // field, so clients must inspect every result rather than the status code.
        return Ok(new { resultados });
    }

    /// <summary>Valida el magic number %PDF- al inicio del archivo.</summary>
    internal static bool EsPdf(byte[] b)
    {
        // Files shorter than the five-byte signature are rejected before indexing, which also
        // keeps an empty array from being read out of range.
        if (b.Length < 5) return false;
        // Compares the leading bytes with their ASCII values; e.g. a file starting "%PDF-1.7"
        // passes, while one with whitespace before "%PDF-" does not.
        return b[0] == (byte)'%'
            && b[1] == (byte)'P'
            && b[2] == (byte)'D'
            && b[3] == (byte)'F'
            && b[4] == (byte)'-';
    }

    /// <summary>Valida que el estado de filtro es uno de los conocidos. Si viene vacío
    /// o no coincide, no es válido.</summary>
    internal static bool EstadoValido(string? e)
    {
        // Null, empty and whitespace-only values return false before the set lookup.
        if (string.IsNullOrWhiteSpace(e)) return false;
        // The set's ignore-case comparer makes "pendiente" match the Pendiente constant.
        return Estados.Contains(e);
    }

    // Whitelist of the four states accepted as a filter, shared by EstadoValido and Listar; the
    // ignore-case comparer accepts any casing the client sends.
    private static readonly HashSet<string> Estados =
        new(StringComparer.OrdinalIgnoreCase)
        { BuzonEstado.Recibida, BuzonEstado.Pendiente, BuzonEstado.Errores,
          BuzonEstado.ProcesadaErp };

    /// <summary>
    /// Búsqueda universal del buzón: filtros combinables (estado + texto libre +
    /// rango de fechas) con paginación.
    /// </summary>
    [HttpGet("buscar")]
    public async Task<IActionResult> Buscar(
        [FromQuery] string? estado,
        [FromQuery] string? texto,
        [FromQuery] DateTime? desde,
        [FromQuery] DateTime? hasta,
        [FromQuery] int offset = 0,
        [FromQuery] int limit = 50)
    {
        try
        {
            // All six query values are forwarded unchanged in a BuzonBusquedaFiltro; offset
            // defaults to 0 and limit to 50 when absent, and this action puts no range check on
            // either.
            var r = await _svc.BuscarAsync(new BuzonBusquedaFiltro
            {
                Estado = estado, Texto = texto, Desde = desde, Hasta = hasta,
                Offset = offset, Limit = limit
            });
            return Ok(r);
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "[BuzonOC] Error en búsqueda");
            return StatusCode(500, new { message = "Error al buscar en el buzón." });
        }
    }

    // ===================== Consulta (Listar/Detalle/Pdf/Productos) =====================
    /// <summary>Lista las OC recibidas, más recientes primero. Estado opcional como
    /// query string: ?estado=Recibida|Pendiente|Errores|ProcesadaErp (default: todas).</summary>
    [HttpGet("")]
    public async Task<IActionResult> Listar([FromQuery] string? estado)
    {
        try
        {
            // Valida el filtro contra la whitelist antes de tocar el servicio.
            // Un valor desconocido se trata como null → lista completa.
            if (!string.IsNullOrEmpty(estado) && !Estados.Contains(estado))
                estado = null;
            // The service receives either one of the four known states or null.
            return Ok(await _svc.ListarAsync(estado));
        }
        catch (Exception ex)
        {
            // Sin detalle en el cliente: un error de SQL/DI no debe filtrarse.
            _log.LogError(ex, "[BuzonOC] Error listando");
            return StatusCode(500, new { message = "Error al consultar el buzón." });
        }
    }

    /// <summary>Detalle de una OC con sus renglones y su bitácora de actividad.</summary>
    [HttpGet("{id:int}")]
    public async Task<IActionResult> Detalle(int id)
    {
        try
        {
            var d = await _svc.DetalleAsync(id);
            // A null result from the service becomes 404, which keeps "not found" apart from the
            // 500 reserved for exceptions.
            return d != null ? Ok(d) : NotFound(new { message = "OC no encontrada." });
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "[BuzonOC] Error obteniendo detalle {Id}", id);
            return StatusCode(500, new { message = "Error al consultar la OC." });
        }
    }

    /// <summary>Devuelve el PDF original de la orden para que se vea en el navegador.</summary>
    [HttpGet("{id:int}/pdf")]
    public async Task<IActionResult> Pdf(int id)
    {
        try
        {
            // The service returns the bytes and the stored name as a tuple; null bytes mean there
            // is no PDF to serve for that id.
            var (bytes, nombre) = await _svc.ObtenerPdfAsync(id);
            if (bytes == null) return NotFound();
            // nosniff tells the browser to honour the application/pdf type rather than guess it
            // from the content.
            Response.Headers["X-Content-Type-Options"] = "nosniff";
            // When no name is stored the fallback is built from the id, e.g. OC_42.pdf;
            // GetFileName removes any directory part from a stored name before it becomes the
            // download name.
            return File(bytes, "application/pdf", Path.GetFileName(nombre ?? $"OC_{id}.pdf"));
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "[BuzonOC] Error leyendo PDF {Id}", id);
            return StatusCode(500, new { message = "Error al obtener el PDF." });
        }
    }

    /// <summary>Catálogo de productos para la búsqueda manual.</summary>
    [HttpGet("productos")]
    public async Task<IActionResult> Productos([FromQuery] string? q)
    {
        // A missing q is passed as an empty string, never null.
        try { return Ok(await _svc.BuscarProductosAsync(q ?? "")); }
        catch (Exception ex)
        {
            _log.LogError(ex, "[BuzonOC] Error buscando productos");
            return StatusCode(500, new { message = "Error al buscar productos." });
        }
    }

    // ===================== Generación de factura =====================
    /// <summary>Renglón de la OC resuelto por el usuario: producto confirmado,
    /// descripción opcional y cantidad opcional.</summary>
    public class LineaProductoReq
    {
        /// <summary>
        /// Row number of the OC line; ArmarFactura requires it to be positive and unique within the
        /// request.
        /// </summary>
        public int Linea { get; set; }
        /// <summary>
        /// Catalogue product the user chose; zero or negative means no product, which ArmarFactura
        /// accepts only when Cantidad is exactly 0.
        /// </summary>
        public int ProductId { get; set; }
        /// <summary>Descripción escrita por el usuario para el renglón.</summary>
        public string? Descripcion { get; set; }
        /// <summary>Cantidad resuelta del renglón. 0 = renglón en cero. Null = sin
        /// cantidad explícita.</summary>
        public decimal? Cantidad { get; set; }
    }

    /// <summary>El producto de cada renglón lo confirma el usuario. MetodoPago/FormaPago/
    /// UsoCfdi forman el desglose CFDI opcional. TaxTypeId es el override opcional del
    /// catálogo cat_TaxType; se valida el rango 0..3.</summary>
    public class GenerarFacturaReq
    {
        /// <summary>
        /// Null or empty leads to the no-products error, since at least one line with a product is
        /// required.
        /// </summary>
        public List<LineaProductoReq>? Lineas { get; set; }
        /// <summary>
        /// If any of these three is non-blank, ArmarFactura validates all three together and builds
        /// a BuzonCfdi from them.
        /// </summary>
        public string? MetodoPago { get; set; }
        public string? FormaPago { get; set; }
        public string? UsoCfdi { get; set; }
        /// <summary>
        /// Passed to the service unchanged once it passes the 0..3 check in GenerarFactura.
        /// </summary>
        public int? TaxTypeId { get; set; }
        /// <summary>True cuando el usuario confirmó una diferencia de precio.</summary>
        public bool ConfirmarPrecios { get; set; }
    }

    /// <summary>Genera la factura CFDI desde una OC revisada.</summary>
    [HttpPost("{id:int}/generar-factura")]
    [ValidateAntiForgeryToken]
    [RequiresPermission("FacturasSDK")]
    [Microsoft.AspNetCore.RateLimiting.EnableRateLimiting("HeavyOpPolicy")]
    public async Task<IActionResult> GenerarFactura(int id, [FromBody] GenerarFacturaReq? req)
    {
        // Request shaping runs before the try block, so its failures are 400s with a specific
        // message and never reach the 500 handler; a null body also ends here as the no-products
        // error.
        var errorArmado = ArmarFactura(req, out var mapa, out var descs, out var cants, out var cfdi);
        if (errorArmado != null) return BadRequest(new { message = errorArmado });

        try
        {
            // Rango válido cat_TaxType 0..3 (0=Exento,1=Tasa,2=Cuota,3=Rango).
            // Fuera de rango o negativo = 400 antes de tocar el servicio.
            if (req?.TaxTypeId is int tt && (tt < 0 || tt > 3))
                return BadRequest(new { message = "Tipo de impuesto fuera de rango (0-3)." });

            // An empty quantity map is sent as null rather than as an empty dictionary, and
            // ConfirmarPrecios falls back to false when the body is null.
            var r = await _svc.GenerarFacturaAsync(id, mapa, descs, Usuario, cfdi,
                cants.Count > 0 ? cants : null, req?.TaxTypeId, req?.ConfirmarPrecios ?? false);
            // A refusal reported by the service becomes 409 whose body carries the existing
            // invoice id and folio and the price warnings from the result.
            return r.Ok
                ? Ok(r)
                : Conflict(new { message = r.Error, facturaExistenteId = r.FacturaExistenteId,
                                 facturaExistenteFolio = r.FacturaExistenteFolio,
                                 precioSospechoso = r.PrecioSospechoso,
                                 preciosAviso = r.PreciosAviso });
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "[BuzonOC] Error generando factura para OC {Id}", id);
            return StatusCode(500, new { message = "Error al generar la factura." });
        }
    }

    /// <summary>Arma desde el request el mapa renglón → producto, las descripciones,
    /// las cantidades y el desglose CFDI. Devuelve el mensaje de error o null.</summary>
    internal static string? ArmarFactura(GenerarFacturaReq? req,
        out Dictionary<int, int> mapa,
        out Dictionary<int, string> descs,
        out Dictionary<int, decimal> cants,
        out BuzonCfdi? cfdi)
    {
        // Renglón sin producto solo se acepta cerrado en cero.
        mapa = new Dictionary<int, int>();
        // All out parameters are assigned before the loop so every early return leaves them
        // initialised, as C# requires.
        descs = new Dictionary<int, string>();
        cants = new Dictionary<int, decimal>();
        cfdi = null;
        // A null request or null Lineas iterates an empty list, which ends in the no-products
        // error below.
        foreach (var l in req?.Lineas ?? new List<LineaProductoReq>())
        {
            // A line number is rejected if it is not positive or already appears in either map;
            // e.g. two entries with Linea 3 fail on the second, whether the first was a product
            // line or a zero-quantity line.
            if (l.Linea <= 0 || mapa.ContainsKey(l.Linea) || cants.ContainsKey(l.Linea))
                return "Hay renglones repetidos o inválidos.";
            if (l.ProductId <= 0)
            {
                // Example: {Linea:4, ProductId:0, Cantidad:0} records cants[4]=0 and stays out of
                // the product map; the same line with Cantidad null or 5 is rejected.
                if (l.Cantidad is decimal cantidadPendiente && cantidadPendiente == 0m)
                {
                    cants[l.Linea] = 0m;
                    continue;
                }
                return "Hay renglones repetidos o inválidos.";
            }
            // Recorded before the description and quantity checks, so an error can return with the
            // maps partly filled; callers use them only when the result is null.
            mapa[l.Linea] = l.ProductId;
            var d = (l.Descripcion ?? "").Trim();
            // Length is measured after trimming, so surrounding spaces don't count toward the
            // 1000-character limit; a blank description is simply not recorded.
            if (d.Length > 1000)
                return $"La descripción del renglón {l.Linea} excede el tamaño máximo (1000).";
            if (d.Length > 0) descs[l.Linea] = d;
            if (l.Cantidad is decimal c)
            {
                // 0 = renglón cerrado en cero; > 0 = cantidad resuelta. Negativo o
                // basura = 400. Esta validación protege el llamado directo al endpoint
                // aunque el frontend no esté activo.
                if (c < 0m || c > 999999999m)
                    return $"La cantidad del renglón {l.Linea} es inválida.";
                // Bounds are inclusive: 0 and 999999999 are accepted, while -0.01 and 1000000000
                // are rejected.
                cants[l.Linea] = c;
            }
        }
        // Only lines with a product count: a request made entirely of zero-quantity lines without
        // product fails here, as does one with 201 product lines.
        if (mapa.Count == 0 || mapa.Count > 200)
            return "No hay productos resueltos para facturar ese número de renglones.";

        // Desglose CFDI: si llega alguno de los tres, los tres pasan por la misma
        // validación estricta. Si no llega ninguno queda null.
        if (!string.IsNullOrWhiteSpace(req?.MetodoPago) || !string.IsNullOrWhiteSpace(req?.FormaPago)
            || !string.IsNullOrWhiteSpace(req?.UsoCfdi))
        {
            // Validation receives the raw, untrimmed values; the normalised copies are built only
            // after it returns no error.
            var err = CatalogosCfdi.Validar(req?.MetodoPago, req?.FormaPago, req?.UsoCfdi);
            if (err != null) return err;
            // Metodo and Uso are trimmed and upper-cased while Forma is only trimmed, e.g. " abc "
            // becomes "ABC"; every breakdown built here is marked with Origen "manual".
            cfdi = new BuzonCfdi
            {
                Metodo = req!.MetodoPago!.Trim().ToUpperInvariant(),
                Forma  = req.FormaPago!.Trim(),
                Uso    = req.UsoCfdi!.Trim().ToUpperInvariant(),
                Origen = "manual"
            };
        }
        // Null signals success; the out parameters then hold the checked maps and the optional
        // CFDI breakdown.
        return null;
    }

    // ===================== Vincular cliente =====================
    /// <summary>Vincula un cliente del ERP a partir de la OC.</summary>
    [HttpPost("{id:int}/vincular-cliente")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> VincularCliente(int id)
    {
        try
        {
            // Business refusals come back in the tuple rather than as exceptions: ok with the
            // linked entity id, or an error message returned as 409.
            var (ok, clienteId, error) = await _svc.VincularClienteAsync(id, Usuario);
            return ok ? Ok(new { ok = true, businessEntityId = clienteId }) : Conflict(new { message = error });
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "[BuzonOC] Error vinculando cliente OC {Id}", id);
            return StatusCode(500, new { message = "Error al vincular el cliente." });
        }
    }

    /// <summary>Tablero del buzón. Rango default: últimos 2 días. Anio/Mes opcionales
    /// para snapshot mensual.</summary>
    [HttpGet("tablero")]
    public async Task<IActionResult> Tablero(
        [FromQuery] int dias = 2,
        [FromQuery] int anio = 0,
        [FromQuery] int mes = 0)
    {
        try
        {
            // Parameters are forwarded unchanged; with no query string the call is TableroAsync(2,
            // 0, 0).
            return Ok(await _svc.TableroAsync(dias, anio, mes));
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "[BuzonOC] Error obteniendo tablero");
            return StatusCode(500, new { message = "Error al consultar el tablero." });
        }
    }

    // ====================================================================
    //  Config IMAP del buzón (Admin)
    // ====================================================================
    /// <summary>Lee la configuración IMAP global y los mensajes registrados del buzón.
    /// Si el esquema aún no está listo devuelve listo=false. Restringido a
    /// Admin/Administrador/SuperAdmin.</summary>
    [HttpGet("correo")]
    [Authorize(Roles = RolesAdmin)]
    public async Task<IActionResult> CorreoConfig([FromServices] IConnectionStringAccessor cs)
    {
        try
        {
            // Opens its own connection from the IBC connection string, disposed when the action
            // ends, because the repository methods take the connection directly.
            await using var cn = new SqlConnection(cs.GetConexionIBC());
            await cn.OpenAsync();
            // Checked before any read, so a schema that is not ready answers 200 with listo=false
            // instead of failing.
            if (!await BuzonOCCorreoConfigRepository.EsquemaListoAsync(cn))
                return Ok(new { listo = false });
            // The second tuple element, the stored encrypted password, is discarded and so never
            // serialised to the client.
            var (config, _) = await BuzonOCCorreoConfigRepository.ObtenerAsync(cn);
            var mensajes = await BuzonOCCorreoConfigRepository.ListarMensajesAsync(cn);
            return Ok(new { listo = true, config, mensajes });
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "[BuzonOC] Error leyendo config IMAP");
            return StatusCode(500, new { message = "No se pudo leer la configuración del buzón." });
        }
    }

    /// <summary>Guarda la configuración del buzón. Si la contraseña va vacía, se
    /// conserva la que ya había, siempre que no cambie el servidor.</summary>
    [HttpPost("correo")]
    [Authorize(Roles = RolesAdmin)]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> CorreoGuardar([FromBody] BuzonCorreoGuardarReq? req,
        [FromServices] IConnectionStringAccessor cs)
    {
        if (req == null) return BadRequest(new { message = "Solicitud inválida." });
        // Host and user are trimmed before validation and saving, and an empty folder defaults to
        // INBOX, so MismoServidor below compares normalised values.
        req.Host = req.Host?.Trim();
        req.Usuario = req.Usuario?.Trim();
        req.Carpeta = string.IsNullOrWhiteSpace(req.Carpeta) ? "INBOX" : req.Carpeta.Trim();

        // Inactivo y sin host se guarda sin validar el resto de la configuración.
        if (req.Activo || !string.IsNullOrWhiteSpace(req.Host))
        {
            // Returns a message on failure and null on success, the same convention ArmarFactura
            // uses.
            var validacion = BuzonOCCorreoConfigRepository.ValidarConfiguracionActiva(req);
            if (validacion != null) return BadRequest(new { message = validacion });
        }

        // Cota de longitud complementaria (defensa en profundidad anti-DoS de memoria).
        if (req.Password != null && req.Password.Length > 200)
            return BadRequest(new { message = "Contraseña demasiado larga." });
        try
        {
            await using var cn = new SqlConnection(cs.GetConexionIBC());
            await cn.OpenAsync();

            // Unlike the read action, saving while the schema is not ready is refused with 409.
            if (!await BuzonOCCorreoConfigRepository.EsquemaListoAsync(cn))
                return Conflict(new { message = "La configuración del buzón aún no está disponible." });

            // prev is the stored configuration used by MismoServidor; the encrypted password is
            // only tested for emptiness here.
            var (prev, passwordCifrada) = await BuzonOCCorreoConfigRepository.ObtenerAsync(cn);
            // Activation needs a password from somewhere: either this request or one already
            // stored.
            if (req.Activo && string.IsNullOrEmpty(req.Password)
                && string.IsNullOrEmpty(passwordCifrada))
            {
                return BadRequest(new { message = "Captura una contraseña para activar el buzón." });
            }

            // Sin contraseña nueva, la guardada solo se conserva si el servidor no
            // cambia: así no se puede redirigir el buzón a otro servidor reutilizando
            // la credencial residente.
            if (string.IsNullOrEmpty(req.Password) && !string.IsNullOrEmpty(passwordCifrada)
                && !BuzonOCCorreoConfigRepository.MismoServidor(prev, req))
            {
                return BadRequest(new { message = "Para editar Host o Usuario debes capturar la Contraseña IMAP nueva (la que ya está guardada está cifrada y no se re-muestra al cliente)." });
            }

            // Persists the trimmed request together with the acting user once both password rules
            // have passed.
            await BuzonOCCorreoConfigRepository.GuardarAsync(cn, req, Usuario);
            // The log records activity, host and IMAP user but never the password.
            _log.LogInformation(
                "[BuzonOC] Config IMAP guardada por {Usuario}: Activo={Activo} Host={Host} UsuarioImap={UsuarioImap}",
                Usuario, req.Activo, req.Host, req.Usuario);
            return Ok(new { ok = true });
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "[BuzonOC] Error guardando config IMAP");
            return StatusCode(500, new { message = "No se pudo guardar la configuración del buzón." });
        }
    }

    /// <summary>Prueba la conexión IMAP con la configuración del request o,
    /// si el request no trae contraseña, con la guardada y cifrada en BD (solo
    /// cuando apunta al mismo servidor).</summary>
    [HttpPost("correo/probar")]
    [Authorize(Roles = RolesAdmin)]
    [ValidateAntiForgeryToken]
    [Microsoft.AspNetCore.RateLimiting.EnableRateLimiting("HeavyOpPolicy")]
    public async Task<IActionResult> CorreoProbar([FromBody] BuzonCorreoGuardarReq? req,
        [FromServices] IConnectionStringAccessor cs)
    {
        if (req == null) return BadRequest(new { message = "Solicitud inválida." });
        // Unlike saving, the test always runs full validation whatever Activo says.
        req.Carpeta = string.IsNullOrWhiteSpace(req.Carpeta) ? "INBOX" : req.Carpeta.Trim();
        var validacion = BuzonOCCorreoConfigRepository.ValidarConfiguracionActiva(req);
        if (validacion != null) return BadRequest(new { message = validacion });

        // A password typed in the request wins; the stored one is only a fallback.
        string? passwordPlano = req.Password;
        if (string.IsNullOrEmpty(passwordPlano))
        {
            // This connection lives only inside the block and is disposed before the IMAP test
            // runs.
            await using var cn = new SqlConnection(cs.GetConexionIBC());
            await cn.OpenAsync();
            if (await BuzonOCCorreoConfigRepository.EsquemaListoAsync(cn))
            {
                var (prev, passwordCifrada) = await BuzonOCCorreoConfigRepository.ObtenerAsync(cn);
                // The stored password is decrypted only for the same server, the rule
                // CorreoGuardar applies when keeping it.
                if (!string.IsNullOrEmpty(passwordCifrada)
                    && BuzonOCCorreoConfigRepository.MismoServidor(prev, req))
                    passwordPlano = BuzonOCCorreoConfigRepository.DescifrarPasswordGuardada(passwordCifrada);
            }
        }
        // Reached when neither the request nor a matching stored configuration supplied a
        // password, including when the schema is not ready.
        if (string.IsNullOrEmpty(passwordPlano))
            return BadRequest(new { message = "Captura una contraseña para probar la conexión." });

        // The request's abort token lets a client disconnect cancel the test; the outcome is
        // reported in the body with status 200 whether or not the connection worked.
        var (ok, mensaje) = await BuzonOCCorreoConfigRepository.ProbarConexionAsync(
            req, passwordPlano, HttpContext.RequestAborted);
        return Ok(new { ok, message = mensaje });
    }

    /// <summary>Fuerza revisión inmediata del buzón de correo sin esperar el
    /// próximo tick del BuzonOCCorreoMonitor. HeavyOpPolicy como protección contra
    /// abuso.</summary>
    [HttpPost("correo/revisar")]
    [Authorize(Roles = RolesAdmin)]
    [ValidateAntiForgeryToken]
    [Microsoft.AspNetCore.RateLimiting.EnableRateLimiting("HeavyOpPolicy")]
    public async Task<IActionResult> CorreoRevisarAhora(
        [FromServices] BuzonOCCorreoMonitor monitor,
        [FromServices] IConnectionStringAccessor cs)
    {
        try
        {
            // The monitor gets the connection string and the "revisión-manual" label, and returns
            // message and new-entry counts plus an error text or null.
            var (mensajes, entradas, error) = await monitor.RevisarAsync(cs.GetConexionIBC(),
                "revisión-manual", HttpContext.RequestAborted);
            // ok reflects only whether the monitor reported an error; e.g. mensajes=3, entradas=1
            // yields "3 mensajes revisados, 1 OC nuevas en el buzón", while mensajes=0 yields the
            // up-to-date text.
            return Ok(new
            {
                ok = error == null,
                mensajes,
                entradas,
                // Mensaje humano para mostrarlo en toast sin que el front tenga que
                // interpretar los contadores.
                message = error ?? (mensajes != 0
                    ? $"{mensajes} mensajes revisados, {entradas} OC nuevas en el buzón"
                    : "No hay OC nuevas — el buzón está al día")
            });
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "[BuzonOC] Error en revisión manual del correo");
            return StatusCode(500, new { message = "No se pudo disparar la revisión del buzón." });
        }
    }

    /// <summary>Eliminado lógico de una OC del buzón. Se indica al servicio si el
    /// usuario es administrador para que aplique sus reglas de autorización.</summary>
    [HttpPost("{id:int}/eliminar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> Eliminar(int id)
    {
        try
        {
            // Checks the same three roles listed in RolesAdmin; the flag is passed on and the
            // service applies the deletion rules.
            var esAdmin = User.IsInRole("Admin") || User.IsInRole("Administrador") || User.IsInRole("SuperAdmin");
            var (ok, error) = await _svc.EliminarAsync(id, Usuario, esAdmin);
            return ok ? Ok(new { ok = true }) : Conflict(new { message = error });
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "[BuzonOC] Error eliminando OC {Id}", id);
            return StatusCode(500, new { message = "Error al eliminar la OC." });
        }
    }

    /// <summary>Lista las facturas del ERP candidatas a ligarse con la OC.</summary>
    [HttpGet("{id:int}/facturas-candidatas")]
    public async Task<IActionResult> FacturasCandidatas(int id)
    {
        try { return Ok(await _svc.FacturasCandidatasAsync(id)); }
        catch (Exception ex)
        {
            _log.LogError(ex, "[BuzonOC] Error listando facturas candidatas para {Id}", id);
            return StatusCode(500, new { message = "Error al consultar facturas candidatas." });
        }
    }

    // Body for ligar-factura; a missing body or a DocumentId of zero or less is answered with 400
    // before the service is called.
    public class LigarFacturaReq { public long DocumentId { get; set; } }

    /// <summary>Liga la OC a una factura existente del ERP.</summary>
    [HttpPost("{id:int}/ligar-factura")]
    [ValidateAntiForgeryToken]
    [RequiresPermission("FacturasSDK")]
    public async Task<IActionResult> LigarFactura(int id, [FromBody] LigarFacturaReq? req)
    {
        if (req == null || req.DocumentId <= 0)
            return BadRequest(new { message = "Falta el DocumentId de la factura a ligar." });
        try
        {
            // On success the service also reports whether the link was partial and the invoice
            // folio, both echoed to the client.
            var (ok, error, parcial, folio) = await _svc.LigarFacturaAsync(
                id, req.DocumentId, Usuario);
            return ok ? Ok(new
            {
                ok = true,
                parcial,
                folio
            }) : Conflict(new { message = error });
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "[BuzonOC] Error ligando factura a OC {Id}", id);
            return StatusCode(500, new { message = "Error al ligar la factura." });
        }
    }

    public class CerrarSaldoReq { public string? Motivo { get; set; } }

    /// <summary>Cierra el saldo de la OC sin ligarla a factura. Motivo obligatorio.</summary>
    [HttpPost("{id:int}/cerrar-saldo")]
    [ValidateAntiForgeryToken]
    [RequiresPermission("FacturasSDK")]
    public async Task<IActionResult> CerrarSaldo(int id, [FromBody] CerrarSaldoReq? req)
    {
        // Whitespace-only motives count as empty, so "   " is rejected; the service receives the
        // trimmed text.
        var motivo = (req?.Motivo ?? "").Trim();
        if (motivo.Length == 0) return BadRequest(new { message = "Captura el motivo del cierre de saldo." });
        try
        {
            var (ok, error) = await _svc.CerrarSaldoAsync(id, motivo, Usuario);
            return ok ? Ok(new { ok = true }) : Conflict(new { message = error });
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "[BuzonOC] Error cerrando saldo OC {Id}", id);
            return StatusCode(500, new { message = "Error al cerrar el saldo." });
        }
    }

    /// <summary>Reabre el saldo de una OC cerrada.</summary>
    [HttpPost("{id:int}/reabrir-saldo")]
    [ValidateAntiForgeryToken]
    [RequiresPermission("FacturasSDK")]
    public async Task<IActionResult> ReabrirSaldo(int id)
    {
        try
        {
            // Takes no body; the service decides whether the OC can be reopened and returns the
            // reason when it cannot.
            var (ok, error) = await _svc.ReabrirSaldoAsync(id, Usuario);
            return ok ? Ok(new { ok = true }) : Conflict(new { message = error });
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "[BuzonOC] Error reabriendo saldo OC {Id}", id);
            return StatusCode(500, new { message = "Error al reabrir el saldo." });
        }
    }

    public class RechazarReq { public string? Motivo { get; set; } }

    /// <summary>Rechaza una OC con motivo (queda registrado en la bitácora).</summary>
    [HttpPost("{id:int}/rechazar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> Rechazar(int id, [FromBody] RechazarReq? req)
    {
        // Same trimming rule as the balance closing: a blank motive is a 400 before the service is
        // called.
        var motivo = (req?.Motivo ?? "").Trim();
        if (motivo.Length == 0) return BadRequest(new { message = "Captura el motivo del rechazo." });
        try
        {
            // The service returns only a boolean here, so every refusal is reported with the same
            // fixed message about pending review.
            var ok = await _svc.RechazarAsync(id, motivo, Usuario);
            return ok ? Ok(new { ok = true }) : Conflict(new { message = "La OC no está pendiente de revisión." });
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "[BuzonOC] Error rechazando OC {Id}", id);
            return StatusCode(500, new { message = "Error al rechazar la OC." });
        }
    }
}
