/*
 * Renders the payroll task history page: it sets the layout and the title data, writes three empty
 * containers for the task summary, the transactions table and the process log, and registers a
 * Scripts section with two external scripts and one inline script. The inline script reads the
 * task id from the tarea query parameter. It then fills the containers from the Historico
 * endpoints, draws the transactions with DataTables and posts single-employee PDF regenerations.
 * Each script element is built the same way: open a tag-helper scope, attach helpers and
 * attributes, run them, write the output and close the scope, so every Begin must be paired with
 * its End. The request's CSP nonce is read once at the top and written as the nonce attribute of
 * the first and third scripts.
 */
#pragma warning disable 1591

[assembly: global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemAttribute(typeof(AspNetCoreGeneratedDocument.Modulos_Nomina_Views_Historico_Index), @"mvc.1.0.view", @"/Modulos/Nomina/Views/Historico/Index.cshtml")]
namespace AspNetCoreGeneratedDocument
{
    #line hidden
    using System;
    using System.Threading.Tasks;
    using Microsoft.AspNetCore.Mvc;
    using Microsoft.AspNetCore.Mvc.Rendering;
    using Microsoft.AspNetCore.Mvc.ViewFeatures;
    #nullable restore
#line 1 "C:\Users\devuser\Local Sites\nomina\app\public\Modulos\Nomina\Views\_ViewImports.cshtml"
using EnlaceComercialPro;

#line default
#line hidden
#nullable disable
#nullable restore
#line 2 "C:\Users\devuser\Local Sites\nomina\app\public\Modulos\Nomina\Views\_ViewImports.cshtml"

#line default
#line hidden
#nullable disable
#nullable restore
#line 3 "C:\Users\devuser\Local Sites\nomina\app\public\Modulos\Nomina\Views\_ViewImports.cshtml"

#line default
#line hidden
#nullable disable
#nullable restore
#line 4 "C:\Users\devuser\Local Sites\nomina\app\public\Modulos\Nomina\Views\_ViewImports.cshtml"

#line default
#line hidden
#nullable disable
#nullable restore
#line 5 "C:\Users\devuser\Local Sites\nomina\app\public\Modulos\Nomina\Views\_ViewImports.cshtml"
using EnlaceComercialPro.Models;

#line default
#line hidden
#nullable disable
#nullable restore
#line 6 "C:\Users\devuser\Local Sites\nomina\app\public\Modulos\Nomina\Views\_ViewImports.cshtml"
using EnlaceComercialPro.Data;

#line default
#line hidden
#nullable disable
#nullable restore
#line 7 "C:\Users\devuser\Local Sites\nomina\app\public\Modulos\Nomina\Views\_ViewImports.cshtml"

#line default
#line hidden
#nullable disable
#nullable restore
#line 8 "C:\Users\devuser\Local Sites\nomina\app\public\Modulos\Nomina\Views\_ViewImports.cshtml"
using EnlaceComercialPro.TagHelpers;

#line default
#line hidden
#nullable disable
#nullable restore
#line 9 "C:\Users\devuser\Local Sites\nomina\app\public\Modulos\Nomina\Views\_ViewImports.cshtml"
using EnlaceComercialPro.Services;

#line default
#line hidden
#nullable disable
#nullable restore
#line 10 "C:\Users\devuser\Local Sites\nomina\app\public\Modulos\Nomina\Views\_ViewImports.cshtml"

#line default
#line hidden
#nullable disable
#nullable restore
#line 11 "C:\Users\devuser\Local Sites\nomina\app\public\Modulos\Nomina\Views\_ViewImports.cshtml"

#line default
#line hidden
#nullable disable
#nullable restore
#line 12 "C:\Users\devuser\Local Sites\nomina\app\public\Modulos\Nomina\Views\_ViewImports.cshtml"

#line default
#line hidden
#nullable disable
#nullable restore
#line 13 "C:\Users\devuser\Local Sites\nomina\app\public\Modulos\Nomina\Views\_ViewImports.cshtml"

#line default
#line hidden
#nullable disable
    /// <summary>
    /// Identifier ties this class to the Index.cshtml view path used for view lookup, and
    /// CreateNewOnMetadataUpdate makes hot reload build a new type instead of patching this one in
    /// place.
    /// </summary>
    [global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemMetadataAttribute("Identifier", "/Modulos/Nomina/Views/Historico/Index.cshtml")]
    [global::System.Runtime.CompilerServices.CreateNewOnMetadataUpdateAttribute]
    internal sealed class Modulos_Nomina_Views_Historico_Index : global::Microsoft.AspNetCore.Mvc.Razor.RazorPage<dynamic>
    {
        /// <summary>
        /// Src values for the two external scripts. The leading tilde is resolved against the app's
        /// base path by the URL resolution helper attached to each element, and DoubleQuotes sets
        /// how the attribute is written back out.
        /// </summary>
        private static readonly global::Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute __tagHelperAttribute_0 = new global::Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute("src", "~/Modulos/Nomina/js/historico.js", global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
        private static readonly global::Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute __tagHelperAttribute_1 = new global::Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute("src", "~/js/common/formatters.js", global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
        #line hidden
        #pragma warning disable 0649
        /// <summary>
        /// Context of the script element being built right now. Each Begin on the scope manager
        /// replaces it, and the matching End returns the enclosing context, so it is only valid
        /// between a Begin and its End.
        /// </summary>
        private global::Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperExecutionContext __tagHelperExecutionContext;
        #pragma warning restore 0649
        /// <summary>
        /// Runs every helper added to the current context, in the order they were added, and lets
        /// each one rewrite the element's output before it is written to the page.
        /// </summary>
        private global::Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperRunner __tagHelperRunner = new global::Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperRunner();
        #pragma warning disable 0169
        private string __tagHelperStringValueBuffer;
        #pragma warning restore 0169
        private global::Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperScopeManager __backed__tagHelperScopeManager = null;
        /// <summary>
        /// Created on first access instead of in a field initializer, because it needs the page's
        /// StartTagHelperWritingScope and EndTagHelperWritingScope delegates. Later reads reuse the
        /// same instance, so every Begin and End on this page works on one shared stack.
        /// </summary>
        private global::Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperScopeManager __tagHelperScopeManager
        {
            get
            {
                if (__backed__tagHelperScopeManager == null)
                {
                    __backed__tagHelperScopeManager = new global::Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperScopeManager(StartTagHelperWritingScope, EndTagHelperWritingScope);
                }
                return __backed__tagHelperScopeManager;
            }
        }
        /// <summary>
        /// Helper slots for the element being built. Each script element gets fresh instances from
        /// CreateTagHelper, so values set on one element, such as Src or AppendVersion, never carry
        /// over to the next.
        /// </summary>
        private global::Microsoft.AspNetCore.Mvc.Razor.TagHelpers.UrlResolutionTagHelper __Microsoft_AspNetCore_Mvc_Razor_TagHelpers_UrlResolutionTagHelper;
        private global::EnlaceComercialPro.TagHelpers.ScriptNonceTagHelper __EnlaceComercialPro_TagHelpers_ScriptNonceTagHelper;
        private global::Microsoft.AspNetCore.Mvc.TagHelpers.ScriptTagHelper __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper;
        #pragma warning disable 1998
        /// <summary>
        /// Writes the page body and registers the HeadAfter and Scripts sections. The section
        /// delegates do not run here; they run later, when the layout renders those sections, and
        /// that is why they capture cspNonce from this method's scope.
        /// </summary>
        public async override global::System.Threading.Tasks.Task ExecuteAsync()
        {
#line 1 "C:\Users\devuser\Local Sites\nomina\app\public\Modulos\Nomina\Views\Historico\Index.cshtml"
  
    // Renders inside the root _Layout.cshtml. The two sections defined below only appear where
    // that layout renders them.
    Layout = "~/_Layout.cshtml";
    // Read before the sections are defined so the Scripts lambdas can capture it. A missing or
    // non-string item gives an empty string instead of null, so the nonce attribute is still
    // written with a string value.
    var cspNonce = Context.Items["CspNonce"] as string ?? "";
    // Title, icon class and description go to the layout through ViewData. Nothing else in this
    // view reads them.
    ViewData["Title"] = "Historico Nomina";
    ViewData["PageIcon"] = "fas fa-history";
    ViewData["PageDescription"] = "Detalle de la ejecucion de una tarea de nomina";

#line default
#line hidden
#nullable disable
            WriteLiteral("\r\n");
            // HeadAfter is defined with only a line break, so this page adds no head content to
            // that slot.
            DefineSection("HeadAfter", async() => {
                WriteLiteral("\r\n");
            }
            );
            // Summary card. renderResumen replaces the whole content of resumenEncabezado (type
            // icon, title, creation date, status badge) and of resumenTarjetas (counter tiles) on
            // every load and on every refresh. In the five-column grid, Total, Exitosos and
            // Errores always take a slot each; Procesados and Reintentos take one only when they
            // are shown.
            WriteLiteral(@"<div class=""space-y-6"">
    <div class=""bg-white rounded-xl shadow-sm border border-gray-200 p-6"">
        <div id=""resumenEncabezado"" class=""flex items-center gap-4 mb-4""></div>
        <div id=""resumenTarjetas"" class=""grid grid-cols-2 md:grid-cols-5 gap-3""></div>
    </div>
");
            // The four header cells must match the four column definitions of the DataTable in the
            // inline script, in the same order: status badge, UUID with the regenerate button,
            // amounts, employee name. The tbody starts empty and only the table's ajax call fills
            // it.
            WriteLiteral(@"    <div class=""bg-white rounded-xl shadow-sm border border-gray-200 p-6"">
        <h3 class=""text-lg font-semibold text-gray-900 mb-4""><i class=""fas fa-exchange-alt mr-2 text-indigo-500""></i>Transacciones</h3>
        <table id=""transaccionesTable"" class=""w-full text-sm"">
            <thead>
                <tr>
                    <th>Estatus</th>
                    <th>UUID</th>
                    <th>Importes</th>
                    <th>Empleado</th>
                </tr>
            </thead>
            <tbody></tbody>
        </table>
    </div>
");
            // Target for the log timeline. loadLog or showLogError overwrite it with the timeline,
            // a no-log notice or an error box, and expandAll and collapseAll search only inside
            // this element.
            WriteLiteral(@"    <div class=""bg-white rounded-xl shadow-sm border border-gray-200 p-6"">
        <h3 class=""text-lg font-semibold text-gray-900 mb-4""><i class=""fas fa-stream mr-2 text-indigo-500""></i>Log de proceso</h3>
        <div id=""resumenLogTimeline""></div>
    </div>
</div>
");
            // The three scripts are written in this order: historico.js, formatters.js, then the
            // inline page script. The inline script calls esc and fmtDate without defining them,
            // and it also relies on jQuery with DataTables, window.AppConfig and window.Toast, so
            // all of these must exist as globals before it runs. Swal is checked with typeof and
            // may be absent.
            DefineSection("Scripts", async() => {
                WriteLiteral("\r\n");
                // The element has an empty body. StartTagAndEndTag keeps both the opening and the
                // closing tag, so the browser gets a complete script element that carries only a
                // src.
                __tagHelperExecutionContext = __tagHelperScopeManager.Begin("script", global::Microsoft.AspNetCore.Razor.TagHelpers.TagMode.StartTagAndEndTag, "historico-index-script-0", async() => {
                }
                );
                // Three helpers share this element's context and run in this order: URL resolution
                // turns the tilde path into an app-relative URL, then the nonce helper, then
                // ScriptTagHelper, which handles src and asp-append-version.
                __Microsoft_AspNetCore_Mvc_Razor_TagHelpers_UrlResolutionTagHelper = CreateTagHelper<global::Microsoft.AspNetCore.Mvc.Razor.TagHelpers.UrlResolutionTagHelper>();
                __tagHelperExecutionContext.Add(__Microsoft_AspNetCore_Mvc_Razor_TagHelpers_UrlResolutionTagHelper);
                __EnlaceComercialPro_TagHelpers_ScriptNonceTagHelper = CreateTagHelper<global::EnlaceComercialPro.TagHelpers.ScriptNonceTagHelper>();
                __tagHelperExecutionContext.Add(__EnlaceComercialPro_TagHelpers_ScriptNonceTagHelper);
                __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper = CreateTagHelper<global::Microsoft.AspNetCore.Mvc.TagHelpers.ScriptTagHelper>();
                __tagHelperExecutionContext.Add(__Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper);
                // Src is set both as the helper's property and as an attribute recorded on the
                // context, so the helpers see it in either form.
                __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper.Src = (string)__tagHelperAttribute_0.Value;
                __tagHelperExecutionContext.AddTagHelperAttribute(__tagHelperAttribute_0);
                // AppendVersion makes ScriptTagHelper add a file-content hash as a query value on
                // the src, so browsers fetch a new copy whenever the file changes.
                __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper.AppendVersion = true;
                __tagHelperExecutionContext.AddTagHelperAttribute("asp-append-version", __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper.AppendVersion, global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
                // The nonce attribute is built from a single value part, the captured cspNonce,
                // and added to the context so it is rendered on the element.
                BeginAddHtmlAttributeValues(__tagHelperExecutionContext, "nonce", 1, global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
#nullable restore
#line 36 "C:\Users\devuser\Local Sites\nomina\app\public\Modulos\Nomina\Views\Historico\Index.cshtml"
AddHtmlAttributeValue("", 1642, cspNonce, 1642, 9, false);

#line default
#line hidden
#nullable disable
                // Closes the nonce attribute so its one value is committed before the helpers run.
                EndAddHtmlAttributeValues(__tagHelperExecutionContext);
                // Helpers run only after every attribute has been set, because ScriptTagHelper
                // reads Src and AppendVersion while it processes the element.
                await __tagHelperRunner.RunAsync(__tagHelperExecutionContext);
                // When no helper replaced the content, the element's own child-content delegate
                // runs and its result, which is empty here, becomes the content.
                if (!__tagHelperExecutionContext.Output.IsContentModified)
                {
                    await __tagHelperExecutionContext.SetOutputContentAsync();
                }
                // Write sends the finished element to the page, then End pops the scope. The next
                // Begin must come after this End, or the next element would be nested inside this
                // one.
                Write(__tagHelperExecutionContext.Output);
                __tagHelperExecutionContext = __tagHelperScopeManager.End();
                WriteLiteral("\r\n");
                // formatters.js goes through the same steps as historico.js, with fresh helper
                // instances attached in the same order, except that this page adds no nonce
                // attribute value to it.
                __tagHelperExecutionContext = __tagHelperScopeManager.Begin("script", global::Microsoft.AspNetCore.Razor.TagHelpers.TagMode.StartTagAndEndTag, "historico-index-script-1", async() => {
                }
                );
                __Microsoft_AspNetCore_Mvc_Razor_TagHelpers_UrlResolutionTagHelper = CreateTagHelper<global::Microsoft.AspNetCore.Mvc.Razor.TagHelpers.UrlResolutionTagHelper>();
                __tagHelperExecutionContext.Add(__Microsoft_AspNetCore_Mvc_Razor_TagHelpers_UrlResolutionTagHelper);
                __EnlaceComercialPro_TagHelpers_ScriptNonceTagHelper = CreateTagHelper<global::EnlaceComercialPro.TagHelpers.ScriptNonceTagHelper>();
                __tagHelperExecutionContext.Add(__EnlaceComercialPro_TagHelpers_ScriptNonceTagHelper);
                __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper = CreateTagHelper<global::Microsoft.AspNetCore.Mvc.TagHelpers.ScriptTagHelper>();
                __tagHelperExecutionContext.Add(__Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper);
                __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper.Src = (string)__tagHelperAttribute_1.Value;
                __tagHelperExecutionContext.AddTagHelperAttribute(__tagHelperAttribute_1);
                __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper.AppendVersion = true;
                __tagHelperExecutionContext.AddTagHelperAttribute("asp-append-version", __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper.AppendVersion, global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
                await __tagHelperRunner.RunAsync(__tagHelperExecutionContext);
                if (!__tagHelperExecutionContext.Output.IsContentModified)
                {
                    await __tagHelperExecutionContext.SetOutputContentAsync();
                }
                Write(__tagHelperExecutionContext.Output);
                __tagHelperExecutionContext = __tagHelperScopeManager.End();
                WriteLiteral("\r\n");
                // The inline script runs inside an immediately invoked function, so its helpers
                // stay private and only window.HistoricoPage is exposed. state holds the task id,
                // the DataTable instance and the polling timer id, and it gains regenerando and
                // regenerados arrays of regeneration keys the first time they are needed. init
                // parses the tarea parameter; a missing, non-numeric or non-positive value such as
                // tarea=0 or tarea=abc sends the browser back in history and loads nothing.
                // Otherwise the summary, table and log requests start together, and polling starts
                // after init.
                __tagHelperExecutionContext = __tagHelperScopeManager.Begin("script", global::Microsoft.AspNetCore.Razor.TagHelpers.TagMode.StartTagAndEndTag, "historico-index-script-2", async() => {
                    // renderResumen picks the header icon from codigoTipo and both colour sets
                    // from estado, falling back to a cog icon and gray colours for unknown values.
                    // It escapes only the title and the status text. tarjeta builds class names
                    // from the colour name, for example blue gives bg-blue-50 and text-blue-600.
                    // Procesados appears only when total_lotes is above zero, as in 3/8, and
                    // Reintentos is appended only when reintentos parses to a value above zero.
                    // loadResumen goes back in history when the endpoint reports failure.
                    WriteLiteral(@"
(function () {
    'use strict';
    var state = {
        tareaId: 0,
        dataTable: null,
        pollingInterval: null
    };

    function init() {
        var params = new URLSearchParams(window.location.search);
        var id = parseInt(params.get('tarea'));
        if (isNaN(id) || id <= 0) { window.history.back(); return; }
        state.tareaId = id;
        loadResumen();
        loadTransacciones();
        loadLog();
    }

    function loadResumen() {
        fetch('/Nomina/Historico/ObtenerResumen?tareaId=' + state.tareaId)
            .then(function (r) { return r.json(); })
            .then(function (data) {
                if (!data.success) { window.Toast.error(data.message || 'Error'); window.history.back(); return; }
                renderResumen(data.tarea, data.resumen);
            })
            .catch(function () { window.Toast.error('Error de conexion'); });
    }

    function renderResumen(tarea, resumen) {
        var iconos = { 'COSTOS_NOMINA': 'fas fa-calculator', 'CARGAR_DOCUMENTOS': 'fas fa-file-upload', 'GENERAR_DOCUMENTOS': 'fas fa-file-pdf', 'ENVIAR_CORREOS_NOMINA': 'fas fa-paper-plane', 'NOMINA_OFICIAL': 'fas fa-stamp' };
        var coloresIcono = { 'OK': 'bg-green-100 text-green-600', 'ERROR': 'bg-red-100 text-red-600', 'CANCELADA': 'bg-yellow-100 text-yellow-600', 'EN_PROGRESO': 'bg-blue-100 text-blue-600' };
        var coloresBadge = { 'OK': 'bg-green-100 text-green-800', 'ERROR': 'bg-red-100 text-red-800', 'CANCELADA': 'bg-yellow-100 text-yellow-800', 'EN_PROGRESO': 'bg-blue-100 text-blue-800' };
        var iconoTipo = iconos[tarea.codigoTipo] || 'fas fa-cog';
        var colorIcono = coloresIcono[tarea.estado] || 'bg-gray-100 text-gray-600';
        var colorBadge = coloresBadge[tarea.estado] || 'bg-gray-100 text-gray-800';

        document.getElementById('resumenEncabezado').innerHTML =
            ""<div class=\""w-12 h-12 rounded-full flex items-center justify-center "" + colorIcono + ""\""><i class=\"""" + iconoTipo + "" text-lg\""></i></div>"" +
            ""<div>"" +
            ""<h2 class=\""text-xl font-bold text-gray-900\"">"" + esc(tarea.descripcionTipo || tarea.codigoTipo) + ""</h2>"" +
            ""<p class=\""text-sm text-gray-500\"">"" + fmtDate(tarea.fechaCreacion) + ""</p>"" +
            ""</div>"" +
            ""<span class=\""inline-flex items-center px-4 py-2 rounded-full text-sm font-bold "" + colorBadge + ""\"">"" + esc(tarea.estado) + ""</span>"";

        document.getElementById('resumenTarjetas').innerHTML =
            tarjeta('Total', resumen.total_registros, 'blue', 'fas fa-list') +
            tarjeta('Exitosos', resumen.exitosos, 'green', 'fas fa-check-circle') +
            tarjeta('Errores', resumen.errores, 'red', 'fas fa-times-circle') +
            (tarea.total_lotes > 0 ? tarjeta('Procesados', tarea.lotes_procesados + '/' + tarea.total_lotes, 'indigo', 'fas fa-layer-group') : '');

        if (parseInt(tarea.reintentos) > 0) {
            document.getElementById('resumenTarjetas').innerHTML += tarjeta('Reintentos', tarea.reintentos, 'yellow', 'fas fa-redo');
        }
    }

    function tarjeta(label, valor, color, icono) {
        return ""<div class=\""bg-"" + color + ""-50 rounded-xl p-3 border border-"" + color + ""-100 text-center\"">"" +
            ""<div class=\""mx-auto w-8 h-8 rounded-full bg-"" + color + ""-100 flex items-center justify-center mb-1\""><i class=\"""" + icono + "" text-"" + color + ""-600 text-xs\""></i></div>"" +
            ""<p class=\""text-xs font-medium text-"" + color + ""-700\"">"" + label + ""</p>"" +
            ""<p class=\""text-lg font-bold text-"" + color + ""-900\"">"" + valor + ""</p></div>"";
    }

    function loadTransacciones() {
        // Desregistrar si ya existe (mas rapido que destroy sincrono)
        if ($.fn.DataTable.isDataTable('#transaccionesTable')) {
            $('#transaccionesTable').DataTable().off().destroy();
            $('#transaccionesTable thead').empty();
            $('#transaccionesTable tbody').empty();
        }

        state.dataTable = $('#transaccionesTable').DataTable(window.AppConfig.getDataTableConfig({
            ajax: {
                url: '/Nomina/Historico/ObtenerTransacciones?tareaId=' + state.tareaId,
                headers: window.AppConfig.antiforgery.getHeaders(),
                dataSrc: function (json) {
                    state._totalTransacciones = json.data ? json.data.length : 0;
                    if (json.debug) console.log('[DEBUG transacciones]', json.debug);
                    return json.data || [];
                }
            },
            columns: [
                {
                    data: null, width: '110px',
                    render: function (data, type, row) {
                        var map = {
                            'RECHAZADA': ['bg-red-100 text-red-800', 'fas fa-times-circle', 'Rechazada'],
                            'RECALCULA': ['bg-orange-100 text-orange-800', 'fas fa-redo', 'Recalcula'],
                            'ACTIVO': ['bg-green-100 text-green-800', 'fas fa-check-circle', 'Activo'],
                            'AUTORIZADA': ['bg-emerald-100 text-emerald-800', 'fas fa-check-circle', 'Autorizada'],
                            'RECIBIDA': ['bg-blue-100 text-blue-800', 'fas fa-inbox', 'Recibida']
                        };
                        var est = map[row.estatus] || ['bg-gray-100 text-gray-700', '', row.estatus || 'N/A'];
                        return '<span class=""inline-flex items-center gap-1 px-2 py-0.5 rounded-full text-[10px] font-bold ' + est[0] + '""><i class=""' + est[1] + ' text-[8px]""></i>' + esc(est[2]) + '</span>';
                    }
                },
                {
                    data: null, width: '110px',
                    render: function (data, type, row) {
                        if (!row.uuid) return '<span class=""text-gray-300 text-xs"">-</span>';
                        var esNomina = (row.uuid === 'N/A' || row.uuid === 'EN_PROCESO');
                        var loading = row.uuid === 'EN_PROCESO';
                        var uuidHtml = '<div class=""text-xs font-mono text-gray-700 leading-tight break-all"">' + esc(row.uuid) + '</div>';
                        var est = (row.estatus || '').toUpperCase();
                        if (esNomina || est !== 'AUTORIZADA') return uuidHtml;
                        var regenKey = row.empleadoNombre + '|' + row.timbradoUuid;
                        var regenerando = (state.regenerando || []).indexOf(regenKey) >= 0;
                        var regenerado = (state.regenerados || []).indexOf(regenKey) >= 0;
                        return (
                            uuidHtml +
                            (loading ? '<div class=""text-[10px] text-indigo-500 mt-0.5""><i class=""fas fa-spinner fa-spin""></i></div>' : '') +
                            (!loading ? '<button data-timbrado-uuid=""' + esc(row.timbradoUuid) + '"" data-regen-key=""' + esc(regenKey) + '""'
                                + (regenerando ? ' disabled' : '')
                                + (regenerado ? ' disabled' : '')
                                + ' class=""mt-1 w-full h-6 text-[10px] bg-indigo-50 hover:bg-indigo-100 text-indigo-600 rounded-md transition-colors border border-indigo-100 "" data-action=""regenerar-pdf"">'
                                + (regenerando ? '<i class=""fas fa-spinner fa-spin text-[8px] mr-1""></i>Generando...'
                                    : regenerado ? '<i class=""fas fa-check text-[8px] mr-1""></i>Ya regenerado'
                                    : '<i class=""fas fa-file-pdf text-[8px] mr-1""></i>Regenerar') + '</button>' : '')
                        );
                    }
                },
                {
                    data: null, width: '140px',
                    render: function (data, type, row) {
                        return (
                            '<div class=""text-sm font-mono font-bold text-blue-600"">$' + parseFloat(row.totalPercepciones || 0).toLocaleString(""es-MX"",{minimumFractionDigits:2,maximumFractionDigits:2}) + '</div>' +
                            '<div class=""text-sm font-mono font-bold text-red-600 mt-0.5"">-$' + parseFloat(row.totalDeducciones || 0).toLocaleString(""es-MX"",{minimumFractionDigits:2,maximumFractionDigits:2}) + '</div>'
                        );
                    }
                },
                { data: 'empleadoNombre', className: 'text-xs', render: $.fn.dataTable.render.text() }
            ],
            createdRow: function (row, data) {
                if (data.estatus === 'RECHAZADA') {
                    $(row).css({ 'background-color': '#fff1f2', 'border-left': '3px solid #ef4444' });
                } else if (data.estatus === 'RECALCULA') {
                    $(row).css({ 'background-color': '#fff7ed', 'border-left': '3px solid #f97316' });
                } else if (data.estatus === 'ACTIVO' || data.estatus === 'AUTORIZADA') {
                    $(row).css({ 'background-color': '#f0fdf4', 'border-left': '3px solid #22c55e' });
                } else if ((data.timbradoUuid || '') === 'EN_PROCESO') {
                    $(row).css({ 'background-color': '#eef2ff', 'border-left': '3px solid #6366f1' });
                }
            }
        }));

        // Regenerar PDF (persiste entre re-renders de DataTable)
        var rwrap = document.getElementById('transaccionesTable_wrapper') || document.body;
        rwrap.addEventListener('click', function (e) {
            var btn = e.target.closest && e.target.closest('[data-action=""regenerar-pdf""]');
            if (!btn || btn.hasAttribute('disabled')) return;
            e.preventDefault();
            var uuid = btn.getAttribute('data-timbrado-uuid');
            var regenKey = btn.getAttribute('data-regen-key');
            if (!uuid) return;
            btn.disabled = true;
            btn.innerHTML = '<i class=""fas fa-spinner fa-spin text-[8px] mr-1""></i>Generando...';
            if (!state.regenerando) state.regenerando = [];
            if (state.regenerando.indexOf(regenKey) < 0) state.regenerando.push(regenKey);
            if (state.dataTable) state.dataTable.draw(false);
            fetch('/Nomina/Historico/RegenerarPdfEmpleado', {
                method: 'POST',
                headers: window.AppConfig.antiforgery.getJsonHeaders(),
                body: JSON.stringify({ timbradoUuid: uuid, tareaId: state.tareaId })
            })
                .then(function (r) { return r.json(); })
                .then(function (data) {
                    if (data.success) {
                        if (typeof Swal !== 'undefined') {
                            Swal.fire({ title: 'PDF Regenerado', text: 'El PDF se ha generado correctamente.', icon: 'success', confirmButtonColor: '#4f46e5' });
                        } else if (window.Toast) {
                            window.Toast.success(data.message || 'PDF regenerado correctamente');
                        }
                        if (!state.regenerados) state.regenerados = [];
                        if (state.regenerados.indexOf(regenKey) < 0) state.regenerados.push(regenKey);
                        if (state.regenerando) {
                            var idx = state.regenerando.indexOf(regenKey);
                            if (idx >= 0) state.regenerando.splice(idx, 1);
                        }
                        if (state.dataTable) state.dataTable.draw(false);
                    } else {
                        if (typeof Swal !== 'undefined') {
                            Swal.fire({ title: 'Error', text: data.message || 'No se pudo regenerar el PDF', icon: 'error', confirmButtonColor: '#4f46e5' });
                        } else if (window.Toast) {
                            window.Toast.error(data.message || 'Error al regenerar PDF');
                        }
                        btn.disabled = false;
                        btn.innerHTML = '<i class=""fas fa-file-pdf text-[8px] mr-1""></i>Regenerar';
                        if (state.regenerando) {
                            var idx = state.regenerando.indexOf(regenKey);
                            if (idx >= 0) state.regenerando.splice(idx, 1);
                        }
                        if (state.dataTable) state.dataTable.draw(false);
                    }
                })
                .catch(function () {
                    if (typeof Swal !== 'undefined') {
                        Swal.fire({ title: 'Error', text: 'Error de conexion', icon: 'error', confirmButtonColor: '#4f46e5' });
                    } else if (window.Toast) {
                        window.Toast.error('Error de conexion');
                    }
                    btn.disabled = false;
                    btn.innerHTML = '<i class=""fas fa-file-pdf text-[8px] mr-1""></i>Regenerar';
                    if (state.regenerando) {
                        var idx = state.regenerando.indexOf(regenKey);
                        if (idx >= 0) state.regenerando.splice(idx, 1);
                    }
                    if (state.dataTable) state.dataTable.draw(false);
                });
        });
    }

    function loadLog() {
        fetch('/Nomina/Historico/ObtenerLogTarea?tareaId=' + state.tareaId)
            .then(function (r) { return r.json(); })
            .then(function (data) {
                if (!data.success) return showLogError((data && data.message) || 'No se pudo cargar el log');
                var log = data.log;
                var container = document.getElementById('resumenLogTimeline');
                if (!log) {
                    container.innerHTML = ""<p class=\""text-center text-gray-400 text-sm py-4\"">Sin log disponible. Las tareas sin log de proceso no muestran línea cronológica.</p>"";
                    return;
                }
                var html = ""<div class=\""relative pl-4 border-l-2 border-gray-200 space-y-3\"">"";
                if (log.inicioProceso) {
                    html += tlItem('green', 'Inicio', fmtDate(log.inicioProceso));
                }
                if (log.finProceso) {
                    html += tlItem('green', 'Fin', fmtDate(log.finProceso));
                }
                if (log.dpcTraceOutput) {
                    html += tlCode('DotNet Trace', log.dpcTraceOutput, 'gray', 'dpc');
                }
                if (log.enviptTraceOutput) {
                    html += tlCode('Ipt Trace', log.enviptTraceOutput, 'purple', 'ipt');
                }
                if (log.errorEjecucion) {
                    html += tlCode('Error de ejecucion', log.errorEjecucion, 'red');
                }
                if (log.csfTraceOutput) {
                    html += tlCode('Certificacion de sellos', log.csfTraceOutput, 'blue');
                }
                if (log.copTraceOutput) {
                    html += tlCode('Cancelacion', log.copTraceOutput, 'yellow');
                }
                if (log.svcTraceOutput) {
                    html += tlCode('Consulta de servicios', log.svcTraceOutput, 'indigo');
                }
                if (log.localTraceOutput) {
                    html += tlCode('Proceso local', log.localTraceOutput, 'teal');
                }
                html += ""</div>"";
                container.innerHTML = html;
            })
            .catch(function () { showLogError('Error de conexion'); });
    }

    function showLogError(msg) {
        document.getElementById('resumenLogTimeline').innerHTML =
            '<div class=""bg-red-50 border border-red-200 text-red-700 rounded-lg p-3 text-sm""><i class=""fas fa-exclamation-triangle mr-2""></i>' +
            esc(msg || 'No se pudo cargar el log de proceso') +
            '</div>';
    }

    function tlItem(color, label, value) {
        var safeValue = value || 'No registrado';
        return ""<div class=\""flex items-start gap-2\"">"" +
            ""<div class=\""-ml-5 mt-0.5 w-3 h-3 rounded-full bg-"" + color + ""-400 ring-2 ring-white shrink-0\""></div>"" +
            ""<div><p class=\""text-xs font-medium text-"" + color + ""-700\"">"" + label + ""</p>"" +
            ""<p class=\""text-sm text-gray-800\"">"" + safeValue + ""</p></div></div>"";
    }

    function tlCode(label, code, color, tipo) {
        var cm = { 'gray': 'bg-gray-50', 'purple': 'bg-purple-50', 'red': 'bg-red-50', 'blue': 'bg-blue-50', 'yellow': 'bg-yellow-50', 'indigo': 'bg-indigo-50', 'teal': 'bg-teal-50' };
        var tm = { 'gray': 'text-gray-400', 'purple': 'text-purple-400', 'red': 'text-red-400', 'blue': 'text-blue-400', 'yellow': 'text-yellow-500', 'indigo': 'text-indigo-400', 'teal': 'text-teal-400' };
        var bm = { 'gray': 'bg-gray-400', 'purple': 'bg-purple-400', 'red': 'bg-red-400', 'blue': 'bg-blue-400', 'yellow': 'bg-yellow-400', 'indigo': 'bg-indigo-400', 'teal': 'bg-teal-400' };
        var safeCode = (code || '').replace(/\\""/g, '""').replace(/\\'/g, ""'"");
        var bg = cm[color] || 'bg-gray-50';
        var tc = tm[color] || 'text-gray-400';
        var bc = bm[color] || 'bg-gray-400';
        return ""<div class=\""flex items-start gap-2\"">"" +
            ""<div class=\""-ml-5 mt-0.5 w-3 h-3 rounded-full "" + bc + "" ring-2 ring-white shrink-0\""></div>"" +
            ""<div class=\""min-w-0 flex-1\"">"" +
            ""<div class=\""flex items-center gap-2\"">"" +
            ""<p class=\""text-xs font-medium "" + tc + ""\"">"" + label + ""</p>"" +
            ""<button onclick=\""window.HistoricoPage.toggleDoc(this)\"" class=\""text-[10px] text-indigo-600 hover:text-indigo-700 font-medium\"">Ver detalle</button>"" +
            ""</div>"" +
            ""<div class=\""hidden mt-1\"" data-state=\""collapsed\"">"" +
            ""<textarea readonly class=\""w-full border border-gray-200 rounded-lg text-[11px] font-mono "" + bg + "" p-2 max-h-60 resize-none focus:outline-none focus:ring-1 focus:ring-indigo-500\"">"" + esc(safeCode) + ""</textarea>"" +
            ""</div></div></div>"";
    }

    function pollingStart() {
        if (state.pollingInterval) return;
        state.pollingInterval = setInterval(function () {
            if (!document.getElementById('progressContainer')) return;
            fetch('/Nomina/Historico/ObtenerResumen?tareaId=' + state.tareaId)
                .then(function (r) { return r.json(); })
                .then(function (data) {
                    if (!data.success || !data.tarea) return;
                    if (data.tarea.estado !== 'EN_PROGRESO') {
                        pollingStop();
                        window.HistoricoPage.refresh();
                        if (data.tarea.estado === 'OK' && typeof Swal !== 'undefined') {
                            Swal.fire({ title: 'Proceso Completado', text: 'El proceso ha finalizado correctamente.', icon: 'success', confirmButtonColor: '#4f46e5' });
                        }
                        return;
                    }
                    if (data.tarea.total_lotes > 0) {
                        var pct = Math.round((data.tarea.lotes_procesados / data.tarea.total_lotes) * 100);
                        var bar = document.getElementById('progressBar');
                        var pctEl = document.getElementById('progressPctLabel');
                        var totalLbl = document.getElementById('progressTotalLabel');
                        var procLbl = document.getElementById('progressProcesadosLabel');
                        if (bar) bar.style.width = pct + '%';
                        if (pctEl) pctEl.textContent = pct + '%';
                        if (totalLbl) totalLbl.textContent = 'Lote ' + data.tarea.lotes_procesados + ' de ' + data.tarea.total_lotes;
                        if (procLbl) procLbl.textContent = data.tarea.lotes_procesados + ' procesados';
                    }
                })
                .catch(function () {});
        }, 5000);
    }

    function pollingStop() {
        if (state.pollingInterval) {
            clearInterval(state.pollingInterval);
            state.pollingInterval = null;
        }
    }

    window.HistoricoPage = {
        refresh: function () {
            fetch('/Nomina/Historico/ObtenerResumen?tareaId=' + state.tareaId)
                .then(function (r) { return r.json(); })
                .then(function (data) {
                    if (data.success) {
                        renderResumen(data.tarea, data.resumen);
                    }
                })
                .catch(function () {});
            if (state.dataTable) state.dataTable.ajax.reload(null, false);
            loadLog();
            pollingStart();
        },
        expandAll: function () {
            var wrap = document.getElementById('resumenLogTimeline');
            if (!wrap) return;
            wrap.querySelectorAll('[data-state=""collapsed""]').forEach(function (el) {
                el.classList.remove('hidden');
                el.dataset.state = 'expanded';
            });
        },
        collapseAll: function () {
            var wrap = document.getElementById('resumenLogTimeline');
            if (!wrap) return;
            wrap.querySelectorAll('[data-state=""expanded""]').forEach(function (el) {
                el.classList.add('hidden');
                el.dataset.state = 'collapsed';
            });
        },
        toggleDoc: function (btn) {
            var tl = btn.closest('.min-w-0.flex-1');
            if (!tl) return;
            var content = tl.querySelector('[data-state]');
            if (content.classList.contains('hidden')) {
                content.classList.remove('hidden');
                content.dataset.state = 'expanded';
                btn.textContent = 'Ocultar';
            } else {
                content.classList.add('hidden');
                content.dataset.state = 'collapsed';
                btn.textContent = 'Ver detalle';
            }
        }
    };

    window.addEventListener('beforeunload', function () {
        pollingStop();
    });

    init();
    pollingStart();
})();
");
                }
                );
                // The inline script gets only the nonce helper, because it has no src to resolve
                // or version. In the script above, loadTransacciones first destroys any existing
                // DataTable and empties thead and tbody, then builds the table from the shared
                // AppConfig settings with antiforgery headers. The status column maps five estatus
                // codes to a badge class, icon and label. Any other code is shown as it comes, or
                // as N/A when it is empty.
                __EnlaceComercialPro_TagHelpers_ScriptNonceTagHelper = CreateTagHelper<global::EnlaceComercialPro.TagHelpers.ScriptNonceTagHelper>();
                // In the script above, dataSrc returns json.data, or an empty array when data is
                // missing, so a bad payload shows an empty table instead of throwing, and it logs
                // json.debug when present. Amounts are parsed with 0 as the fallback and formatted
                // in es-MX with exactly two decimals, so 1234.5 shows as $1,234.50 and deductions
                // get a leading minus. createdRow tints rows red for RECHAZADA, orange for
                // RECALCULA, green for ACTIVO or AUTORIZADA, and indigo when timbradoUuid is
                // EN_PROCESO.
                __tagHelperExecutionContext.Add(__EnlaceComercialPro_TagHelpers_ScriptNonceTagHelper);
                // In the script above, the regenerate button appears only for AUTORIZADA rows
                // whose uuid is neither N/A nor EN_PROCESO; an empty uuid shows a dash. Its key
                // joins empleadoNombre and timbradoUuid with a pipe, so name N with uuid U gives
                // N|U. Because each redraw rebuilds the button, its state comes from the arrays: a
                // key in regenerando renders it disabled as Generando..., and a key in regenerados
                // renders it disabled as Ya regenerado.
                BeginAddHtmlAttributeValues(__tagHelperExecutionContext, "nonce", 1, global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
#nullable restore
#line 39 "C:\Users\devuser\Local Sites\nomina\app\public\Modulos\Nomina\Views\Historico\Index.cshtml"
AddHtmlAttributeValue("", 1801, cspNonce, 1801, 9, false);

#line default
#line hidden
#nullable disable
                // In the script above, the click listener is attached to the table wrapper, or to
                // the body if the wrapper is absent, so it keeps working for buttons rebuilt by
                // each redraw. A click disables the button, adds the key to regenerando, redraws
                // with draw(false) so the current page is kept, and posts timbradoUuid and tareaId
                // as JSON. On success the key moves to regenerados. On failure or a network error
                // the key is removed from regenerando and the button is restored. Every path
                // redraws, and every path uses Swal when it is loaded, otherwise Toast.
                EndAddHtmlAttributeValues(__tagHelperExecutionContext);
                // Runs the nonce helper on the inline script. In the script above, loadLog builds
                // the timeline with Inicio and Fin items, then each trace field that is present,
                // in a fixed order, skipping empty ones. A null log shows the no-log notice, and a
                // failed response or a network error shows showLogError. tlCode turns
                // backslash-escaped quotes back into plain quotes, escapes the text with esc,
                // falls back to gray for unknown colour names, and starts each block hidden with
                // data-state set to collapsed.
                await __tagHelperRunner.RunAsync(__tagHelperExecutionContext);
                // In the script above, the polling timer fires every 5000 ms and does nothing
                // unless an element with id progressContainer exists. When estado is no longer
                // EN_PROGRESO, it stops the timer, calls refresh, and shows a completion dialog
                // only for OK. Otherwise, when total_lotes is above zero, it updates the bar and
                // labels: 3 of 8 batches gives Math.round(37.5), shown as 38%. pollingStart
                // returns early while a timer exists, and beforeunload clears the timer.
                if (!__tagHelperExecutionContext.Output.IsContentModified)
                {
                    await __tagHelperExecutionContext.SetOutputContentAsync();
                }
                // In the script above, HistoricoPage.refresh re-renders the summary only on
                // success, reloads the table's ajax data with reload(null, false) so the user
                // stays on the current page, reloads the log and starts polling. expandAll and
                // collapseAll switch the hidden class and data-state on every log block at once.
                // Here the finished inline script is written and its scope is closed.
                Write(__tagHelperExecutionContext.Output);
                __tagHelperExecutionContext = __tagHelperScopeManager.End();
                WriteLiteral("\r\n");
            }
            );
        }
        #pragma warning restore 1998
        /// <summary>
        /// These services are filled in by the framework's view activation, through RazorInject,
        /// before the page runs; default! only silences nullability warnings until then.
        /// </summary>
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
        #nullable disable
    }
}
#pragma warning restore 1591
