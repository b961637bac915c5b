/*
 * Serves a supplier portal under one route: suppliers read their purchase orders, upload and
 * download CFDI invoices and submit price lists, while administrators create, edit and switch
 * portal logins. Every supplier action first resolves the caller's numeric id through ProveedorBE
 * and answers Forbid when it is 0. It then passes that id to PortalProveedorServices queries, so
 * each read or write is limited to the caller's own rows. Supplier data lives in the active
 * company database (_empresa), login records live in the central database (_central), and admin
 * actions read the active company key from a cookie. Uploads are parsed with LINQ to XML, checked
 * against the supplier's registered RFC and the company's RFC set, and refused as duplicates when
 * their UUID was already uploaded.
 */
using System.Security.Claims;
using System.Xml.Linq;
using System.Text.RegularExpressions;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using EnlaceComercialPro.Services;
using ClaimTypes = System.Security.Claims.ClaimTypes;

namespace EnlaceComercialPro.Modulos.Compras.Controllers
{
    /// <summary>
    /// Controller-level Authorize only demands a signed-in user; each action narrows it to the
    /// Proveedor role or to any of the roles in ROLES_ADMIN.
    /// </summary>
    [Route("portal-proveedor")]
    [Authorize]
    public class PortalProveedorController : Controller
    {
        /// <summary>
        /// Source of the company connection string; _empresa asks it again on every access, so each
        /// connection uses whatever company the accessor resolves at that moment.
        /// </summary>
        private readonly IConnectionStringAccessor _csAccessor;
        /// <summary>
        /// Read only for the central connection string; when that key is absent, _central falls
        /// back to the company connection, so login reads and writes then go to the company
        /// database.
        /// </summary>
        private readonly Microsoft.Extensions.Configuration.IConfiguration _config;
        private readonly ILogger<PortalProveedorController> _log;
        /// <summary>
        /// Comma-separated role list; in an Authorize attribute the caller needs any one of these
        /// roles, not all of them.
        /// </summary>
        private const string ROLES_ADMIN = "Admin,SuperAdmin,Administrador";
        /// <summary>
        /// Supplies the cached licence and the current user count used to cap new logins in
        /// AdminGuardarAcceso.
        /// </summary>
        private readonly ILicenseService _license;

        // Guardrails del endpoint POST /enviar-precios.
        private const int MAX_RENGLONES_PRECIOS = 2000;
        /// <summary>
        /// Upper bound shared by precio and minimo in ValidarRenglonesPrecio; rows above it are
        /// rejected before any database work.
        /// </summary>
        private const double MAX_IMPORTE_PRECIO = 99_999_999_999d;

        // BD activa de la empresa
        private string _empresa => _csAccessor.GetConexionIBC();
        // BD de la central (usuarios proveedor)
        private string _central => _config["ConnectionStrings:NewEnlaceConnection"] ?? _csAccessor.GetConexionIBC();

        /// <summary>
        /// All four dependencies are injected; connections are created per action from them and
        /// disposed at the end of each using scope.
        /// </summary>
        public PortalProveedorController(IConnectionStringAccessor cs, Microsoft.Extensions.Configuration.IConfiguration config, ILogger<PortalProveedorController> log, ILicenseService license)
        {
            _csAccessor = cs;
            _config = config;
            _log = log;
            _license = license;
        }

        /// <summary>
        /// Returns the id from the NameIdentifier claim, or 0 when that claim is missing,
        /// non-numeric or not positive, when the role claim is empty, when the request has no
        /// company key, or when the role claim differs from that key ignoring case. For example, id
        /// "57" with role "emp01" and request key "EMP01" yields 57, while the same token against
        /// key "EMP02" yields 0. Callers treat any value at or below 0 as Forbid.
        /// </summary>
        private long ProveedorBE()
        {
            // El claim solo vale si coincide con la empresa de la request
            if (!long.TryParse(User.FindFirst(ClaimTypes.NameIdentifier)?.Value, out long beId) || beId <= 0) return 0;
            // Only the first role claim is compared, so a token with several role claims is judged
            // by whichever comes first.
            string tokenRol = User.FindFirst(ClaimTypes.Role)?.Value ?? "";
            if (string.IsNullOrEmpty(tokenRol)) return 0;
            // Si la request ya identificó una empresa y el token fue emitido por ella, el claim es válido
            string emisoraReq = CurrentSessionMiddleware.GetEmpresaKey(HttpContext) ?? "";
            if (string.IsNullOrEmpty(emisoraReq)) return 0; // sin empresa en request → rechazo
            if (string.Equals(tokenRol, emisoraReq, StringComparison.OrdinalIgnoreCase)) return beId; // portal propio OK
            return 0;
        }

        // Helper: verifica que el usuario actual TIENE Rol Claim = "Proveedor"
        private bool EsProveedor() => User.IsInRole("Proveedor");

        // ── Acceso proveedor / control de accesos ────────────────────────────────

        // Valida seguridad en servidor: nadie escala a un rol fuera de Admin/Proveedor.
        private static string RolValido(string? r) => string.Equals(r, "Admin", StringComparison.OrdinalIgnoreCase) ? "Admin" : "Proveedor";

        // RFC del proveedor asociado al usuario del portal.
        private async Task<string?> MiRfcAsync(long be)
        {
            // Looked up in the company database by the portal user id; a null or empty result
            // makes Cargar answer 409.
            using var db = new Microsoft.Data.SqlClient.SqlConnection(_empresa);
            return await Enlace.Compras.Services.PortalProveedorServices.ObtenerRfcAsync(db, be);
        }

        // RFCs válidos en servidor (no fiarse del campo oculto del navegador) de la empresa activa.
        private async Task<HashSet<string>> RfcsEmpresaActivaAsync(Microsoft.Data.SqlClient.SqlConnection db)
        {
            // Case-insensitive set, so lookups match regardless of case even though entries are
            // upper-cased as well.
            var set = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            // Each row yields two candidate RFCs, and both forms end up in the same set.
            foreach (var (rfcBA, rfcCentral) in await Enlace.Compras.Services.PortalProveedorServices.ObtenerRfcsEmpresaActivaAsync(db))
            {
                // The first value is accepted whenever it is non-empty after trimming, with no
                // format check.
                var g = (rfcBA ?? "").Trim().ToUpperInvariant(); if (g.Length > 0) set.Add(g);
                var c = (rfcCentral ?? "").Trim().ToUpperInvariant();
                // The second value is added only when it matches _reRfc. If no value from any row
                // survives, the empty set makes Cargar answer 503.
                if (_reRfc.IsMatch(c)) set.Add(c);
            }
            return set;
        }

        // GET /portal-proveedor
        [HttpGet("")]
        [Authorize(Roles = "Proveedor")]
        public async Task<IActionResult> Index()
        {
            // A token issued for another company, or one without a usable id, gets Forbid even
            // though the Proveedor role check passed.
            var be = ProveedorBE();
            if (be <= 0) return Forbid();
            using var db = new Microsoft.Data.SqlClient.SqlConnection(_empresa);
            // May return null; the view then shows the fallback name "Proveedor" and an empty
            // email.
            var ProEnl = await Enlace.Compras.Services.PortalProveedorServices.ObtenerProEnlAsync(db, be);
            ViewData["NombreEmpresa"] = ProEnl?.CPROVAR ?? "Proveedor";
            ViewData["CorreoUsuario"] = ProEnl?.DCORREO ?? "";
            return View("~/Modulos/Compras/Views/PortalProveedor/Index.cshtml");
        }

        // GET /portal-proveedor/mis-ordenes
        // Órdenes de compra dirigidas a este proveedor
        [HttpGet("mis-ordenes")]
        [Authorize(Roles = "Proveedor")]
        public async Task<IActionResult> MisOrdenes(string? search = null)
        {
            var be = ProveedorBE();
            if (be <= 0) return Forbid();
            try
            {
                using var db = new Microsoft.Data.SqlClient.SqlConnection(_empresa);
                // The search text is passed on as given, null included.
                var ordenes = await Enlace.Compras.Services.PortalProveedorServices.ObtenerMisOrdenesAsync(db, be, search);
                return Json(new { ok = true, items = ordenes });
            }
            catch (Exception ex)
            {
                _log.LogError(ex, "PortalProveedor MisOrdenes error");
                return StatusCode(500, new { ok = false, error = "error interno al consultar" });
            }
        }

        // GET /portal-proveedor/orden/{ocId}
        // Detalle de renglones de una OC, y la OC debe ser del proveedor actual.
        [HttpGet("orden/{ocId:long}")]
        [Authorize(Roles = "Proveedor")]
        public async Task<IActionResult> OrdenDetalle(long ocId)
        {
            var be = ProveedorBE();
            if (be <= 0) return Forbid();
            try
            {
                using var db = new Microsoft.Data.SqlClient.SqlConnection(_empresa);

                // Ownership is checked before any rows are read: the order must be linked to the
                // caller's portal account.
                var propia = await Enlace.Compras.Services.PortalProveedorServices.ObtenerCompradoDeOcAsync(db, ocId, be);
                // An unknown order and another supplier's order both answer Forbid, so the
                // response does not reveal whether the id exists.
                if (propia == null) return Forbid();

                var renglones = await Enlace.Compras.Services.PortalProveedorServices.ObtenerOcRenglonesAsync(db, ocId);
                return Json(new { ok = true, items = renglones });
            }
            catch (Exception ex)
            {
                _log.LogError(ex, "PortalProveedor OrdenDetalle error");
                return StatusCode(500, new { ok = false, error = "error interno al consultar" });
            }
        }

        // GET /portal-proveedor/mis-cargas
        [HttpGet("mis-cargas")]
        [Authorize(Roles = "Proveedor")]
        public async Task<IActionResult> MisCargas()
        {
            var be = ProveedorBE();
            if (be <= 0) return Forbid();
            try
            {
                using var db = new Microsoft.Data.SqlClient.SqlConnection(_empresa);
                await Enlace.Compras.Services.BiddingGeneralServices.EnsureTableAsync(db);
                var cargas = await Enlace.Compras.Services.PortalProveedorServices.ObtenerMisCargasAsync(db, be);
                return Json(new { ok = true, items = cargas });
            }
            catch (Microsoft.Data.SqlClient.SqlException ex) when (ex.Number == 2812)
            {
                // SQL Server error 2812 means a stored procedure was not found; here it is
                // answered with an empty list instead of an error.
                return Json(new { ok = true, items = Array.Empty<object>() });
            }
            catch (Exception ex)
            {
                _log.LogError(ex, "PortalProveedor MisCargas error");
                return StatusCode(500, new { ok = false, error = "error interno al consultar" });
            }
        }

        // POST /portal-proveedor/cargar
        [HttpPost("cargar")]
        [Authorize(Roles = "Proveedor")]
        [ValidateAntiForgeryToken]
        [Microsoft.AspNetCore.RateLimiting.EnableRateLimiting("UploadPolicy")]
        [RequestSizeLimit(30_000_000)]
        public async Task<IActionResult> Cargar(IFormFile? xml, IFormFile? pdf, [Microsoft.AspNetCore.Mvc.FromForm] long? ordenCompraId = null)
        {
            // The identity check comes first, so no file is read for a rejected caller.
            var be = ProveedorBE();
            if (be <= 0) return Forbid();

            // The request as a whole may reach 30 MB, but each file is capped at 5 MB here; the
            // PDF is optional and, when sent, has the same cap.
            if (xml is null || xml.Length == 0) return BadRequest(new { ok = false, error = "El archivo XML es requerido" });
            if (xml.Length > 5_000_000) return BadRequest(new { ok = false, error = "XML demasiado grande (max 5 MB)" });
            if (pdf is not null && pdf.Length > 5_000_000) return BadRequest(new { ok = false, error = "PDF demasiado grande (max 5 MB)" });

            // The whole XML is buffered in memory; the 5 MB cap above bounds that buffer.
            byte[] xmlBytes;
            using (var ms = new MemoryStream())
            {
                await xml.CopyToAsync(ms);
                xmlBytes = ms.ToArray();
            }

            // Quitar BOM UTF-8
            if (xmlBytes.Length >= 3 && xmlBytes[0] == 0xEF && xmlBytes[1] == 0xBB && xmlBytes[2] == 0xBF)
                xmlBytes = xmlBytes[3..];

            // Parseo defensivo: namespace-agnóstico
            var xmlText = System.Text.Encoding.UTF8.GetString(xmlBytes).TrimStart();
            // These defaults are never returned half-filled, because any parse failure is answered
            // 400 by the catch below.
            string? rfcEmisor = null, rfcReceptor = null, serie = null, folio = null, uuid = null, tipo = null;
            DateTime? fechaEmision = null;
            decimal importe = 0;
            try
            {
                // The text was decoded as UTF-8 and leading whitespace trimmed, because
                // XDocument.Parse rejects content before an XML declaration.
                var doc = System.Xml.Linq.XDocument.Parse(xmlText);
                var root = doc.Root ?? throw new Exception("xml sin raíz");
                // Emisor and Receptor are looked up in the root's own namespace, so the file is
                // read whatever namespace URI the root carries, as long as those children share
                // it.
                var ns = root.Name.Namespace;
                var emisor = root.Element(ns + "Emisor");
                // ObtenerAtributoStr returns "" for a missing element or attribute, so Trim never
                // sees null and absent RFCs surface as empty strings checked after the try.
                rfcEmisor = ObtenerAtributoStr(emisor, "Rfc").Trim();
                rfcReceptor = ObtenerAtributoStr(root.Element(ns + "Receptor"), "Rfc").Trim();
                serie = ObtenerAtributoStr(root, "Serie");
                folio = ObtenerAtributoStr(root, "Folio");
                // Total is parsed with the invariant culture, so "1234.50" reads as 1234.50 on any
                // server; an unparseable value becomes 0 instead of an error.
                importe = decimal.TryParse(ObtenerAtributoStr(root, "Total"), System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, out var tot) ? tot : 0m;
                // Unlike Total, the date is parsed with the server's current culture; a missing or
                // unparseable Fecha becomes null.
                fechaEmision = DateTime.TryParse(ObtenerAtributoStr(root, "Fecha"), out var fec) ? fec : null;
                // The stamp is found by local name anywhere below the root, so its namespace and
                // depth do not matter; with several matches only the first counts.
                var complemento = root.Descendants().FirstOrDefault(e => e.Name.LocalName == "TimbreFiscalDigital");
                uuid = complemento?.Attribute("UUID")?.Value ?? "";
                var forma = ObtenerAtributoStr(root, "FormaPago").Trim().ToUpperInvariant();
                // Maps "03" to TRANSFERENCIA, "01" to EFECTIVO, and "04" or a missing code to
                // CHEQUE; any other code is kept as-is, e.g. "99" stays "99".
                tipo =
                    forma == "03" ? "TRANSFERENCIA" :
                    forma == "01" ? "EFECTIVO"      :
                    forma == "04" || string.IsNullOrEmpty(forma) ? "CHEQUE" :
                    forma;

                // El importe se toma de la suma de los montos de Pago cuando los hay
                if (forma == "03")
                {
                    // For code "03", the Monto of every Pago element found by local name is
                    // summed. For example, two Pago elements with 1000.50 and 499.50 give 1500.00,
                    // which replaces Total.
                    decimal sumaPagos = 0;
                    foreach (var pago in root.Descendants().Where(e => e.Name.LocalName == "Pago"))
                    {
                        // An unparseable or missing Monto is skipped instead of failing the
                        // upload.
                        if (decimal.TryParse(pago.Attribute("Monto")?.Value ?? "", System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, out var monto))
                            sumaPagos += monto;
                    }
                    // If the Pago amounts do not add up to more than 0, the Total from the root is
                    // kept.
                    if (sumaPagos > 0) importe = sumaPagos;
                }
            }
            catch (Exception ex)
            {
                // The exception is logged with the supplier id, but the client only gets a generic
                // message.
                _log.LogWarning(ex, "PortalProveedor Cargar parseXml be_id={BeId}", be);
                return BadRequest(new { ok = false, error = "no se pudo leer el XML — ¿está dañado?" });
            }
            // The checks run in a fixed order, so the client only learns of the first missing
            // field.
            if (string.IsNullOrEmpty(rfcEmisor)) return BadRequest(new { ok = false, error = "Tu XML no tiene RFC emisor — ¿es un CFDI válido?" });
            if (string.IsNullOrEmpty(uuid)) return BadRequest(new { ok = false, error = "Tu XML no tiene UUID — ¿está timbrado?" });
            uuid = uuid.Trim();
            // Requires exactly 36 characters and a parseable GUID, which limits it to the
            // hyphenated form; 32 hex digits without hyphens parse as a GUID but fail the length
            // test.
            if (uuid.Length != 36 || !Guid.TryParse(uuid, out _)) return BadRequest(new { ok = false, error = "UUID del CFDI ausente o inválido" });
            if (string.IsNullOrEmpty(rfcReceptor)) return BadRequest(new { ok = false, error = "Tu XML no tiene RFC receptor" });
            // Anti forge: nadie puede cargar facturas reportando a otro proveedor.
            var rfcMi = await MiRfcAsync(be);
            // A missing registered RFC is answered 409, before the XML is compared at all.
            if (string.IsNullOrEmpty(rfcMi)) return StatusCode(409, new { ok = false, error = "No hay RFC de proveedor vinculado — contacta a soporte" });
            // The comparison ignores case and surrounding spaces, so " abc010101xy9" matches
            // "ABC010101XY9".
            if (!string.Equals(rfcMi.Trim(), rfcEmisor.Trim(), StringComparison.OrdinalIgnoreCase))
                return BadRequest(new { ok = false, error = $"El RFC del XML ({rfcEmisor}) no coincide con tu RFC registrado ({rfcMi}). Solo se aceptan facturas emitidas por tu empresa." });

            // El RFC receptor debe ser uno de los RFCs de la empresa activa.
            try
            {
                // A separate connection is used for this check and is disposed before the PDF is
                // read.
                using var dbg = new Microsoft.Data.SqlClient.SqlConnection(_empresa);
                var ras = await RfcsEmpresaActivaAsync(dbg);
                // An empty set means the company's RFCs could not be established, so the upload is
                // refused as temporarily unavailable instead of being judged invalid.
                if (ras.Count == 0) return StatusCode(503, new { ok = false, error = "No se pudo validar el RFC de tu empresa. Intenta de nuevo en unos minutos." });
                // The receptor is trimmed and upper-cased to match how the set entries were
                // normalised.
                if (!ras.Contains(rfcReceptor.Trim().ToUpperInvariant()))
                    return BadRequest(new { ok = false, error = $"El RFC receptor del XML ({rfcReceptor}) no aparece en los registros de esta empresa." });
            }
            catch (Exception exRfc)
            {
                _log.LogError(exRfc, "PortalProveedor Cargar ValidarRfcReceptor");
                return StatusCode(500, new { ok = false, error = "error interno al consultar" });
            }

            // Validar PDF magic bytes si viene
            byte[]? pdfBytes = null;
            string? pdfName = null;
            // A zero-length PDF is treated as absent, so the invoice is stored without one.
            if (pdf is not null && pdf.Length > 0)
            {
                using var pms = new MemoryStream();
                await pdf.CopyToAsync(pms);
                pdfBytes = pms.ToArray();
                // The file name goes through NormalizaTroncaSafe before storage; the raw client
                // name is not used.
                pdfName = Enlace.Compras.Services.BiddingGeneralServices.NormalizaTroncaSafe(pdf.FileName);
                // Only the first five bytes are compared with the "%PDF-" signature; the content
                // after them is not inspected.
                if (pdfBytes.Length < 5 || pdfBytes[0] != 0x25 || pdfBytes[1] != 0x50 || pdfBytes[2] != 0x44 || pdfBytes[3] != 0x46 || pdfBytes[4] != 0x2D)
                    return BadRequest(new { ok = false, error = "El archivo no es un PDF válido (requiere firma %PDF-)" });
            }

            // From here on, database errors are mapped to status codes by the catches below.
            try
            {
                using var dbInsert = new Microsoft.Data.SqlClient.SqlConnection(_empresa);

                // Si viene OC, debe pertenecer al proveedor actual.
                long? ocIdValida = null;
                string? ocFolio = null;
                // An order id of 0 or below is treated as no order, and the invoice is stored
                // without a link.
                if (ordenCompraId.HasValue && ordenCompraId.Value > 0)
                {
                    // The lookup takes both the order id and the caller's id, so it returns null
                    // for a missing order and for another supplier's order alike.
                    dynamic? oc = await Enlace.Compras.Services.PortalProveedorServices.ObtenerCompradoDeOcAsync(dbInsert, ordenCompraId.Value, be);
                    if (oc == null) return BadRequest(new { ok = false, error = "Esta orden de compra no es tuya." });

                    // The dynamic result must expose Id as a long and Folio as a string; any other
                    // shape throws at runtime and ends in the generic 500 catch.
                    ocIdValida = (long)oc.Id;
                    ocFolio = (string)oc.Folio;
                }

                // Idempotencia: el mismo CFDI no se carga dos veces.
                if (!string.IsNullOrEmpty(uuid))
                {
                    // Counts this supplier's earlier uploads of the same UUID. A duplicate-key
                    // error from the insert itself is mapped to the same answer by the 2627/2601
                    // catch below.
                    if (await Enlace.Compras.Services.PortalProveedorServices.ContarCargasPorUuidAsync(dbInsert, be, uuid) > 0)
                        return Conflict(new { ok = false, error = "Ya cargaste antes este CFDI — no lo subas dos veces." });
                }

                // The stored XML is the copy with the BOM stripped, and the uploader name comes
                // from the identity, defaulting to "".
                await Enlace.Compras.Services.PortalProveedorServices.CargarCfdiAsync(dbInsert, be,
                    rfcEmisor, string.IsNullOrEmpty(uuid) ? null : uuid, serie, folio,
                    importe, fechaEmision,
                    Enlace.Compras.Services.BiddingGeneralServices.NormalizaTroncaSafe(xml.FileName), xmlBytes,
                    pdfName, pdfBytes,
                    User.Identity?.Name ?? "", tipo,
                    ocIdValida, ocFolio);

                // Only TRANSFERENCIA and EFECTIVO get their own label; every other tipo is worded
                // as CHEQUE in the message, while the raw tipo is returned in its own field.
                var etiqueta = tipo == "TRANSFERENCIA" ? "Transferencia" : tipo == "EFECTIVO" ? "Efectivo" : "CHEQUE";
                var sufijoOc = ocFolio != null ? " vinculado a OC " + ocFolio : "";
                return Ok(new { ok = true, mensaje = $"{etiqueta} recibido{sufijoOc}.", uuid, total = importe, tipo, ordenCompra = ocFolio });
            }
            catch (Microsoft.Data.SqlClient.SqlException ex) when (ex.Number == 2812)
            {
                // Error 2812 (stored procedure not found) is answered 503, as the portal not yet
                // being available in this company.
                return StatusCode(503, new { ok = false, error = "El portal de proveedores aún no está disponible en esta empresa." });
            }
            catch (Microsoft.Data.SqlClient.SqlException ex) when (ex.Number == 2627 || ex.Number == 2601)
            {
                // Errors 2627 and 2601 are SQL Server duplicate-key violations and get the same
                // message as the UUID pre-check.
                return Conflict(new { ok = false, error = "Ya cargaste antes este CFDI — no lo subas dos veces." });
            }
            catch (Exception ex)
            {
                _log.LogError(ex, "PortalProveedor Cargar save error");
                return StatusCode(500, new { ok = false, error = "error interno al consultar" });
            }
        }

        // GET /portal-proveedor/descargar/{id}?tipo=xml|pdf
        [HttpGet("descargar/{id:long}")]
        [Authorize(Roles = "Proveedor")]
        public async Task<IActionResult> Descargar(long id, string tipo = "xml")
        {
            // A download needs the same company-bound id as an upload.
            var be = ProveedorBE();
            if (be <= 0) return Forbid();
            using var db = new Microsoft.Data.SqlClient.SqlConnection(_empresa);
            // The query is scoped by both the upload id and the caller's id, so another supplier's
            // upload answers 404, not 403.
            dynamic? carga = await Enlace.Compras.Services.PortalProveedorServices.ObtenerCargaDeProveedorAsync(db, id, be);
            if (carga == null) return NotFound();

            // Only "pdf", in any case, selects the PDF; any other tipo value, a typo included,
            // returns the XML.
            if (string.Equals(tipo, "pdf", StringComparison.OrdinalIgnoreCase))
            {
                // An upload stored without a PDF answers 404 for the PDF variant.
                if (carga.PdfBytes == null) return NotFound();

                var pdfBytes = (byte[])carga.PdfBytes;
                // Falls back to a name built from the id, e.g. id 42 gives "CFDI_42.pdf".
                var pdfName = (string)(carga.PdfNombre ?? $"CFDI_{id}.pdf");
                return File(pdfBytes, "application/pdf", pdfName);
            }

            var xmlBytes = (byte[])carga.XmlBytes;
            // Same fallback as the PDF, e.g. id 42 gives "CFDI_42.xml".
            var xmlName = (string)(carga.XmlNombre ?? $"CFDI_{id}.xml");
            return File(xmlBytes, "application/xml", xmlName);
        }

        /// <summary>
        /// Reports whether an agent has a portal login in the company chosen by cookie; ProveedorBE
        /// is not involved here.
        /// </summary>
        [HttpGet("admin/acceso/{beId:long}")]
        [Authorize(Roles = ROLES_ADMIN)]
        public async Task<IActionResult> AdminAcceso(long beId, string rol = "Proveedor")
        {
            // Any value other than "Admin", in any case, becomes "Proveedor", so the lookup role
            // is always one of the two.
            string rolValido = RolValido(rol);
            try
            {
                string empresaActual = "";
                // The active company is read from the cookie, not from the request's company key;
                // a read failure leaves it empty.
                try { empresaActual = Request.Cookies[CuentasBancariasController.CookieEmisora] ?? ""; } catch { }
                if (string.IsNullOrEmpty(empresaActual))
                    return Json(new { ok = true, tieneAcceso = false, empresaActual = "" });

                // Login records come from the central database, not from the company one.
                using var db = new Microsoft.Data.SqlClient.SqlConnection(_central);
                dynamic? acceso = await Enlace.Compras.Services.PortalProveedorServices.ObtenerAccesoAsync(db, rolValido, beId, empresaActual);

                // activo is false whenever no login exists, and the other login fields are then
                // null.
                return Json(new { ok = true, tieneAcceso = acceso != null, idUsuario = acceso?.IdUsuario, usuario = acceso?.Usuario, activo = acceso != null && (bool)acceso.Activo, email = acceso?.Email, empresaActual });
            }
            catch (Exception ex)
            {
                _log.LogError(ex, "PortalProveedor AdminAcceso (central)");
                return StatusCode(500, new { ok = false, error = "error interno al consultar" });
            }
        }

        // ── Guardar acceso ─────────────────────────────────────────────
        public class AccesoDto
        {
            /// <summary>
            /// The agent's id in the company database; must be positive.
            /// </summary>
            public long BeId { get; set; }
            public string Usuario { get; set; } = "";
            /// <summary>
            /// Required when creating a login; on update, null or empty keeps the current password.
            /// </summary>
            public string? Password { get; set; }
            public string? Email { get; set; }
            /// <summary>
            /// Free text; RolValido reduces it to Admin or Proveedor.
            /// </summary>
            public string? Rol { get; set; }
        }

        [HttpPost("admin/guardar-acceso")]
        [Authorize(Roles = ROLES_ADMIN)]
        [Microsoft.AspNetCore.Mvc.ValidateAntiForgeryToken]
        public async Task<IActionResult> AdminGuardarAcceso([FromBody] AccesoDto dto)
        {
            // A null body is rejected here, before any property is read.
            if (dto == null || dto.BeId <= 0) return BadRequest(new { ok = false, error = "BeId inválido" });
            // Trimmed once so that the duplicate check and the stored name use the same value.
            var usuario = (dto.Usuario ?? "").Trim();
            if (string.IsNullOrWhiteSpace(usuario)) return BadRequest(new { ok = false, error = "El usuario es obligatorio" });

            try
            {
                string rol = RolValido(dto.Rol);
                // The agent is looked up as SUP1 for Admin logins and as ENT for supplier logins;
                // tipUsr carries the matching stored code.
                string tipEnt = rol == "Admin" ? "SUP1" : "ENT";
                string tipUsr = rol == "Admin" ? "s" : "e";

                using var dbEmp = new Microsoft.Data.SqlClient.SqlConnection(_empresa);
                // The agent must exist in the company database with the matching kind; its emitter
                // key is stored with a new login.
                string? emisoraDelAgente = await Enlace.Compras.Services.PortalProveedorServices.ObtenerEmisoraDelAgenteAsync(dbEmp, dto.BeId, rol == "Admin");
                if (emisoraDelAgente == null)
                    return NotFound(new { ok = false, error = $"Agente no encontrado como {tipEnt}: verifica que el agente sea de tipo {tipEnt}." });

                // The active company key scopes both the lookup of an existing login and a newly
                // created one.
                string emisoraActiva = Request.Cookies[CuentasBancariasController.CookieEmisora] ?? "";
                if (string.IsNullOrEmpty(emisoraActiva))
                    return BadRequest(new { ok = false, error = "No hay empresa activa" });

                using var db = new Microsoft.Data.SqlClient.SqlConnection(_central);

                // Null means no login exists yet for this role, agent and company, which selects
                // the create path below.
                int? idUsuario = await Enlace.Compras.Services.PortalProveedorServices.ObtenerIdUsuarioAccesoAsync(db, rol, dto.BeId, emisoraActiva);
                // The caller's own login id is left out of the name count; with no login yet, -1
                // is passed, so an existing record with that name counts as a duplicate.
                var dupCount = await Enlace.Compras.Services.PortalProveedorServices.ContarUsuariosConNombreAsync(db, usuario, idUsuario ?? -1);

                if (dupCount > 0)
                    return Conflict(new { ok = false, error = "Ese nombre de usuario ya existe" });

                // The create path runs the password policy, the licence cap, the insert and two
                // follow-up steps, and returns before the cache invalidation at the end of the
                // method.
                if (!idUsuario.HasValue)
                {
                    string? passError = null;
                    if (!PasswordPolicy.EsValida(dto.Password, out passError))
                        return BadRequest(new { ok = false, error = passError });

                    // Hard-stop por límite de usuarios según licencia.
                    var license = _license.GetCachedLicense();
                    // The cap applies only to a valid licence whose plan string is exactly "FREE"
                    // and whose MaxUsers is above 0; e.g. MaxUsers 3 with 3 current users returns
                    // 402.
                    if (license != null && license.IsValid && license.MaxUsers > 0 && string.Equals(license.Plan, "FREE"))
                    {
                        int usuariosActuales = 0;
                        try { usuariosActuales = await _license.GetCurrentUserCountAsync(); } catch { /* conteo falló → dejamos permitir (no bloqueamos por error de DB) */ }
                        if (usuariosActuales >= license.MaxUsers)
                            return StatusCode(StatusCodes.Status402PaymentRequired, new { ok = false, error = $"Límite de usuarios alcanzado ({usuariosActuales}/{license.MaxUsers}). El plan FREE no permite más usuarios — actualiza a Professional para agregar más." });
                    }

                    // Only the hash is passed on; this action never stores the plain password.
                    var passwordHash = PasswordHasher.Hash(dto.Password);
                    // The new login stores both the agent's own emitter key and the active company
                    // key.
                    await Enlace.Compras.Services.PortalProveedorServices.AdminInsertarAccesoAsync(db, usuario, passwordHash, emisoraDelAgente, rol, tipUsr, dto.BeId, dto.Email, emisoraActiva);

                    // Linking is best effort: a failure is logged and the login still counts as
                    // created.
                    try
                    {
                        await Enlace.Compras.Services.PortalProveedorServices.VincularUsuarioAsync(db, usuario);
                    }
                    catch (Exception exVinc)
                    {
                        _log.LogWarning(exVinc, "PortalProveedor AdminGuardarAcceso vinculación de usuario falló");
                    }

                    // Enabling portal mode needs the new id, read back by name; an id of 0 or a
                    // failure skips it, with only a warning logged.
                    try
                    {
                        var idNuevo = await Enlace.Compras.Services.PortalProveedorServices.ObtenerIdUsuarioPorNombreAsync(db, usuario);
                        if (idNuevo > 0 && !string.IsNullOrEmpty(emisoraActiva))
                            await Enlace.Compras.Services.PortalProveedorServices.HabilitarModoPortalAsync(db, idNuevo, emisoraActiva);
                    }
                    catch (Exception exGrant)
                    {
                        _log.LogWarning(exGrant, "No se pudo habilitar modo portal para proveedor");
                    }

                    // Success is reported even when either follow-up step failed.
                    return Ok(new { ok = true, mensaje = $"Acceso creado como {tipEnt}." });
                }

                // On update, a supplied password is validated and re-hashed together with the name
                // and email; otherwise only the name and email change.
                if (!string.IsNullOrEmpty(dto.Password))
                {
                    string? passError = null;
                    if (!PasswordPolicy.EsValida(dto.Password, out passError))
                        return BadRequest(new { ok = false, error = passError });

                    var passwordHashUpd = PasswordHasher.Hash(dto.Password);
                    await Enlace.Compras.Services.PortalProveedorServices.AdminActualizarAccesoAsync(db, idUsuario.Value, usuario, passwordHashUpd, dto.Email);
                }
                else
                {
                    await Enlace.Compras.Services.PortalProveedorServices.AdminActualizarDatosAsync(db, idUsuario.Value, usuario, dto.Email);
                }

                // The middleware caches are cleared after an update so that later session checks
                // see the changed login.
                CurrentSessionMiddleware.InvalidarCaches();
                return Ok(new { ok = true, mensaje = "Acceso actualizado" });
            }
            catch (Microsoft.Data.SqlClient.SqlException ex) when (ex.Number == 2627 || ex.Number == 2601)
            {
                // A duplicate-key error (2627 or 2601) on insert or update gets the same answer as
                // the name pre-check.
                return Conflict(new { ok = false, error = "Ese nombre de usuario ya existe" });
            }
            catch (Exception ex)
            {
                _log.LogError(ex, "PortalProveedor AdminGuardarAcceso save error (central)");
                return StatusCode(500, new { ok = false, error = "error interno al consultar" });
            }
        }

        // ── Activar / Desactivar ─────────────────────────────────────────
        public class ToggleDto
        {
            public long BeId { get; set; }
            /// <summary>
            /// The target state, not a flip of the current one.
            /// </summary>
            public bool Activo { get; set; }
            public string? Rol { get; set; }
        }

        /// <summary>
        /// Enables or disables an agent's existing login in the active company, leaving its name
        /// and password untouched.
        /// </summary>
        [HttpPost("admin/toggle")]
        [Authorize(Roles = ROLES_ADMIN)]
        [Microsoft.AspNetCore.Mvc.ValidateAntiForgeryToken]
        public async Task<IActionResult> AdminToggle([FromBody] ToggleDto dto)
        {
            if (dto == null || dto.BeId <= 0) return BadRequest(new { ok = false, error = "BeId inválido" });

            try
            {
                string rol = RolValido(dto.Rol);

                string empresaActual = "";
                // Same cookie read as AdminAcceso, but a missing key is rejected here instead of
                // returning an empty result.
                try { empresaActual = Request.Cookies[CuentasBancariasController.CookieEmisora] ?? ""; } catch { }
                if (string.IsNullOrEmpty(empresaActual))
                    return BadRequest(new { ok = false, error = "No hay empresa activa" });

                using var db = new Microsoft.Data.SqlClient.SqlConnection(_central);
                // Role, agent and company together identify the login; without one there is
                // nothing to switch.
                int? idUsuario = await Enlace.Compras.Services.PortalProveedorServices.ObtenerIdUsuarioAccesoAsync(db, rol, dto.BeId, empresaActual);
                if (!idUsuario.HasValue)
                    return NotFound(new { ok = false, error = "El agente no tiene acceso al portal en la empresa actual" });

                // Returns the number of rows changed; 0 leads to the 404 below.
                var affected = await Enlace.Compras.Services.PortalProveedorServices.AdminToggleAccesoAsync(db, idUsuario.Value, dto.Activo);
                // The caches are cleared only when a row actually changed.
                if (affected > 0) CurrentSessionMiddleware.InvalidarCaches();
                return affected > 0 ? Ok(new { ok = true, mensaje = dto.Activo ? "Usuario activado" : "Usuario desactivado" }) : NotFound(new { ok = false, error = "Usuario no encontrado en la empresa actual" });
            }
            catch (Exception ex)
            {
                _log.LogError(ex, "PortalProveedor AdminToggle (central)");
                return StatusCode(500, new { ok = false, error = "error interno al consultar" });
            }
        }

        /// <summary>
        /// Maps the portal user id to the supplier id used by the price catalogue; a value of 0 or
        /// below means no link.
        /// </summary>
        private static Task<long> MiSupplierIdAsync(Microsoft.Data.SqlClient.SqlConnection db, long be)
            => Enlace.Compras.Services.PortalProveedorServices.ObtenerSupplierIdDeBeAsync(db, be);

        // ── Mis Precios ──────────────────────────────────────────────────
        // GET /portal-proveedor/mis-precios
        [HttpGet("mis-precios")]
        [Authorize(Roles = "Proveedor")]
        public async Task<IActionResult> MisPrecios(string? q = null)
        {
            var be = ProveedorBE();
            if (be <= 0) return Forbid();
            try
            {
                using var db = new Microsoft.Data.SqlClient.SqlConnection(_empresa);
                // Opened once and shared by both queries below.
                await db.OpenAsync();
                long supplierId = await MiSupplierIdAsync(db, be);
                // A missing link is not an error: the answer is 200 with empty items and a notice.
                if (supplierId <= 0) return Ok(new { ok = true, items = Array.Empty<object>(), aviso = "Vincula tu RFC actual para ver el catálogo" });

                // Prices are read by supplier id, not by portal user id.
                var precios = await Enlace.Compras.Services.PortalProveedorServices.ObtenerMisPreciosAsync(db, supplierId, q);
                return Ok(new { ok = true, items = precios });
            }
            catch (Exception ex)
            {
                _log.LogError(ex, "PortalProveedor MisPrecios query failed");
                return StatusCode(500, new { ok = false, error = "Error al consultar precios" });
            }
        }

        // ── Mis Precios (enviar) ─────────────────────────────────────────
        // POST /portal-proveedor/enviar-precios
        // Registra un envío de precios con sus renglones.

        /// <summary>Renglón de precio enviado por el proveedor.</summary>
        public class ProvPrecioItemDto
        {
            /// <summary>
            /// Must be positive and, in EnviarPrecios, must belong to the caller's supplier.
            /// </summary>
            public long productId { get; set; }
            /// <summary>
            /// Must be finite, above 0 and at most MAX_IMPORTE_PRECIO.
            /// </summary>
            public double precio { get; set; }
            /// <summary>
            /// Optional; when given, a yyyy-MM-dd date no earlier than today.
            /// </summary>
            public string? vigenciaHasta { get; set; }
            public string? unidad { get; set; }
            /// <summary>
            /// Optional; may be 0, but must be finite and not above MAX_IMPORTE_PRECIO.
            /// </summary>
            public double? minimo { get; set; }
            /// <summary>
            /// Optional; when given, three uppercase letters.
            /// </summary>
            public string? moneda { get; set; }
            public string? refSupplier { get; set; }
        }

        /// <summary>Body del POST /portal-proveedor/enviar-precios.</summary>
        public class ProvEnviarPreciosDto
        {
            public List<ProvPrecioItemDto>? items { get; set; }
            public string? nota { get; set; }
        }

        /// <summary>
        /// Guardrails de entrada del enviar-precios: devuelve el primer error encontrado o null.
        /// </summary>
        private static string? ValidarRenglonesPrecio(List<ProvPrecioItemDto> items, string? nota)
        {
            // The note is checked first, and its length is measured after trimming, so surrounding
            // spaces do not count toward the 500.
            if ((nota ?? "").Trim().Length > 500)
                return "Nota demasiado larga (máximo 500 caracteres).";
            // Server local date; a vigencia equal to today passes, and the day before fails.
            var hoyIso = DateTime.Today;
            for (int z = 0; z < items.Count; z++)
            {
                var it = items[z];
                // Row labels are 1-based: index 0 is reported as "Renglón 1".
                var tag = $"Renglón {z + 1}";
                // A null row is rejected here, before any field is read, so later checks never see
                // null.
                if (it == null || it.productId <= 0)
                    return $"{tag}: selecciona un producto ya publicado.";
                // NaN is tested explicitly because every comparison with NaN is false, so NaN
                // would pass both the <= 0 test and the maximum test on its own.
                if (double.IsNaN(it.precio) || double.IsInfinity(it.precio) || it.precio <= 0d)
                    return $"{tag}: el Precio debe ser mayor a 0 · omite filas en vez de mandar Precio 0.";
                if (it.precio > MAX_IMPORTE_PRECIO)
                    return $"{tag}: el precio excede el máximo permitido.";
                if (it.minimo.HasValue)
                {
                    // Unlike precio, a minimo of exactly 0 is accepted.
                    if (double.IsNaN(it.minimo.Value) || double.IsInfinity(it.minimo.Value) || it.minimo.Value < 0d)
                        return $"{tag}: el campo minimo no es un número válido o es negativo.";
                    if (it.minimo.Value > MAX_IMPORTE_PRECIO)
                        return $"{tag}: el campo minimo excede el máximo permitido.";
                }
                if (!string.IsNullOrWhiteSpace(it.vigenciaHasta))
                {
                    // Exact format only: a single-digit month or day, or a slash-separated date,
                    // fails.
                    if (!DateTime.TryParseExact(it.vigenciaHasta.Trim(), "yyyy-MM-dd",
                            System.Globalization.CultureInfo.InvariantCulture,
                            System.Globalization.DateTimeStyles.None, out var vig))
                        return $"{tag}: vigenciaHasta debe ser yyyy-MM-dd válida.";
                    if (vig.Date < hoyIso)
                        return $"{tag}: vigenciaHasta no puede ser anterior a hoy.";
                }
                if ((it.unidad ?? "").Trim().Length > 30) return $"{tag}: unidad excede 30 caracteres.";
                // An empty moneda passes; a non-empty one must match _reMoneda, which only tests
                // for three uppercase letters, so "mxn" fails.
                var mon = (it.moneda ?? "").Trim();
                if (mon.Length > 0 && !_reMoneda.IsMatch(mon))
                    return $"{tag}: moneda inválido (usa MXN ó USD).";
                if ((it.refSupplier ?? "").Trim().Length > 60)
                    return $"{tag}: refSupplier excede 60 caracteres.";
            }
            return null;
        }

        [HttpPost("enviar-precios")]
        [Authorize(Roles = "Proveedor")]
        [Microsoft.AspNetCore.Mvc.ValidateAntiForgeryToken]
        [Microsoft.AspNetCore.RateLimiting.EnableRateLimiting("UploadPolicy")]
        public async Task<IActionResult> EnviarPrecios([FromBody] ProvEnviarPreciosDto dto)
        {
            var be = ProveedorBE();
            if (be <= 0) return Forbid();

            var entregados = dto?.items ?? new List<ProvPrecioItemDto>();
            // The row cap is checked before validation, so an oversized list is rejected without
            // inspecting rows; 2001 rows fail, 2000 pass.
            if (entregados.Count > MAX_RENGLONES_PRECIOS)
                return BadRequest(new { ok = false, error = $"Máximo {MAX_RENGLONES_PRECIOS} renglones por envío (recibidos: {entregados.Count})." });

            // One bad row rejects the whole request with that row's message, and nothing is
            // stored.
            var validosEntregados = ValidarRenglonesPrecio(entregados, dto?.nota);
            if (validosEntregados != null)
                return BadRequest(new { ok = false, error = validosEntregados });
            // After validation every row has a positive productId, so this keeps the full list; an
            // empty list, from a null body included, gets the 400 below.
            var validosRaw = entregados.Where(i => i.productId > 0).ToList();
            if (validosRaw.Count == 0) return BadRequest(new { ok = false, error = "No hay renglones válidos — agrega al menos una fila." });

            try
            {
                using var db = new Microsoft.Data.SqlClient.SqlConnection(_empresa);
                await db.OpenAsync();

                // The supplier id, not the portal user id, decides which products belong to the
                // caller.
                long supplierId = await MiSupplierIdAsync(db, be);
                if (supplierId <= 0) return BadRequest(new { ok = false, error = "Tu usuario no está asociado a un proveedor activo." });

                // Anti-forge: solo se aceptan productos del proveedor.
                var suyos = await Enlace.Compras.Services.PortalProveedorServices.ObtenerProductosSuyosAsync(db, supplierId);

                // Rows for products outside the supplier's set are dropped silently, not rejected;
                // e.g. 5 rows with 2 foreign products store 3 and report enviados = 3.
                var validos = validosRaw.Where(i => suyos.Contains(i.productId)).ToList();
                if (validos.Count == 0) return BadRequest(new { ok = false, error = "Ninguno de los productos es de tu RFC — recarga el catálogo." });

                // The header and its rows share one transaction; an exception before Commit
                // disposes the transaction at the end of the using block, which rolls back the
                // uncommitted work.
                using var tx = db.BeginTransaction();
                string userName = User?.Identity?.Name ?? "";
                // The header records the portal user id, the trimmed note and the user name; its
                // id links every row inserted below.
                long submitId = await Enlace.Compras.Services.PortalProveedorServices.CrearEnvioPreciosAsync(db, tx, be, (dto?.nota ?? "").Trim(), userName);

                int cnt = 0;
                foreach (var it in validos)
                {
                    // The current price is read inside the transaction before each insert and is
                    // stored with the new row as the previous price, or null when there is none.
                    double? precioAnterior = await Enlace.Compras.Services.PortalProveedorServices.ObtenerPrecioVigenteAsync(db, it.productId, supplierId, tx);
                    // Missing optional strings are stored as "", while a missing minimo stays
                    // null.
                    await Enlace.Compras.Services.PortalProveedorServices.InsertarRenglonPrecioAsync(db, tx, submitId, it.productId, it.precio, precioAnterior, it.vigenciaHasta ?? "", it.unidad ?? "", it.minimo, it.moneda ?? "", it.refSupplier ?? "");
                    cnt++;
                }

                // The commit comes only after every row has been inserted, so a partial list is
                // never kept.
                tx.Commit();
                // enviados counts only the rows kept after the ownership filter.
                return Ok(new { ok = true, submitId, enviados = cnt });
            }
            catch (Exception ex)
            {
                _log.LogError(ex, "PortalProveedor EnviarPrecios error");
                return StatusCode(500, new { ok = false, error = "Error al registrar precios." });
            }
        }

        /// <summary>
        /// Accepts 3 or 4 characters from A–Z, Ñ or &amp;, then six digits, then three letters or
        /// digits, i.e. 12 or 13 characters. Lower-case input does not match, which is why values
        /// are upper-cased before testing.
        /// </summary>
        private static readonly Regex _reRfc = new(@"^[A-ZÑ&]{3,4}\d{6}[A-Z0-9]{3}$", RegexOptions.Compiled);
        /// <summary>
        /// Any three uppercase ASCII letters; no list of codes is checked.
        /// </summary>
        private static readonly Regex _reMoneda = new(@"^[A-Z]{3}$", RegexOptions.Compiled);

        /// <summary>
        /// The explicit string conversion of a missing attribute yields null, so a missing element
        /// or attribute gives "".
        /// </summary>
        internal static string ObtenerAtributoStr(XElement? e, string n) => (string?)e?.Attribute(n) ?? "";
    }
}
