/*
 * Renders the "Pedidos Inteligentes" order-entry page. A short server block picks the layout from
 * the modal query flag, reads the ClienteId and role claims, and writes the customer id and an
 * admin flag into two hidden inputs. Everything else is markup plus one browser script that does
 * all the work through fetch calls to JSON endpoints. A customer login loads its own plants,
 * frequent products and past orders as soon as the DOM is ready. An admin first picks a customer
 * in a ranked typeahead, which also loads a fiscal summary that can block or warn before sending.
 * The screens are redrawn from shared script globals, chiefly the carrito array, and enviarPedido
 * posts the cart as a JSON string nested inside a JSON body.
 */
#pragma warning disable 1591

[assembly: global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemAttribute(typeof(AspNetCoreGeneratedDocument.Views_EnlaceComercialPro_PedidosCliente), @"mvc.1.0.view", @"/Views/EnlaceComercialPro/PedidosCliente.cshtml")]
namespace AspNetCoreGeneratedDocument
{
    #line default
    using global::System;
    using System.Linq;
    using System.Threading.Tasks;
    using Microsoft.AspNetCore.Builder;
    using Microsoft.AspNetCore.Hosting;
    using Microsoft.AspNetCore.Http;
    using Microsoft.AspNetCore.Routing;
    using Microsoft.AspNetCore.Mvc;
    using Microsoft.AspNetCore.Mvc.Rendering;
    using Microsoft.AspNetCore.Mvc.ViewFeatures;
    #nullable restore
#line 1 "C:\Users\Welromex\aplicativo_beta\Views\_ViewImports.cshtml"

#line default
#line hidden
#nullable disable
#nullable restore
#line 2 "C:\Users\Welromex\aplicativo_beta\Views\_ViewImports.cshtml"
using Microsoft.AspNetCore.Mvc.Localization;

#line default
#line hidden
#nullable disable
#nullable restore
#line 3 "C:\Users\Welromex\aplicativo_beta\Views\_ViewImports.cshtml"

#line default
#line hidden
#nullable disable
#nullable restore
#line 4 "C:\Users\Welromex\aplicativo_beta\Views\_ViewImports.cshtml"

#line default
#line hidden
#nullable disable
#nullable restore
#line 6 "C:\Users\Welromex\aplicativo_beta\Views\_ViewImports.cshtml"
using System.Security.Claims;

#line default
#line hidden
#nullable disable
#nullable restore
#line 7 "C:\Users\Welromex\aplicativo_beta\Views\_ViewImports.cshtml"

#line default
#line hidden
#nullable disable
#nullable restore
#line 8 "C:\Users\Welromex\aplicativo_beta\Views\_ViewImports.cshtml"
using System.Net.Http;

#line default
#line hidden
#nullable disable
#nullable restore
#line 9 "C:\Users\Welromex\aplicativo_beta\Views\_ViewImports.cshtml"
using System.Text.Json;

#line default
#line hidden
#nullable disable
#nullable restore
#line 10 "C:\Users\Welromex\aplicativo_beta\Views\_ViewImports.cshtml"

#line default
#line hidden
#nullable disable
    /// <summary>
    /// RazorCompiledItemMetadata ties this page class to the view path it renders. The class
    /// derives from RazorPage&lt;dynamic&gt;, so the view takes no typed model and gets all its
    /// data from claims, the query string and the script's own API calls.
    /// </summary>
    [global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemMetadataAttribute("Identifier", "/Views/EnlaceComercialPro/PedidosCliente.cshtml")]
    [global::System.Runtime.CompilerServices.CreateNewOnMetadataUpdateAttribute]
    internal sealed class Views_EnlaceComercialPro_PedidosCliente : global::Microsoft.AspNetCore.Mvc.Razor.RazorPage<dynamic>
    {
        #pragma warning disable 1998
        /// <summary>
        /// Runs top to bottom once per request. The server block sets Layout, ViewData and the
        /// three user values first, because the attribute writes further down read clienteIdActual
        /// and esAdmin. Then the Styles section, the body markup and the Scripts section are
        /// emitted in that order. No statement awaits anything, so warning 1998 (async without
        /// await) is disabled around the method.
        /// </summary>
        public async override global::System.Threading.Tasks.Task ExecuteAsync()
        {
#nullable restore
#line 1 "C:\Users\Welromex\aplicativo_beta\Views\EnlaceComercialPro\PedidosCliente.cshtml"
  
    // Only the exact value "1" counts: ?modal=1 selects the modal layout. A missing parameter,
    // "0", "true" or a repeated parameter selects the full layout, because a StringValues compared
    // with a string matches only a single equal value.
    var isModal = Context.Request.Query["modal"] == "1";
    // This layout choice is independent of the frame check in enviarPedido, which compares
    // window.self with window.top in the browser and does not read this flag.
    Layout = isModal ? "~/Views/Shared/_LayoutModal.cshtml" : "~/Views/Shared/_Layout.cshtml";
    // Title and menu key are placed in ViewData for the layout; nothing else in this page reads
    // them back.
    ViewData["Title"] = "Pedidos Inteligentes";
    ViewData["MenuActivo"] = "Pedidos";

    // Defaults for an anonymous or claim-less request are customer id 0, empty role and not admin.
    // For a customer, the script treats id 0 as a user not linked to any company.
    int clienteIdActual = 0;
    string userRole = "";
    bool esAdmin = false;
    if (User.Identity != null && User.Identity.IsAuthenticated)
    {
        // If the ClienteId claim is missing, FirstOrDefault yields null, TryParse fails and
        // clienteIdActual becomes 0. A non-numeric value such as "abc" also gives 0, while "42"
        // gives 42.
        int.TryParse(User.Claims.FirstOrDefault(c => c.Type == "ClienteId")?.Value, out clienteIdActual);
        // Only the first role claim is read, so a user with several roles is judged by whichever
        // role claim comes first in the claim list.
        userRole = User.Claims.FirstOrDefault(c => c.Type == ClaimTypes.Role)?.Value ?? "";
        // NOTA: usa los MISMOS roles que AccountController (case-sensitive).
        esAdmin = userRole == "Admin" || userRole == "Staff" || userRole == "Administrador";
    }

#line default
#line hidden
#nullable disable

            // Line break written before the Styles section.
            WriteLiteral("\r\n");
            // Registers the Styles section as a callback. The layout decides where its output
            // lands, so this CSS is not written at this point of the body.
            DefineSection("Styles", async() => {
                // Page CSS. Several classes here are set by the script, not by the markup:
                // producto-card.agregado marks products already in the cart, chip-fiscal-estado
                // ok/warning/critico and chip-fiscal-item bad/warn colour the fiscal chip, and
                // alerta-row takes its colour from the issue type. The media query shrinks the
                // cart height and the quantity inputs on narrow screens.
                WriteLiteral(@"
    <style>
        .filtro-panel {
            background: #ffffff;
            border: 1px solid #dee2e6;
            border-top: 4px solid #0d6efd;
            border-radius: 8px;
        }
        .hover-card { transition: all 0.3s ease; border-radius: 1rem; cursor: pointer; }
        .hover-card:hover { transform: translateY(-4px); box-shadow: 0 .5rem 1rem rgba(0,0,0,.12)!important; }
        .producto-card {
            transition: all 0.2s ease;
            border: 1px solid #e9ecef;
            border-radius: 8px;
            padding: 10px 12px;
            cursor: pointer;
            background: #fff;
        }
        .producto-card:hover { border-color: #0d6efd; background-color: #f0f6ff; transform: translateX(3px); }
        .producto-card.agregado { border-left: 4px solid #198754; background-color: #f0fdf4; }
        .carrito-scrollable {
            max-height: 400px;
            overflow-y: auto;
        }
        .badge-freq { font-size: 0.65rem; }
        .search-highlight { background: #fff3cd; padding: 0 2px; border-radius: 2px; }
        .qty-input { width: 70px; text-align: center; font-weight: bold; }
        .empty-state { padding: 3rem 1rem; text-align: center; color: #6c757d; }
        .empty-state i { font-size: 3rem; display: block; margin-bottom: 0.5rem; opacity: 0.4; }
        .tab-historial { max-height: 350px; overflow-y: auto; }

        /* Panel admin — light theme alineado a resto de ECP (2026-05-26) */
        .admin-cliente-panel {
            background: #fffaef;
            border: 1px solid #ffe69c;
            border-left: 4px solid #ffc107;
            border-radius: 10px;
            padding: 1rem 1.25rem;
            margin-bottom: 1rem;
            box-shadow: 0 1px 3px rgba(0,0,0,.04);
        }
        .admin-cliente-panel .form-label { color: #856404; }
        .admin-cliente-panel .text-secondary { color: #6c757d !important; }
        #clienteSearchResults {
            position: absolute;
            z-index: 1000;
            width: 100%;
            max-height: 220px;
            overflow-y: auto;
            background: #fff;
            border: 1px solid #dee2e6;
            border-radius: 0 0 8px 8px;
            box-shadow: 0 6px 16px rgba(0,0,0,.15);
        }
        #clienteSearchResults .dropdown-item {
            padding: .5rem .75rem;
            cursor: pointer;
            font-size: .85rem;
        }
        #clienteSearchResults .dropdown-item:hover { background: #f0f6ff; }

        /* [2026-05-13 Fase B] Chip Fiscal del Cliente — light theme (2026-05-26) */
        .chip-fiscal-cliente {
            background: #ffffff;
            border: 1px solid #e9ecef;
            border-radius: 10px;
            padding: 12px 14px;
            color: #212529;
            font-size: 0.78rem;
        }
        .chip-fiscal-header {
            display: flex;
            align-items: center;
            gap: 8px;
            margin-bottom: 10px;
            font-size: 0.78rem;
            color: #856404;
            font-weight: 600;
        }
        .chip-fiscal-estado {
            margin-left: auto;
            padding: 3px 10px;
            border-radius: 12px;
            font-size: 0.7rem;
            font-weight: 700;
            text-transform: uppercase;
            letter-spacing: 0.5px;
        }
        .chip-fiscal-estado.ok      { background: rgba(25,135,84,0.25);  color: #6ee7b7; border: 1px solid rgba(25,135,84,0.5); }
        .chip-fiscal-estado.warning { background: rgba(255,193,7,0.25);  color: #ffd76b; border: 1px solid rgba(255,193,7,0.5); }
        .chip-fiscal-estado.critico { background: rgba(220,53,69,0.25);  color: #ff8a96; border: 1px solid rgba(220,53,69,0.5); }
        .chip-fiscal-grid {
            display: grid;
            grid-template-columns: repeat(auto-fit, minmax(140px, 1fr));
            gap: 6px;
        }
        .chip-fiscal-item {
            background: #f8f9fa;
            border: 1px solid #dee2e6;
            border-radius: 6px;
            padding: 6px 10px;
            display: flex;
            flex-direction: column;
            gap: 2px;
        }
        .chip-fiscal-item .label {
            font-size: 0.62rem;
            text-transform: uppercase;
            color: #6c757d;
            letter-spacing: 0.4px;
        }
        .chip-fiscal-item .value {
            font-size: 0.85rem;
            font-weight: 600;
            color: #212529;
        }
        .chip-fiscal-item.bad { border-color: #f5c2c7; background: #f8d7da; }
        .chip-fiscal-item.bad .value { color: #842029; }
        .chip-fiscal-item.warn { border-color: #ffe69c; background: #fff3cd; }
        .chip-fiscal-item.warn .value { color: #664d03; }
        .chip-fiscal-alertas .alerta-row {
            padding: 5px 10px;
            border-radius: 5px;
            margin-bottom: 4px;
            font-size: 0.72rem;
            display: flex;
            align-items: center;
            gap: 6px;
        }
        .chip-fiscal-alertas .alerta-row.critico {
            background: #f8d7da;
            border: 1px solid #f5c2c7;
            color: #842029;
        }
        .chip-fiscal-alertas .alerta-row.warning {
            background: #fff3cd;
            border: 1px solid #ffe69c;
            color: #664d03;
        }
        .chip-fiscal-alertas .alerta-row.info {
            background: #cfe2ff;
            border: 1px solid #9ec5fe;
            color: #084298;
        }

        .cliente-badge {
            background: #fff8e1;
            border: 1px solid #ffe082;
            border-radius: 20px;
            padding: 4px 12px;
            color: #856404;
            font-size: .8rem;
            font-weight: 600;
        }

        @media (max-width: 768px) {
            .carrito-scrollable { max-height: 300px; }
            .qty-input { width: 55px; }
        }
    </style>
");
            }
            );
            // Bootstrap toast shell that mostrarToast reuses, replacing its text and background
            // class on every call. After it begins the hidden input that carries the server-side
            // customer id to the script.
            WriteLiteral("\r\n<div class=\"toast-container position-fixed bottom-0 end-0 p-3\" style=\"z-index: 1055;\">\r\n    <div id=\"liveToast\" class=\"toast align-items-center text-white border-0\" role=\"alert\">\r\n        <div class=\"d-flex\">\r\n            <div class=\"toast-body fw-bold\" id=\"toastMessage\">Mensaje</div>\r\n            <button type=\"button\" class=\"btn-close btn-close-white me-2 m-auto\" data-bs-dismiss=\"toast\"></button>\r\n        </div>\r\n    </div>\r\n</div>\r\n\r\n<input type=\"hidden\" id=\"hdnClienteId\"");
            // Opens the value attribute of hdnClienteId so the customer id can be written into it.
            BeginWriteAttribute("value", " value=\"", 7327, "\"", 7352, 1);
#nullable restore
#line 63 "C:\Users\Welromex\aplicativo_beta\Views\EnlaceComercialPro\PedidosCliente.cshtml"
// Writes the integer id, which is 0 when the claim was missing or unparsable. The script reads it
// back with parseInt(...) || 0, so 0 here leaves the script's clienteId at 0.
WriteAttributeValue("", 7335, clienteIdActual, 7335, 17, false);

#line default
#line hidden
#nullable disable
            // Closes the customer-id attribute.
            EndWriteAttribute();
            // Second hidden input, which carries the admin flag.
            WriteLiteral(">\r\n<input type=\"hidden\" id=\"hdnEsAdmin\"");
            BeginWriteAttribute("value", " value=\"", 7392, "\"", 7422, 1);
#nullable restore
#line 64 "C:\Users\Welromex\aplicativo_beta\Views\EnlaceComercialPro\PedidosCliente.cshtml"
// Serialised as "1" or "0". The script's esAdmin constant is true only for the exact string '1'.
WriteAttributeValue("", 7400, esAdmin ? "1" : "0", 7400, 22, false);

#line default
#line hidden
#nullable disable
            // Closes the admin-flag attribute.
            EndWriteAttribute();
            // Header row with the page title. For admins, the customer search box is placed in
            // this same row.
            WriteLiteral(">\r\n\r\n<div class=\"container-fluid p-0\">\r\n    <!-- [2026-05-26] Search cliente movido al header (junto al titulo) para aprovechar\r\n         el espacio horizontal y no consumir 100px verticales del panel admin debajo. -->\r\n    <div class=\"d-flex justify-content-between align-items-center mb-3 border-bottom pb-2 gap-3 flex-wrap\">\r\n        <h3 class=\"fw-bold text-dark mb-0 fs-5 text-nowrap\"><i class=\"bi bi-cart-check text-primary me-2\"></i> Pedidos Inteligentes</h3>\r\n");
#nullable restore
#line 71 "C:\Users\Welromex\aplicativo_beta\Views\EnlaceComercialPro\PedidosCliente.cshtml"
         // Admin-only markup follows. For customers, the search input, the result list and the
         // hidden select do not exist. Several script functions that reach them return early or
         // use optional chaining when they are absent.
         if (esAdmin)
        {

#line default
#line hidden
#nullable disable
            // Typeahead markup. The visible input calls filtrarClientesAdmin on every keystroke
            // and on focus, and sends arrow, Enter and Escape keys to navegarDropdownClientes;
            // clienteDropdown is the absolutely positioned result list. The hidden select holds
            // the state: its value is the chosen customer id, its change event runs
            // onClienteAdminChange, and its disabled flag marks a customer as loaded.
            WriteLiteral(@"            <div class=""position-relative flex-grow-1"" style=""min-width: 320px; max-width: 720px;"">
                <i class=""bi bi-search position-absolute"" style=""left:10px; top:50%; transform:translateY(-50%); color:#6c757d; font-size:.85rem;""></i>
                <input type=""text"" id=""txtBuscarClienteAdmin"" class=""form-control form-control-sm border-warning ps-4""
                       placeholder=""Buscar cliente por nombre o RFC...""
                       oninput=""filtrarClientesAdmin(this.value)"" autocomplete=""off""
                       onfocus=""filtrarClientesAdmin(this.value)"" onkeydown=""navegarDropdownClientes(event)"">
                <div id=""clienteDropdown"" class=""list-group position-absolute shadow d-none w-100""
                     style=""z-index:9999; max-height:320px; overflow-y:auto; top:100%;""></div>
            </div>
            <!-- Select oculto: mantiene estado del cliente seleccionado (sel.value lectura) -->
            <select id=""selClienteAdmin"" onchange=""onClienteAdminChange(this)"" style=""display:none;"">
                <option");
            // Empty value attribute for the placeholder option.
            BeginWriteAttribute("value", " value=\"", 9008, "\"", 9016, 0);
            // An empty value sends onClienteAdminChange down its reset branch, because
            // parseInt('') is NaN and therefore falsy.
            EndWriteAttribute();
            // Placeholder text; cargarTodosLosClientes later replaces the whole option list,
            // including this option.
            WriteLiteral(@">-- Selecciona un cliente --</option>
            </select>
");
#nullable restore
#line 87 "C:\Users\Welromex\aplicativo_beta\Views\EnlaceComercialPro\PedidosCliente.cshtml"
        }

#line default
#line hidden
#nullable disable
            // Badge with the chosen customer's name. It stays hidden until onClienteAdminChange
            // fills lblClienteActual. Its close button clears the selection through
            // limpiarClienteAdmin and puts focus back in the search box, using optional chaining
            // because that box is absent for customers. Returning false cancels the button's
            // default action.
            WriteLiteral("        <span id=\"badgeClienteActual\" class=\"cliente-badge d-none\">\r\n            <i class=\"bi bi-person-fill me-1\"></i>\r\n            <span id=\"lblClienteActual\">—</span>\r\n            <button type=\"button\" class=\"btn-close ms-2\" style=\"font-size:.6rem; vertical-align:middle;\" title=\"Cambiar cliente\" onclick=\"limpiarClienteAdmin(); document.getElementById(\'txtBuscarClienteAdmin\')?.focus(); return false;\"></button>\r\n        </span>\r\n    </div>\r\n\r\n");
#nullable restore
#line 95 "C:\Users\Welromex\aplicativo_beta\Views\EnlaceComercialPro\PedidosCliente.cshtml"
     // Second admin-only block, holding the instruction banner with its loader and the fiscal
     // chip.
     if (esAdmin)
    {

#line default
#line hidden
#nullable disable
            // adminClientePanel is hidden once a customer finishes loading and is shown again on
            // reset. loaderClienteAdmin is visible only while the chosen customer's data is
            // loading.
            WriteLiteral(@"        <div class=""admin-cliente-panel"" id=""adminClientePanel"">
            <div id=""alertaClienteAdmin"" class=""text-warning small"" style=""display:block;"">
                <i class=""bi bi-shield-lock-fill me-1""></i>
                <strong>MODO ADMINISTRADOR.</strong> Escribe el nombre o RFC del cliente en el buscador superior para cargar su catálogo, plantas y precios.
            </div>
            <div id=""loaderClienteAdmin"" class=""mt-2 d-none"">
                <span class=""spinner-border spinner-border-sm text-warning me-2""></span>
                <small class=""text-warning"">Cargando datos del cliente...</small>
            </div>
        </div>
");
            // Fiscal chip skeleton. cargarResumenFiscal fills chipFiscalEstado, chipFiscalGrid and
            // chipFiscalAlertas, and removes d-none only after a successful summary; any failure
            // or reset hides the chip again.
            WriteLiteral(@"        <div id=""chipFiscalCliente"" class=""chip-fiscal-cliente mb-3 d-none"">
            <div class=""chip-fiscal-header"">
                <i class=""bi bi-clipboard2-data-fill me-1""></i>
                <span class=""fw-bold"">Datos Fiscales del Cliente</span>
                <span class=""chip-fiscal-estado"" id=""chipFiscalEstado""></span>
            </div>
            <div class=""chip-fiscal-grid"" id=""chipFiscalGrid""></div>
            <div id=""chipFiscalAlertas"" class=""chip-fiscal-alertas mt-2""></div>
        </div>
");
#nullable restore
#line 115 "C:\Users\Welromex\aplicativo_beta\Views\EnlaceComercialPro\PedidosCliente.cshtml"
    }

#line default
#line hidden
#nullable disable

            // panelPedido wraps the product search, the cart and the order history.
            WriteLiteral("\r\n    <div id=\"panelPedido\"");
            // Inline style built from three parts: the literal "display:", a conditional value and
            // a trailing ";".
            BeginWriteAttribute("style", " style=\"", 11088, "\"", 11135, 3);
            WriteAttributeValue("", 11096, "display:", 11096, 8, true);
            // Customers see the order panel at once. For admins it starts hidden, written as
            // style="display: none;", and onClienteAdminChange shows it after a customer is
            // chosen.
            WriteAttributeValue(" ", 11104, esAdmin ? "none" : "block", 11105, 29, false);
            WriteAttributeValue("", 11134, ";", 11134, 1, true);
            EndWriteAttribute();
            // Left column. Its counter lblContadorProductos is overwritten by
            // cargarHistorialProductos with the number of frequent products. The plant selector
            // row starts here.
            WriteLiteral(">\r\n        <div class=\"row g-3\">\r\n            <!-- ============== PANEL IZQUIERDO: BÚSQUEDA DE PRODUCTOS ============== -->\r\n            <div class=\"col-lg-6\">\r\n                <div class=\"card border-0 shadow-sm mb-3\">\r\n                    <div class=\"card-header bg-primary text-white py-2 d-flex justify-content-between align-items-center\">\r\n                        <span class=\"fw-bold\"><i class=\"bi bi-box-seam me-2\"></i>Mis Productos</span>\r\n                        <span class=\"badge bg-light text-primary\" id=\"lblContadorProductos\">0 productos</span>\r\n                    </div>\r\n                    <div class=\"card-body pb-2\">\r\n                        <div class=\"row g-2 mb-2\">\r\n                            <!-- Selector de Planta + boton gestionar -->\r\n                            <div class=\"col-8\">\r\n                                <label class=\"small fw-bold text-muted\"><i class=\"bi bi-geo-alt me-1\"></i>Planta / Sucursal:</label>\r\n                                <div class=\"input-group input-group-sm\">\r\n  ");
            // selPlanta uses plant names as option values. cargarPlantas rebuilds it from scratch,
            // and enviarPedido sends the selected value as Planta.
            WriteLiteral("                                  <select id=\"selPlanta\" class=\"form-select form-select-sm\">\r\n                                        <option");
            // Empty value means no specific plant. enviarPedido then sends an empty Planta and
            // leaves the plant line out of its confirmation text.
            BeginWriteAttribute("value", " value=\"", 12301, "\"", 12309, 0);
            EndWriteAttribute();
            // The + button calls abrirModalPlantas, which refuses to open without a selected
            // customer. The O.C. input is read at send time, trimmed and stored as OrdenCompra
            // inside the detail JSON; it is an empty string when left blank.
            WriteLiteral(@">-- Sin planta específica --</option>
                                    </select>
                                    <!-- [FIX 2026-05-23] boton gestionar plantas (alta/eliminar inline) -->
                                    <button class=""btn btn-outline-secondary"" type=""button"" onclick=""abrirModalPlantas()"" title=""Gestionar plantas del cliente"">
                                        <i class=""bi bi-plus-lg""></i>
                                    </button>
                                </div>
                            </div>
                            <!-- Orden de Compra -->
                            <div class=""col-4"">
                                <label class=""small fw-bold text-muted"" title=""Orden de Compra""><i class=""bi bi-receipt me-1""></i>O.C.:</label>
                                <input type=""text"" id=""txtOrdenCompraCliente"" class=""form-control form-control-sm"" placeholder=""Opcional"">
                            </div>
                        </div>
                ");
            // The product search box re-renders the list on every input, and its clear button
            // empties the box and re-renders. The two toggle buttons call cambiarFuente, which
            // rewrites their class names to show the active source.
            WriteLiteral(@"        <!-- Barra de búsqueda -->
                        <div class=""input-group input-group-sm mb-2"">
                            <span class=""input-group-text bg-white""><i class=""bi bi-search""></i></span>
                            <input type=""text"" id=""txtBuscarProducto"" class=""form-control"" placeholder=""Buscar producto por nombre o código..."" oninput=""filtrarProductos()"">
                            <button class=""btn btn-outline-secondary"" type=""button"" onclick=""document.getElementById('txtBuscarProducto').value=''; filtrarProductos();"">
                                <i class=""bi bi-x-lg""></i>
                            </button>
                        </div>
                        <!-- Toggle: Historial vs Catálogo -->
                        <div class=""d-flex gap-2 mb-2"">
                            <button class=""btn btn-sm btn-primary fw-bold flex-fill active"" id=""btnHistorial"" onclick=""cambiarFuente('historial')"">
                                <i class=""bi bi-clock-history me-");
            // Rest of the toggle and the list container. Its loading placeholder stays until
            // renderizarProductos runs after the first loads. For a customer login with no linked
            // company it is replaced by an error message instead.
            WriteLiteral(@"1""></i> Mis Frecuentes
                            </button>
                            <button class=""btn btn-sm btn-outline-secondary fw-bold flex-fill"" id=""btnCatalogo"" onclick=""cambiarFuente('catalogo')"">
                                <i class=""bi bi-grid me-1""></i> Catálogo Completo
                            </button>
                        </div>
                    </div>
                    <!-- Lista de productos -->
                    <div class=""card-body p-2 pt-0"" style=""max-height: 420px; overflow-y: auto;"" id=""listaProductos"">
                        <div class=""empty-state"">
                            <i class=""bi bi-hourglass-split""></i>
                            <small>Cargando productos...</small>
                        </div>
                    </div>
                </div>
            </div>

            <!-- ============== PANEL DERECHO: CARRITO ============== -->
            <div class=""col-lg-6"">
                <div class=""card border-0 shadow-sm mb-3"">
");
            // Right column: cart header. Its Vaciar button goes through limpiarCarrito, which asks
            // for confirmation and does nothing when the cart is already empty.
            WriteLiteral("                    <div class=\"card-header bg-primary text-white py-2 d-flex justify-content-between align-items-center\">\r\n                        <span class=\"fw-bold\"><i class=\"bi bi-cart3 me-2\"></i>Pedido Actual</span>\r\n                        <button class=\"btn btn-sm btn-outline-light py-0 px-2\" onclick=\"limpiarCarrito()\" title=\"Vaciar carrito\">\r\n                            <i class=\"bi bi-trash3 me-1\"></i> Vaciar\r\n                        </button>\r\n                    </div>\r\n                    <div class=\"card-body p-0\">\r\n                        <div class=\"table-responsive carrito-scrollable\">\r\n                            <table class=\"table table-hover table-sm mb-0 align-middle\" id=\"tablaCarrito\">\r\n                                <thead class=\"table-light small text-center text-uppercase sticky-top\" style=\"z-index: 1;\">\r\n                                    <tr>\r\n                                        <th style=\"width: 75px;\">Cant.</th>\r\n                                        <th style=\"width: 75");
            // These seven columns match colspan="7" in the empty row written by renderizarCarrito,
            // and the footer rows below use a five-column label cell, a value cell and a blank
            // cell.
            WriteLiteral(@"px;"">Código</th>
                                        <th class=""text-start"">Producto</th>
                                        <th style=""width: 85px;"" class=""text-end"">P. Unit.</th>
                                        <th style=""width: 65px;"" class=""text-end"">IVA</th>
                                        <th style=""width: 90px;"" class=""text-end"">Importe</th>
                                        <th style=""width: 40px;""></th>
                                    </tr>
                                </thead>
                                <tbody id=""tbodyCarrito"" class=""small"">
                                    <tr>
                                        <td colspan=""7"" class=""empty-state"">
                                            <i class=""bi bi-cart-x""></i>
                                            <small>Agrega productos desde la lista de la izquierda</small>
                                        </td>
                                    </tr>
                     ");
            // The totals footer is hidden at load. renderizarCarrito shows it as
            // table-footer-group while the cart has lines and hides it when the cart is empty,
            // rewriting the three labels with es-MX amounts.
            WriteLiteral(@"           </tbody>
                                <tfoot id=""tfootCarrito"" style=""display: none;"">
                                    <tr class=""small"">
                                        <td colspan=""5"" class=""text-end text-muted pe-2"">Subtotal:</td>
                                        <td class=""text-end fw-semibold text-dark pe-3"" id=""lblSubtotalCarrito"">$0.00</td>
                                        <td></td>
                                    </tr>
                                    <tr class=""small"">
                                        <td colspan=""5"" class=""text-end text-muted pe-2"">IVA:</td>
                                        <td class=""text-end fw-semibold text-dark pe-3"" id=""lblIvaCarrito"">$0.00</td>
                                        <td></td>
                                    </tr>
                                    <tr class=""table-success"">
                                        <td colspan=""5"" class=""text-end fw-bold text-dark fs-6 pe-2"">TOTAL:</");
            // Grand total cell, then the send panel, which is shown only while the cart has lines.
            // The notes textarea is trimmed and sent as NotasCliente.
            WriteLiteral(@"td>
                                        <td class=""text-end fw-bold text-success fs-5 pe-3"" id=""lblTotalCarrito"">$0.00</td>
                                        <td></td>
                                    </tr>
                                </tfoot>
                            </table>
                        </div>
                    </div>
                    <!-- Notas y enviar -->
                    <div class=""card-footer bg-white px-3 py-3"" id=""panelEnviar"" style=""display: none;"">
                        <div class=""mb-2"">
                            <label class=""small fw-bold text-muted""><i class=""bi bi-chat-left-text me-1""></i>Notas u observaciones (opcional):</label>
                            <textarea id=""txtNotas"" class=""form-control form-control-sm"" rows=""2"" placeholder=""Ej: Entregar antes de las 2pm, incluir factura...""></textarea>
                        </div>
                        <button class=""btn btn-success fw-bold w-100 py-2 shadow-sm"" onclick=""enviarPedido");
            // The send button runs enviarPedido. enviarPedido finds it again with the selector
            // #panelEnviar button.btn-success to disable it and show a spinner, so changing its
            // classes would break that lookup. After it comes the collapsible past-orders card,
            // which starts expanded.
            WriteLiteral(@"()"">
                            <i class=""bi bi-send-check me-2""></i> ENVIAR PEDIDO
                        </button>
                    </div>
                </div>

                <!-- Mini historial de pedidos -->
                <div class=""card border-0 shadow-sm"">
                    <div class=""card-header bg-primary text-white py-2 d-flex justify-content-between align-items-center"" role=""button"" data-bs-toggle=""collapse"" data-bs-target=""#collapseHistorial"">
                        <span class=""fw-bold small""><i class=""bi bi-clock-history me-2""></i>Pedidos Anteriores</span>
                        <i class=""bi bi-chevron-down""></i>
                    </div>
                    <div class=""collapse show"" id=""collapseHistorial"">
");
            // The status filter re-renders from the cached order list without a new request.
            WriteLiteral("                        <div class=\"px-3 py-2 border-bottom bg-light d-flex gap-2 align-items-center flex-wrap\">\r\n                            <label class=\"small fw-bold text-muted mb-0\"><i class=\"bi bi-funnel me-1\"></i>Filtrar:</label>\r\n                            <select id=\"filtroEstatusHistorial\" class=\"form-select form-select-sm\" style=\"width:auto;\" onchange=\"renderizarHistorialPedidos()\">\r\n                                <option");
            // Empty value means no status filter.
            BeginWriteAttribute("value", " value=\"", 20748, "\"", 20756, 0);
            EndWriteAttribute();
            // Option values are compared with each order's upper-cased Estatus, so they must match
            // the server's status text, including the accent in EN PREPARACIÓN. FACTURADO is
            // handled apart: it is tested on the order notes through esFacturado, not on the
            // status.
            WriteLiteral(@">Todos los estatus</option>
                                <option value=""CREADO"">📥 Creados</option>
                                <option value=""EN PREPARACIÓN"">📦 En preparación</option>
                                <option value=""EN RUTA"">🚚 En ruta</option>
                                <option value=""ENTREGADO"">✅ Entregados</option>
                                <option value=""CANCELADO"">❌ Cancelados</option>
                                <option value=""FACTURADO"">🧾 Facturados</option>
                            </select>
                            <span class=""small text-muted ms-auto"" id=""contadorHistorial"">—</span>
                        </div>
                        <div class=""card-body p-0 table-responsive tab-historial"">
                            <table class=""table table-sm table-striped mb-0 small align-middle"">
                                <thead class=""table-light sticky-top"">
                                    <tr class=""text-center text-uppercase"">
     ");
            // Six columns, matching colspan="6" in the empty and no-match rows written by
            // renderizarHistorialPedidos.
            WriteLiteral(@"                                   <th>#</th>
                                        <th>Fecha</th>
                                        <th>Planta</th>
                                        <th>Productos</th>
                                        <th>Estatus</th>
                                        <th>Acciones</th>
                                    </tr>
                                </thead>
                                <tbody id=""tbodyHistorialPedidos"">
                                    <tr><td colspan=""6"" class=""text-center py-3 text-muted"">Cargando...</td></tr>
                                </tbody>
                            </table>
                        </div>
                    </div>
                </div>
            </div>
        </div>
    </div>
</div>

");
            // Scripts section. It loads SweetAlert2, which every dialog here uses as Swal,
            // followed by the page script.
            DefineSection("Scripts", async() => {
                WriteLiteral(@"
    <script src=""https://cdn.jsdelivr.net/npm/sweetalert2@11""></script>
    <script>
        // ── Estado Global ──────────────────────────────────────────────────────────
        const esAdmin      = document.getElementById('hdnEsAdmin').value === '1';
        let   clienteId    = parseInt(document.getElementById('hdnClienteId').value) || 0;
        let   clienteNombre = '';



        let historialProductos = [];
        let catalogoCompleto   = [];
        let fuenteActiva       = 'historial';
        let carrito            = [];
        let todosLosClientes   = []; // cache para búsqueda admin

        // ══════════════════════════════════════════════════════════════════════════════
        // INICIALIZACIÓN
        // ══════════════════════════════════════════════════════════════════════════════
        document.addEventListener('DOMContentLoaded', async () => {
            if (!esAdmin) {
                // Flujo normal: cliente ya tiene su ID del claim
                if (!clienteId || clienteId === 0) {
                    document.getElementById('listaProductos').innerHTML = `
                        <div class=""empty-state text-danger"">
                            <i class=""bi bi-exclamation-triangle""></i>
                            <small class=""fw-bold"">Tu usuario no está vinculado a una empresa.<br>Contacta a soporte.</small>
                        </div>`;
                    return;
                }
                await inicializarPedido(clienteId);
            } else {
                // Flujo admin: cargar lista de clientes en background
                cargarTodosLosClientes();
                document.getElementById('alertaClienteAdmin').style.display = 'block';
            }
        });

        async function inicializarPedido(idCliente) {
            clienteId = idCliente;
            historialProductos = [];
            catalogoCompleto   = [];
            carrito            = [];
            document.getElementById('selPlanta').innerHTML = '<");
                // After clearing the plant and product lists and drawing the empty cart, the three
                // loaders run in parallel. Each loader catches its own errors, so Promise.all
                // waits for all three and the product list is drawn even if one fails.
                // cargarMisPedidos draws the history table itself. cargarTodosLosClientes then
                // starts by showing a loading option in the hidden select.
                WriteLiteral(@"option value="""">-- Sin planta específica --</option>';
            document.getElementById('listaProductos').innerHTML = '<div class=""empty-state""><i class=""bi bi-hourglass-split""></i><small>Cargando productos...</small></div>';
            renderizarCarrito();

            await Promise.all([
                cargarPlantas(),
                cargarHistorialProductos(),
                cargarMisPedidos()
            ]);
            renderizarProductos();
        }

        // ══════════════════════════════════════════════════════════════════════════════
        // SELECTOR DE CLIENTE (SOLO ADMIN) — Lista desplegable
        // ══════════════════════════════════════════════════════════════════════════════
        async function cargarTodosLosClientes() {
            const sel = document.getElementById('selClienteAdmin');
            if (!sel) return;
            try {
                sel.innerHTML = '<option value="""">⏳ Cargando clientes...</option>';
                // [FIX 2026-05-13] Cambi");
                WriteLiteral(@"o de endpoint:
                //   antes: /api/EnlaceComercialPro/clientes (legado, podía duplicar)
                //   ahora: /api/EnlaceComercialPro/clientes-lista-basica
                //          - tiene OUTER APPLY anti-duplicados
                //          - excluye business entities sin orgCustomer (proveedores, etc.)
                //          - excluye DeletedOn
                const res = await fetch('/api/EnlaceComercialPro/clientes-lista-basica');
                if (!res.ok) {
                    sel.innerHTML = '<option value="""">⚠️ Error al cargar clientes</option>';
                    return;
                }
                const data = await res.json();
                todosLosClientes = data;

                // Dedup defensivo: si por alguna razón el backend devuelve duplicados,
                // los filtramos en cliente por BusinessEntityID
                const vistos = new Set();
                const dedup = data.filter(c => {
                    const id = c.BusinessEntityID || c.businessEntityID || c.id;
                    if (!id || vistos.has(id)) return false;
                    vistos.add(id);
                    return true;
                });

                let html = '<option value="""">-- Selecciona un cliente --</option>';
                dedup.forEach(c => {
                    const id   = c.BusinessEntityID || c.businessEntityID || c.id;
                    const name = c.OfficialName || c.officialName || c.cliente || '';
                    const rfcOk = rfcValido(c.RFC || c.rfc || '');
                    const label = rfcOk ? `${name} (${rfcOk})` : name;
                    html += `<option value=""${id}"">${label}</option>`;
                });
                sel.innerHTML = html;
                sel.disabled = false;
            } catch (e) {
                console.error('Error cargando clientes:', e);
                sel.innerHTML = '<option value="""">⚠️ Error de conexión</option>';
            }
        }

        // [RE");
                // dropdownActiveIdx is the keyboard highlight in the result list; -1 means no
                // highlight, and every new filter resets it. escapeHtmlClient turns null or
                // undefined into '' and escapes &, <, > and double quotes, so its output fits
                // element text and double-quoted attributes; single quotes are left unchanged.
                // rfcValido starts here: empty input gives '', the value is trimmed and
                // upper-cased, and a value made only of zeros gives ''.
                WriteLiteral(@"FACTOR 2026-05-26] Typeahead real con scoring y keyboard nav.
        // Reemplaza el patron viejo de filtrar <select> via display:none (UX mala porque
        // el dropdown nativo queda cerrado). Ahora un <div id=""clienteDropdown""> inline
        // muestra resultados rankeados por relevancia.
        let dropdownActiveIdx = -1;

        function escapeHtmlClient(s) { return String(s ?? '').replace(/[&<>""]/g, c => ({'&':'&amp;','<':'&lt;','>':'&gt;','""':'&quot;'}[c])); }

        // [2026-05-26] Sanea RFC: BriteVex mete '0000000000000' como placeholder para
        // ""RFC no capturado"", o el BusinessEntityID literal como ""11"" / ""10"" (legacy).
        // Devuelve string vacio si el valor no es un RFC valido (>= 10 chars con al menos
        // 3 letras al inicio).
        function rfcValido(raw) {
            if (!raw) return '';
            const s = String(raw).trim().toUpperCase();
            if (!s) return '';
            if (/^0+$/.test(s)) return '';                       // solo cero");
                // A digit-only string shorter than ten characters gives '', and any length outside
                // 10 to 13 gives ''. Examples: "11" gives '', " abc123456xyz " gives
                // "ABC123456XYZ", and a fourteen-character value gives ''. A digit-only string of
                // ten to thirteen characters passes. scoreClienteMatch compares the lower-cased
                // name and cleaned RFC with a query the caller has already lower-cased. An empty
                // query scores 50 for every customer, so all of them can appear.
                WriteLiteral(@"s
            if (/^[0-9]+$/.test(s) && s.length < 10) return '';  // ID interno legacy
            if (s.length < 10 || s.length > 13) return '';       // RFC mexicano: 12 fisica / 13 moral
            return s;
        }

        function scoreClienteMatch(cliente, qLow) {
            // Score:
            //  100 = nombre empieza con query
            //   90 = RFC empieza con query
            //   70 = palabra de nombre empieza con query (ej ""dist"" matchea ""DISTRIBUIDORA"")
            //   40 = substring en nombre
            //   30 = substring en RFC
            //    0 = no match
            const name = (cliente.OfficialName || cliente.officialName || '').toLowerCase();
            const rfc  = rfcValido(cliente.RFC || cliente.rfc || '').toLowerCase();
            if (!qLow) return 50; // sin query: score uniforme

            if (name.startsWith(qLow)) return 100;
            if (rfc && rfc.startsWith(qLow)) return 90;
            // word starts
            for (const w of nam");
                // Word matching splits the name on whitespace. For the query "dist":
                // "DISTRIBUIDORA NORTE" scores 100, "GRUPO DISTRIBUIDOR" scores 70, "MEGADIST"
                // scores 40, and a name with no match but RFC "DIST800101AB1" scores 90.
                // filtrarClientesAdmin clears the previous selection when the user types while the
                // hidden select is disabled, but keeps the typed text. It hides the list while the
                // customer cache is empty, as it is until cargarTodosLosClientes succeeds.
                WriteLiteral(@"e.split(/\s+/)) if (w.startsWith(qLow)) return 70;
            if (name.includes(qLow)) return 40;
            if (rfc && rfc.includes(qLow)) return 30;
            return 0;
        }

        function filtrarClientesAdmin(query) {
            const sel = document.getElementById('selClienteAdmin');
            const dd = document.getElementById('clienteDropdown');
            if (!sel || !dd) return;
            const q = (query || '').trim();
            const qLow = q.toLowerCase();
            dropdownActiveIdx = -1;

            // Si el select esta disabled (cliente ya seleccionado) y user tecleo:
            // re-habilitar el flujo sin borrar el texto.
            if (q.length > 0 && sel.disabled) {
                limpiarClienteAdmin(true /* preservar texto buscador */);
            }

            if (!todosLosClientes || todosLosClientes.length === 0) {
                dd.classList.add('d-none');
                return;
            }

            // Construir lista rankeada
");
                // Zero scores are dropped and higher scores come first. Equal scores are ordered
                // by OfficialName with localeCompare, using '' when only the lower-case key is
                // present, and only the top 30 are shown. With no match, the list shows a message
                // containing the escaped query. Each result reads its id, name and RFC with the
                // same key fallbacks used elsewhere, and name and RFC are highlighted against the
                // trimmed query.
                WriteLiteral(@"            const ranked = todosLosClientes
                .map(c => ({ c, score: scoreClienteMatch(c, qLow) }))
                .filter(r => r.score > 0)
                .sort((a, b) => b.score - a.score || (a.c.OfficialName || '').localeCompare(b.c.OfficialName || ''))
                .slice(0, 30); // limite UI

            if (ranked.length === 0) {
                dd.innerHTML = '<div class=""list-group-item text-muted small text-center py-3"">Sin coincidencias para ""' + escapeHtmlClient(q) + '""</div>';
                dd.classList.remove('d-none');
                return;
            }

            dd.innerHTML = ranked.map((r, i) => {
                const id   = r.c.BusinessEntityID || r.c.businessEntityID || r.c.id;
                const name = r.c.OfficialName || r.c.officialName || r.c.cliente || '';
                const rfc  = rfcValido(r.c.RFC || r.c.rfc || '');
                const nameHi = highlightMatch(name, q);
                const rfcHi = rfc
                    ? '<spa");
                // Customers without an accepted RFC get a warning badge instead. Each result is a
                // button carrying data-id and its position in data-idx. Selection runs on
                // mousedown, which fires before the document click handler hides the list, and the
                // preventDefault in seleccionarClienteDropdown keeps focus in the input.
                // highlightMatch escapes the text first and then escapes regex metacharacters in
                // the query, so input such as "a.b" matches literally.
                WriteLiteral(@"n class=""badge bg-light text-dark font-monospace ms-2"">' + highlightMatch(rfc, q) + '</span>'
                    : '<span class=""badge bg-warning-subtle text-warning-emphasis ms-2"" style=""font-size:.65rem;"" title=""Cliente sin RFC capturado en BriteVex""><i class=""bi bi-exclamation-triangle""></i> Sin RFC</span>';
                return `<button type=""button"" class=""list-group-item list-group-item-action py-1 small d-flex justify-content-between align-items-center""
                            data-id=""${id}"" data-idx=""${i}"" onmousedown=""seleccionarClienteDropdown(event, ${id})"">
                            <span><strong>${nameHi}</strong></span>${rfcHi}
                        </button>`;
            }).join('');
            dd.classList.remove('d-none');
        }

        function highlightMatch(text, query) {
            if (!query) return escapeHtmlClient(text);
            const t = escapeHtmlClient(text);
            const re = new RegExp('(' + query.replace(/[.*+?^${}()|[\]\\]/g, '\\$&') + '");
                WriteLiteral(@")', 'gi');
            return t.replace(re, '<mark style=""background:#fff3cd; padding:0;"">$1</mark>');
        }

        function seleccionarClienteDropdown(evt, id) {
            if (evt && evt.preventDefault) evt.preventDefault();
            const sel = document.getElementById('selClienteAdmin');
            if (!sel) return;
            // Asegurar que la option existe en el select (que tiene todos los clientes)
            let found = false;
            for (const opt of sel.options) { if (String(opt.value) === String(id)) { found = true; break; } }
            if (!found) {
                // Por seguridad: si no esta, crearla con label del dataset (sin placeholder 0000)
                const c = (todosLosClientes || []).find(x => String(x.BusinessEntityID || x.businessEntityID || x.id) === String(id));
                if (c) {
                    const opt = document.createElement('option');
                    opt.value = id;
                    const rfcOk = rfcValido(c.RFC || c.rfc");
                // The search box then shows the customer name, with the RFC in parentheses only
                // when valid, and the list is hidden. A synthetic change event is dispatched
                // because setting sel.value from script does not fire onchange; that event runs
                // onClienteAdminChange. navegarDropdownClientes ignores keys while the list is
                // hidden or empty.
                WriteLiteral(@" || '');
                    opt.textContent = (c.OfficialName || '') + (rfcOk ? ' (' + rfcOk + ')' : '');
                    sel.appendChild(opt);
                }
            }
            sel.value = id;
            // Actualizar input visible al nombre selecto (sin placeholder 0000000000000)
            const c = (todosLosClientes || []).find(x => String(x.BusinessEntityID || x.businessEntityID || x.id) === String(id));
            const txt = document.getElementById('txtBuscarClienteAdmin');
            if (txt && c) {
                const rfcOk = rfcValido(c.RFC || c.rfc || '');
                txt.value = (c.OfficialName || '') + (rfcOk ? ' (' + rfcOk + ')' : '');
            }
            document.getElementById('clienteDropdown')?.classList.add('d-none');
            sel.dispatchEvent(new Event('change'));
        }

        function navegarDropdownClientes(evt) {
            const dd = document.getElementById('clienteDropdown');
            if (!dd || dd.classList.contains('d-n");
                // With three results and no highlight, ArrowDown moves to 0, then 1, then 2, and
                // stays at 2; ArrowUp stops at 0. Enter selects the highlighted item, or the only
                // result when just one is shown, and otherwise does nothing. Escape hides the
                // list. Other keys return early, so normal typing is untouched and the highlight
                // is not redrawn.
                WriteLiteral(@"one')) return;
            const items = dd.querySelectorAll('button[data-id]');
            if (items.length === 0) return;

            if (evt.key === 'ArrowDown') {
                evt.preventDefault();
                dropdownActiveIdx = Math.min(dropdownActiveIdx + 1, items.length - 1);
            } else if (evt.key === 'ArrowUp') {
                evt.preventDefault();
                dropdownActiveIdx = Math.max(dropdownActiveIdx - 1, 0);
            } else if (evt.key === 'Enter') {
                evt.preventDefault();
                if (dropdownActiveIdx >= 0 && items[dropdownActiveIdx]) {
                    seleccionarClienteDropdown(evt, items[dropdownActiveIdx].dataset.id);
                } else if (items.length === 1) {
                    seleccionarClienteDropdown(evt, items[0].dataset.id);
                }
                return;
            } else if (evt.key === 'Escape') {
                dd.classList.add('d-none');
                return;
            } else {
 ");
                // The active class moves to the highlighted button, which is scrolled into view.
                // The document-level click listener hides the list for any click outside both the
                // list and the search input. onClienteAdminChange keeps ids prefixed PROSPECTO_ as
                // strings and turns every other id into a number; the option text becomes the
                // display name. An empty or unparsable id takes the reset branch.
                WriteLiteral(@"               return;
            }

            items.forEach((it, i) => it.classList.toggle('active', i === dropdownActiveIdx));
            if (items[dropdownActiveIdx]) items[dropdownActiveIdx].scrollIntoView({ block: 'nearest' });
        }

        // Cerrar dropdown al hacer clic fuera
        document.addEventListener('click', (e) => {
            const dd = document.getElementById('clienteDropdown');
            const txt = document.getElementById('txtBuscarClienteAdmin');
            if (dd && txt && !dd.contains(e.target) && e.target !== txt) {
                dd.classList.add('d-none');
            }
        });

        async function onClienteAdminChange(sel) {
            let id = sel.value;
            const isProspecto = id.startsWith('PROSPECTO_');
            if (!isProspecto) id = parseInt(id);
            const nombre = sel.options[sel.selectedIndex]?.text || '';

            if (!id) {
                document.getElementById('panelPedido').style.display = 'none';
");
                // The reset branch hides the order panel, badge and fiscal chip, shows the admin
                // banner, and clears resumenFiscalCliente and the cart. For a real selection the
                // loader is shown and the hidden select is disabled, which is the flag
                // filtrarClientesAdmin reads as a loaded customer. The badge then receives the
                // name.
                WriteLiteral(@"                document.getElementById('alertaClienteAdmin').style.display = 'block';
                document.getElementById('adminClientePanel')?.classList.remove('d-none');
                document.getElementById('badgeClienteActual').classList.add('d-none');
                document.getElementById('chipFiscalCliente')?.classList.add('d-none');
                resumenFiscalCliente = null;
                carrito = [];
                return;
            }

            // Mostrar loading
            document.getElementById('alertaClienteAdmin').style.display = 'none';
            document.getElementById('loaderClienteAdmin').classList.remove('d-none');
            sel.disabled = true;

            // Mostrar badge
            clienteNombre = nombre;
            document.getElementById('lblClienteActual').textContent = nombre;
            document.getElementById('badgeClienteActual').classList.remove('d-none');

            // Mostrar panel y cargar datos
            document.getElement");
                // inicializarPedido is awaited, so plants, products and history are in place
                // before the loader hides. The fiscal summary starts afterwards and is not
                // awaited, so the chip can appear slightly later. The select stays disabled after
                // loading. limpiarClienteAdmin sets clienteId back to 0, which makes
                // abrirModalPlantas and enviarPedido refuse to act, and re-enables the select;
                // with preservarTexto true, the search text is kept.
                WriteLiteral(@"ById('panelPedido').style.display = 'block';
            await inicializarPedido(id);

            // [2026-05-13 Fase B] Cargar chip fiscal — solo para clientes reales (no prospectos)
            if (!isProspecto) {
                cargarResumenFiscal(id);
            }

            document.getElementById('loaderClienteAdmin').classList.add('d-none');
            // [2026-05-26] Cliente cargado: ocultar admin panel (banner amarillo) para liberar espacio.
            // Si el user quiere cambiar, lo hace desde el buscador del header o la X del badge.
            document.getElementById('adminClientePanel')?.classList.add('d-none');
        }

        function limpiarClienteAdmin(preservarTexto) {
            clienteId    = 0;
            clienteNombre = '';
            const sel = document.getElementById('selClienteAdmin');
            if (sel) { sel.value = ''; sel.disabled = false; }
            const txt = document.getElementById('txtBuscarClienteAdmin');
            if (txt && !preser");
                // Restores the pre-selection view: panel and badge hidden, banner and admin panel
                // shown, loader and chip hidden, summary and cart emptied. The product arrays and
                // the order cache are not cleared here; inicializarPedido replaces them on the
                // next selection.
                WriteLiteral(@"varTexto) txt.value = '';
            document.getElementById('panelPedido').style.display = 'none';
            document.getElementById('badgeClienteActual').classList.add('d-none');
            document.getElementById('alertaClienteAdmin').style.display = 'block';
            document.getElementById('adminClientePanel')?.classList.remove('d-none');
            document.getElementById('loaderClienteAdmin').classList.add('d-none');
            document.getElementById('chipFiscalCliente')?.classList.add('d-none');
            resumenFiscalCliente = null;
            carrito = [];
        }

        // ══════════════════════════════════════════════════════════════════════════════
        // [2026-05-13 Fase B] CHIP FISCAL DEL CLIENTE
        // Carga datos del cliente desde /api/EnlaceComercialPro/cliente-resumen-fiscal/{id}
        // y los muestra en una card compacta. Detecta issues críticos antes de enviar pedido.
        // ════════════════════════════════════════════════════════════════════");
                // resumenFiscalCliente holds the last successful summary or null, and enviarPedido
                // reads it for its checks. cargarResumenFiscal returns early when the chip markup
                // is absent, as it is for customer logins. A non-OK response or success false
                // hides the chip and clears the summary, so a failed load blocks nothing at send
                // time. Each issue carries a tipo (critico, warning or something else) and a
                // mensaje.
                WriteLiteral(@"══════════
        let resumenFiscalCliente = null;

        async function cargarResumenFiscal(id) {
            const chip = document.getElementById('chipFiscalCliente');
            const grid = document.getElementById('chipFiscalGrid');
            const estado = document.getElementById('chipFiscalEstado');
            const alertasBox = document.getElementById('chipFiscalAlertas');
            if (!chip || !grid) return;

            try {
                const res = await fetch(`/api/EnlaceComercialPro/cliente-resumen-fiscal/${id}`);
                if (!res.ok) { chip.classList.add('d-none'); resumenFiscalCliente = null; return; }
                const data = await res.json();
                if (!data.success) { chip.classList.add('d-none'); resumenFiscalCliente = null; return; }

                resumenFiscalCliente = data;

                // Determinar estado global
                const hayCritico = (data.issues || []).some(i => i.tipo === 'critico');
                const hayW");
                // The overall state follows the worst issue: any critico gives Bloqueado,
                // otherwise any warning gives Atención, otherwise OK. The grid marks RFC bad when
                // it is missing or 'N/A'. Moneda warns for any currencyId other than 3 and is bad
                // for 1, and bad wins when both apply; a missing currencyId flags nothing. A
                // missing payment method shows a default-PPD label and warns.
                WriteLiteral(@"arning = (data.issues || []).some(i => i.tipo === 'warning');
                if (hayCritico)      { estado.textContent = 'Bloqueado'; estado.className = 'chip-fiscal-estado critico'; }
                else if (hayWarning) { estado.textContent = 'Atención';  estado.className = 'chip-fiscal-estado warning'; }
                else                 { estado.textContent = 'OK';        estado.className = 'chip-fiscal-estado ok'; }

                // Renderizar grid de campos
                const items = [
                    { label: 'RFC',          value: data.rfc || '—',            bad: !data.rfc || data.rfc === 'N/A' },
                    { label: 'Régimen',      value: data.regimen || '—',        sub: data.regimenNombre },
                    { label: 'Moneda',       value: data.moneda || '—',         warn: data.currencyId && data.currencyId !== 3, bad: data.currencyId === 1 },
                    { label: 'Método Pago',  value: data.metodoPago || '— (default PPD)',  warn: !data.metodoPago },
    ");
                // A missing payment form shows a default-99 label and warns, a missing Uso CFDI is
                // bad, and the sales rep appears as "ID n" or Sin asignar. Each cell gets the
                // class bad, otherwise warn, otherwise none, and regimenNombre becomes the tooltip
                // of the value. Alert icons are chosen by tipo, with the info icon for anything
                // other than critico or warning, and the row class is the tipo itself.
                WriteLiteral(@"                { label: 'Forma Pago',   value: data.formaPago || '— (default 99)',    warn: !data.formaPago },
                    { label: 'Uso CFDI',     value: data.usoCfdi || '— Falta',  bad: !data.usoCfdi },
                    { label: 'Vendedor',     value: data.salesRepId ? `ID ${data.salesRepId}` : 'Sin asignar' },
                ];

                grid.innerHTML = items.map(it => `
                    <div class=""chip-fiscal-item ${it.bad ? 'bad' : (it.warn ? 'warn' : '')}"">
                        <span class=""label"">${it.label}</span>
                        <span class=""value"" title=""${it.sub || ''}"">${it.value}</span>
                    </div>
                `).join('');

                // Renderizar alertas
                if ((data.issues || []).length > 0) {
                    alertasBox.innerHTML = data.issues.map(i => {
                        const icon = i.tipo === 'critico' ? 'bi-x-octagon-fill'
                                   : i.tipo === 'warning' ? 'bi-exclam");
                // The chip is shown only after the grid and alerts are written. Any exception
                // hides it and clears the summary, the same as a failed response.
                WriteLiteral(@"ation-triangle-fill'
                                   : 'bi-info-circle-fill';
                        return `<div class=""alerta-row ${i.tipo}""><i class=""bi ${icon}""></i> ${i.mensaje}</div>`;
                    }).join('');
                } else {
                    alertasBox.innerHTML = '';
                }

                chip.classList.remove('d-none');
            } catch (err) {
                console.warn('[chipFiscal] Error cargando resumen:', err);
                chip.classList.add('d-none');
                resumenFiscalCliente = null;
            }
        }

        // ══════════════════════════════════════════════════════════════════════════════
        // TOAST
        // ══════════════════════════════════════════════════════════════════════════════
        function mostrarToast(mensaje, tipo = 'success') {
            const toastEl  = document.getElementById('liveToast');
            const toastMsg = document.getElementById('toastMessage');
            toastMsg.i");
                // tipo becomes a Bootstrap bg- class, so 'success' gives green and 'warning' gives
                // yellow. The class list is replaced entirely on each call, and a new Toast
                // instance closes itself after 3000 ms. cargarPlantas fetches the plants for the
                // current clienteId, ignores a non-OK response, and rebuilds the select starting
                // from the no-plant option.
                WriteLiteral(@"nnerText = mensaje;
            toastEl.className = `toast align-items-center text-white border-0 bg-${tipo}`;
            new bootstrap.Toast(toastEl, { delay: 3000 }).show();
        }

        // ══════════════════════════════════════════════════════════════════════════════
        // CARGA DE DATOS
        // ══════════════════════════════════════════════════════════════════════════════
        async function cargarPlantas() {
            try {
                const res = await fetch(`/api/pedidos/plantas-cliente/${clienteId}`);
                if (!res.ok) return;
                const data = await res.json();
                const sel  = document.getElementById('selPlanta');
                // [FIX 2026-05-23] Reset del select (mantiene primera opcion ""-- Sin planta --"").
                // Antes solo concatenaba con += → duplicaba opciones tras alta+refresh.
                sel.innerHTML = '<option value="""">-- Sin planta específica --</option>';
                data.forEach(p => {
   ");
                // Each plant name is both the value and the label, escaped. The name is what
                // enviarPedido sends, so no separate plant id exists on this page.
                // abrirModalPlantas warns and stops when no customer is selected.
                // renderListaPlantas returns an HTML string instead of writing to the page, so the
                // result can be embedded in the dialog's html.
                WriteLiteral(@"                 const nombre = p.NombrePlanta || p.nombrePlanta;
                    sel.innerHTML += `<option value=""${escapeHtmlClient(nombre)}"">${escapeHtmlClient(nombre)}</option>`;
                });
            } catch (e) { console.error(""Error cargando plantas:"", e); }
        }

        // [FIX 2026-05-23] Modal gestionar plantas del cliente activo (alta+eliminar inline).
        // Reusa el endpoint /api/plantas/* que ya usa Gestion de Clientes (ClientesSDK.cshtml).
        // El backend espera {IdPlanta: clienteId, NombrePlanta: nombre} — IdPlanta funciona
        // como ClienteID por convencion en PlantaService.
        async function abrirModalPlantas() {
            if (!clienteId) {
                Swal.fire('Selecciona cliente', 'Primero elige un cliente para gestionar sus plantas.', 'warning');
                return;
            }
            // Cargar plantas actuales y renderizar lista editable
            async function renderListaPlantas() {
                try {
                    const r = await fet");
                // A failed request or an empty list becomes a single message item. Names are
                // escaped for double quotes only, and then single quotes are backslash-escaped for
                // the onclick argument, so O'HARA becomes O\'HARA inside
                // eliminarPlantaPedido('...').
                WriteLiteral(@"ch(`/api/plantas/listar?clienteId=${clienteId}`);
                    if (!r.ok) return '<li class=""list-group-item text-muted small"">No se pudo cargar.</li>';
                    const plantas = await r.json();
                    if (!plantas || plantas.length === 0) {
                        return '<li class=""list-group-item text-muted small text-center"">Sin plantas registradas.</li>';
                    }
                    return plantas.map(p => {
                        const n = (p.nombrePlanta || p.NombrePlanta || '').replace(/""/g, '&quot;');
                        return `<li class=""list-group-item d-flex justify-content-between align-items-center py-2"">
                            <span><i class=""bi bi-geo-alt me-2 text-muted""></i>${n}</span>
                            <button class=""btn btn-sm btn-link text-danger p-0"" onclick=""eliminarPlantaPedido('${n.replace(/'/g, ""\\'"")}')"" title=""Eliminar""><i class=""bi bi-trash""></i></button>
                        </li>`;
                  ");
                // A fetch exception becomes an error item showing its message. The dialog holds
                // the list, an input capped at 100 characters, and an Agregar button that calls
                // agregarPlantaPedido. That button is plain markup and not one of SweetAlert2's
                // own buttons, so the dialog stays open while it works.
                WriteLiteral(@"  }).join('');
                } catch(e) { return '<li class=""list-group-item text-danger small"">Error: ' + e.message + '</li>'; }
            }

            const listaHtml = await renderListaPlantas();
            await Swal.fire({
                title: 'Plantas del cliente',
                html: `
                    <div class=""text-start"">
                        <ul id=""ulPlantasModal"" class=""list-group mb-3"" style=""max-height:240px;overflow-y:auto;"">${listaHtml}</ul>
                        <div class=""input-group input-group-sm"">
                            <input type=""text"" id=""txtNuevaPlantaModal"" class=""form-control"" placeholder=""Nombre de la nueva planta"" maxlength=""100"" autofocus>
                            <button class=""btn btn-success"" type=""button"" onclick=""agregarPlantaPedido()"">
                                <i class=""bi bi-plus-lg me-1""></i>Agregar
                            </button>
                        </div>
                    </div>`,
                showC");
                // Only a Cerrar button is shown. When the dialog closes, cargarPlantas refreshes
                // the main selector so additions and deletions appear there; rebuilding the select
                // resets its current choice to the first option. agregarPlantaPedido ignores a
                // blank name, upper-cases the name ("planta sur" becomes "PLANTA SUR") and sends
                // clienteId as IdPlanta. A failed save shows a message inside the open dialog
                // through showValidationMessage and keeps the typed text.
                WriteLiteral(@"ancelButton: false,
                showConfirmButton: true,
                confirmButtonText: 'Cerrar',
                confirmButtonColor: '#6c757d',
                width: 480
            });
            // Tras cerrar el modal, recargar el dropdown principal de plantas
            await cargarPlantas();
        }

        // Agregar nueva planta desde el modal — re-render la lista in-place.
        async function agregarPlantaPedido() {
            const input = document.getElementById('txtNuevaPlantaModal');
            const nombre = (input.value || '').trim();
            if (!nombre) return;
            try {
                const res = await fetch('/api/plantas/guardar', {
                    method: 'POST', headers: { 'Content-Type': 'application/json' },
                    body: JSON.stringify({ IdPlanta: clienteId, NombrePlanta: nombre.toUpperCase() })
                });
                if (!res.ok) {
                    Swal.showValidationMessage('No se pudo guardar la pla");
                // On success the input is cleared, and the list is fetched again and redrawn in
                // place inside the dialog. A failed reload yields an empty array and the no-plants
                // message.
                WriteLiteral(@"nta.');
                    return;
                }
                input.value = '';
                // Refrescar lista dentro del modal
                const r = await fetch(`/api/plantas/listar?clienteId=${clienteId}`);
                const plantas = r.ok ? await r.json() : [];
                const ul = document.getElementById('ulPlantasModal');
                if (ul) {
                    ul.innerHTML = plantas.length === 0
                        ? '<li class=""list-group-item text-muted small text-center"">Sin plantas registradas.</li>'
                        : plantas.map(p => {
                            const n = (p.nombrePlanta || p.NombrePlanta || '').replace(/""/g, '&quot;');
                            return `<li class=""list-group-item d-flex justify-content-between align-items-center py-2"">
                                <span><i class=""bi bi-geo-alt me-2 text-muted""></i>${n}</span>
                                <button class=""btn btn-sm btn-link text-danger p-0"" onclick=""");
                // eliminarPlantaPedido asks for confirmation first, then sends a DELETE with
                // clienteId and the URL-encoded name. A non-OK response leaves the screen
                // unchanged, and exceptions go only to the console.
                WriteLiteral(@"eliminarPlantaPedido('${n.replace(/'/g, ""\\'"")}')"" title=""Eliminar""><i class=""bi bi-trash""></i></button>
                            </li>`;
                          }).join('');
                }
            } catch (e) { console.error(e); }
        }

        async function eliminarPlantaPedido(nombre) {
            const conf = await Swal.fire({
                title: '¿Eliminar planta?', text: `""${nombre}"" se quitará del catálogo.`,
                icon: 'warning', showCancelButton: true,
                confirmButtonText: 'Sí, eliminar', confirmButtonColor: '#d33'
            });
            if (!conf.isConfirmed) return;
            try {
                const res = await fetch(`/api/plantas/eliminar?clienteId=${clienteId}&nombrePlanta=${encodeURIComponent(nombre)}`, { method: 'DELETE' });
                if (res.ok) {
                    // Reabrir modal con lista refrescada (cierra el actual y re-abre)
                    await abrirModalPlantas();
                }
            } ");
                // cargarHistorialProductos replaces historialProductos and sets the header
                // counter, for example "12 productos frecuentes". On failure the previous array
                // remains, which after inicializarPedido is empty. cargarCatalogoCompleto fetches
                // a catalogue whose URL has no customer id. A non-empty result is kept, so later
                // calls return at once, while an empty result is fetched again next time. Because
                // inicializarPedido empties catalogoCompleto, changing customer triggers a new
                // fetch.
                WriteLiteral(@"catch (e) { console.error(e); }
        }

        async function cargarHistorialProductos() {
            try {
                const res = await fetch(`/api/pedidos/historial-productos/${clienteId}`);
                if (!res.ok) return;
                historialProductos = await res.json();
                document.getElementById('lblContadorProductos').innerText = `${historialProductos.length} productos frecuentes`;
            } catch (e) { console.error(""Error cargando historial:"", e); }
        }

        async function cargarCatalogoCompleto() {
            if (catalogoCompleto.length > 0) return;
            try {
                const res = await fetch('/api/pedidos/catalogo-completo');
                if (!res.ok) return;
                catalogoCompleto = await res.json();
            } catch (e) { console.error(""Error cargando catálogo:"", e); }
        }

        // ══════════════════════════════════════════════════════════════════════════════
        // RENDERIZADO DE PRODU");
                // cambiarFuente stores the source and restyles both buttons. When the catalogue is
                // chosen but not yet loaded, a loading message is shown and rendering waits for
                // the fetch. Otherwise the list is redrawn at once.
                WriteLiteral(@"CTOS
        // ══════════════════════════════════════════════════════════════════════════════
        function cambiarFuente(fuente) {
            fuenteActiva = fuente;
            document.getElementById('btnHistorial').className = fuente === 'historial'
                ? 'btn btn-sm btn-primary fw-bold flex-fill active'
                : 'btn btn-sm btn-outline-secondary fw-bold flex-fill';
            document.getElementById('btnCatalogo').className = fuente === 'catalogo'
                ? 'btn btn-sm btn-primary fw-bold flex-fill active'
                : 'btn btn-sm btn-outline-secondary fw-bold flex-fill';

            if (fuente === 'catalogo' && catalogoCompleto.length === 0) {
                document.getElementById('listaProductos').innerHTML =
                    `<div class=""empty-state""><i class=""bi bi-hourglass-split""></i><small>Cargando catálogo completo...</small></div>`;
                cargarCatalogoCompleto().then(() => renderizarProductos());
            } else {
       ");
                // renderizarProductos lower-cases and trims the search text and keeps products
                // whose code or description contains it, so "tor" matches both code "TOR-10" and
                // "Tornillo". Only the first 100 matches are drawn. An empty result repeats the
                // filter text and, on the frequent-products source, offers a button that switches
                // to the full catalogue.
                WriteLiteral(@"         renderizarProductos();
            }
        }

        function filtrarProductos() { renderizarProductos(); }

        function renderizarProductos() {
            const filtro    = (document.getElementById('txtBuscarProducto').value || '').toLowerCase().trim();
            const contenedor = document.getElementById('listaProductos');
            let datos = fuenteActiva === 'historial' ? historialProductos : catalogoCompleto;

            if (filtro) {
                datos = datos.filter(p => {
                    const codigo = (p.Codigo || p.codigo || '').toLowerCase();
                    const desc   = (p.Descripcion || p.descripcion || '').toLowerCase();
                    return codigo.includes(filtro) || desc.includes(filtro);
                });
            }

            const datosLimitados = datos.slice(0, 100);

            if (datosLimitados.length === 0) {
                contenedor.innerHTML = `
                    <div class=""empty-state"">
                 ");
                // Code and description are turned into strings, with '' for null, so the later
                // replace calls work on every product. freq is the purchase count from the
                // frequent-products data.
                WriteLiteral(@"       <i class=""bi bi-search""></i>
                        <small>No se encontraron productos${filtro ? ' con ""' + filtro + '""' : ''}.</small>
                        ${fuenteActiva === 'historial' ? '<br><button class=""btn btn-sm btn-outline-primary mt-2"" onclick=""cambiarFuente(\'catalogo\')""><i class=""bi bi-grid me-1""></i>Buscar en catálogo completo</button>' : ''}
                    </div>`;
                return;
            }

            let html = '';
            datosLimitados.forEach(p => {
                const id          = p.Id || p.id;
                // [Fix 1.3.28] Defensiva: ProductKey o ProductName pueden venir NULL desde orgProduct
                // y rompen el .replace() de abajo dejando el render abortado y ""Cargando productos..."" pegado.
                const codigo      = (p.Codigo || p.codigo || '').toString();
                const desc        = (p.Descripcion || p.descripcion || '').toString();
                const freq        = p.Frecuencia || p.frecuencia;
      ");
                // A product counts as in the cart when a cart line has the same id. The badge
                // colour follows frequency: 12 gives green, 7 blue, 3 grey, and no frequency gives
                // no badge. The last price is formatted es-MX with two decimals, so 1234.5 shows
                // as "Últ: $1,234.50". Cards for products already in the cart get the agregado
                // class.
                WriteLiteral(@"          const ultimoPrecio = p.UltimoPrecio || p.ultimoPrecio;
                const estaEnCarrito = carrito.some(c => c.id === id);

                let badgeFreq = '';
                if (freq) {
                    const color = freq >= 10 ? 'success' : freq >= 5 ? 'primary' : 'secondary';
                    badgeFreq = `<span class=""badge bg-${color} badge-freq me-1"">${freq}x</span>`;
                }

                let precioTag = '';
                if (ultimoPrecio) {
                    precioTag = `<span class=""text-muted"" style=""font-size:0.7rem;"">Últ: $${parseFloat(ultimoPrecio).toLocaleString('es-MX', {minimumFractionDigits:2})}</span>`;
                }

                html += `
                    <div class=""producto-card mb-1 d-flex justify-content-between align-items-center ${estaEnCarrito ? 'agregado' : ''}"" id=""prod_card_${id}"">
                        <div class=""flex-grow-1"" style=""min-width: 0;"">
                            <div class=""d-flex align-items-center"">");
                // For the onclick call, backslashes are doubled and single quotes escaped before
                // HTML escaping, so a code like A'1 reaches agregarAlCarrito unchanged once the
                // browser decodes the attribute. The last price, or 0, is passed as the fallback
                // price. The add button is disabled once the product is in the cart. When more
                // than 100 products matched, a notice follows the list.
                WriteLiteral(@"
                                ${badgeFreq}
                                <span class=""fw-bold text-secondary me-2"" style=""font-size:0.75rem;"">${escapeHtmlClient(codigo)}</span>
                                ${precioTag}
                            </div>
                            <div class=""text-dark fw-bold text-truncate"" style=""font-size:0.85rem;"" title=""${escapeHtmlClient(desc)}"">${escapeHtmlClient(desc)}</div>
                        </div>
                        <button class=""btn btn-sm ${estaEnCarrito ? 'btn-outline-success' : 'btn-primary'} ms-2 px-2 py-1""
                                onclick=""agregarAlCarrito(${id}, '${escapeHtmlClient(codigo.replace(/\\/g, '\\\\').replace(/'/g, ""\\'""))}', '${escapeHtmlClient(desc.replace(/\\/g, '\\\\').replace(/'/g, ""\\'""))}', ${ultimoPrecio || 0})""
                                ${estaEnCarrito ? 'disabled' : ''}>
                            <i class=""bi ${estaEnCarrito ? 'bi-check-lg' : 'bi-plus-lg'}""></i>
                        </button>
                    </div>`;
            });

            if (datos.length > 100) {
                html += `<div class=""text-cen");
                // agregarAlCarrito starts from the list's last price and zero tax, then asks the
                // server for the customer-specific price of this product.
                WriteLiteral(@"ter py-2 text-muted small"">Mostrando 100 de ${datos.length} productos. Usa el buscador para refinar.</div>`;
            }

            contenedor.innerHTML = html;
        }

        // ══════════════════════════════════════════════════════════════════════════════
        // CARRITO
        // ══════════════════════════════════════════════════════════════════════════════
        async function agregarAlCarrito(id, codigo, descripcion, precioRef) {
            let precioFinal = precioRef;
            let pBaseVol = 0;
            let tipoPrec = 0;
            let arrEscalas = [];
            let tasaIva = 0; // [Fase 5 QW] tasa decimal (0.16 = 16%, 0.08 = 8%, 0 = exento)

            try {
                const res = await fetch(`/api/pedidos/precio-especifico/${id}/${clienteId}`);
                if (res.ok) {
                    const data = await res.json();
                    if (data) {
                        precioFinal = data.PrecioBase || data.precioBase || precioRef;
         ");
                // The server price wins when present; otherwise the reference price stays.
                // SalePriceTypeID and Escalas drive volume pricing, and PrecioBaseVol prefers the
                // official list price, then the base price. The tax rate accepts either form: 16
                // becomes 0.16, 8 becomes 0.08, and 0.16 stays 0.16. A failed request or an
                // exception keeps the defaults, so the line is added at the list price with no
                // tax. Each new line starts at quantity 1.
                WriteLiteral(@"               tipoPrec = data.SalePriceTypeID || data.salePriceTypeID || 0;
                        arrEscalas = data.Escalas || data.escalas || [];
                        pBaseVol = data.PrecioListaOficial || data.precioListaOficial || data.PrecioBase || data.precioBase || 0;
                        // TasaImpuesto puede venir como fracción (0.16) o entera (16) según el servicio
                        const t = data.TasaImpuesto ?? data.tasaImpuesto ?? 0;
                        tasaIva = (t > 1) ? (t / 100) : t;
                    }
                }
            } catch (e) { }

            carrito.push({
                id, codigo, descripcion,
                cantidad: 1,
                precioUnitario: precioFinal,
                subtotal: precioFinal,
                SalePriceTypeID: tipoPrec,
                Escalas: arrEscalas,
                PrecioBaseVol: pBaseVol,
                tasaIva: tasaIva
            });
            
            // Forzar recálculo por si la canti");
                // Recalculating at quantity 1 runs the volume logic, so a volume-priced line
                // starts at its scaled price rather than the raw server price. actualizarCantidad
                // already redraws the cart; the following calls redraw it again and mark the
                // product as added in the list. The toast shows the first 30 characters of the
                // description. renderizarCarrito shows the empty row and hides the footer and send
                // panel when the cart has no lines.
                WriteLiteral(@"dad inicial es 1 pero aplica primera escala de volumen (Casi nunca aplica descuento a 1 pieza, pero por si acaso)
            actualizarCantidad(carrito.length - 1, 1);
            renderizarCarrito();
            renderizarProductos();
            mostrarToast(`${descripcion.substring(0, 30)}... agregado al pedido`);
        }

        function renderizarCarrito() {
            const tbody      = document.getElementById('tbodyCarrito');
            const tfoot      = document.getElementById('tfootCarrito');
            const panelEnviar = document.getElementById('panelEnviar');

            if (carrito.length === 0) {
                tbody.innerHTML = `<tr><td colspan=""7"" class=""empty-state""><i class=""bi bi-cart-x""></i><small>Agrega productos desde la lista de la izquierda</small></td></tr>`;
                tfoot.style.display   = 'none';
                panelEnviar.style.display = 'none';
                return;
            }

            let html = '', subtotal = 0, ivaTotal = 0;
     ");
                // Each line's subtotal is recomputed from quantity and unit price on every render
                // and stored back on the line. Example: 3 units at 100.00 with tasaIva 0.16 give a
                // subtotal of 300.00, IVA of 48.00 and an importe of 348.00. The rate label shows
                // 16% for 0.16 and Exento for 0. The quantity input passes its row index and raw
                // value to actualizarCantidad on change.
                WriteLiteral(@"       carrito.forEach((item, i) => {
                item.subtotal = item.cantidad * item.precioUnitario;
                const tasa = item.tasaIva ?? 0;
                const importeIva = item.subtotal * tasa;
                const importeTotal = item.subtotal + importeIva;
                subtotal += item.subtotal;
                ivaTotal += importeIva;

                const tasaLabel = tasa > 0
                    ? `<small class=""text-muted d-block"" style=""font-size:0.62rem;line-height:1;"">${(tasa * 100).toFixed(0)}%</small>`
                    : `<small class=""text-muted d-block"" style=""font-size:0.62rem;line-height:1;"">Exento</small>`;

                html += `<tr>
                    <td class=""text-center"">
                        <input type=""number"" class=""form-control form-control-sm qty-input mx-auto p-1 text-center""
                               value=""${item.cantidad}"" min=""1"" step=""any""
                               onchange=""actualizarCantidad(${i}, this.value)"">
      ");
                // Code and description are escaped. The unit price is editable, and a change goes
                // through actualizarPrecio with the row index. That index is the line's array
                // position, which the next render rewrites after any removal.
                WriteLiteral(@"              </td>
                    <td class=""fw-bold text-secondary text-center align-middle"" style=""font-size:0.75rem;"">${escapeHtmlClient(item.codigo)}</td>
                    <td class=""text-start align-middle""><span class=""fw-bold text-dark"" style=""font-size:0.8rem;"">${escapeHtmlClient(item.descripcion)}</span></td>
                    <td class=""text-end text-muted align-middle"" style=""font-size:0.8rem;"">
                        <div class=""input-group input-group-sm"" style=""width: 95px; margin-left: auto;"">
                            <span class=""input-group-text py-0 px-1 bg-light text-muted border-end-0"">$</span>
                            <input type=""number"" class=""form-control form-control-sm text-end py-1 px-1 border-start-0""
                                   style=""font-size: 0.8rem;""
                                   value=""${item.precioUnitario}"" step=""any""
                                   onchange=""actualizarPrecio(${i}, this.value)"">
                        </div>
                    </td>
             ");
                // IVA and the line total are formatted es-MX with two decimals, and the delete
                // button passes the row index to quitarDelCarrito. The footer and send panel are
                // made visible. The grand total is subtotal plus IVA over all lines, so lines of
                // 348.00 and 116.00 give 464.00.
                WriteLiteral(@"       <td class=""text-end align-middle"" style=""font-size:0.78rem;"">
                        $${importeIva.toLocaleString('es-MX', {minimumFractionDigits:2})}
                        ${tasaLabel}
                    </td>
                    <td class=""text-end fw-bold text-primary align-middle"" style=""font-size:0.85rem;"">$${importeTotal.toLocaleString('es-MX', {minimumFractionDigits:2})}</td>
                    <td class=""text-center align-middle"">
                        <button class=""btn btn-sm btn-outline-danger py-0 px-1"" onclick=""quitarDelCarrito(${i})"">
                            <i class=""bi bi-trash3""></i>
                        </button>
                    </td>
                </tr>`;
            });

            tbody.innerHTML = html;
            tfoot.style.display   = 'table-footer-group';
            panelEnviar.style.display = 'block';
            const totalCalc = subtotal + ivaTotal;
            document.getElementById('lblSubtotalCarrito').innerText = `$${subtotal.toL");
                // actualizarCantidad reads the value with parseFloat and falls back to 1, so an
                // empty box, text or 0 becomes 1, while a decimal such as 2.5 is kept. Volume
                // pricing applies only when the line's price type is 1 and it has scales; other
                // lines keep their unit price. The scales are checked in array order.
                WriteLiteral(@"ocaleString('es-MX', {minimumFractionDigits:2})}`;
            document.getElementById('lblIvaCarrito').innerText = `$${ivaTotal.toLocaleString('es-MX', {minimumFractionDigits:2})}`;
            document.getElementById('lblTotalCarrito').innerText = `$${totalCalc.toLocaleString('es-MX', {minimumFractionDigits:2})}`;
        }

        function actualizarCantidad(index, valor) {
            const qty = parseFloat(valor) || 1;
            carrito[index].cantidad = qty;
            
            // LÓGICA DE MAYOREO
            const item = carrito[index];
            if ((item.SalePriceTypeID == 1 || item.salePriceTypeID == 1) && item.Escalas && item.Escalas.length > 0) {
                const escalas = item.Escalas || item.escalas;
                const precBase = item.PrecioBaseVol || item.precioBaseVol || 0;
                let pct = 0;
                let applied = false;
                for (let i = 0; i < escalas.length; i++) {
                    const e = escalas[i];
                   ");
                // The first scale whose VolumeUntil is at least the quantity supplies the discount
                // percent; above every limit, the last scale's percent applies. Example: base 200
                // with scales {until 10, 0%} and {until 50, 5%} gives 200 for quantity 8, 190 for
                // 20, and also 190 for 80. For these lines a manually typed price is replaced on
                // the next quantity change. actualizarPrecio turns unreadable input into 0.
                // Removing a line redraws both the cart and the product list, so that product's
                // add button is enabled again.
                WriteLiteral(@" if (qty <= (e.VolumeUntil || e.volumeUntil)) {
                        pct = e.SalePricePercent || e.salePricePercent || 0;
                        applied = true;
                        break;
                    }
                }
                if (!applied) {
                    pct = escalas[escalas.length - 1].SalePricePercent || escalas[escalas.length - 1].salePricePercent || 0;
                }
                item.precioUnitario = precBase * (1 - (pct / 100));
            }

            renderizarCarrito();
        }

        function actualizarPrecio(index, valor) {
            carrito[index].precioUnitario = parseFloat(valor) || 0;
            renderizarCarrito();
        }

        function quitarDelCarrito(index) {
            carrito.splice(index, 1);
            renderizarCarrito();
            renderizarProductos();
        }

        function limpiarCarrito() {
            if (carrito.length === 0) return;
            Swal.fire({
                title: '¿Vaci");
                // The cart is emptied only after the user confirms. enviarPedido refuses an empty
                // cart, or a missing customer, with a warning toast.
                WriteLiteral(@"ar el pedido?',
                text: 'Se eliminarán todos los productos del carrito.',
                icon: 'warning',
                showCancelButton: true,
                confirmButtonText: 'Sí, vaciar',
                cancelButtonText: 'Cancelar',
                confirmButtonColor: '#dc3545'
            }).then(r => {
                if (r.isConfirmed) { carrito = []; renderizarCarrito(); renderizarProductos(); }
            });
        }

        // ══════════════════════════════════════════════════════════════════════════════
        // ENVIAR PEDIDO
        // ══════════════════════════════════════════════════════════════════════════════
        async function enviarPedido() {
            if (carrito.length === 0) return mostrarToast(""El carrito está vacío."", ""warning"");
            if (!clienteId) return mostrarToast(""Selecciona un cliente primero."", ""warning"");

            // [2026-05-13 Fase B] Bloquear envío si el cliente tiene issues críticos.
            // Esto previene");
                // resumenFiscalCliente is set only by cargarResumenFiscal, which is called only
                // from onClienteAdminChange, so for customer logins this whole check is skipped.
                // Any critico issue lists the messages and stops the send.
                WriteLiteral(@" crear pedidos para clientes que el PAC rechazará al facturar
            // (sin Uso CFDI, moneda EUR, bloqueados, etc.) — bug original de MARTA/DISTRIBUIDORA.
            if (resumenFiscalCliente && Array.isArray(resumenFiscalCliente.issues)) {
                const criticos = resumenFiscalCliente.issues.filter(i => i.tipo === 'critico');
                if (criticos.length > 0) {
                    await Swal.fire({
                        icon: 'error',
                        title: 'Cliente con datos fiscales incompletos',
                        html: `<div class=""text-start"">No se puede enviar pedido porque el cliente tiene problemas críticos:<br><br>` +
                              criticos.map(c => `<div class=""mb-1""><i class=""bi bi-x-octagon-fill text-danger me-2""></i>${c.mensaje}</div>`).join('') +
                              `<hr><small class=""text-muted"">Corrige estos datos en <b>Gestión de Clientes</b> antes de generar el pedido.</small></div>`,
                        confir");
                // Warnings alone do not block: the user can send anyway or cancel to correct the
                // data first.
                WriteLiteral(@"mButtonText: 'Entendido',
                        confirmButtonColor: '#dc3545'
                    });
                    return;
                }

                // Si solo hay warnings, confirmar antes de enviar
                const warnings = resumenFiscalCliente.issues.filter(i => i.tipo === 'warning');
                if (warnings.length > 0) {
                    const confirmW = await Swal.fire({
                        icon: 'warning',
                        title: 'El cliente tiene observaciones',
                        html: `<div class=""text-start"">Antes de enviar, considera estas observaciones:<br><br>` +
                              warnings.map(w => `<div class=""mb-1""><i class=""bi bi-exclamation-triangle-fill text-warning me-2""></i>${w.mensaje}</div>`).join('') +
                              `<hr><small class=""text-muted"">El pedido se puede enviar, pero el sistema aplicará valores por default al facturar.</small></div>`,
                        showCancelButton: true,
  ");
                // The plant and the trimmed notes are read at send time. The final confirmation
                // shows the line count, the customer name for admins (or the id when no name is
                // set), and the plant when one is chosen.
                WriteLiteral(@"                      confirmButtonText: '<i class=""bi bi-check2 me-1""></i>Enviar de todos modos',
                        cancelButtonText: 'Corregir primero',
                        confirmButtonColor: '#ffc107'
                    });
                    if (!confirmW.isConfirmed) return;
                }
            }

            const planta = document.getElementById('selPlanta').value;
            const notas  = document.getElementById('txtNotas').value.trim();

            const confirmacion = await Swal.fire({
                title: '¿Enviar este pedido?',
                html: `<b>${carrito.length} producto(s)</b> serán enviados para su procesamiento.` +
                      (esAdmin ? `<br><span class=""badge bg-warning text-dark mt-1""><i class=""bi bi-person-fill me-1""></i>Cliente: ${clienteNombre || clienteId}</span>` : '') +
                      (planta  ? `<br>Planta: <b>${planta}</b>` : ''),
                icon: 'question',
                showCancelButton: true,
         ");
                // Cancelling returns before the button is touched. Otherwise the send button is
                // disabled with a spinner, and its HTML is saved so the finally block can restore
                // it. The detail lines are rebuilt from the cart, counting a missing quantity or
                // price as 0 when the tax amount is computed.
                WriteLiteral(@"       confirmButtonText: '<i class=""bi bi-send-check me-1""></i> Confirmar Envío',
                cancelButtonText: 'Revisar',
                confirmButtonColor: '#198754'
            });

            if (!confirmacion.isConfirmed) return;

            const btn = document.querySelector('#panelEnviar button.btn-success');
            const textoOriginal = btn.innerHTML;
            btn.disabled = true;
            btn.innerHTML = '<span class=""spinner-border spinner-border-sm me-2""></span> Enviando...';

            try {


                const detalleJSONObj = {
                    items: carrito.map(c => {
                        const tasa = c.tasaIva ?? 0;
                        const subt = (c.cantidad || 0) * (c.precioUnitario || 0);
                        return {
                            Codigo: c.codigo,
                            Descripcion: c.descripcion,
                            Cantidad: c.cantidad,
                            PrecioUnitario: c.precioUnitario,");
                // Each item carries its tax rate and IVA amount (3 x 100.00 at 0.16 sends
                // ImporteIva 48) plus the volume pricing data. Items and OrdenCompra are
                // serialised into a string, which is posted as DetalleJSON inside the outer JSON
                // body together with clienteId as BusinessEntityID, the plant and the notes.
                WriteLiteral(@"
                            TasaImpuesto: tasa,
                            ImporteIva: subt * tasa,
                            SalePriceTypeID: c.SalePriceTypeID,
                            Escalas: c.Escalas,
                            PrecioBaseVol: c.PrecioBaseVol
                        };
                    }),
                    OrdenCompra: document.getElementById('txtOrdenCompraCliente') ? document.getElementById('txtOrdenCompraCliente').value.trim() : ''
                };
                const detalleJSON = JSON.stringify(detalleJSONObj);

                const res = await fetch('/api/pedidos/guardar-pedido-cliente', {
                    method: 'POST',
                    headers: { 'Content-Type': 'application/json' },
                    body: JSON.stringify({
                        BusinessEntityID: clienteId,
                        Planta: planta,
                        NotasCliente: notas,
                        DetalleJSON: detalleJSON
                    })
  ");
                // The response body is parsed as JSON before the status is checked, so a reply
                // that is not JSON lands in the catch block and shows the connection error.
                // Success needs both an OK status and success true, and the dialog shows the new
                // idPedido. The cart and notes are then cleared and the order history reloads,
                // while the plant and O.C. keep their values.
                WriteLiteral(@"              });

                const data = await res.json();

                if (res.ok && data.success) {
                    await Swal.fire({
                        icon: 'success',
                        title: '¡Pedido Enviado!',
                        html: `Pedido <b>#${data.idPedido}</b> registrado exitosamente.<br>
                               ${esAdmin ? `<span class=""badge bg-warning text-dark"">A nombre de: ${clienteNombre}</span><br>` : ''}
                               <small class=""text-muted"">Nuestro equipo lo procesará a la brevedad.</small>`,
                        confirmButtonColor: '#198754'
                    });

                    carrito = [];
                    document.getElementById('txtNotas').value = '';
                    renderizarCarrito();
                    renderizarProductos();
                    cargarMisPedidos();

                    // Si estamos dentro de un iframe (Modal admin), pedir al padre que cerrar el modal
               ");
                // When the page runs inside a frame, the parent window receives a
                // cerrarModalPedido message. A failed save shows the server's message or a default
                // one. The finally block re-enables the button and restores its label in every
                // outcome. cacheHistorialPedidos keeps the last loaded orders so the status filter
                // can work without a new request.
                WriteLiteral(@"     if (window.self !== window.top) {
                        window.parent.postMessage({ action: 'cerrarModalPedido' }, '*');
                    }

                } else {
                    Swal.fire('Error', data.message || 'No se pudo guardar el pedido.', 'error');
                }
            } catch (err) {
                console.error(""Error al enviar pedido:"", err);
                Swal.fire('Error de Conexión', 'No se pudo comunicar con el servidor.', 'error');
            } finally {
                btn.disabled = false;
                btn.innerHTML = textoOriginal;
            }
        }



        // ══════════════════════════════════════════════════════════════════════════════
        // HISTORIAL DE PEDIDOS
        // ══════════════════════════════════════════════════════════════════════════════
        // [Plan A] Cache de pedidos para filtrar sin volver a llamar al backend
        let cacheHistorialPedidos = [];

        // Detección de pedido facturado: si la n");
                // esFacturado looks for "Facturado: doc #N" ignoring case and allowing flexible
                // spacing. "facturado:doc #15" is true and "Facturado: doc #0" is false; notes
                // without the pattern give null, which the filters treat as false.
                // cargarMisPedidos does nothing without a customer, keeps the old cache on a
                // non-OK response, and otherwise redraws the table from the new list.
                WriteLiteral(@"ota contiene ""Facturado: doc #N"" donde N>0
        function esFacturado(p) {
            const notas = (p.NotasCliente || p.notasCliente || '');
            const m = notas.match(/Facturado:\s*doc\s*#(\d+)/i);
            return m && parseInt(m[1]) > 0;
        }

        async function cargarMisPedidos() {
            if (!clienteId) return;
            try {
                const res  = await fetch(`/api/pedidos/mis-pedidos/${clienteId}`);
                if (!res.ok) return;
                cacheHistorialPedidos = await res.json() || [];
                renderizarHistorialPedidos();
            } catch (e) { console.error(""Error cargando historial pedidos:"", e); }
        }

        function renderizarHistorialPedidos() {
            const tbody = document.getElementById('tbodyHistorialPedidos');
            const contador = document.getElementById('contadorHistorial');
            const filtro = (document.getElementById('filtroEstatusHistorial')?.value || '').toUpperCase();

        ");
                // An empty cache shows the no-orders row and clears the counter. Orders without a
                // status count as CREADO. The FACTURADO filter ignores the status and uses
                // esFacturado, while every other filter needs an exact upper-cased match. The
                // counter reads "3 de 10" when filtered and "10 pedidos" otherwise.
                WriteLiteral(@"    if (!cacheHistorialPedidos || cacheHistorialPedidos.length === 0) {
                tbody.innerHTML = '<tr><td colspan=""6"" class=""text-center py-3 text-muted"">No hay pedidos registrados.</td></tr>';
                if (contador) contador.textContent = '';
                return;
            }

            // Aplicar filtro
            const filtrados = cacheHistorialPedidos.filter(p => {
                if (!filtro) return true;
                const estatusReal = (p.Estatus || p.estatus || 'CREADO').toUpperCase();
                const facturado = esFacturado(p);
                if (filtro === 'FACTURADO') return facturado;
                return estatusReal === filtro;
            });

            if (contador) {
                contador.textContent = filtro
                    ? `${filtrados.length} de ${cacheHistorialPedidos.length}`
                    : `${cacheHistorialPedidos.length} pedidos`;
            }

            if (filtrados.length === 0) {
                tbody.inne");
                // A filter with no matches names the selected status in its message. statusConfig
                // maps the five known statuses to a colour, icon and label, and any other status
                // is drawn with the CREADO look.
                WriteLiteral(@"rHTML = `<tr><td colspan=""6"" class=""text-center py-3 text-muted"">No hay pedidos con estatus ""${filtro}"".</td></tr>`;
                return;
            }

            const statusConfig = {
                'CREADO':         { color: 'info',    icon: 'bi-hourglass-split', label: 'CREADO' },
                'EN PREPARACIÓN': { color: 'primary', icon: 'bi-box-seam',        label: 'EN PREPARACIÓN' },
                'EN RUTA':        { color: 'warning', icon: 'bi-truck',           label: 'EN RUTA' },
                'ENTREGADO':      { color: 'success', icon: 'bi-check-circle',    label: 'ENTREGADO' },
                'CANCELADO':      { color: 'danger',  icon: 'bi-x-circle',        label: 'CANCELADO' }
            };

            let html = '';
            filtrados.forEach(p => {
                const id      = p.IdPedido || p.idPedido;
                const fecha   = p.FechaPedido || p.fechaPedido;
                const planta  = p.Planta || p.planta || '-';
                const estatus = (p");
                // The stored detail may be a plain array or the object sent by enviarPedido, which
                // holds an items array. Unparsable text or any other shape counts as no items. A
                // facturado order gets an extra receipt badge beside its status.
                WriteLiteral(@".Estatus || p.estatus || 'CREADO').toUpperCase();
                let detalle = [];
                try { detalle = JSON.parse(p.DetalleJSON || p.detalleJSON || '[]'); } catch (e) { }
                // detalle puede ser array directo o {items:[...]}
                if (detalle && !Array.isArray(detalle) && detalle.items) detalle = detalle.items;
                if (!Array.isArray(detalle)) detalle = [];

                const sc = statusConfig[estatus] || statusConfig['CREADO'];
                const facturado = esFacturado(p);

                // Si está facturado, agregar badge adicional
                const badgeFactura = facturado
                    ? `<span class=""badge bg-dark ms-1"" title=""Pedido convertido a factura""><i class=""bi bi-receipt""></i></span>`
                    : '';

                html += `<tr class=""text-center"">
                    <td class=""fw-bold text-primary"">#${id}</td>
                    <td>${fecha ? new Date(fecha).toLocaleDateString() : ''}</td>
       ");
                // The date is shown in the browser's locale. The repeat button embeds the detail
                // as a JSON string literal: stringifying twice produces quoted JSON text, and
                // escapeHtmlClient turns its double quotes into &quot; so the onclick attribute
                // stays intact. The browser decodes them before calling repetirPedido, which
                // parses the text back.
                WriteLiteral(@"             <td class=""text-truncate"" style=""max-width:120px;"" title=""${planta}""><small>${planta}</small></td>
                    <td><span class=""badge bg-secondary"">${detalle.length} items</span></td>
                    <td>
                        <span class=""badge bg-${sc.color} py-1""><i class=""bi ${sc.icon} me-1""></i>${sc.label}</span>
                        ${badgeFactura}
                    </td>
                    <td>
                        <button class=""btn btn-sm btn-outline-info py-0 px-2 me-1"" onclick=""verTimelinePedido(${id})"" title=""Ver progreso del pedido"">
                            <i class=""bi bi-graph-up-arrow""></i>
                        </button>
                        <button class=""btn btn-sm btn-outline-primary py-0 px-2"" onclick=""repetirPedido(${escapeHtmlClient(JSON.stringify(JSON.stringify(detalle)))})"" title=""Repetir este pedido"">
                            <i class=""bi bi-arrow-repeat""></i>
                        </button>
                    </td>
                </tr>");
                // verTimelinePedido loads the order and its change history, and shows an error
                // dialog on a non-OK response. fmt formats timestamps in es-MX with medium date
                // and short time, and shows Pendiente when a timestamp is missing. An order counts
                // as cancelled when it has a cancellation date.
                WriteLiteral(@"`;
            });
            tbody.innerHTML = html;
        }

        // ══════════════════════════════════════════════════════════════════════════════
        // [2026-05-12 Fase 5] TIMELINE DEL PEDIDO — fases con timestamps + historial
        // ══════════════════════════════════════════════════════════════════════════════
        async function verTimelinePedido(idPedido) {
            try {
                const res = await fetch(`/api/pedidos/timeline/${idPedido}`);
                if (!res.ok) {
                    Swal.fire('Error', 'No se pudo cargar el progreso del pedido.', 'error');
                    return;
                }
                const data = await res.json();
                const p = data.pedido;
                const hist = data.historial || [];

                const fmt = (v) => v ? new Date(v).toLocaleString('es-MX', { dateStyle: 'medium', timeStyle: 'short' }) : '<span class=""text-muted"">Pendiente</span>';
                const cancelado = !!(p.FechaCan");
                // Four fixed steps, each tied to its own timestamp field. A grey line runs behind
                // the step circles.
                WriteLiteral(@"celado || p.fechaCancelado);

                // Línea de tiempo visual (4 pasos + ramal CANCELADO)
                const steps = [
                    { key: 'CREADO',          label: 'Pedido creado',     ts: p.FechaPedido || p.fechaPedido, icon: 'bi-hourglass-split' },
                    { key: 'EN PREPARACIÓN',  label: 'En preparación',    ts: p.FechaEnPreparacion || p.fechaEnPreparacion, icon: 'bi-box-seam' },
                    { key: 'EN RUTA',         label: 'En ruta',           ts: p.FechaEnRuta || p.fechaEnRuta, icon: 'bi-truck' },
                    { key: 'ENTREGADO',       label: 'Entregado',         ts: p.FechaEntregado || p.fechaEntregado, icon: 'bi-check-circle' }
                ];

                let timelineHtml = '<div class=""d-flex justify-content-between align-items-start position-relative px-3 py-3"" style=""max-width:100%;"">';
                // Línea base
                timelineHtml += '<div style=""position:absolute;top:34px;left:8%;right:8%;height:3px;background:#dee2e6");
                // A step is green when its own timestamp exists, whatever the other steps hold. An
                // order with an EN RUTA date but no preparation date therefore shows the third
                // step green and the second grey.
                WriteLiteral(@";z-index:0;""></div>';
                steps.forEach((s, idx) => {
                    const completed = !!s.ts;
                    const bg = completed ? '#198754' : '#dee2e6';
                    const txt = completed ? '#fff' : '#6c757d';
                    timelineHtml += `<div class=""text-center"" style=""z-index:1; flex:1;"">
                        <div style=""width:42px;height:42px;border-radius:50%;background:${bg};color:${txt};display:inline-flex;align-items:center;justify-content:center;font-size:1.1rem;border:3px solid #fff;box-shadow:0 0 0 3px ${bg};"">
                            <i class=""bi ${s.icon}""></i>
                        </div>
                        <div class=""small fw-bold mt-2"" style=""color:${completed ? '#198754' : '#6c757d'};"">${s.label}</div>
                        <div class=""text-muted"" style=""font-size:0.7rem;line-height:1.2;"">${completed ? fmt(s.ts) : '—'}</div>
                    </div>`;
                });
                timelineHtml += '</div>';

       ");
                // Cancellation adds a red alert with its date below the steps rather than a fifth
                // step. The change history appears only when it has entries, each showing the
                // previous and the new status.
                WriteLiteral(@"         if (cancelado) {
                    timelineHtml += `<div class=""alert alert-danger mt-3 mb-0 small""><i class=""bi bi-x-circle-fill me-1""></i><b>Pedido cancelado</b> el ${fmt(p.FechaCancelado || p.fechaCancelado)}</div>`;
                }

                // Historial detallado
                let historialHtml = '';
                if (hist.length > 0) {
                    historialHtml = '<h6 class=""mt-4 mb-2 text-muted small text-uppercase fw-bold""><i class=""bi bi-clock-history me-1""></i>Historial de cambios</h6>';
                    historialHtml += '<div class=""list-group list-group-flush small"" style=""max-height:200px;overflow-y:auto;"">';
                    hist.forEach(h => {
                        const ant = h.EstatusAnterior || h.estatusAnterior || '';
                        const nuevo = h.EstatusNuevo || h.estatusNuevo || '';
                        const fc = h.FechaCambio || h.fechaCambio;
                        const usr = h.UsuarioCambio || h.usuarioCambio || 'sist");
                // A blank previous status reads (inicio) and a missing user reads sistema. The
                // timeline opens in a 720-pixel dialog, and network or parse errors show their
                // message.
                WriteLiteral(@"ema';
                        historialHtml += `<div class=""list-group-item px-2 py-2 d-flex justify-content-between"">
                            <div><span class=""text-muted"">${ant || '(inicio)'}</span> → <span class=""fw-bold"">${nuevo}</span></div>
                            <div class=""text-end""><small class=""text-muted"">${fmt(fc)}</small><br><small class=""text-muted"" style=""font-size:0.65rem;"">por ${usr}</small></div>
                        </div>`;
                    });
                    historialHtml += '</div>';
                }

                // Modal vía SweetAlert
                Swal.fire({
                    title: `Progreso del pedido #${idPedido}`,
                    html: `<div class=""text-start"">${timelineHtml}${historialHtml}</div>`,
                    width: 720,
                    confirmButtonText: 'Cerrar',
                    confirmButtonColor: '#6c757d'
                });
            } catch (e) {
                Swal.fire('Error de red', e.message || St");
                // repetirPedido receives JSON text and does nothing when the detail is empty.
                // After confirmation, each line is read with key fallbacks, and a line without an
                // id gets a random number as its id.
                WriteLiteral(@"ring(e), 'error');
            }
        }

        async function repetirPedido(detalleStr) {
            const detalle = JSON.parse(detalleStr);
            if (!detalle || detalle.length === 0) return;
            const conf = await Swal.fire({
                title: '¿Repetir pedido?',
                html: `Se agregarán <b>${detalle.length} producto(s)</b> al carrito actual.`,
                icon: 'question',
                showCancelButton: true,
                confirmButtonText: '<i class=""bi bi-arrow-repeat me-1""></i> Sí, repetir',
                cancelButtonText: 'Cancelar',
                confirmButtonColor: '#0d6efd'
            });
            if (!conf.isConfirmed) return;

            detalle.forEach(d => {
                const id      = d.Id || d.id || Math.random();
                const codigo  = d.Codigo || d.codigo || '';
                const desc    = d.Descripcion || d.descripcion || '';
                const cantidad = d.Cantidad || d.cantidad || 1;
        ");
                // The tax rate is taken from TasaImpuesto, tasaImpuesto or tasaIva, in that order.
                // Lines whose code is already in the cart are skipped, so quantities are not
                // merged. Repeated lines carry no price type or scales, so later quantity changes
                // keep their stored price. The toast counts every line of the repeated order,
                // skipped lines included.
                WriteLiteral(@"        const precio  = d.PrecioUnitario || d.precioUnitario || 0;
                const tasaIva = d.TasaImpuesto ?? d.tasaImpuesto ?? d.tasaIva ?? 0;
                if (!carrito.some(c => c.codigo === codigo)) {
                    carrito.push({ id, codigo, descripcion: desc, cantidad, precioUnitario: precio, tasaIva: tasaIva, subtotal: cantidad * precio });
                }
            });

            renderizarCarrito();
            renderizarProductos();
            mostrarToast(`${detalle.length} productos agregados al carrito`);
        }
    </script>
");
            }
            );
        }
        #pragma warning restore 1998
        /// <summary>
        /// Set by the Razor runtime when the page is activated, as marked by RazorInject. They hold
        /// default! until then, and the private setters keep page code from replacing them.
        /// </summary>
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.ViewFeatures.IModelExpressionProvider ModelExpressionProvider { get; private set; } = default!;
        /// <summary>
        /// URL helper injected for building application URLs from route data.
        /// </summary>
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.IUrlHelper Url { get; private set; } = default!;
        /// <summary>
        /// Helper injected for invoking view components from the page.
        /// </summary>
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.IViewComponentHelper Component { get; private set; } = default!;
        /// <summary>
        /// Helper injected for writing values as JSON into the page output.
        /// </summary>
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.Rendering.IJsonHelper Json { get; private set; } = default!;
        /// <summary>
        /// HTML helper injected for the dynamic model this page declares.
        /// </summary>
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.Rendering.IHtmlHelper<dynamic> Html { get; private set; } = default!;
    }
}
#pragma warning restore 1591
