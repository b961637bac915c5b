/*
 * Renders the page where operators choose which external SDK document modules are active. The
 * server side only picks the shared layout and sets ViewData; an embedded script fills the module
 * table from two configuration endpoints and posts the switched-on module IDs back. The script
 * defines cargarModulosSdk, toggleBadge and guardarConfigSdk on window once per window. It then
 * calls cargarModulosSdk outside that guard, so the table reloads every time the markup is
 * rendered or injected. The switches call toggleBadge, and the save button calls guardarConfigSdk,
 * which reads switch states from the DOM rather than from any stored list. Warning 1591 (missing
 * XML documentation) is silenced for the whole file.
 */
#pragma warning disable 1591

[assembly: global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemAttribute(typeof(AspNetCoreGeneratedDocument.Views_EnlaceComercialPro_SdkBridge), @"mvc.1.0.view", @"/Views/EnlaceComercialPro/SdkBridge.cshtml")]
namespace AspNetCoreGeneratedDocument
{
    using System;
    using System.Threading.Tasks;
    using Microsoft.AspNetCore.Mvc;
    using Microsoft.AspNetCore.Mvc.Rendering;
    using Microsoft.AspNetCore.Mvc.ViewFeatures;

    /// <summary>
    /// The Identifier metadata ties this class to /Views/EnlaceComercialPro/SdkBridge.cshtml, the
    /// same path the assembly-level attribute registers. CreateNewOnMetadataUpdate makes hot reload
    /// replace the class with a new type instead of editing it in place.
    /// </summary>
    [global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemMetadataAttribute("Identifier", "/Views/EnlaceComercialPro/SdkBridge.cshtml")]
    [global::System.Runtime.CompilerServices.CreateNewOnMetadataUpdateAttribute]
    internal sealed class Views_EnlaceComercialPro_SdkBridge : global::Microsoft.AspNetCore.Mvc.Razor.RazorPage<dynamic>
    {
        #line hidden
        #pragma warning disable 1998
        /// <summary>
        /// Runs from start to finish without awaiting anything, which is why warning 1998 is
        /// disabled around it. The output is the ViewData setup followed by one fixed block of
        /// markup and script, so no model or request data reaches the page.
        /// </summary>
        public override async Task ExecuteAsync()
        {
            // Unlike the salud view, which drops the layout when X-Requested-With is
            // XMLHttpRequest, this view sets the shared layout unconditionally, so every response
            // includes it.
            Layout = "~/Views/Shared/_Layout.cshtml";
            // Title and Subtitle are fixed text and do not depend on the request.
            ViewData["Title"] = "SDK Bridge BriteVex";
            ViewData["Subtitle"] = "Vinculación de documentos contables con el SDK de BriteVex.";
            // MenuActivo takes SdkBridge here and Configuracion in the salud view, so both views
            // write the same key with different values.
            ViewData["MenuActivo"] = "SdkBridge";
            // The spinner row is overwritten by cargarModulosSdk, which fetches all modules and
            // then the active ones, one after the other. A non-array reply throws its details or
            // message into an error row, and so does a body that is not JSON. A module counts as
            // active when its moduleId appears among the active ones: with all = [3, 5] and active
            // = [5], row 5 gets a checked switch and the badge, row 3 neither. Names pass through
            // esc. toggleBadge keeps at most one badge per row. guardarConfigSdk posts the checked
            // data-id values as integers (an empty array if none) and shows Swal messages only
            // when Swal is loaded.
            WriteLiteral("\n<style>\n    .premium-table th { font-weight: 600; text-transform: uppercase; letter-spacing: 0.5px; }\n</style>\n\n<div class=\"container-fluid p-0\">\n    <!-- GESTIÓN DE MÓDULOS BRITEVEX PARA SDK -->\n    <div class=\"border-0 mb-4 bg-white border-start border-success border-4 p-0 shadow-sm overflow-hidden\" style=\"border-radius: 6px;\">\n        <div class=\"card-header bg-white py-3 d-flex flex-wrap justify-content-between align-items-center gap-2\">\n            <h5 class=\"fw-bold text-dark m-0\"><i class=\"bi bi-box-arrow-up-right text-success me-2\"></i> Documentos BriteVex Vinculados al ERP</h5>\n            <button class=\"btn btn-success btn-sm shadow-sm px-3 fw-bold\" onclick=\"guardarConfigSdk()\"><i class=\"bi bi-cloud-arrow-up-fill me-1\"></i> Guardar Cambios SDK</button>\n        </div>\n        <div class=\"card-body p-0\">\n            <div class=\"px-3 py-2 bg-light border-bottom\">\n                <small class=\"text-muted\"><i class=\"bi bi-info-circle me-1\"></i> Activa los tipos de documento q" +
"ue Enlace Comercial utilizará para generar facturas, pagos y movimientos en BriteVex vía SDK.</small>\n            </div>\n            <div class=\"table-responsive\" style=\"max-height: 500px; overflow-y: auto;\">\n                <table class=\"premium-table align-middle mb-0 w-100 table table-hover\">\n                    <thead class=\"table-light\" style=\"position: sticky; top: 0; z-index: 1;\">\n                        <tr>\n                            <th class=\"ps-4 py-3\" style=\"font-size: 0.75rem;\">ID SDK</th>\n                            <th class=\"py-3\" style=\"font-size: 0.75rem;\">DOCUMENTO BRITEVEX</th>\n                            <th class=\"py-3 text-center\" style=\"font-size: 0.75rem;\">ESTADO ERP</th>\n                            <th class=\"pe-4 py-3\" style=\"font-size: 0.75rem;\">NOMBRE / CONCEPTO</th>\n                        </tr>\n                    </thead>\n                    <tbody id=\"tbodySdkModulos\">\n                        <tr>\n                            <td co" +
"lspan=\"4\" class=\"text-center py-5 text-muted small\">\n                                <span class=\"spinner-border spinner-border-sm me-2\"></span> Sincronizando con puente BriteVex...\n                            </td>\n                        </tr>\n                    </tbody>\n                </table>\n            </div>\n        </div>\n    </div>\n</div>\n\n<script>\n    // Script inline para compatibilidad con lazy-load\n\n    if (typeof window._sdkBridgeLoaded === \'undefined\') {\n        window._sdkBridgeLoaded = true;\n\n        function esc(s) { return (s == null ? \'\' : String(s)).replace(/[&<>\"\']/g, c => ({\'&\':\'&amp;\',\'<\':\'&lt;\',\'>\':\'&gt;\',\'\"\':\'&quot;\',\"\'\":\'&#39;\'}[c])); }\n\n        window.cargarModulosSdk = async function() {\n            var tbody = document.getElementById(\'tbodySdkModulos\');\n            if (!tbody) return;\n            try {\n                var resTodos = await fetch(\'/api/configuracion/todos-modulos-britevex\');\n                var todos = await resTodos.json();\n                \n                var resActivos = await fetch(\'/api/configuracion/modulos-sdk-activos\');\n                var activos = await resActivos.json();\n                \n                if (!Array.isArray(todos)) throw n" +
"ew Error(todos.details || todos.message || \"La API no devolvió un listado válido.\");\n                if (!Array.isArray(activos)) throw new Error(activos.details || activos.message || \"La API no devolvió activos.\");\n\n                var activeIds = activos.map(function(a) { return a.moduleId; });\n\n                var html = \'\';\n                todos.forEach(function(m) {\n                    var isChecked = activeIds.includes(m.moduleId);\n                    var badgePedidos = isChecked ? \'<span class=\"badge bg-primary ms-2\" style=\"font-size: 0.7rem;\"><i class=\"bi bi-cart-check me-1\"></i>Vinc. a Pedidos</span>\' : \'\';\n                    html += \'\'\n                        + \'<tr>\'\n                        + \'  <td class=\"ps-4 py-3 fw-bold text-muted\">\' + m.moduleId + \'</td>\'\n                        + \'  <td class=\"py-3 text-dark fw-bold d-flex align-items-center\" id=\"docType-\' + m.moduleId + \'\">\'\n                        + \'    <i class=\"bi bi-file-earmark-text me-2\"></i>\' + esc(m.documentTypeName)\n                        + \'    \' + badgePedidos\n                        + \'  </td>\'\n                        + \'  <td class=\"text-center py-3\">\'\n                        + \'    <div class=\"form-check form-switch d-inline-block\">\'\n                        + \'      <input class=\"form-check-input sdk-module-switch border-success\" type=\"checkbox\" data-id=\"\' + m.moduleId + \'\" onchange=\"toggleBadge(\' + m.moduleId + \', this.checked)\" \' + (isChecked ? \'checked\' : \'\') + \'>\'\n                        + \'    </div>\'\n                        + \'  </td>\'\n                        + \'  <td class=\"pe-4 py-3 text-muted small\">\' + esc(m.moduleName) + \'</td>\'\n                        + \'</tr>\';\n                });\n                tbody.innerHTML = html;\n            } catch (e) {\n                tbody.innerHTML = \'<tr><td colspan=\"4\" class=\"text-center py-4 text-danger\"><i class=\"bi bi-diagram-3 me-2\"></i> Error al establecer enlace con BriteVex SDK Server. Detalles: \' + e.message + \'</td></tr>\';\n            }\n        };\n\n        window.toggleBadge = function(moduleId, isChecked) {\n            var td = document.getElementById(\'docType-\' + moduleId);\n            if(!td) return;\n            var existingBadge = td.querySelector(\'.badge\');\n            if(isChecked && !existingBadge) {\n                 td.insertAdjacentHTML(\'beforeend\', \'<span class=\"badge bg-primary ms-2\" style=\"font-size: 0.7rem;\"><i class=\"bi bi-cart-check me-1\"></i>Vinc. a Pedidos</span>\');\n            } else if (!isChecked && existingBadge) {\n                 existingBadge.remove();\n            }\n        };\n\n        window.guardarConfigSdk = async function() {\n            var checkboxes = document.querySelectorAll(\'.sdk-module-switch\');\n            var activeIds = [];\n            checkboxes.forEach(function(cb) {\n                if(cb.checked) {\n                    activeIds.push(parseInt(cb.dataset.id));\n                }\n            });\n\n            try {\n                var res = await fetch(\'/api/configuracion/guardar-modulos-sdk\', {\n                    method: \'POST\',\n                    headers: {\'Content-Type\': \'application/json\'},\n                    body: JSON.stringify({ moduleIds: activeIds })\n                });\n\n                if(res.ok) {\n                    if (typeof Swal !== \'undefined\') Swal.fire({icon: \'success\', title: \'Sincronizado\', text: \'La configuración de exportación al SDK de BriteVex ha sido inyectada.\', timer: 2000, showConfirmButton: false});\n                } else {\n                    if (typeof Swal !== \'undefined\') Swal.fire(\'Error\', \'El puente SDK rechazó la configuración.\', \'error\');\n                }\n            } catch (e) {\n                if (typeof Swal !== \'undefined\') Swal.fire(\'Fallo de Red\', \'No se alcanzó el servidor proxy del SDK.\', \'error\');\n            }\n        };\n    }\n\n    // Auto-ejecutar\n    if (document.readyState === \'loading\') {\n        document.addEventListener(\'DOMContentLoaded\', function() { cargarModulosSdk(); });\n    } else {\n        setTimeout(function() { cargarModulosSdk(); }, 150);\n    }\n</script>\n");
        }
        #pragma warning restore 1998
        #nullable restore
        /// <summary>
        /// Filled by Razor's property injection when the page is activated. The private setter
        /// means only activation assigns it, and the default! initializer only silences nullable
        /// warnings until then.
        /// </summary>
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public IModelExpressionProvider ModelExpressionProvider { get; private set; } = default!;
        #nullable disable
        #nullable restore
        /// <summary>
        /// Injected URL helper, assigned at activation like the other injected properties.
        /// </summary>
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public IUrlHelper Url { get; private set; } = default!;
        #nullable disable
        #nullable restore
        /// <summary>
        /// Injected view-component helper, assigned at activation.
        /// </summary>
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public IViewComponentHelper Component { get; private set; } = default!;
        #nullable disable
        #nullable restore
        /// <summary>
        /// Injected JSON helper for serializing values into markup, assigned at activation.
        /// </summary>
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public IJsonHelper Json { get; private set; } = default!;
        #nullable disable
        #nullable restore
        /// <summary>
        /// Injected HTML helper typed to dynamic, matching the page's RazorPage&lt;dynamic&gt;
        /// base.
        /// </summary>
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public IHtmlHelper<dynamic> Html { get; private set; } = default!;
        #nullable disable
    }
}
#pragma warning restore 1591
