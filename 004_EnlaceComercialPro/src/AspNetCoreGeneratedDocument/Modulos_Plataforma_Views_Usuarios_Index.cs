/*
 * Renders the staff-user administration page. It reads the cached license to work out a seat
 * limit, writes the role, module, zone, branch and plan data as JSON into hidden elements, and
 * then emits summary cards, alerts and one table row per user. Each row carries data attributes
 * that the client-side actions read. The seat figures computed at the top (maxUsers, totalUsers,
 * remaining, atLimit) are shared by the toolbar button, the limit alert and the plan card. The
 * script section then hands the same table to DataTableHelper, configured with a JSON data URL and
 * columns read by array index.
 */
#pragma warning disable 1591

[assembly: global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemAttribute(typeof(AspNetCoreGeneratedDocument.Modulos_Plataforma_Views_Usuarios_Index), @"mvc.1.0.view", @"/Modulos/Plataforma/Views/Usuarios/Index.cshtml")]
namespace AspNetCoreGeneratedDocument
{
    using System;
    using System.Collections.Generic;
    using System.Text.Json;
    using Microsoft.AspNetCore.Antiforgery;
    using Microsoft.AspNetCore.Html;
    using Microsoft.AspNetCore.Http;
    using Microsoft.AspNetCore.Mvc;
    using Microsoft.AspNetCore.Mvc.Localization;
    using Microsoft.AspNetCore.Mvc.Rendering;
    using Microsoft.AspNetCore.Mvc.ModelBinding;
    using Microsoft.AspNetCore.Mvc.ViewFeatures;
    using Microsoft.AspNetCore.Mvc.Razor;
    using SynoBex;
    using SynoBex.Services;
    using SynoBex.Modulos.Plataforma.Controllers;

    [Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemMetadataAttribute("Identifier", "/Modulos/Plataforma/Views/Usuarios/Index.cshtml")]
    [System.Runtime.CompilerServices.CreateNewOnMetadataUpdateAttribute]
    internal sealed partial class Modulos_Plataforma_Views_Usuarios_Index : Microsoft.AspNetCore.Mvc.Razor.RazorPage<dynamic>
    {
        #pragma warning disable 1998
        /// <summary>
        /// Writes the whole page in document order. The Styles and Scripts sections are only
        /// registered here, and the layout places them, so the nonce and seat values they capture
        /// must be computed before DefineSection is called.
        /// </summary>
        public async override global::System.Threading.Tasks.Task ExecuteAsync()
        {
            // The layout reads the title from ViewData, so it has to be set before any layout
            // rendering happens.
            ViewData["Title"] = "Gestión de Usuarios";
            Layout = "~/Views/Shared/_AppLayout.cshtml";

            // CSP nonce for all inline scripts
            var cspNonce = Context.Items["CspNonce"] as string ?? "";

            // All seat logic below depends on this one cached license object. IsValid, MaxUsers
            // and Plan are read from it without any further lookup.
            var licInfo = LicenseService.GetCachedLicense();
            // A limit applies only when the plan is exactly "Prueba" and MaxUsers is positive. Any
            // other plan gives 0, which the following lines treat as "no limit". For example,
            // MaxUsers 5 on "Prueba" gives 5, while the same value on another plan gives 0.
            int maxUsers = licInfo.MaxUsers > 0 && licInfo.Plan == "Prueba" ? licInfo.MaxUsers : 0;
            // An integer in ViewBag.TotalUsers is preferred over the row count. This lets the
            // controller report a total that differs from the rows passed in. With no model and no
            // ViewBag value, the count is 0.
            var totalUsers = ViewBag.TotalUsers is int countedUsers ? countedUsers : (Model?.Count ?? 0);
            // Math.Max clamps the result at zero. With a limit of 5 and 7 users, remaining is 0
            // rather than -2. When maxUsers is 0 the result is also 0, but the card that shows it
            // is then hidden.
            var remaining = maxUsers > 0 ? Math.Max(0, maxUsers - totalUsers) : 0;
            // With a limit of 5, four users leave atLimit false and five or more set it true. A
            // limit of 0 never sets it.
            var atLimit = maxUsers > 0 && totalUsers >= maxUsers;

            WriteLiteral("\r\n");
            // Inline styles carry the request's CSP nonce so that a nonce-based policy allows
            // them. The nonce falls back to an empty string when the middleware did not store one.
            DefineSection("Styles", async() => {
                WriteLiteral("\r\n    <link rel=\"stylesheet\" href=\"https://cdn.datatables.net/1.13.6/css/dataTables." +
"bootstrap5.min.css\">\r\n    <link rel=\"stylesheet\" href=\"https://cdn.datatables.n" +
"et/responsive/2.5.0/css/responsive.bootstrap5.min.css\">\r\n    <style");
                BeginWriteAttribute("nonce", " nonce=\"", 1106, "\"", 1119, 1);
                WriteAttributeValue("", 1113, cspNonce, 1113, 6, false);
                EndWriteAttribute();
                WriteLiteral(@">
        .module-toolbar { background: linear-gradient(135deg, #6366f1 0%, #4f46e5 100%); border-radius: 12px; padding: 1.25rem 1.5rem; color: #fff; margin-bottom: 1.5rem; }
        .module-toolbar .badge { background: rgba(255,255,255,0.2); font-size: 0.85rem; padding: 0.5rem 1rem; }
        .login-tag { font-family: 'Courier New', monospace; background: #e0e7ff; color: #4338ca; padding: 2px 8px; border-radius: 4px; font-size: 13px; font-weight: 600; }
        .perm-pill { background: #f1f5f9; color: #64748b; font-size: 10.5px; padding: 2px 8px; border-radius: 4px; font-weight: 500; }
        .toggle-access { cursor: pointer; border: none; background: none; padding: 0; font-size: 1.3rem; }
    </style>
");
            }
            );
            WriteLiteral("\r\n");
            // Each lookup is serialized into a hidden div for client scripts to read. Razor's
            // Write HTML-encodes the JSON text, so quotes and angle brackets arrive encoded inside
            // the markup. A missing or wrongly typed value falls back to "{}" or "[]", so a reader
            // always gets parseable JSON.
            WriteLiteral("<div id=\"usuariosRoleLabels\" class=\"d-none\">");
            Write(JsonSerializer.Serialize(ViewBag.RoleLabels as Dictionary<string, string> ?? new Dictionary<string, string>()));
            WriteLiteral("</div>\r\n<div id=\"usuariosRoles\" class=\"d-none\">");
            // The cast to object lets the null-coalescing operator work on the dynamic ViewBag
            // value. Without it, the fallback would be resolved at run time against an unknown
            // type.
            Write(JsonSerializer.Serialize((object)ViewBag.Roles ?? new List<object>()));
            WriteLiteral("</div>\r\n<div id=\"usuariosRoleIcons\" class=\"d-none\">");
            Write(JsonSerializer.Serialize(ViewBag.RoleIcons as Dictionary<string, string> ?? new Dictionary<string, string>()));
            WriteLiteral("</div>\r\n");
            WriteLiteral("<div id=\"usuariosModulos\" class=\"d-none\">");
            Write(JsonSerializer.Serialize((object)ViewBag.Modules ?? new object[0]));
            WriteLiteral("</div>\r\n<div id=\"usuariosZonas\" class=\"d-none\">");
            Write(JsonSerializer.Serialize((object)ViewBag.Zones ?? new object[0]));
            WriteLiteral("</div>\r\n<div id=\"usuariosSucursales\" class=\"d-none\">");
            Write(JsonSerializer.Serialize((object)ViewBag.Branches ?? new object[0]));
            WriteLiteral("</div>\r\n<div id=\"usuariosPlanes\" class=\"d-none\">");
            Write(JsonSerializer.Serialize((object)ViewBag.Plans ?? new object[0]));
            WriteLiteral(@"</div>

<div class=""module-toolbar d-flex justify-content-between align-items-center flex-wrap gap-3"">
    <div>
        <div class=""d-flex align-items-center gap-3"">
            <div>
                <h4 class=""mb-0 fw-bold""><i class=""bi bi-shield-lock me-2""></i>Acceso y Permisos</h4>
                <div class=""opacity-75 mt-1"" style=""font-size:0.85rem"">Personalice lo que cada usuario puede ver, crear, editar y borrar en su sistema interno.</div>
            </div>
        </div>
    </div>
    <div class=""d-flex align-items-center gap-3"">
        <button type=""button"" class=""btn btn-light btn-sm fw-semibold shadow-sm"" data-action=""new-user"" ");
            // Writes a bare disabled attribute on the new-user button once the seat limit is
            // reached. Otherwise it writes nothing.
            Write(atLimit ? "disabled" : "");
            WriteLiteral(@"><i class=""bi bi-person-plus me-1""></i>Nuevo usuario</button>
    </div>
</div>
");
            // Shown together with the disabled button so the user sees why creation is blocked.
            // The message repeats the limit from maxUsers.
            if (atLimit)
            {
                WriteLiteral("<div class=\"alert alert-danger border-0 shadow-sm\" style=\"border-radius: 0.9rem;\"><i class=\"bi bi-exclamation-octagon-fill me-2\"></i>Alcanzó el límite de ");
                Write(maxUsers);
                WriteLiteral(" usuarios de su plan.</div>\r\n");
            }
            // The pattern match skips the alert when the value is missing or not an int. Zero
            // pending invitations also shows nothing.
            if (ViewBag.PendingInvitations is int pendingInvitations)
            {
                if (pendingInvitations > 0)
                {
                    WriteLiteral("<div class=\"alert alert-warning border-0 shadow-sm\" style=\"border-radius: 0.9rem;\"><i class=\"bi bi-hourglass-split me-2\"></i>Hay ");
                    Write(pendingInvitations);
                    WriteLiteral(" invitaciones pendientes");
                    // The expiry clause is added only when InvitationExpiryDays is an int. For
                    // example, 3 pending and 7 days reads "Hay 3 invitaciones pendientes que
                    // vencen en 7 días."
                    Write(ViewBag.InvitationExpiryDays is int expiryDays ? $" que vencen en {expiryDays} días" : "");
                    WriteLiteral(".</div>\r\n");
                }
            }
            // Reading TempData marks the entry for removal at the end of the request, so these
            // flash messages appear on one page load only.
            if (TempData["Success"] != null)
            {
                WriteLiteral("<div class=\"alert alert-success border-0 shadow-sm\" style=\"border-radius: 0.9rem;\"><i class=\"bi bi-check-circle-fill me-2\"></i>");
                Write(TempData["Success"]);
                WriteLiteral("</div>\r\n");
            }
            if (TempData["Error"] != null)
            {
                WriteLiteral("<div class=\"alert alert-danger border-0 shadow-sm\" style=\"border-radius: 0.9rem;\"><i class=\"bi bi-x-circle-fill me-2\"></i>");
                Write(TempData["Error"]);
                WriteLiteral("</div>\r\n");
            }
            WriteLiteral("\r\n<div class=\"row g-3 mb-4\">\r\n");
            // The seat card appears only for a valid license that has a limit. Without it, the row
            // keeps just the active and inactive cards.
            if (licInfo.IsValid && maxUsers > 0)
            {
                WriteLiteral(@"    <div class=""col-md-4"">
        <div class=""card border-0 shadow-sm h-100"" style=""border-radius: 0.9rem;"">
            <div class=""card-body"">
                <div class=""text-muted small"">Usuarios del plan</div>
                <div class=""fs-5 fw-bold""><span id=""userCount"">");
                Write(totalUsers);
                WriteLiteral("</span> de ");
                Write(maxUsers);
                WriteLiteral("</div>\r\n                <div");
                BeginWriteAttribute("class", " class=\"", 2410, "\"", 2520, 2);
                WriteAttributeValue("", 2418, "small mt-1", 2418, 10, true);
                // The colour is chosen from remaining. A value of 0 gives red bold text, 1 or 2
                // gives warning text, and anything higher adds no class. For example, remaining 2
                // renders class="small mt-1 text-warning".
                WriteAttributeValue(" ", 2428, remaining <= 0 ? "text-danger fw-semibold" : (remaining <= 2 ? "text-warning" : ""), 2429, 90, false);
                EndWriteAttribute();
                // The hidden usersRemaining input exposes the remaining seats to scripts without
                // having to parse the visible text.
                WriteLiteral(">Cupos disponibles</div>\r\n                <input type=\"hidden\" id=\"usersRemaining\"");
                BeginWriteAttribute("value", " value=\"", 2640, "\"", 2658, 1);
                WriteAttributeValue("", 2648, remaining, 2648, 10, false);
                EndWriteAttribute();
                WriteLiteral(" />\r\n            </div>\r\n        </div>\r\n    </div>\r\n");
            }
            WriteLiteral(@"    <div class=""col-md-4"">
        <div class=""card border-0 shadow-sm h-100"" style=""border-radius: 0.9rem;"">
            <div class=""card-body"">
                <div class=""text-muted small"">Activos</div>
                <div class=""fs-5 fw-bold text-success"">");
            Write(ViewBag.ActiveUsers);
            WriteLiteral(@"</div>
            </div>
        </div>
    </div>
    <div class=""col-md-4"">
        <div class=""card border-0 shadow-sm h-100"" style=""border-radius: 0.9rem;"">
            <div class=""card-body"">
                <div class=""text-muted small"">Inactivos</div>
                <div class=""fs-5 fw-bold text-secondary"">");
            Write(ViewBag.InactiveUsers);
            WriteLiteral(@"</div>
            </div>
        </div>
    </div>
</div>
");
            WriteLiteral(@"
<div class=""card border-0 shadow-sm mb-4"" style=""border-radius: 0.9rem;"">
    <div class=""card-body p-0"">
        <div class=""table-responsive"">
            <table id=""userTable"" class=""table table-hover align-middle mb-0 nowrap"" style=""width:100%;"">
                <thead class=""table-light"">
                    <tr>
                        <th>Nombre y Usuario</th>
                        <th>Tipo</th>
                        <th>Estado</th>
                        <th class=""text-end"">Acciones</th>
                    </tr>
");
            WriteLiteral("                </thead>\r\n");
            WriteLiteral("                <tbody>\r\n");
            // A null model leaves the body empty while the header and everything after it still
            // render.
            if (Model != null)
            {
                foreach (var user in Model)
                {
                    // Type is cast from the dynamic user and null becomes an empty string, so the
                    // string comparisons below never meet null.
                    string type = (string)(user.Type ?? "");
                    // The three staff types get a single "Acceso total" badge and skip the panel,
                    // zone and area details shown for other types.
                    bool isStaff = type == "Administrador" || type == "Supervisor" || type == "Operador";
                    // A null or empty area shows as "Sin área" in the pill and its tooltip.
                    string area = !string.IsNullOrEmpty((string)user.Area) ? (string)user.Area : "Sin área";
                    WriteLiteral("                    <tr data-status=\"");
                    Write(user.Status);
                    WriteLiteral("\" data-search=\"");
                    // Name and login are joined and lowercased into data-search for client-side
                    // filtering. For example, "Ana Ruiz" with login "aruiz" gives "ana ruiz
                    // aruiz", and a missing part becomes an empty string.
                    Write(((string)(user.Name ?? "") + " " + (string)(user.Login ?? "")).ToLower());
                    WriteLiteral("\">\r\n                        <td>\r\n                            <div>\r\n                                <div class=\"fw-bold text-dark\" style=\"font-size:14px\">");
                    Write(user.Name);
                    WriteLiteral("</div>\r\n                                <div class=\"mt-1\"><span class=\"login-tag\">@");
                    Write(user.Login);
                    WriteLiteral("</span></div>\r\n");
                    // Phone and email each show when present. The placeholder appears only when
                    // both are empty, which is why it sits in the else-if after the email check.
                    if (!string.IsNullOrEmpty((string)user.Phone))
                    {
                        WriteLiteral("                                <div class=\"small text-muted mt-1\"><i class=\"bi bi-telephone me-1\"></i>");
                        Write(user.Phone);
                        WriteLiteral("</div>\r\n");
                    }
                    if (!string.IsNullOrEmpty((string)user.Email))
                    {
                        WriteLiteral("                                <div class=\"small text-muted mt-1\"><i class=\"bi bi-envelope me-1\"></i>");
                        Write(user.Email);
                        WriteLiteral("</div>\r\n");
                    }
                    else if (string.IsNullOrEmpty((string)user.Phone))
                    {
                        WriteLiteral("                                <div class=\"small text-muted fst-italic mt-1\">Sin datos de contacto</div>\r\n");
                    }
                    WriteLiteral("                            </div>\r\n                        </td>\r\n                        <td>\r\n");
                    if (isStaff)
                    {
                        WriteLiteral("                            <span class=\"badge bg-primary-subtle text-primary border border-primary px-2 py-1\"><i class=\"bi bi-star-fill me-1\"></i>Acceso total</span>\r\n");
                    }
                    else
                    {
                        // Known non-staff types get fixed badges. Vendedor and Cobrador share
                        // "Personal de campo", and any other value, including an empty type, is
                        // printed as written.
                        if (type == "Tecnico")
                        {
                            WriteLiteral("                            <span class=\"badge bg-info-subtle text-info border border-info px-2 py-1\"><i class=\"bi bi-tools me-1\"></i>Técnico</span>\r\n");
                        }
                        else if (type == "Cliente")
                        {
                            WriteLiteral("                            <span class=\"badge bg-light text-secondary border px-2 py-1\"><i class=\"bi bi-person-vcard me-1\"></i>Cliente</span>\r\n");
                        }
                        else if (type == "Recepcion")
                        {
                            WriteLiteral("                            <span class=\"badge bg-light text-secondary border px-2 py-1\"><i class=\"bi bi-headset me-1\"></i>Recepción</span>\r\n");
                        }
                        else if (type == "Vendedor" || type == "Cobrador")
                        {
                            WriteLiteral("                            <span class=\"badge bg-warning-subtle text-warning border border-warning px-2 py-1\"><i class=\"bi bi-briefcase me-1\"></i>Personal de campo</span>\r\n");
                        }
                        else
                        {
                            WriteLiteral("                            <span class=\"badge bg-light text-secondary border px-2 py-1\"><i class=\"bi bi-person me-1\"></i>");
                            Write(type);
                            WriteLiteral("</span>\r\n");
                        }
                        // Convert.ToInt32 accepts numeric or boolean values, and true converts to
                        // 1. A null value, or any other number, shows the "sin acceso al panel"
                        // line instead.
                        if (user.PanelAccess != null && Convert.ToInt32(user.PanelAccess) == 1)
                        {
                            WriteLiteral("                            <div class=\"small text-success mt-1\"><i class=\"bi bi-check-circle me-1\"></i>Con acceso al panel</div>\r\n");
                        }
                        else
                        {
                            WriteLiteral("                            <div class=\"small text-muted mt-1\">");
                            Write(type);
                            WriteLiteral(" sin acceso al panel</div>\r\n");
                        }
                        // Only field types get a zone pill. A null Zone reads "Sin cuadrilla" for
                        // Tecnico and "Sin zona" for Vendedor and Cobrador.
                        if (type == "Tecnico" || type == "Vendedor" || type == "Cobrador")
                        {
                            WriteLiteral("                            <span class=\"perm-pill d-inline-block mt-1\"><i class=\"bi bi-geo-alt me-1\"></i>");
                            Write(user.Zone ?? (type == "Tecnico" ? "Sin cuadrilla" : "Sin zona"));
                            WriteLiteral("</span>\r\n");
                        }
                        WriteLiteral("                            <span class=\"perm-pill d-inline-block mt-1\"");
                        BeginWriteAttribute("title", " title=\"", 7420, "\"", 7434, 1);
                        WriteAttributeValue("", 7428, area, 7428, 5, false);
                        EndWriteAttribute();
                        WriteLiteral("><i class=\"bi bi-diagram-3 me-1\"></i>");
                        Write(area);
                        WriteLiteral("</span>\r\n");
                    }
                    WriteLiteral("                        </td>\r\n                        <td>\r\n                            <div class=\"small text-muted mb-1\">Alta: ");
                    // The signup date is shown as two-digit day and month followed by a four-digit
                    // year.
                    Write(user.CreatedAt.ToString("dd/MM/yyyy"));
                    WriteLiteral("</div>\r\n                            <div class=\"form-check form-switch mb-0\">\r\n                                <input class=\"form-check-input\" type=\"checkbox\" data-action=\"toggle-status\"");
                    // The id "usr-" plus the user id pairs the checkbox with the label below, so
                    // clicking the status badge also flips the switch. Ids must be unique per page
                    // for this pairing to hold.
                    BeginWriteAttribute("id", " id=\"", 8120, "\"", 8137, 2);
                    WriteAttributeValue("", 8125, "usr-", 8125, 4, true);
                    WriteAttributeValue("", 8129, user.Id, 8129, 8, false);
                    EndWriteAttribute();
                    WriteLiteral(" data-id=\"");
                    Write(user.Id);
                    WriteLiteral("\" data-login=\"");
                    Write(user.Login);
                    WriteLiteral("\" ");
                    // The switch starts checked for active users. The badge text and colour below
                    // follow the same Activo flag.
                    Write(user.Activo ? "checked" : "");
                    WriteLiteral(">\r\n                                <label class=\"form-check-label small\"");
                    BeginWriteAttribute("for", " for=\"", 8310, "\"", 8328, 2);
                    WriteAttributeValue("", 8316, "usr-", 8316, 4, true);
                    WriteAttributeValue("", 8320, user.Id, 8320, 8, false);
                    EndWriteAttribute();
                    WriteLiteral("><span");
                    BeginWriteAttribute("class", " class=\"", 8336, "\"", 8404, 2);
                    WriteAttributeValue("", 8344, "badge rounded-pill", 8344, 18, true);
                    WriteAttributeValue(" ", 8362, user.Activo ? "bg-success" : "bg-secondary", 8363, 41, false);
                    EndWriteAttribute();
                    WriteLiteral(">");
                    Write(user.Activo ? "Activo" : "Inactivo");
                    WriteLiteral("</span></label>\r\n                            </div>\r\n                        </td>\r\n");
                    // The edit button carries every field the edit form needs as data attributes,
                    // so it can be prefilled without another request. Missing values fall back to
                    // "General" for the area, 0 for the branch and an empty string for the rest.
                    WriteLiteral("                        <td class=\"text-end\" style=\"white-space:nowrap\">\r\n                            <button type=\"button\" class=\"btn btn-sm btn-outline-primary rounded-2 shadow-sm\" data-action=\"edit-user\" title=\"Ajustar Permisos y coordenadas\" data-id=\"");
                    Write(user.Id);
                    WriteLiteral("\" data-username=\"");
                    Write(user.Login);
                    WriteLiteral("\" data-name=\"");
                    Write(user.Name);
                    WriteLiteral("\" data-type=\"");
                    Write(user.Type);
                    WriteLiteral("\" data-area=\"");
                    Write(user.Area ?? "General");
                    WriteLiteral("\" data-branch=\"");
                    Write(user.BranchId ?? 0);
                    WriteLiteral("\" data-email=\"");
                    Write(user.Email ?? "");
                    WriteLiteral("\" data-phone=\"");
                    Write(user.Phone ?? "");
                    WriteLiteral("\" data-permissions=\"");
                    Write(user.Permissions ?? "");
                    WriteLiteral("\" data-notes=\"");
                    Write(user.Notes ?? "");
                    WriteLiteral("\"><i class=\"bi bi-gear-fill\"></i> Editar</button>\r\n                            <button type=\"button\" class=\"btn btn-sm btn-outline-secondary rounded-2 shadow-sm\" data-action=\"reset-password\" title=\"Restablecer contraseña\" data-id=\"");
                    Write(user.Id);
                    WriteLiteral("\" data-login=\"");
                    Write(user.Login);
                    WriteLiteral("\"><i class=\"bi bi-key-fill\"></i></button>\r\n");
                    // Comparing with true means a null or false CanDelete hides the delete button
                    // entirely.
                    if (user.CanDelete == true)
                    {
                        WriteLiteral("                            <button type=\"button\" class=\"btn btn-sm btn-outline-danger rounded-2 shadow-sm\" data-action=\"delete-user\" title=\"Eliminar Permanentemente\" data-id=\"");
                        Write(user.Id);
                        WriteLiteral("\" data-login=\"");
                        Write(user.Login);
                        WriteLiteral("\"><i class=\"bi bi-trash3-fill\"></i></button>\r\n");
                    }
                    WriteLiteral("                        </td>\r\n                    </tr>\r\n");
                }
            }
            WriteLiteral(@"                </tbody>
            </table>
        </div>
    </div>
</div>

<div class=""row g-3"">
    <div class=""col-md-12"">
        <div class=""alert alert-info border-0 shadow-sm d-flex align-items-center gap-3 py-3"" style=""border-radius: 0.9rem;"">
            <i class=""bi bi-info-circle-fill text-info fs-3""></i>
            <div style=""font-size:13.5px"">
                <span class=""fw-semibold d-block mb-1"">Recomendaciones de uso en este plan</span>
                Use el botón <strong>Editar</strong> para habilitar manualmente únicamente los módulos que desea mostrar en la barra lateral de cada agente/colaborador.
            </div>
        </div>
    </div>
</div>
");
            // The user form and the reset-password dialog markup come from the partial views,
            // rendered after the table.
            Write(await Html.PartialAsync("_UsuarioModal.cshtml"));
            WriteLiteral("\r\n");
            Write(await Html.PartialAsync("_ResetPasswordModal.cshtml"));
            WriteLiteral("\r\n");
            // The table plugin scripts load before the inline script, because the initialization
            // at DOMContentLoaded needs them.
            DefineSection("Scripts", async() => {
                WriteLiteral(@"
    <script src=""https://cdn.datatables.net/1.13.6/js/jquery.dataTables.min.js""></script>
    <script src=""https://cdn.datatables.net/1.13.6/js/dataTables.bootstrap5.min.js""></script>
    <script src=""https://cdn.datatables.net/responsive/2.5.0/js/dataTables.responsive.min.js""></script>
    <script src=""https://cdn.datatables.net/responsive/2.5.0/js/responsive.bootstrap5.min.js""></script>
    <script");
                BeginWriteAttribute("nonce", " nonce=\"", 10041, "\"", 10054, 1);
                WriteAttributeValue("", 10048, cspNonce, 10048, 6, false);
                EndWriteAttribute();
                // The inline script also carries the nonce. escapeHtml encodes the five
                // HTML-significant characters before values are placed into template strings. The
                // fetch calls read the antiforgery token from an input named
                // __RequestVerificationToken, which therefore has to exist on the page. In
                // deleteUser, id '1' gets a different warning text and is never posted, even when
                // the user confirms.
                WriteLiteral(@">
        const dtUrl = '/UsuariosApi/TablaUsuarios';

        function escapeHtml(value) {
            return String(value).replace(/&/g, '&amp;').replace(/</g, '&lt;').replace(/>/g, '&gt;').replace(/""/g, '&quot;').replace(/'/g, '&#39;');
        }

        function deleteUser(btn) {
            const id = btn.dataset.id;
            Swal.fire({
                title: '¿Eliminar usuario?',
                text: id === '1' ? 'Esta cuenta está protegida.' : '¿Confirma borrar a este usuario permanentemente?',
                icon: 'warning',
                showCancelButton: true,
                confirmButtonColor: '#dc3545',
                cancelButtonColor: '#6b7280',
                confirmButtonText: 'Sí, eliminar',
                cancelButtonText: 'No'
            }).then((result) => {
                if (result.isConfirmed && id !== '1') {
                    fetch(`/Usuarios/Eliminar/${id}`, { method: 'POST', headers: { 'RequestVerificationToken': document.querySelector('input[name=__RequestVerificationToken]').value } })
                        .then(r => r.json())
                        .then(data => {
                            if(data.success) {
    ");
                // After a successful delete, the table reloads through DataTableHelper and the
                // seat counter on the card is lowered by one, never going below zero. Nothing
                // changes when the server reports failure.
                WriteLiteral(@"                            window.DataTableHelper.reload('userTable');
                                // decrement counter
                                const el = document.getElementById('userCount');
                                if (el) {
                                    const cur = parseInt(el.innerText) || 0;
                                    el.innerText = Math.max(0, cur - 1) + ' usuarios';
                                }
                                Swal.fire({ icon: 'success', title: '¡Eliminado!', toast: true, position: 'top-end', showConfirmButton: false, timer: 1500 });
                            }
                        });
                }
            });
        }

        function toggleUserStatus(btn) {
            const id = btn.dataset.id;
            const status = btn.dataset.status;
            fetch(`/Usuarios/ToggleStatus/${id}`, { method: 'POST', headers: { 'RequestVerificationToken': document.querySelector('input[name=__RequestVerificationToken]').value } })
                .then(r => r.json())
                .the");
                // The status toggle posts without a body, and the server decides the new state.
                // The page then reloads the table rather than flipping the badge locally. The
                // DataTableHelper setup reads each row as an array by index, sorts by the second
                // column ascending and shows 15 rows per page.
                WriteLiteral(@"n(data => {
                    if(data.success) {
                        window.DataTableHelper.reload('userTable');
                        Swal.fire({ icon: 'success', title: '¡Actualizado!', toast: true, position: 'top-end', showConfirmButton: false, timer: 1500 });
                    }
                });
        }

        function openCustomRoleModal() {
            Swal.fire({ 
                title: 'Próximamente', 
                text: 'Los planes flexibles de permisos modular estarán disponibles en licencias corporativas y multicanal.', 
                icon: 'info',
                confirmButtonColor: '#4f46e5'
            });
        }

        document.addEventListener('DOMContentLoaded', function() {
            window.DataTableHelper.initTable('#userTable', {
                dataUrl: dtUrl,
                colvisStateKey: 'usuarios_columns_state',
                columns: [
                    { 
                        data: '0',
                        title: 'Acceso y Datos',
                        render: function(data, type, row) {
                            return `<div class=""fw-bold text-dark text-truncate"" style=""max-width:180PX;"" title=""${escapeHtml(data || '')}"">${escapeHtml(data || '-')}</div>
                                    <div class=""mt-1""><span class=""login-tag"">@${escapeHtml(row[6] || '')}</span></div>`;
                        }
                    },
                    { 
                        data: '1',
                        title: 'Cargo',
                        render: function(data, type, row) {
                            const icon = row[7] && row[7] !== '' ? row[7] : (data === 'Administrador' || data === 'Operador' ? 'bi-person-badge-fill' : 'bi-person');
                            return `<span class=""badge bg-light text-secondary border"">${escapeHtml(data || '-')}</span>`;
                        }
                    },
                    { 
                        data: '12',
                        title: 'Resumen de Branding y Facturación',
                        orderable: false,
                        render: function(data) { return data; }
                    },
                    { 
                        data: null,
                        orderable: false,
                        render: function(data, type, row) {
                            const id = row[5];
                            return `<button onclick=""ModalForm.open({ title: &quot;Editar Acceso de Usuario&quot;, endpoint: &quot;/Usuarios/Modal/&quot; + ${id} + &quot;?modal=1&quot;, width: 640 })"" class=""btn btn-sm btn-outline-primary rounded-2 shadow-sm""><i class=""bi bi-gear-fill""></i> Editar</button>`;
                        }
                    }
                ],
                order: [[1, 'asc']],
                pageLength: 15
            });
        });
    </script>
");
            }
            );
        }
        #pragma warning restore 1998
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute] public global::Microsoft.AspNetCore.Mvc.Rendering.IHtmlHelper<dynamic> Html { get; private set; } = default!;
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute] public EnlaceComercialPro.Services.ILicenseService LicenseService { get; private set; } = default!;
    }
}
#pragma warning restore 1591
