#pragma warning disable 1591

[assembly: global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemAttribute(typeof(AspNetCoreGeneratedDocument.Views_EnlaceComercialPro_GestorModulos), @"mvc.1.0.view", @"/Views/EnlaceComercialPro/GestorModulos.cshtml")]
namespace AspNetCoreGeneratedDocument
{
    using global::System;
    using global::System.Collections.Generic;
    using global::System.Linq;
    using global::System.Threading.Tasks;
    using global::Microsoft.AspNetCore.Mvc;
    using global::Microsoft.AspNetCore.Mvc.Rendering;
    using global::Microsoft.AspNetCore.Mvc.ViewFeatures;

    [global::System.Runtime.CompilerServices.CreateNewOnMetadataUpdateAttribute]
    [global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemMetadataAttribute("Identifier", "/Views/EnlaceComercialPro/GestorModulos.cshtml")]
    internal sealed class Views_EnlaceComercialPro_GestorModulos : global::Microsoft.AspNetCore.Mvc.Razor.RazorPage<dynamic>
    {
        #pragma warning disable 1998
        public async override global::System.Threading.Tasks.Task ExecuteAsync()
        {
            Layout = "~/Views/Shared/_Layout.cshtml";
            ViewData["Title"] = "Gestor de Módulos";
            ViewData["Subtitle"] = "Administra las funciones activas del ERP.";
            ViewData["MenuActivo"] = "GestorModulos";

            WriteLiteral(@"
<style>
    .form-switch .form-check-input {
        width: 2.5em;
        height: 1.25em;
        cursor: pointer;
    }
    .premium-card { transition: all 0.3s ease; }
    .premium-card:hover { transform: translateY(-3px); }
</style>

<div class=""container-fluid p-0"">
    <div id=""contenidoSistema"">

        <!-- GESTIÓN DE MÓDULOS DEL ERP -->
        <div class=""premium-card border-0 mb-4 bg-white border-start border-primary border-4 p-0 shadow-sm overflow-hidden"">
            <div class=""card-header bg-white py-3 d-flex justify-content-between align-items-center"">
                <h5 class=""fw-bold text-dark m-0""><i class=""bi bi-ui-checks-grid text-primary me-2""></i> Módulos y Funcionalidades Internas</h5>
            </div>
            <div class=""card-body p-0"" id=""contenedorModulosUI"">
                <div class=""text-center py-5 text-muted small"" id=""moduloLoader"">
                    <span class=""spinner-border spinner-border-sm me-2""></span> Estructurando árbol de módulos...
                </div>
            </div>
        </div>

    </div>
</div>

<script>
    // Script inline — NO en @section Scripts para compatibilidad con lazy-load

    if (typeof window._gestorModulosLoaded === 'undefined') {
        window._gestorModulosLoaded = true;

        var FAMILIAS_MAP = {
            ""FACTURACION"": { parentId: ""MOD_FACTURACION_GRP"", title: ""Ventas y Facturación"", icon: ""bi-cart"", color: ""primary"" },
            ""INVENTARIOS"": { parentId: ""MOD_INVENTARIOS_GRP"", title: ""Productos e Inventarios"", icon: ""bi-box-seam"", color: ""success"" },
            ""FINANZAS"": { parentId: ""MOD_FINANZAS"", title: ""Módulo Bancos"", icon: ""bi-bank"", color: ""info"" },
            ""PROVEEDORES"": { parentId: ""MOD_PROVEEDORES_GRP"", title: ""Proveedores y Compras"", icon: ""bi-truck"", color: ""danger"" },
            ""ADD"": { parentId: ""MOD_ADD"", title: ""Módulo ADD"", icon: ""bi-folder2-open"", color: ""primary"" },
            ""CUMPLIMIENTO"": { parentId: ""MOD_CUMPLIMIENTO_GRP"", title: ""Cumplimiento Fiscal"", icon: ""bi-shield-check"", color: ""warning"" },
            ""CONVERTIDOR"": { parentId: ""MOD_CONVERTIDOR_GRP"", title: ""Herramientas de Importación"", icon: ""bi-tools"", color: ""secondary"" },
            ""RRHH"": { parentId: ""MOD_RRHH_GRP"", title: ""Recursos Humanos"", icon: ""bi-people-fill"", color: ""info"" },
            ""CONFIGURACION"": { parentId: ""MOD_CONFIGURACION_GRP"", title: ""Configuración Sistema"", icon: ""bi-gear"", color: ""secondary"" },
            ""OTROS"": { parentId: ""MOD_OTROS_GRP"", title: ""Módulos Adicionales"", icon: ""bi-grid"", color: ""dark"" }
        };

        var MODULE_FAMILY_MAP = {
            ""MOD_INICIO"": ""OTROS"",
            ""MOD_FACTURACION_GRP"": ""FACTURACION"", ""MOD_POS"": ""FACTURACION"", ""MOD_PEDIDOS"": ""FACTURACION"",
            ""MOD_FACTURAS_SDK"": ""FACTURACION"", ""MOD_PAGOS_SDK"": ""FACTURACION"", ""MOD_CLIENTES"": ""FACTURACION"", 
            ""MOD_CLIENTES_SDK"": ""FACTURACION"", ""MOD_EMPRESAS_SDK"": ""FACTURACION"", ""MOD_CONTRARECIBOS"": ""FACTURACION"",
            ""MOD_FINANZAS"": ""FINANZAS"", ""MOD_SUBIRESTADO"": ""FINANZAS"", ""MOD_PAGOS"": ""FINANZAS"", 
            ""MOD_CONSULTARESTADO"": ""FINANZAS"", ""MOD_CONCILIAR_ESTADO"": ""FINANZAS"", ""MOD_FACTURAS_CTPQ"": ""FINANZAS"",
            ""MOD_INVENTARIOS_GRP"": ""INVENTARIOS"", ""MOD_PRODUCTOS"": ""INVENTARIOS"", ""MOD_ALMACEN"": ""INVENTARIOS"",
            ""MOD_PRODUCTOS_TIPOS"": ""INVENTARIOS"", ""MOD_LISTAPRECIOS"": ""INVENTARIOS"",
            ""MOD_PROVEEDORES_GRP"": ""PROVEEDORES"", ""MOD_COMPRAS_TEST"": ""PROVEEDORES"", ""MOD_PROVEEDORES"": ""PROVEEDORES"", ""MOD_XML_RECIBIDOS"": ""PROVEEDORES"",
            ""MOD_ADD"": ""ADD"", ""MOD_ADD_EXPLORADOR"": ""ADD"", ""MOD_ADD_REPORTEADOR"": ""ADD"",
            ""MOD_CUMPLIMIENTO_GRP"": ""CUMPLIMIENTO"", ""MOD_CUMPLIMIENTO"": ""CUMPLIMIENTO"", ""MOD_DESCARGA_SAT"": ""CUMPLIMIENTO"",
            ""MOD_CONVERTIDOR_GRP"": ""CONVERTIDOR"", ""MOD_CONVERTIDOR"": ""CONVERTIDOR"",
            ""MOD_REPORTES"": ""OTROS"",
            ""MOD_RRHH_GRP"": ""RRHH"", ""MOD_EMPLEADOS"": ""RRHH"",
            ""MOD_CONFIGURACION_GRP"": ""CONFIGURACION"", ""MOD_AJUSTES"": ""CONFIGURACION"", ""MOD_PARAMETROS"": ""CONFIGURACION"", ""MOD_INTEGRACIONES"": ""CONFIGURACION"",
            ""MOD_USUARIOS"": ""CONFIGURACION"", ""MOD_SALUD"": ""CONFIGURACION"", ""MOD_RESPALDOS"": ""CONFIGURACION"", ""MOD_GESTOR"": ""CONFIGURACION""
        };

        var escaparHtml = function(v) {
            return String(v == null ? '' : v)
                .replace(/&/g, '&amp;')
                .replace(/</g, '&lt;')
                .replace(/>/g, '&gt;')
                .replace(/""/g, '&quot;')
                .replace(/'/g, '&#39;');
        };

        var escaparJsEnAtributo = function(v) {
            return escaparHtml(String(v == null ? '' : v)
                .replace(/\\/g, '\\\\')
                .replace(/'/g, '\\\'')
                .replace(/\r/g, '\\r')
                .replace(/\n/g, '\\n'));
        };

        window.cargarModulosConfig = async function() {
            var container = document.getElementById('contenedorModulosUI');
            if (!container) return;
            try {
                var res = await fetch('/api/configuracion/modulos-config');
                var modulos = await res.json();
                
                if (!modulos || modulos.length === 0) {
                    container.innerHTML = '<div class=""text-center py-4"">No hay módulos configurados.</div>';
                    return;
                }

                var grouped = {};
                Object.keys(FAMILIAS_MAP).forEach(function(k) { grouped[k] = { parent: null, children: [] }; });

                modulos.forEach(function(m) {
                    var clave = m.clave || m.Clave;
                    var fam = MODULE_FAMILY_MAP[clave] || ""OTROS"";
                    if (!grouped[fam]) grouped[fam] = { parent: null, children: [] };
                    
                    if (FAMILIAS_MAP[fam] && FAMILIAS_MAP[fam].parentId === clave) {
                        grouped[fam].parent = m;
                    } else {
                        grouped[fam].children.push(m);
                    }
                });

                var html = '<div class=""accordion accordion-flush"" id=""modulosAccordion"">';

                var famKeys = Object.keys(grouped);
                famKeys.forEach(function(famKey, index) {
                    var group = grouped[famKey];
                    if (!group.parent && group.children.length === 0) return;

                    var famConfig = FAMILIAS_MAP[famKey] || FAMILIAS_MAP[""OTROS""];
                    var parentObj = group.parent || { Clave: 'DUMMY_'+famKey, Nombre: famConfig.title, Activo: true };
                    var pClave = parentObj.clave || parentObj.Clave;
                    var pNombre = parentObj.nombre || parentObj.Nombre || pClave;
                    var pActivo = parentObj.activo !== undefined ? parentObj.activo : (parentObj.Activo || false);
                    var pNombreHtml = escaparHtml(pNombre);
                    var pClaveHtml = escaparHtml(pClave);
                    var pNombreJs = escaparJsEnAtributo(pNombre);
                    var pClaveJs = escaparJsEnAtributo(pClave);
                    
                    html += ''
                    + '<div class=""accordion-item border-bottom"">'
                    + '  <h2 class=""accordion-header"" id=""heading-' + index + '"">'
                    + '    <button class=""accordion-button collapsed px-4 py-3 border-0 bg-light bg-opacity-50"" type=""button"" data-bs-toggle=""collapse"" data-bs-target=""#collapse-' + index + '"">'
                    + '      <div class=""d-flex align-items-center w-100 me-3"">'
                    + '        <div class=""bg-' + famConfig.color + ' bg-opacity-10 p-2 rounded me-3""><i class=""bi ' + famConfig.icon + ' text-' + famConfig.color + ' fs-5""></i></div>'
                    + '        <div class=""flex-grow-1"">'
                    + '          <span class=""d-block fw-bold text-dark fs-6"">' + pNombreHtml + '</span>'
                    + '          <code class=""text-muted small"">' + pClaveHtml + '</code>'
                    + '        </div>'
                    + '        <div class=""form-check form-switch ms-auto me-3 custom-switch-master"" onclick=""event.stopPropagation();"">'
                    + '          <input class=""form-check-input border-' + famConfig.color + '"" type=""checkbox"" id=""active-' + pClaveHtml + '"" ' + (pActivo ? 'checked' : '') + ' onchange=""toggleFamily(\'' + pClaveJs + '\', \'' + famKey + '\')"" style=""transform: scale(1.3); cursor: pointer;"" title=""Apagar/Encender todo el bloque"">'
                    + '        </div>'
                    + '      </div>'
                    + '    </button>'
                    + '  </h2>'
                    + '  <div id=""collapse-' + index + '"" class=""accordion-collapse collapse"" data-bs-parent=""#modulosAccordion"">'
                    + '    <div class=""accordion-body p-0"">'
                    + '      <table class=""table table-hover align-middle mb-0 w-100 table-borderless""><tbody>';

                    group.children.forEach(function(c) {
                        var cClave = c.clave || c.Clave;
                        var cNombre = c.nombre || c.Nombre || cClave;
                        var cActivo = c.activo !== undefined ? c.activo : (c.Activo || false);
                        var cNombreHtml = escaparHtml(cNombre);
                        var cClaveHtml = escaparHtml(cClave);
                        var cClaveJs = escaparJsEnAtributo(cClave);
                        
                        html += ''
                        + '<tr class=""border-bottom border-light"">'
                        + '  <td class=""ps-5 py-3"" style=""width: 45%;"">'
                        + '    <div class=""d-flex align-items-center"">'
                        + '      <i class=""bi bi-arrow-return-right me-3 text-muted opacity-50 fs-5""></i>'
                        + '      <div>'
                        + '        <span class=""fw-semibold text-secondary d-block"">' + cNombreHtml + '</span>'
                        + '        <code class=""text-muted"" style=""font-size:0.65rem;"">' + cClaveHtml + '</code>'
                        + '      </div>'
                        + '    </div>'
                        + '  </td>'
                        + '  <td class=""text-center"" style=""width: 15%;"">'
                        + '    <div class=""form-check form-switch d-inline-block"">'
                        + '      <input class=""form-check-input child-switch-' + famKey + '"" type=""checkbox"" id=""active-' + cClaveHtml + '"" ' + (cActivo ? 'checked' : '') + '>'
                        + '    </div>'
                        + '  </td>'
                        + '  <td style=""width: 25%;"">'
                        + '    <input type=""text"" class=""form-control form-control-sm border-0 border-bottom bg-transparent"" id=""name-' + cClaveHtml + '"" value=""' + cNombreHtml + '"" placeholder=""Alias personalizado..."">'
                        + '  </td>'
                        + '  <td class=""pe-4 text-end"" style=""width: 15%;"">'
                        + '    <button class=""btn btn-outline-primary btn-sm rounded shadow-sm"" onclick=""guardarConfigModulo(\'' + cClaveJs + '\', true)"">'
                        + '      <i class=""bi bi-check2""></i> Guardar'
                        + '    </button>'
                        + '  </td>'
                        + '</tr>';
                    });

                    html += ''
                    + '      </tbody></table>'
                    + '      <div class=""bg-light bg-opacity-25 p-3 text-end pe-4 border-top"">'
                    + '        <button class=""btn btn-' + famConfig.color + ' shadow-sm fw-bold px-4 rounded-pill"" onclick=""guardarFamiliaCompleta(\'' + famKey + '\', \'' + pClaveJs + '\', \'' + pNombreJs + '\')"">'
                    + '          <i class=""bi bi-cloud-arrow-up-fill me-1""></i> Guardar Cambios en [' + pNombreHtml + ']'
                    + '        </button>'
                    + '      </div>'
                    + '    </div>'
                    + '  </div>'
                    + '</div>';
                });

                html += '</div>';
                container.innerHTML = html;
            } catch (e) {
                container.innerHTML = '<div class=""text-center py-4 text-danger""><i class=""bi bi-exclamation-triangle""></i> Error al cargar árbol jerárquico de módulos.</div>';
            }
        };

        window.toggleFamily = function(parentClave, famKey) {
            var masterSwitch = document.getElementById('active-' + parentClave);
            if (!masterSwitch) return;
            var childSwitches = document.querySelectorAll('.child-switch-' + famKey);
            childSwitches.forEach(function(cb) { cb.checked = masterSwitch.checked; });
        };

        window.guardarConfigModulo = async function(clave, refreshSidebar) {
            var activoEl = document.getElementById('active-' + clave);
            var activo = activoEl ? activoEl.checked : false;
            var nombreEl = document.getElementById('name-' + clave);
            var nombre = nombreEl ? nombreEl.value : clave;

            try {
                var res = await fetch('/api/configuracion/modulos-config', {
                    method: 'POST',
                    headers: { 'Content-Type': 'application/json' },
                    body: JSON.stringify({ Clave: clave, Nombre: nombre, Activo: activo, RequierePin: false })
                });

                if (res.ok && refreshSidebar) {
                    if (typeof Swal !== 'undefined') Swal.fire({ icon: 'success', title: 'Guardado', text: 'La subfunción ' + clave + ' fue salvada con éxito.', timer: 1200, showConfirmButton: false });
                    if (window.parent && window.parent.updateSidebarVisibility) window.parent.updateSidebarVisibility();
                    if (window.updateSidebarVisibility) window.updateSidebarVisibility();
                }
                return res.ok;
            } catch (e) { return false; }
        };

        window.guardarFamiliaCompleta = async function(famKey, parentClave, parentName) {
            try {
                var parentActivoEl = document.getElementById('active-' + parentClave);
                await fetch('/api/configuracion/modulos-config', {
                    method: 'POST',
                    headers: { 'Content-Type': 'application/json' },
                    body: JSON.stringify({ Clave: parentClave, Nombre: parentName, Activo: parentActivoEl ? parentActivoEl.checked : false, RequierePin: false })
                });
            } catch (e) { }

            var childSwitches = document.querySelectorAll('.child-switch-' + famKey);
            var tareas = Array.from(childSwitches).map(function(cb) {
                var cClave = cb.id.replace('active-', '');
                return guardarConfigModulo(cClave, false);
            });

            var resultados = await Promise.all(tareas);
            if (resultados.every(function(r) { return r === true; })) {
                if (typeof Swal !== 'undefined') Swal.fire({ icon: 'success', title: 'Grupo Guardado', text: 'Todo el bloque ""' + parentName + '"" fue actualizado en la nube.', timer: 2000, showConfirmButton: false });
                if (window.parent && window.parent.updateSidebarVisibility) window.parent.updateSidebarVisibility();
                if (window.updateSidebarVisibility) window.updateSidebarVisibility();
            } else {
                if (typeof Swal !== 'undefined') Swal.fire('Advertencia', 'Algunos elementos de la familia no se pudieron actualizar correctamente.', 'warning');
            }
        };
    }

    // Auto-ejecutar
    if (document.readyState === 'loading') {
        document.addEventListener('DOMContentLoaded', function() { cargarModulosConfig(); });
    } else {
        setTimeout(function() { cargarModulosConfig(); }, 150);
    }
</script>
");
        }
        #pragma warning restore 1998
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.ViewFeatures.IModelExpressionProvider ModelExpressionProvider { get; private set; } = default!;
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.IUrlHelper Url { get; private set; } = default!;
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.IViewComponentHelper Component { get; private set; } = default!;
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.Rendering.IJsonHelper Json { get; private set; } = default!;
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.Rendering.IHtmlHelper<dynamic> Html { get; private set; } = default!;
    }
}
#pragma warning restore 1591
