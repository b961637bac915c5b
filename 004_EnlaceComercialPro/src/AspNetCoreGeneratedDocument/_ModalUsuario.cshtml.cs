/*
 * Writes one HTML form in a single pass of ExecuteAsync, reading everything it needs from ViewBag:
 * Parametros, Empresas, Timezones, Roles, Permisos, Sucursales and Tableros. Each entry is
 * optional, and a missing or null entry only drops its options or block, so the form still
 * renders. The page relies on the injected Html helper being set before ExecuteAsync runs, because
 * the antiforgery token is the first thing written after the form tag. Field names in the markup
 * are what the server-side binder sees on post, so renaming any of them changes what the receiving
 * action gets.
 */
#pragma warning disable 1591

[assembly: global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemAttribute(typeof(AspNetCoreGeneratedDocument.Modulos_Plataforma_Views_Usuarios__ModalUsuario), @"mvc.1.0.view", @"/Modulos/Plataforma/Views/Usuarios/_ModalUsuario.cshtml")]
namespace AspNetCoreGeneratedDocument
{
    using Microsoft.AspNetCore.Builder;
    using Microsoft.AspNetCore.Hosting;
    using Microsoft.AspNetCore.Http;
    using Microsoft.AspNetCore.Routing;
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Threading.Tasks;
    using Microsoft.AspNetCore.Mvc;
    using Microsoft.AspNetCore.Mvc.Rendering;
    using Microsoft.AspNetCore.Mvc.ViewFeatures;
    using EnlaceComercialPro;

#nullable restore
#line (1,2)-(1,19) "Modulos/Plataforma/Views/Usuarios/_ModalUsuario.cshtml"
using EnlaceComercialPro.Services;

#line default
#line hidden
#nullable disable

#nullable restore
#line (2,2)-(2,9) "Modulos/Plataforma/Views/Usuarios/_ModalUsuario.cshtml"
using System;

#line default
#line hidden
#nullable disable

#nullable restore
#line (3,2)-(3,16) "Modulos/Plataforma/Views/Usuarios/_ModalUsuario.cshtml"
using System.Linq;

#line default
#line hidden
#nullable disable

#nullable restore
#line (4,2)-(4,22) "Modulos/Plataforma/Views/Usuarios/_ModalUsuario.cshtml"
using System.Collections.Generic;

#line default
#line hidden
#nullable disable

#nullable restore
#line (5,2)-(5,42) "Modulos/Plataforma/Views/Usuarios/_ModalUsuario.cshtml"
using Microsoft.AspNetCore.Mvc.Rendering;

#line default
#line hidden
#nullable disable

#nullable restore
#line (6,2)-(6,64) "Modulos/Plataforma/Views/Usuarios/_ModalUsuario.cshtml"
using Microsoft.AspNetCore.Mvc.ModelBinding.Validation;

#line default
#line hidden
#nullable disable
    /// <summary>
    /// Registers the view path under which the Razor runtime finds this page, so the file's
    /// location and this identifier must stay in step.
    /// </summary>
    [global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemMetadataAttribute("Identifier", "/Modulos/Plataforma/Views/Usuarios/_ModalUsuario.cshtml")]
    [global::System.Runtime.CompilerServices.CreateNewOnMetadataUpdateAttribute]
    internal sealed class Modulos_Plataforma_Views_Usuarios__ModalUsuario : global::Microsoft.AspNetCore.Mvc.Razor.RazorPage<dynamic>
    {
        #pragma warning disable 1998
        /// <summary>
        /// The body never awaits, so the whole form is written synchronously before the returned
        /// task completes. Output order is exactly the order of the Write and WriteLiteral calls
        /// below.
        /// </summary>
        public async override global::System.Threading.Tasks.Task ExecuteAsync()
        {
            // The data-ajax attributes name onFormError as the failure handler, a function the
            // hosting page has to provide because nothing here defines it.
            WriteLiteral("    <form method=\"POST\" class=\"modal-content animate\"\r\n        data-ajax=\"true\" data-ajax-failure=\"onFormError\">\r\n        ");
#nullable restore
#line (11,9)-(11,39) "Modulos/Plataforma/Views/Usuarios/_ModalUsuario.cshtml"
    // Html is injected on activation, so this call needs the page to have been activated first; it
    // writes the hidden antiforgery input that the receiving POST action can validate.
    Write(Html.AntiForgeryToken());

#line default
#line hidden
#nullable disable
            WriteLiteral("\r\n        <input type=\"hidden\"");
            // An attribute opened with zero value parts renders as an empty value="", so Clave
            // always posts as an empty string unless client script fills it in.
            BeginWriteAttribute("value", " value=\"", 7034, "\"", 7036, 0);
            EndWriteAttribute();
            WriteLiteral(" name=\"Clave\" />\r\n        <input type=\"hidden\"");
            BeginWriteAttribute("value", " value=\"", 7115, "\"", 7117, 0);
            EndWriteAttribute();
            // EsRestablecerPassword is posted empty in the same way, and its name must match what
            // the handling action binds.
            WriteLiteral(" name=\"EsRestablecerPassword\" />\r\n        <input type=\"hidden\"");
            BeginWriteAttribute("value", " value=\"", 7214, "\"", 7216, 0);
            EndWriteAttribute();
            // This hidden DebeCambiarPassword always posts an empty value, so the name is present
            // even when the toggle checkbox further down is unchecked; when that checkbox is
            // checked, the form sends the name twice.
            WriteLiteral(" name=\"DebeCambiarPassword\" />\r\n");
            WriteLiteral("\r\n");
            WriteLiteral("        ");
#nullable restore
#line (17,9)-(33,14) "Modulos/Plataforma/Views/Usuarios/_ModalUsuario.cshtml"

            // The comparer is OrdinalIgnoreCase, so a parameter key "usuario" or "PASSWORD" is
            // skipped just like "Usuario" or "Password". Some of these names, such as Usuario, are
            // also rendered as visible inputs below, and skipping them keeps the form from posting
            // a second field under the same name.
            var ocultarCampos = new HashSet<string>(StringComparer.OrdinalIgnoreCase) {
                "Apellidos",
                "Empresa",
                "Usuario",
                "Password",
                "Revendedor",
                "Tarifa",
                "Configuracion",
                "EsAdminRevendedor"
            };
            // The "as" cast yields null when Parametros is missing or is any type other than
            // Dictionary<string, string>, and in either case no extra hidden inputs are written at
            // all.
            var parametros = ViewBag.Parametros as Dictionary<string, string>;
            if (parametros != null)
            {
                // Dictionary enumeration order is not guaranteed, so the order of the extra hidden
                // inputs is not something callers should depend on.
                foreach (var pair in parametros)
                {
                    // Worked example: for Parametros {"Origen": "x", "tarifa": "y"}, only Origen
                    // passes this check, because "tarifa" matches "Tarifa" without regard to case.
                    if (!ocultarCampos.Contains(pair.Key))
                    {

#line default
#line hidden
#nullable disable
            WriteLiteral("            <input type=\"hidden\"");
            // The value attribute is built from the single dynamic part pair.Value, and its false
            // flag means Razor HTML-encodes that part as it writes it.
            BeginWriteAttribute("value", " value=\"", 7773, "\"", 7785, 1);
#nullable restore
#line (35,35)-(35,43) "Modulos/Plataforma/Views/Usuarios/_ModalUsuario.cshtml"
// For the entry {"Origen": "x"} this part renders value="x", so the hidden input carries the
// entry's value.
WriteAttributeValue("", 7780, pair.Value, 7780, 8, false);

#line default
#line hidden
#nullable disable
            EndWriteAttribute();
            WriteLiteral(" name=\"");
#nullable restore
#line (35,52)-(35,60) "Modulos/Plataforma/Views/Usuarios/_ModalUsuario.cshtml"
// Write HTML-encodes the key, so a key holding quotes or angle brackets cannot break out of the
// name attribute.
Write(pair.Key);

#line default
#line hidden
#nullable disable
            WriteLiteral("\" />\r\n");
#nullable restore
#line (36,21)-(38,14) "Modulos/Plataforma/Views/Usuarios/_ModalUsuario.cshtml"
                    }
                }
            }

#line default
#line hidden
#nullable disable
            // These visible inputs are posted as Usuario, Nombres and Email. The empty spans next
            // to them hold no text when the form is rendered.
            WriteLiteral(@"
        <div>
            <label>Usuario</label>
            <input type=""text"" name=""Usuario"" autocomplete=""off"" />
            <span class=""text-red-500 text-left text-xs""></span>
        </div>
        <div>
            <label>Nombres</label>
            <input type=""text"" name=""Nombres"" autocomplete=""off"" />
            <span class=""text-red-500 text-left text-xs""></span>
        </div>
        <div>
            <label>Correo electrónico</label>
            <input type=""email"" name=""Email"" autocomplete=""off"" />
            <span class=""text-red-500 text-left text-xs""></span>
        </div>
        <Password></Password>
");
            // The Empresas checkboxes all share one name, so the browser posts one Empresas value
            // per checked box, and zero values when none is checked.
            WriteLiteral("        <div class=\"flex flex-col gap-1\">\r\n            <label>Empresas</label>\r\n");
#nullable restore
#line (58,13)-(61,14) "Modulos/Plataforma/Views/Usuarios/_ModalUsuario.cshtml"
            // Each item in ViewBag.Empresas is read through dynamic binding, so every element must
            // expose Id and Nombre or rendering throws at runtime.
            if (ViewBag.Empresas != null)
            {
                foreach (var em in ViewBag.Empresas)
                {

#line default
#line hidden
#nullable disable
            WriteLiteral("            <div class=\"flex gap-2 items-center\">\r\n                <input type=\"checkbox\" name=\"Empresas\"");
            BeginWriteAttribute("value", " value=\"", 8131, "\"", 8144, 1);
#nullable restore
#line (63,63)-(63,68) "Modulos/Plataforma/Views/Usuarios/_ModalUsuario.cshtml"
WriteAttributeValue("", 8139, em.Id, 8139, 5, false);

#line default
#line hidden
#nullable disable
            EndWriteAttribute();
            // The id is put together as "emp-" followed by the Id, so an empresa with Id 7 gets
            // id="emp-7". Duplicate Ids in the list would give several elements the same id.
            BeginWriteAttribute("id", " id=\"", 8145, "\"", 8159, 2);
            WriteAttributeValue("", 8150, "emp-", 8150, 4, true);
#nullable restore
#line (63,79)-(63,84) "Modulos/Plataforma/Views/Usuarios/_ModalUsuario.cshtml"
WriteAttributeValue("", 8154, em.Id, 8154, 5, false);

#line default
#line hidden
#nullable disable
            EndWriteAttribute();
            WriteLiteral(" />\r\n                <label");
            // The label's for value is built with the same "emp-" prefix as the checkbox id, which
            // lets a click on the name toggle the box; the two prefixes must be kept identical.
            BeginWriteAttribute("for", " for=\"", 8186, "\"", 8201, 2);
            WriteAttributeValue("", 8192, "emp-", 8192, 4, true);
#nullable restore
#line (64,33)-(64,38) "Modulos/Plataforma/Views/Usuarios/_ModalUsuario.cshtml"
WriteAttributeValue("", 8196, em.Id, 8196, 5, false);

#line default
#line hidden
#nullable disable
            EndWriteAttribute();
            WriteLiteral(">");
#nullable restore
#line (64,42)-(64,51) "Modulos/Plataforma/Views/Usuarios/_ModalUsuario.cshtml"
// Nombre is HTML-encoded by Write, so company names show up as literal text.
Write(em.Nombre);

#line default
#line hidden
#nullable disable
            WriteLiteral("</label>\r\n            </div>\r\n");
#nullable restore
#line (66,17)-(67,14) "Modulos/Plataforma/Views/Usuarios/_ModalUsuario.cshtml"
                }
            }

#line default
#line hidden
#nullable disable
            WriteLiteral("        </div>\r\n        <div>\r\n            <label for=\"Timezone\">Zona horaria</label>\r\n            <select id=\"Timezone\" name=\"Timezone\">\r\n");
#nullable restore
#line (72,17)-(75,22) "Modulos/Plataforma/Views/Usuarios/_ModalUsuario.cshtml"
                // Timezones items must expose Value and Text, which is the shape of
                // SelectListItem. No option is written as selected, so the browser preselects the
                // first one.
                if (ViewBag.Timezones != null)
                {
                    foreach (var option in ViewBag.Timezones)
                    {

#line default
#line hidden
#nullable disable
            // The option's value is what posts as Timezone, while Text is only displayed to the
            // user.
            WriteLiteral("                <option");
            BeginWriteAttribute("value", " value=\"", 11716, "\"", 11736, 1);
#nullable restore
#line (76,33)-(76,45) "Modulos/Plataforma/Views/Usuarios/_ModalUsuario.cshtml"
WriteAttributeValue("", 11724, option.Value, 11724, 12, false);

#line default
#line hidden
#nullable disable
            EndWriteAttribute();
            WriteLiteral(">");
#nullable restore
#line (76,48)-(76,59) "Modulos/Plataforma/Views/Usuarios/_ModalUsuario.cshtml"
Write(option.Text);

#line default
#line hidden
#nullable disable
            WriteLiteral("</option>\r\n");
#nullable restore
#line (77,21)-(78,18) "Modulos/Plataforma/Views/Usuarios/_ModalUsuario.cshtml"
                    }
                }

#line default
#line hidden
#nullable disable
            // Because RolClave is required and its first option has an empty value, browser
            // validation blocks submission until a real role is chosen.
            WriteLiteral(@"            </select>
        </div>
        <div>
            <label for=""RolClave"" class=""block text-sm font-medium text-gray-700 mb-2"">
                Rol del Usuario
            </label>
            <select id=""RolClave"" name=""RolClave"" required
                    class=""form-select custom-select w-full px-4 py-2.5 border border-gray-300 rounded-lg focus:outline-none focus:ring-2 focus:ring-indigo-500 focus:border-transparent transition-all appearance-none cursor-pointer bg-white"">
                <option");
            BeginWriteAttribute("value", " value=\"", 13010, "\"", 13018, 0);
            EndWriteAttribute();
            WriteLiteral(">Selecciona un rol</option>\r\n");
#nullable restore
#line (88,17)-(91,22) "Modulos/Plataforma/Views/Usuarios/_ModalUsuario.cshtml"
                // Role options use Id as the posted value and Nombre as the shown label.
                if (ViewBag.Roles != null)
                {
                    foreach (var rl in ViewBag.Roles)
                    {

#line default
#line hidden
#nullable disable
            WriteLiteral("                <option");
            BeginWriteAttribute("value", " value=\"", 13592, "\"", 13605, 1);
#nullable restore
#line (92,33)-(92,38) "Modulos/Plataforma/Views/Usuarios/_ModalUsuario.cshtml"
WriteAttributeValue("", 13600, rl.Id, 13600, 5, false);

#line default
#line hidden
#nullable disable
            EndWriteAttribute();
            WriteLiteral(">");
#nullable restore
#line (92,41)-(92,50) "Modulos/Plataforma/Views/Usuarios/_ModalUsuario.cshtml"
Write(rl.Nombre);

#line default
#line hidden
#nullable disable
            WriteLiteral("</option>\r\n");
#nullable restore
#line (93,21)-(94,18) "Modulos/Plataforma/Views/Usuarios/_ModalUsuario.cshtml"
                    }
                }

#line default
#line hidden
#nullable disable
            WriteLiteral("            </select>\r\n            <span></span>\r\n        </div>\r\n        <div>\r\n            <label>Roles adicionales</label>\r\n");
#nullable restore
#line (100,13)-(103,14) "Modulos/Plataforma/Views/Usuarios/_ModalUsuario.cshtml"
            // ViewBag.Roles is enumerated a second time here to build the RolesAdicionales
            // checkboxes, so both lists offer the same roles in the same order.
            if (ViewBag.Roles != null)
            {
                foreach (var rl in ViewBag.Roles)
                {

#line default
#line hidden
#nullable disable
            WriteLiteral("            <div class=\"flex gap-2 items-center\">\r\n                <input type=\"checkbox\" name=\"RolesAdicionales\"");
            BeginWriteAttribute("value", " value=\"", 14120, "\"", 14133, 1);
#nullable restore
#line (105,71)-(105,76) "Modulos/Plataforma/Views/Usuarios/_ModalUsuario.cshtml"
WriteAttributeValue("", 14128, rl.Id, 14128, 5, false);

#line default
#line hidden
#nullable disable
            EndWriteAttribute();
            // The "rol-" prefix keeps these ids apart from the "emp-", "per-" and "su-" ids, so a
            // role and a company with the same Id do not collide.
            BeginWriteAttribute("id", " id=\"", 14134, "\"", 14148, 2);
            WriteAttributeValue("", 14139, "rol-", 14139, 4, true);
#nullable restore
#line (105,87)-(105,92) "Modulos/Plataforma/Views/Usuarios/_ModalUsuario.cshtml"
WriteAttributeValue("", 14143, rl.Id, 14143, 5, false);

#line default
#line hidden
#nullable disable
            EndWriteAttribute();
            WriteLiteral(" />\r\n                <label");
            // The for value repeats the "rol-" prefix and Id so that it matches the checkbox id
            // built just above.
            BeginWriteAttribute("for", " for=\"", 14175, "\"", 14190, 2);
            WriteAttributeValue("", 14181, "rol-", 14181, 4, true);
#nullable restore
#line (106,33)-(106,38) "Modulos/Plataforma/Views/Usuarios/_ModalUsuario.cshtml"
WriteAttributeValue("", 14185, rl.Id, 14185, 5, false);

#line default
#line hidden
#nullable disable
            EndWriteAttribute();
            WriteLiteral(">");
#nullable restore
#line (106,42)-(106,51) "Modulos/Plataforma/Views/Usuarios/_ModalUsuario.cshtml"
Write(rl.Nombre);

#line default
#line hidden
#nullable disable
            WriteLiteral("</label>\r\n            </div>\r\n");
#nullable restore
#line (108,17)-(109,14) "Modulos/Plataforma/Views/Usuarios/_ModalUsuario.cshtml"
                }
            }

#line default
#line hidden
#nullable disable
            WriteLiteral("        </div>\r\n");
#nullable restore
#line (111,9)-(112,10) "Modulos/Plataforma/Views/Usuarios/_ModalUsuario.cshtml"
        // The explicit cast to IEnumerable is needed because LINQ extension methods such as Any
        // cannot bind on a dynamic value. If Permisos is present but not enumerable, the
        // conversion throws at runtime. When the value is null or empty, the whole Permisos block,
        // its hidden field included, is left out.
        if (ViewBag.Permisos != null && ((System.Collections.IEnumerable)ViewBag.Permisos).Cast<object>().Any())
        {

#line default
#line hidden
#nullable disable
            WriteLiteral("        <div>\r\n");
            // The empty hidden Permisos input makes sure the name always posts, so with no box
            // checked the server still receives an empty Permisos entry.
            WriteLiteral("            <label>Permisos</label>\r\n            <input type=\"hidden\" name=\"Permisos\"");
            BeginWriteAttribute("value", " value=\"", 14530, "\"", 14538, 0);
            EndWriteAttribute();
            WriteLiteral(" />\r\n");
#nullable restore
#line (116,13)-(117,14) "Modulos/Plataforma/Views/Usuarios/_ModalUsuario.cshtml"
            // This loop enumerates ViewBag.Permisos a second time after the Any check, and each
            // element must expose Id and Nombre.
            foreach (var pe in ViewBag.Permisos)
            {

#line default
#line hidden
#nullable disable
            WriteLiteral("            <div class=\"flex gap-2 items-center\">\r\n                <input type=\"checkbox\" name=\"Permisos\"");
            BeginWriteAttribute("value", " value=\"", 14680, "\"", 14693, 1);
#nullable restore
#line (119,63)-(119,68) "Modulos/Plataforma/Views/Usuarios/_ModalUsuario.cshtml"
WriteAttributeValue("", 14688, pe.Id, 14688, 5, false);

#line default
#line hidden
#nullable disable
            EndWriteAttribute();
            // Permission checkbox ids follow the pattern "per-" plus the Id, so Id 12 gives
            // id="per-12".
            BeginWriteAttribute("id", " id=\"", 14694, "\"", 14708, 2);
            WriteAttributeValue("", 14699, "per-", 14699, 4, true);
#nullable restore
#line (119,79)-(119,84) "Modulos/Plataforma/Views/Usuarios/_ModalUsuario.cshtml"
WriteAttributeValue("", 14703, pe.Id, 14703, 5, false);

#line default
#line hidden
#nullable disable
            EndWriteAttribute();
            WriteLiteral(" />\r\n                <label");
            // The label's for value uses the same "per-" prefix and Id, which ties it to the
            // checkbox above.
            BeginWriteAttribute("for", " for=\"", 14735, "\"", 14750, 2);
            WriteAttributeValue("", 14741, "per-", 14741, 4, true);
#nullable restore
#line (120,33)-(120,38) "Modulos/Plataforma/Views/Usuarios/_ModalUsuario.cshtml"
WriteAttributeValue("", 14745, pe.Id, 14745, 5, false);

#line default
#line hidden
#nullable disable
            EndWriteAttribute();
            WriteLiteral(">");
#nullable restore
#line (120,42)-(120,51) "Modulos/Plataforma/Views/Usuarios/_ModalUsuario.cshtml"
Write(pe.Nombre);

#line default
#line hidden
#nullable disable
            // The small element after the name shows the Id in parentheses, so a permission named
            // Ventas with Id 12 reads "Ventas (12)".
            WriteLiteral(" <small class=\"text-gray-400\">(");
#nullable restore
#line (120,84)-(120,89) "Modulos/Plataforma/Views/Usuarios/_ModalUsuario.cshtml"
Write(pe.Id);

#line default
#line hidden
#nullable disable
            WriteLiteral(")</small></label>\r\n            </div>\r\n");
#nullable restore
#line (122,13)-(122,14) "Modulos/Plataforma/Views/Usuarios/_ModalUsuario.cshtml"
            }

#line default
#line hidden
#nullable disable
            WriteLiteral("        </div>\r\n");
#nullable restore
#line (124,9)-(126,10) "Modulos/Plataforma/Views/Usuarios/_ModalUsuario.cshtml"
        }
        // Sucursales is guarded the same way as Permisos: null or empty leaves out the whole
        // block, and a value that is not enumerable throws when the cast runs.
        if (ViewBag.Sucursales != null && ((System.Collections.IEnumerable)ViewBag.Sucursales).Cast<object>().Any())
        {

#line default
#line hidden
#nullable disable
            // The empty hidden Sucursales input makes the name post even when no branch is
            // checked.
            WriteLiteral("        <div>\r\n            <label>Sucursales</label>\r\n            <input type=\"hidden\" name=\"Sucursales\"");
            BeginWriteAttribute("value", " value=\"", 15110, "\"", 15118, 0);
            EndWriteAttribute();
            WriteLiteral(" />\r\n");
#nullable restore
#line (130,13)-(131,14) "Modulos/Plataforma/Views/Usuarios/_ModalUsuario.cshtml"
            foreach (var su in ViewBag.Sucursales)
            {

#line default
#line hidden
#nullable disable
            WriteLiteral("            <div class=\"flex gap-2 items-center\">\r\n                <input type=\"checkbox\" name=\"Sucursales\"");
            BeginWriteAttribute("value", " value=\"", 15262, "\"", 15275, 1);
#nullable restore
#line (133,65)-(133,70) "Modulos/Plataforma/Views/Usuarios/_ModalUsuario.cshtml"
WriteAttributeValue("", 15270, su.Id, 15270, 5, false);

#line default
#line hidden
#nullable disable
            EndWriteAttribute();
            // Branch ids use the three-character prefix "su-", so Id 3 gives id="su-3".
            BeginWriteAttribute("id", " id=\"", 15276, "\"", 15289, 2);
            WriteAttributeValue("", 15281, "su-", 15281, 3, true);
#nullable restore
#line (133,80)-(133,85) "Modulos/Plataforma/Views/Usuarios/_ModalUsuario.cshtml"
WriteAttributeValue("", 15284, su.Id, 15284, 5, false);

#line default
#line hidden
#nullable disable
            EndWriteAttribute();
            WriteLiteral(" />\r\n                <label");
            // The for value uses the same "su-" prefix, so the label matches its checkbox.
            BeginWriteAttribute("for", " for=\"", 15316, "\"", 15330, 2);
            WriteAttributeValue("", 15322, "su-", 15322, 3, true);
#nullable restore
#line (134,32)-(134,37) "Modulos/Plataforma/Views/Usuarios/_ModalUsuario.cshtml"
WriteAttributeValue("", 15325, su.Id, 15325, 5, false);

#line default
#line hidden
#nullable disable
            EndWriteAttribute();
            WriteLiteral(">");
#nullable restore
#line (134,41)-(134,50) "Modulos/Plataforma/Views/Usuarios/_ModalUsuario.cshtml"
Write(su.Nombre);

#line default
#line hidden
#nullable disable
            // As with permissions, the branch Id is shown in small text after Nombre.
            WriteLiteral(" <small class=\"text-gray-400\">(");
#nullable restore
#line (134,83)-(134,88) "Modulos/Plataforma/Views/Usuarios/_ModalUsuario.cshtml"
Write(su.Id);

#line default
#line hidden
#nullable disable
            WriteLiteral(")</small></label>\r\n            </div>\r\n");
#nullable restore
#line (136,13)-(136,14) "Modulos/Plataforma/Views/Usuarios/_ModalUsuario.cshtml"
            }

#line default
#line hidden
#nullable disable
            WriteLiteral("        </div>\r\n");
#nullable restore
#line (138,9)-(138,10) "Modulos/Plataforma/Views/Usuarios/_ModalUsuario.cshtml"
        }

#line default
#line hidden
#nullable disable
            // The toggle checkbox has no value attribute, so under standard HTML it posts "on"
            // when checked. Unchecked, it posts nothing, and only the empty hidden
            // DebeCambiarPassword reaches the server.
            WriteLiteral(@"        <div class=""text-right buttons-update"">
            <span class=""d-block form-checkbox w-full"">
                <div class=""flex gap-3 items-center"">
                    <span class=""w-1/2"">
                        <label for=""DebeCambiarPassword"">Debe cambiar contraseña</label>
                    </span>
                    <span class=""w-1/2 flex justify-start"">
                        <span class=""d-toggle form-checkbox w-full"">
                            <label class=""dtoggle"">
                                <input type=""checkbox"" name=""DebeCambiarPassword"" />
                                <span></span>
                            </label>
                        </span>
                    </span>
                </div>
            </span>
        </div>
");
            // The first option carries an empty value, so a user who leaves "Ninguno" selected
            // posts TableroInicio as an empty string.
            WriteLiteral("        <div>\r\n            <label for=\"TableroInicio\">Tablero de inicio</label>\r\n            <select id=\"TableroInicio\" name=\"TableroInicio\">\r\n                <option");
            BeginWriteAttribute("value", " value=\"", 16420, "\"", 16428, 0);
            EndWriteAttribute();
            WriteLiteral(">Ninguno</option>\r\n");
#nullable restore
#line (160,17)-(161,18) "Modulos/Plataforma/Views/Usuarios/_ModalUsuario.cshtml"
                // The "as" cast combined with the empty-sequence fallback means that a missing
                // Tableros entry, or one of any other type, renders only "Ninguno" and never
                // throws. Unlike the dynamic loops above, tb is strongly typed as Tablero here.
                foreach (var tb in ViewBag.Tableros as IEnumerable<Tablero> ?? Enumerable.Empty<Tablero>())
                {

#line default
#line hidden
#nullable disable
            WriteLiteral("                    <option");
            // Each dashboard posts its Clave as the value and shows Nombre as its text.
            BeginWriteAttribute("value", " value=\"", 16620, "\"", 16636, 1);
#nullable restore
#line (162,37)-(162,45) "Modulos/Plataforma/Views/Usuarios/_ModalUsuario.cshtml"
WriteAttributeValue("", 16628, tb.Clave, 16628, 8, false);

#line default
#line hidden
#nullable disable
            EndWriteAttribute();
            WriteLiteral(">");
#nullable restore
#line (162,48)-(162,57) "Modulos/Plataforma/Views/Usuarios/_ModalUsuario.cshtml"
Write(tb.Nombre);

#line default
#line hidden
#nullable disable
            WriteLiteral("</option>\r\n");
#nullable restore
#line (163,17)-(163,18) "Modulos/Plataforma/Views/Usuarios/_ModalUsuario.cshtml"
                }

#line default
#line hidden
#nullable disable
            WriteLiteral("            </select>\r\n        </div>\r\n");
            WriteLiteral("    </form>\r\n");
        }
        #pragma warning restore 1998
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public IModelExpressionProvider ModelExpressionProvider { get; private set; } = default!;
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public IUrlHelper Url { get; private set; } = default!;
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public IViewComponentHelper Component { get; private set; } = default!;
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public IJsonHelper Json { get; private set; } = default!;
        /// <summary>
        /// The antiforgery token at the top of the form is written through this helper. It stays at
        /// default! until the Razor activator assigns it, which is why ExecuteAsync must not run
        /// before activation.
        /// </summary>
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public IHtmlHelper<dynamic> Html { get; private set; } = default!;
    }
}
#pragma warning restore 1591
