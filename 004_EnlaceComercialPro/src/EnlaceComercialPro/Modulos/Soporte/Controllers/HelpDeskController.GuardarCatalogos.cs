/*
 * Exposes JSON endpoints for help desk catalogs and ticket actions. Each action checks its input,
 * trims names where it validates them, and then passes the work to one injected service: _catAdmin
 * for categories, teams, members, skills and activity types, _extras for templates and the team
 * list, _resumen for ticket summaries, and _ia for classification. Every response is an object
 * with an ok flag. Validation failures return 400 with ok false before any service is called. The
 * actions keep no state of their own beyond those services and the current user from Usuario().
 */
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Soporte.Modelos;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Soporte.Controllers;

public partial class HelpDeskController : Controller
{
    // POST /Crm/HelpDesk/Plantillas/{idPlantilla}/Eliminar
    [HttpPost("Plantillas/{idPlantilla:int}/Eliminar")]
    [RequiresPermission("CrmHelpDesk.Plantillas.Gestionar")]
    public async Task<IActionResult> EliminarPlantilla(int idPlantilla)
    {
        // The action returns ok true as soon as the call completes. Any exception from the service
        // propagates instead of becoming an ok false response.
        await _extras.EliminarPlantillaAsync(idPlantilla);
        return Json(new { ok = true });
    }

    // POST /Crm/HelpDesk/{id}/Resumen/Enviar
    [HttpPost("{id:int}/Resumen/Enviar")]
    [RequiresPermission("CrmHelpDesk.Tickets")]
    public async Task<IActionResult> EnviarResumen(int id, [FromBody] EnviarResumenReq? req)
    {
        // A null body is replaced by a default EnviarResumenReq, so the service never receives
        // null. If the returned tuple reports failure, its error text is sent back with a 500.
        var (ok, error) = await _resumen.EnviarAsync(id, req ?? new EnviarResumenReq(), Usuario(), Despacho.ReglaDeUsuario(User, 1));
        if (!ok)
            return StatusCode(StatusCodes.Status500InternalServerError, new { ok = false, error });

        return Json(new { ok = true });
    }

    // GET /Crm/HelpDesk/Equipos/Listar
    [HttpGet("Equipos/Listar")]
    public async Task<IActionResult> ListarEquipos()
    {
        var equipos = await _extras.ListarEquiposAsync();
        // The rows are returned exactly as the service produces them, under the rows key.
        return Json(new { ok = true, rows = equipos });
    }

    // POST /Crm/HelpDesk/Categorias/Guardar
    [HttpPost("Categorias/Guardar")]
    [RequiresPermission("CrmHelpDesk.Catalogo.Categorias")]
    public async Task<IActionResult> GuardarCategorias([FromBody] HdCategoriaDto c)
    {
        if (Despacho.ReglaTexto(c.Nombre, 1))
            return BadRequest(new { ok = false, error = nsj.dltz(15932) });

        // Trimming happens only after the name passed the check above, so the stored name has no
        // surrounding spaces.
        c.Nombre = c.Nombre.Trim();
        // A category cannot be its own parent. If IdPadre equals IdCategoria (for example, both
        // are 7), the parent is cleared and the category is saved without one, rather than the
        // request being rejected.
        if (c.IdPadre.HasValue && c.IdPadre.Value == c.IdCategoria)
            c.IdPadre = null;

        var id = await _catAdmin.GuardarCategoriaAsync(c);
        return Json(new { ok = true, idCategoria = id });
    }

    // POST /Crm/HelpDesk/Equipos/Guardar
    [HttpPost("Equipos/Guardar")]
    [RequiresPermission("CrmHelpDesk.Catalogo.Equipos")]
    public async Task<IActionResult> GuardarEquipo([FromBody] HdEquipoDto e)
    {
        if (Despacho.ReglaTexto(e.Nombre, 1))
            return BadRequest(new { ok = false, error = nsj.dltz(15932) });

        e.Nombre = e.Nombre.Trim();
        var id = await _catAdmin.GuardarEquipoAsync(e);
        return Json(new { ok = true, idEquipo = id });
    }

    // POST /Crm/HelpDesk/Equipos/{idEquipo}/Miembros
    [HttpPost("Equipos/{idEquipo:int}/Miembros")]
    [RequiresPermission("CrmHelpDesk.Catalogo.Equipos")]
    public async Task<IActionResult> GuardarMiembrosEquipo(int idEquipo, [FromBody] MiembrosEquipoReq req)
    {
        // A null body or a null Usuarios list becomes an empty list, so the service always
        // receives a list.
        await _catAdmin.GuardarMiembrosEquipoAsync(idEquipo, req?.Usuarios ?? new List<int>());
        return Json(new { ok = true });
    }

    // POST /Crm/HelpDesk/Skills/Guardar
    [HttpPost("Skills/Guardar")]
    [RequiresPermission("CrmHelpDesk.Catalogo.Skills")]
    public async Task<IActionResult> GuardarSkill([FromBody] HdSkillDto s)
    {
        if (Despacho.ReglaTexto(s.Nombre, 1))
            return BadRequest(new { ok = false, error = nsj.dltz(15932) });

        s.Nombre = s.Nombre.Trim();

        // A SqlException whose Number matches either value from nsh.dltr becomes a 400 that names
        // the trimmed skill. Any other exception propagates.
        try
        {
            var id = await _catAdmin.GuardarSkillAsync(s);
            return Json(new { ok = true, idSkill = id });
        }
        catch (SqlException dup) when (dup.Number == nsh.dltr(5488) || dup.Number == nsh.dltr(5487))
        {
            return BadRequest(new { ok = false, error = Despacho.TextoDeTresTextos(nsj.dltz(15934), s.Nombre, nsj.dltz(9003), 0) });
        }
    }

    // POST /Crm/HelpDesk/Skills/{idSkill}/Eliminar
    [HttpPost("Skills/{idSkill:int}/Eliminar")]
    [RequiresPermission("CrmHelpDesk.Catalogo.Skills")]
    public async Task<IActionResult> EliminarSkill(int idSkill)
    {
        await _catAdmin.EliminarSkillAsync(idSkill);
        return Json(new { ok = true });
    }

    // POST /Crm/HelpDesk/Tipos/Guardar
    [HttpPost("Tipos/Guardar")]
    [RequiresPermission("CrmHelpDesk.Catalogo.TiposAct")]
    public async Task<IActionResult> GuardarTipo([FromBody] HdTipoActividadDto t)
    {
        if (Despacho.ReglaTexto(t.Codigo, 1))
            return BadRequest(new { ok = false, error = nsj.dltz(15935) });
        if (Despacho.ReglaTexto(t.Nombre, 1))
            return BadRequest(new { ok = false, error = nsj.dltz(15932) });

        // Codes are normalized to trimmed upper case, for example " ab " becomes "AB". The
        // response returns this normalized code, not the one that was sent.
        t.Codigo = t.Codigo.Trim().ToUpperInvariant();
        t.Nombre = t.Nombre.Trim();
        // A color that Despacho.ReglaTexto flags is replaced with the default from nsj.dltz instead of being
        // rejected.
        if (Despacho.ReglaTexto(t.Color, 1))
            t.Color = nsj.dltz(14677);

        await _catAdmin.GuardarTipoActividadAsync(t);
        return Json(new { ok = true, codigo = t.Codigo });
    }

    // POST /Crm/HelpDesk/Tipos/{codigo}/Eliminar
    [HttpPost("Tipos/{codigo}/Eliminar")]
    [RequiresPermission("CrmHelpDesk.Catalogo.TiposAct")]
    public async Task<IActionResult> EliminarTipo(string codigo)
    {
        await _catAdmin.EliminarTipoActividadAsync(codigo);
        return Json(new { ok = true });
    }

    // POST /Crm/HelpDesk/Plantillas/Guardar
    [HttpPost("Plantillas/Guardar")]
    [RequiresPermission("CrmHelpDesk.Plantillas.Gestionar")]
    public async Task<IActionResult> GuardarPlantilla([FromBody] HelpDeskPlantillaDto p)
    {
        // Unlike the other save actions, this one also checks the body for null and does not trim
        // Nombre. The template is saved together with the current user.
        if (p == null || Despacho.ReglaTexto(p.Nombre, 1) || Despacho.ReglaTexto(p.Cuerpo, 1))
            return BadRequest(new { ok = false, error = nsj.dltz(15933) });

        var id = await _extras.GuardarPlantillaAsync(p, Usuario());
        return Json(new { ok = true, idPlantilla = id });
    }

    // POST /Crm/HelpDesk/{id}/Ia/Clasificar
    [HttpPost("{id:int}/Ia/Clasificar")]
    [RequiresPermission("CrmHelpDesk.Tickets.Editar")]
    public async Task<IActionResult> IaClasificar(int id, bool aplicar)
    {
        try
        {
            var clas = await _ia.ClasificarAsync(id);
            // A null classification returns 404 before anything is applied.
            if (clas == null) return NotFound(new { ok = false, error = nsj.dltz(15936) });

            // conflicto stays null unless aplicar is true. The string returned by the service is
            // sent back as aplicado, so a null aplicado alone does not show whether applying ran.
            string? conflicto = null;
            if (aplicar)
                conflicto = await _ia.AplicarClasificacionAsync(id, clas, Usuario());

            return Json(new { ok = true, clasificacion = clas, aplicado = conflicto });
        }
        catch (Exception)
        {
            // Any exception from classifying or applying becomes the same generic 500. The
            // exception details are not included in the response.
            return StatusCode(StatusCodes.Status500InternalServerError, new { ok = false, error = nsj.dltz(15937) });
        }
    }
}
