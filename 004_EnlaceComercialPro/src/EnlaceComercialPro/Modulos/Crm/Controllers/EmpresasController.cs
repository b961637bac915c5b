/*
 * Serves the CRM company pages and JSON endpoints under Crm/Empresas: listing and filtering,
 * per-company detail tabs, create and edit, delete, parent hierarchy, team, timeline, extras and a
 * vCard download. Almost every per-company action first calls PuedeVerAsync, which lets
 * administrators through and otherwise asks the repository whether the current user has access.
 * Delete and team changes also require EsDuenoAsync. Listing, basic reads and tabs go to
 * IEmpresasRepository, while hierarchy, team, timeline and extras go to IEmpresas360Service. The
 * fiscal, routing and sync services are injected per action only where needed. The page, the basic
 * read and the vCard answer a denied id with 404, the same as a missing one, while the hierarchy,
 * team, timeline, extras and write endpoints answer 403.
 */
using EnlaceComercialPro.Data;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Crm.Modelos;
using EnlaceComercialPro.Modulos.Crm.Servicios.Empresas;
using EnlaceComercialPro.Modulos.Crm.Servicios.Pipeline;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using System.Text;

namespace EnlaceComercialPro.Modulos.Crm.Controllers
{
    /// <summary>
    /// Every action needs the Crm.Read policy and passes the class-level module and permission
    /// attributes. The per-record checks below are layered on top, so a user who passes these
    /// attributes still only reaches the records PuedeVerAsync allows.
    /// </summary>
    [Authorize(Policy = "Crm.Read")]
    [Route("Crm/Empresas")]
    [ModuloActivo("MOD_CRM")]
    [RequiresPermission("CRM.Empresas", "CRM.Contactos")]
    public class EmpresasController : Controller
    {
        /// <summary>
        /// Handles listing, basic reads, the per-company tabs, saving and deleting. The service in
        /// the next field covers the hierarchy, team, timeline and extras.
        /// </summary>
        private readonly IEmpresasRepository _repo;
        private readonly IEmpresas360Service _avanzado;

        public EmpresasController(IEmpresasRepository repo, IEmpresas360Service avanzado)
        { _repo = repo; _avanzado = avanzado; }

        /// <summary>
        /// "Sistema" is the fallback when the identity has no name. This one string is the access
        /// key sent to the repository, the audit user passed to GuardarAsync and the sync, and the
        /// name compared against AsignadoA.
        /// </summary>
        private string Usuario() => User.Identity?.Name ?? "Sistema";

        // --- Autorización de registro --------------------------------------
        // Administrador ve todo; el resto sólo si el repositorio le da acceso.
        // Dueño = `AsignadoA` de la empresa (o el administrador).
        private Task<bool> PuedeVerAsync(int id) => User.IsInRole("Administrador")
            ? Task.FromResult(true)
            : _repo.TieneAccesoAsync(id, Usuario());

        /// <summary>
        /// Non-administrators pay for an extra repository read here. If the company does not exist,
        /// emp is null, the comparison sees null and the method returns false, so a missing record
        /// is never treated as owned. Case is ignored, so "user01" matches "USER01".
        /// </summary>
        private async Task<bool> EsDuenoAsync(int id)
        {
            if (User.IsInRole("Administrador")) return true;
            var emp = await _repo.GetAsync(id);
            return string.Equals(emp?.AsignadoA, Usuario(), StringComparison.OrdinalIgnoreCase);
        }

        // Filas genéricas (p. ej. de Dapper) como diccionarios serializables.
        private static List<Dictionary<string, object>> AFilas(IEnumerable<object> filas) =>
            filas.Select(r => r is IDictionary<string, object> d
                    ? new Dictionary<string, object>(d)
                    : r.GetType().GetProperties().ToDictionary(p => p.Name, p => p.GetValue(r)!))
                .ToList();

        // Devuelve la URL http(s) normalizada, o null si no es válida.
        private static string? NormalizarSitioWeb(string? valor)
        {
            // Blank or whitespace-only input yields null, which Guardar then stores as "no
            // website".
            if (string.IsNullOrWhiteSpace(valor)) return null;
            var s = valor.Trim();
            if (!s.Contains("://")) s = "https://" + s;
            // Returns the trimmed, possibly prefixed string itself rather than the parsed Uri's
            // text, so the stored value keeps the user's casing and path as typed.
            return Uri.TryCreate(s, UriKind.Absolute, out var uri)
                && (uri.Scheme == Uri.UriSchemeHttp || uri.Scheme == Uri.UriSchemeHttps)
                ? s
                : null;
        }

        /// <summary>
        /// Renders the view with only a title and module marker; no company data is loaded here.
        /// </summary>
        [HttpGet("")]
        public IActionResult Index() { ViewData["Titulo"] = "Empresas"; ViewBag.Modulo = "Crm"; return View(); }

        [HttpGet("vista360/{id:int}")]
        public async Task<IActionResult> Vista360(int id)
        {
            // Access is checked before anything is loaded, so a forbidden id gets the same 404 as
            // a missing one.
            if (!await PuedeVerAsync(id)) return NotFound();
            var vm = await _repo.GetVista360Async(id);
            // The returned model is used without a null check; a null Empresa inside it is what
            // the code treats as not found.
            if (vm.Empresa == null) return NotFound();
            ViewData["Titulo"] = "Empresa 360 · " + vm.Empresa.RazonSocial;
            return View(vm);
        }

        /// <summary>
        /// The filters pass straight through as optional strings. Row visibility is left to the
        /// repository, which receives User.Rol(), and there is no per-row PuedeVerAsync check here.
        /// </summary>
        [HttpGet("api/listar")]
        public async Task<IActionResult> Listar(
            [FromQuery] string? texto, [FromQuery] string? sector, [FromQuery] string? estatus,
            [FromQuery] string? empresaOrigen, [FromQuery] string? territorio)
            => Json(new { ok = true, rows = await _repo.ListarAsync(texto, sector, estatus, User.Rol(), empresaOrigen, territorio) });

        /// <summary>
        /// AFilas copies dictionary rows and reflects the public properties of any other row
        /// object, so every row serializes as plain key/value JSON.
        /// </summary>
        [HttpGet("api/territorios")]
        public async Task<IActionResult> Territorios()
            => Json(new { ok = true, rows = AFilas(await _repo.ListarTerritoriosAsync()) });

        [HttpGet("api/{id:int}")]
        public async Task<IActionResult> Get(int id)
        {
            // Administrador queda siempre exento; el resto sólo si está en SU
            // alcance -> si no, 404 (no se filtra la existencia).
            if (!await PuedeVerAsync(id)) return NotFound();
            // This null check still matters for administrators, who skip the access lookup
            // entirely and can ask for a nonexistent id.
            var r = await _repo.GetAsync(id);
            return r == null ? NotFound() : Json(new { ok = true, empresa = r });
        }

        /// <summary>
        /// The fiscal result is returned exactly as the service produced it, including an unlinked
        /// state or an Error value.
        /// </summary>
        [HttpGet("api/{id:int}/fiscal")]
        public async Task<IActionResult> Fiscal(int id, [FromServices] IEmpresaFiscalService fiscal)
        {
            if (!await PuedeVerAsync(id)) return NotFound();
            var d = await fiscal.GetFiscalAsync(id);
            return Json(new { ok = true, fiscal = d });
        }

        /// <summary>
        /// The tab endpoints below (licences, quotes, policies, tickets) share one shape: an access
        /// check, then repository rows flattened by AFilas under "rows".
        /// </summary>
        [HttpGet("api/{id:int}/licencias")]
        public async Task<IActionResult> Licencias(int id)
        {
            if (!await PuedeVerAsync(id)) return NotFound();
            return Json(new { ok = true, rows = AFilas(await _repo.LicenciasDeAsync(id)) });
        }

        [HttpGet("api/{id:int}/cotizaciones")]
        public async Task<IActionResult> Cotizaciones(int id)
        {
            if (!await PuedeVerAsync(id)) return NotFound();
            return Json(new { ok = true, rows = AFilas(await _repo.CotizacionesDeAsync(id)) });
        }

        [HttpGet("api/{id:int}/polizas")]
        public async Task<IActionResult> Polizas(int id)
        {
            if (!await PuedeVerAsync(id)) return NotFound();
            return Json(new { ok = true, rows = AFilas(await _repo.PolizasDeAsync(id)) });
        }

        [HttpGet("api/{id:int}/tickets")]
        public async Task<IActionResult> Tickets(int id)
        {
            if (!await PuedeVerAsync(id)) return NotFound();
            return Json(new { ok = true, rows = AFilas(await _repo.TicketsDeAsync(id)) });
        }

        [HttpGet("api/{id:int}/cockpit")]
        public async Task<IActionResult> Cockpit(int id)
        {
            if (!await PuedeVerAsync(id)) return NotFound();
            // Unlike the tabs, the cockpit object is serialized directly, without going through
            // AFilas.
            var c = await _repo.CockpitDeAsync(id);
            return Json(new { ok = true, cockpit = c });
        }

        [HttpGet("api/{id:int}/valor")]
        public async Task<IActionResult> Valor(int id, [FromServices] IEmpresaFiscalService fiscal)
        {
            if (!await PuedeVerAsync(id)) return NotFound();
            // Starts from the CRM-side value. The fiscal fields are overlaid only when the fiscal
            // record is linked and reports no error; otherwise FiscalVinculado keeps whatever the
            // repository set.
            var v = await _repo.ValorCrmDeAsync(id);
            // Contraste opcional contra lo facturado: si el dato fiscal no está
            // vinculado o falla, se omite y queda sólo el valor CRM.
            try
            {
                // The catch below swallows any exception from this call, not just fiscal errors,
                // so the response still carries the CRM value.
                var fv = await fiscal.GetFiscalAsync(id);
                if (fv.Vinculado && fv.Error == null)
                {
                    v.FiscalVinculado = true;
                    v.SaldoPorCobrar = fv.SaldoPorCobrar;
                    v.Facturado12m = fv.Facturado12m;
                    v.TotalFacturas = fv.TotalFacturas;
                }
            }
            catch { /* contraste opcional: no rompe el KPI */ }
            return Json(new { ok = true, valor = v });
        }

        [HttpPost("api/guardar")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> Guardar([FromBody] EmpresaReq req, [FromServices] ILeadRoutingService routing)
        {
            // Guardar both creates and edits: an IdEmpresa that is null or not greater than zero
            // means a new company. Checks run in order: name, edit visibility, website, RFC
            // format, RFC duplicates, then owner assignment. The first failure returns without
            // saving.
            if (string.IsNullOrWhiteSpace(req.RazonSocial))
                return BadRequest(new { ok = false, error = "Razón social obligatoria" });

            // Editar exige poder ver la empresa.
            if (req.IdEmpresa is int idEdicion && idEdicion > 0 && !await PuedeVerAsync(idEdicion)) return Forbid();

            // Website opcional; si viene, debe normalizarse a una URL http(s) válida.
            if (!string.IsNullOrWhiteSpace(req.SitioWeb) && NormalizarSitioWeb(req.SitioWeb) == null)
                return BadRequest(new { ok = false, error = "Website inválido: debe ser una URL http(s) completa (ej. https://empresa.example)" });
            req.SitioWeb = NormalizarSitioWeb(req.SitioWeb);

            // Trimming and upper-casing before validation means " abc " and "ABC" count as the
            // same RFC. Blank input becomes null and skips every RFC check.
            req.RFC = string.IsNullOrWhiteSpace(req.RFC) ? null : req.RFC.Trim().ToUpperInvariant();
            if (req.RFC is not null)
            {
                var rfcVal = RfcValidator.Validar(req.RFC);
                if (!rfcVal.EsValido)
                    return BadRequest(new { ok = false, error = rfcVal.Mensaje ?? "RFC inválido" });

                // El duplicado sólo se busca si el RFC cambió respecto al registro existente.
                string? rfcActual = null;
                if (req.IdEmpresa is int editId && editId > 0)
                {
                    // For a new company rfcActual stays null, so any non-null RFC counts as
                    // changed and is checked for duplicates.
                    var actual = await _repo.GetAsync(editId);
                    rfcActual = actual?.RFC?.Trim().ToUpperInvariant();
                }
                // An ordinal comparison is enough because both sides were trimmed and upper-cased
                // the same way. An unchanged RFC skips the conflict query, so the save is not
                // blocked by an RFC the record already had.
                if (!string.Equals(req.RFC, rfcActual, StringComparison.Ordinal))
                {
                    // The scope argument is null for administrators and the caller's name
                    // otherwise. Two outcomes are handled below: a conflicting id, or no id with
                    // fueraDeAlcance set.
                    var (idDup, fueraDeAlcance) = await _repo.ConflictoRfcAsync(
                        req.IdEmpresa,
                        req.RFC,
                        User.IsInRole("Administrador") ? null : Usuario());
                    if (idDup is int idExiste)
                    {
                        // Si el llamante no puede verla, no se expone su id.
                        var visible = await PuedeVerAsync(idExiste);
                        return Conflict(new
                        {
                            ok = false,
                            idEmpresaExistente = visible ? idExiste : (int?)null,
                            error = visible ? "Ese RFC ya está registrado" : "El RFC ya existe (fuera de tu alcance)"
                        });
                    }
                    if (fueraDeAlcance)
                        return Conflict(new { ok = false, error = "Ese RFC ya está registrado en otra empresa" });
                }
            }

            // An administrator may name any owner, but the request text is replaced by the name
            // AgenteValidoAsync returns, so the canonical form is what gets stored. An empty field
            // clears the owner.
            if (User.IsInRole("Administrador"))
            {
                // El admin elige libremente el dueño, siempre que sea un agente válido.
                if (!string.IsNullOrWhiteSpace(req.AsignadoA))
                {
                    var agente = await routing.AgenteValidoAsync(req.AsignadoA);
                    if (agente is null)
                        return BadRequest(new { ok = false, error = $"'{req.AsignadoA.Trim()}' no es un usuario válido del módulo CRM." });
                    req.AsignadoA = agente;
                }
                else
                {
                    req.AsignadoA = null;
                }
            }
            else
            {
                // Non-administrators cannot pick the owner, whatever the request says. On edit the
                // current AsignadoA is kept, or null if the record has gone; on create the caller
                // becomes the owner.
                var ownWrite = req.IdEmpresa is int editId && editId > 0
                    ? (await _repo.GetAsync(editId))?.AsignadoA
                    : Usuario();
                req.AsignadoA = ownWrite;
            }

            // Usuario() is passed as the acting user. The id returned is that of the new or edited
            // company.
            var id = await _repo.GuardarAsync(req, Usuario());
            return Json(new { ok = true, idEmpresa = id });
        }

        [HttpPost("api/{id:int}/eliminar")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> Eliminar(int id)
        {
            // Borrar es destructivo -> sólo el administrador o el dueño (AsignadoA).
            if (!await PuedeVerAsync(id)) return Forbid();
            // Visibility is checked first, so a hidden company is refused before any ownership
            // lookup. Both refusals are 403 here, not the 404 the read endpoints use.
            if (!await EsDuenoAsync(id))
                return StatusCode(StatusCodes.Status403Forbidden, new { ok = false, error = "Solo el administrador o el ejecutivo asignado pueden eliminar esta empresa." });
            // The repository decides whether deletion is allowed, and its reason text is passed to
            // the client unchanged as the error.
            var (puede, motivo) = await _repo.ValidarEliminarAsync(id);
            if (!puede) return BadRequest(new { ok = false, error = motivo });
            await _repo.EliminarAsync(id);
            return Json(new { ok = true });
        }

        // Disparo manual de la sincronización desde LORLEREL; sólo administrador.
        [HttpPost("api/sincronizar-lorlerel")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> SincronizarLorlerel([FromServices] IEmpresasSyncService sync)
        {
            // Only administrators may trigger the sync. The service summary is returned in both
            // branches, so the client sees it even when Error is set.
            if (!User.IsInRole("Administrador")) return Forbid();
            var r = await sync.SincronizarDesdeLorlerelAsync(Usuario());
            return r.Error == null
                ? Json(new { ok = true, resumen = r })
                : BadRequest(new { ok = false, error = r.Error, resumen = r });
        }

        // --- Jerarquía de empresas ----------------------------------------------

        [HttpGet("api/{id:int}/jerarquia")]
        public async Task<IActionResult> GetJerarquia(int id)
        {
            // Even though this is a read, a hidden company gets 403 here rather than the 404 used
            // by Get.
            if (!await PuedeVerAsync(id)) return Forbid();
            var arbol = await _avanzado.GetJerarquiaCompletaAsync(id);
            return Json(new { ok = true, raices = arbol });
        }

        // Empresas que pueden volverse padre de `id`.
        [HttpGet("api/{id:int}/padres-disponibles")]
        public async Task<IActionResult> PadresDisponibles(int id)
        {
            if (!await PuedeVerAsync(id)) return Forbid();
            // The service filters the candidate list using User.Rol(); PuedeVerAsync is not run on
            // each candidate.
            var lista = await _avanzado.GetEmpresasDisponiblesParaPadreAsync(id, User.Rol());
            return Json(new { ok = true, rows = lista });
        }

        [HttpPost("api/{id:int}/cambiar-padre")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> CambiarPadre(int id, [FromBody] CambiarPadreReq req)
        {
            if (!await PuedeVerAsync(id)) return Forbid();

            // Tampoco se puede colgar de una empresa padre que el usuario no puede ver.
            if (req.IdEmpresaPadre is int idPadre && idPadre > 0 && !await PuedeVerAsync(idPadre)) return Forbid();

            // Service exceptions map to responses: ArgumentException becomes 400 with its message,
            // and InvalidOperationException becomes 409 with a fixed cycle message. Any other
            // exception propagates.
            try { await _avanzado.CambiarPadreAsync(id, req.IdEmpresaPadre); }
            catch (ArgumentException ex)    { return BadRequest(new { ok = false, error = ex.Message }); }
            catch (InvalidOperationException) { return StatusCode(409, new { ok = false, error = "Se detectó una referencia cíclica; no se aplicó el cambio." }); }
            return Json(new { ok = true });
        }

        [HttpGet("api/{id:int}/team")]
        public async Task<IActionResult> GetTeam(int id)
        {
            if (!await PuedeVerAsync(id)) return Forbid();
            var team = await _avanzado.ListarTeamAsync(id);
            return Json(new { ok = true, rows = team });
        }

        [HttpPost("api/{id:int}/team/agregar")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> AgregarMiembro(int id, [FromBody] AgregarMiembroTeamReq req, [FromServices] ILeadRoutingService routing)
        {
            // The blank check runs before any access lookup, so an empty user gets 400 even for a
            // company the caller cannot see.
            if (string.IsNullOrWhiteSpace(req.Usuario))
                return BadRequest(new { ok = false, error = "Usuario obligatorio" });
            // Ver la empresa permite leerla; modificar su equipo sólo al dueño o al admin.
            if (!await PuedeVerAsync(id)) return Forbid();
            if (!await EsDuenoAsync(id))
                return StatusCode(StatusCodes.Status403Forbidden, new { ok = false, error = "Solo el administrador o el ejecutivo asignado pueden quitar miembros del equipo." });

            // El miembro debe ser un agente válido del módulo, no el texto crudo del cliente.
            var agente = await routing.AgenteValidoAsync(req.Usuario);
            if (agente is null)
                return BadRequest(new { ok = false, error = $"'{req.Usuario.Trim()}' no es un usuario externo válido ni existe en el módulo CRM. Verifica en Catálogos → Usuarios." });
            // From here on the service only sees the canonical name from AgenteValidoAsync, never
            // the raw client text.
            req.Usuario = agente;

            try
            {
                // An ArgumentException from the service becomes 400 with its message; other
                // exceptions propagate.
                var idMiembro = await _avanzado.AgregarMiembroAsync(id, req);
                return Json(new { ok = true, idMiembro });
            }
            catch (ArgumentException ex)
            {
                return BadRequest(new { ok = false, error = ex.Message });
            }
        }

        [HttpPost("api/team/{idMiembro:int}/quitar")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> QuitarMiembro(int idMiembro)
        {
            // The company is derived from the member id, so the caller cannot pair a member with a
            // different company. A result of 0 is treated as "member not found" and refused with
            // 403.
            var idEmpresa = await _avanzado.EmpresaDeMiembroAsync(idMiembro);
            if (idEmpresa == 0 || !await PuedeVerAsync(idEmpresa)) return Forbid();
            if (!await EsDuenoAsync(idEmpresa))
                return StatusCode(StatusCodes.Status403Forbidden, new { ok = false, error = "Solo el administrador o el ejecutivo asignado pueden quitar miembros del equipo." });
            await _avanzado.QuitarMiembroAsync(idMiembro);
            return Json(new { ok = true });
        }

        // --- Timeline unificado ---------------------------------------------
        // Eventos del servicio más las facturas del dato fiscal (opcional).
        // Best-effort: si una fuente falla, sus eventos simplemente no se incluyen.
        [HttpGet("api/{id:int}/timeline")]
        public async Task<IActionResult> GetTimeline(
            int id, [FromQuery] int limite = 100,
            [FromServices] IEmpresaFiscalService? fiscal = null)
        {
            if (!await PuedeVerAsync(id)) return Forbid();
            var items = new List<EventoTimeline>();
            // Clamp bounds the request: 0 or a negative value becomes 1, and 1000 becomes 500. The
            // same limit caps both the service query and the merged list below.
            limite = Math.Clamp(limite, 1, 500);

            // If the service throws, items keeps the empty list created above, and only invoice
            // events can follow.
            try { items = (await _avanzado.GetTimelineAsync(id, limite)).ToList(); }
            catch { /* el resto del timeline sigue vivo */ }
            try
            {
                // The fiscal parameter defaults to null, so when the service is not resolved,
                // invoice events are simply left out.
                if (fiscal != null)
                {
                    var fiscalDetalle = await fiscal.GetFiscalAsync(id);
                    if (fiscalDetalle.Vinculado && fiscalDetalle.Error == null)
                    {
                        // Invoices without a date are skipped because the timeline is ordered by
                        // Fecha. Each remaining invoice becomes a Factura event whose title holds
                        // the folio and the total in the current culture's currency format.
                        foreach (var fac in fiscalDetalle.Facturas.Where(f => f.Fecha != null))
                        {
                            items.Add(new EventoTimeline
                            {
                                Tipo = TimelineTipos.Factura,
                                Subtipo = fac.Timbrada ? "Timbrada" : null,
                                Titulo = $"Factura #{fac.Folio} · {fac.Total:C2}",
                                Usuario = "Facturación",
                                Fecha = fac.Fecha!.Value
                            });
                        }
                    }
                }
            }
            catch { }

            // Merging can exceed the limit, for example 100 service events plus 30 invoices.
            // Sorting newest first and taking limite keeps the 100 most recent across both
            // sources.
            var ordenados = items.OrderByDescending(e => e.Fecha).Take(limite).ToList();
            return Json(new
            {
                ok = true,
                rows = ordenados,
                // Siempre presente (null si no hay eventos).
                ultimaInteraccion = ordenados.Count > 0 ? ordenados[0].Fecha : (DateTime?)null,
            });
        }

        [HttpGet("api/{id:int}/extras")]
        public async Task<IActionResult> GetExtras(int id)
        {
            if (!await PuedeVerAsync(id)) return Forbid();
            var extras = await _avanzado.GetExtrasAsync(id);
            return Json(new { ok = true, extras });
        }

        [HttpPost("api/{id:int}/extras")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> ActualizarExtras(int id, [FromBody] ActualizarExtrasEmpresaReq req)
        {
            // Mismo criterio que GetExtras: basta con poder ver la empresa.
            if (!await PuedeVerAsync(id)) return Forbid();

            // Any user who can see the company can change its extras; no ownership check applies,
            // unlike team changes and deletion.
            await _avanzado.ActualizarExtrasAsync(id, req);
            return Json(new { ok = true });
        }

        // Exportación .vcf de la empresa.
        [HttpGet("vcard/{id:int}")]
        public async Task<IActionResult> ExportVCard(int id)
        {
            // A hidden company and a missing one both return 404.
            if (!await PuedeVerAsync(id)) return NotFound();
            var empresa = await _repo.GetAsync(id);
            if (empresa is null) return NotFound();

            // Builds a vCard 2.1 text line by line. Optional properties are written only when
            // their field is not blank.
            var vcf = new StringBuilder();
            vcf.AppendLine("BEGIN:VCARD");
            vcf.AppendLine("VERSION:2.1");
            vcf.AppendLine($"N:{empresa.RazonSocial}");
            vcf.AppendLine($"FN:{empresa.RazonSocial}");
            if (!string.IsNullOrWhiteSpace(empresa.RFC)) vcf.AppendLine($"NOTE:RFC {empresa.RFC}");
            if (!string.IsNullOrWhiteSpace(empresa.Email)) vcf.AppendLine($"EMAIL;WORK:{empresa.Email}");
            if (!string.IsNullOrWhiteSpace(empresa.Telefono)) vcf.AppendLine($"TEL;WORK;VOICE:{empresa.Telefono}");
            if (!string.IsNullOrWhiteSpace(empresa.SitioWeb)) vcf.AppendLine($"URL;WORK:{empresa.SitioWeb}");
            if (!string.IsNullOrWhiteSpace(empresa.Direccion))
            {
                // ADR components in order: post-office box and extended address left empty, then
                // street, city, region, postal code and a fixed country. With Ciudad null, Estado
                // "Jal" and CodigoPostal "44100", this gives ";;Av 1;;Jal;44100;MEXICO".
                var direccion = $";;{empresa.Direccion};{empresa.Ciudad ?? ""};{empresa.Estado ?? ""};{empresa.CodigoPostal ?? ""};MEXICO";
                vcf.AppendLine($"ADR;WORK;POSTAL:{direccion}");
            }
            if (!string.IsNullOrWhiteSpace(empresa.Sector)) vcf.AppendLine($"CATEGORIES:{empresa.Sector}");
            vcf.AppendLine("CLASS:PUBLIC");
            vcf.AppendLine("END:VCARD");

            var bytes = Encoding.UTF8.GetBytes(vcf.ToString());
            // Only spaces are replaced in the download name, so "Grupo Norte" gives
            // "Grupo_Norte.vcf"; every other character stays as it is in RazonSocial.
            var nombreArchivo = empresa.RazonSocial.Replace(" ", "_") + ".vcf";
            return File(bytes, "text/vcard", nombreArchivo);
        }
    }
}
