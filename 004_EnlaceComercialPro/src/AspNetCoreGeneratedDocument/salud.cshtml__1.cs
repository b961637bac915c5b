/*
 * Renders a system health dashboard; the server side only decides on the layout and sets ViewData,
 * and all live values come from one embedded script. The script defines consultarSalud once per
 * window and then runs it on every render or injection; the refresh button calls it again. Each
 * call fetches /api/system/status once and writes the reply into elements found by id: the
 * database card, robot card, last-scan time, table grid and global information panel. Those ids
 * and the starting border classes in the markup must therefore stay in step with the script.
 * Warning 1591 is silenced for the whole file.
 */
#pragma warning disable 1591

[assembly: global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemAttribute(typeof(AspNetCoreGeneratedDocument.Views_EnlaceComercialPro_salud), @"mvc.1.0.view", @"/Views/EnlaceComercialPro/salud.cshtml")]
namespace AspNetCoreGeneratedDocument
{
    using System;
    using System.Threading.Tasks;
    using Microsoft.AspNetCore.Mvc;
    using Microsoft.AspNetCore.Mvc.Rendering;
    using Microsoft.AspNetCore.Mvc.ViewFeatures;

    /// <summary>
    /// Identifier metadata links the class to /Views/EnlaceComercialPro/salud.cshtml.
    /// CreateNewOnMetadataUpdate makes hot reload swap in a new type rather than patch this one.
    /// </summary>
    [global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemMetadataAttribute("Identifier", "/Views/EnlaceComercialPro/salud.cshtml")]
    [global::System.Runtime.CompilerServices.CreateNewOnMetadataUpdateAttribute]
    internal sealed class Views_EnlaceComercialPro_salud : global::Microsoft.AspNetCore.Mvc.Razor.RazorPage<dynamic>
    {
        #line hidden
        #pragma warning disable 1998
        /// <summary>
        /// Sets the layout and ViewData, then writes the markup and script as fixed text. Nothing
        /// is awaited, hence warning 1998 is disabled, and no model data enters the output.
        /// </summary>
        public override async Task ExecuteAsync()
        {
#nullable restore
#line 1 "C:\Enlace_Comercial_2.0\Server_Hub\Views\EnlaceComercialPro\salud.cshtml"
  
    // Requests carrying X-Requested-With: XMLHttpRequest get a bare fragment with no layout, so
    // they can be inserted into another page. Anything else gets the shared layout, including a
    // missing header, whose empty value does not equal the string. The comparison is an exact,
    // case-sensitive match, so a different value or casing also gets the layout.
    Layout = (Context.Request.Headers["X-Requested-With"] == "XMLHttpRequest") ? null : "~/Views/Shared/_Layout.cshtml";
    ViewData["Title"] = "Salud del Sistema - v2.1";
    // MenuActivo is Configuracion here rather than a page-specific value; the SdkBridge view sets
    // the same key to SdkBridge.
    ViewData["MenuActivo"] = "Configuracion";

#line default
#line hidden
#nullable disable
            // The refresh button calls window.consultarSalud, which exists only after the script
            // at the end of this output has run.
            WriteLiteral(@"
<div class=""p-4"">
    <div class=""row mb-4"">
        <div class=""col-12"">
            <div class=""card border-0 shadow-sm p-4"" style=""background: linear-gradient(135deg, #1e3a5f 0%, #164e8a 60%, #0c4a6e 100%); color: white; border-radius: 18px;"">
                <div class=""d-flex justify-content-between align-items-center flex-wrap gap-3"">
                    <div>
                        <h2 class=""fw-bold mb-1""><i class=""bi bi-heart-pulse-fill me-2 text-danger""></i> Salud del Sistema</h2>
                        <p class=""mb-0 opacity-75"">Estado técnico en tiempo real del servidor, base de datos y robots RPA.</p>
                    </div>
                    <div>
                        <button class=""btn btn-outline-light btn-sm fw-bold px-3 py-2"" onclick=""consultarSalud()""><i class=""bi bi-arrow-clockwise me-1""></i> Refrescar Panel</button>
                    </div>
                </div>
   ");
            // The database card starts with border-primary and Cargando.... consultarSalud swaps
            // border-primary for border-success or border-danger with classList.replace, which
            // does nothing when the class is absent. The starting class here must therefore match
            // what the script replaces.
            WriteLiteral(@"         </div>
        </div>
    </div>

    <!-- Monitor Principal de Servicios -->
    <div class=""row g-4 mb-4"">
        <div class=""col-md-4"">
            <div class=""card border-0 shadow-sm p-4 h-100 border-start border-4 border-primary bg-white"" id=""cardStatusDB"" style=""border-radius: 14px;"">
                <div class=""d-flex justify-content-between"">
                    <div>
                        <span class=""text-muted small fw-bold text-uppercase"">Motor de Base de Datos</span>
                        <h4 class=""fw-bold m-0 mt-1"" id=""lblStatusDB"">Cargando...</h4>
                        <p class=""small text-muted mb-0 mt-1"" id=""infoDBName""></p>
                    </div>
                    <i class=""bi bi-database fs-1 text-primary""></i>
                </div>
            </div>
        </div>
        <div class=""col-md-4"">
            <div class=""card border-0 shadow-sm");
            // The robot card starts at border-secondary. On a connected reply the script calls
            // replace twice, once from border-secondary and once from the opposite colour. That
            // way the card turns green or red whether it is fresh or was coloured by an earlier
            // refresh.
            WriteLiteral(@" p-4 h-100 border-start border-4 border-secondary bg-white"" id=""cardStatusRobot"" style=""border-radius: 14px;"">
                <div class=""d-flex justify-content-between"">
                    <div>
                        <span class=""text-muted small fw-bold text-uppercase"">Robot BriteVex (RPA)</span>
                        <h4 class=""fw-bold m-0 mt-1"" id=""lblStatusRobot"">Escaneando...</h4>
                        <p class=""small text-muted mb-0 mt-1"">Verificando ComercialSP.exe</p>
                    </div>
                    <i class=""bi bi-robot fs-1 text-secondary"" id=""iconRobot""></i>
                </div>
            </div>
        </div>
        <div class=""col-md-4"">
            <div class=""card border-0 shadow-sm p-4 h-100 border-start border-4 border-info bg-white"" style=""border-radius: 14px;"">
                <div class=""d-flex justify-content-between"">
                    <div>
                        <span class=""text-mut");
            // lblLastScan is rewritten on every call that gets a JSON reply, before the conectado
            // check, with the browser's current time in es-MX 12-hour form. The rest of the text
            // on this card stays as written here.
            WriteLiteral(@"ed small fw-bold text-uppercase"">Servidor de Aplicación</span>
                        <h4 class=""fw-bold m-0 mt-1 text-info"">En Línea</h4>
                        <p class=""small text-muted mb-0 mt-1"" id=""lblServerTime"">Puerto: 7279 | v2.0 (PROD)</p>
                    </div>
                    <i class=""bi bi-cloud-check fs-1 text-info""></i>
                </div>
                <div class=""mt-3 text-end"">
                    <small class=""text-muted"" style=""font-size: 0.65rem;"" id=""lblLastScan"">Sincronizado: --:--:--</small>
                </div>
            </div>
        </div>
    </div>

    <div class=""row"">
        <div class=""col-lg-8"">
            <div class=""card shadow-sm border-0 mb-4 bg-white"" style=""border-radius: 14px; overflow: hidden;"">
                <div class=""card-header bg-white border-bottom py-3"">");
            // gridTablas keeps its spinner until a reply arrives. A connected reply replaces it
            // with one tile per table or a fallback message, and a failed fetch or unparsable body
            // replaces it with an error line. A reply with conectado false leaves the spinner in
            // place.
            WriteLiteral(@"
                    <h5 class=""fw-bold text-dark m-0""><i class=""bi bi-table text-primary me-2""></i> Integridad de Tablas Críticas</h5>
                </div>
                <div class=""card-body"" style=""background-color: #f8f9fa;"">
                    <div class=""row g-3"" id=""gridTablas"">
                        <div class=""col-12 text-center py-5"">
                            <div class=""spinner-border text-primary"" role=""status""></div>
                            <p class=""text-muted mt-2 fw-bold"">Analizando esquema de base de datos...</p>
                        </div>
                    </div>
                </div>
            </div>
        </div>
        <div class=""col-lg-4"">
            <div class=""card shadow-sm border-0 mb-4 bg-white"" style=""border-radius: 14px; overflow: hidden;"">
                <div class=""card-header bg-white border-bottom py-3"">
                    <h5 class=""fw-bold text-dark m-0""><i class=""bi bi-inf");
            // lblCompanyName shows data.companyName, or No identificada when that value is empty,
            // null or missing.
            WriteLiteral(@"o-circle text-warning me-2""></i> Información Global</h5>
                </div>
                <div class=""card-body"">
                    <div class=""mb-4"">
                        <label class=""small fw-bold text-muted text-uppercase mb-1"">Empresa Registrada (SQL)</label>
                        <div class=""p-3 bg-light rounded-3 border d-flex align-items-center gap-2"">
                            <i class=""bi bi-building text-primary fs-4""></i>
                            <span class=""fw-bold text-dark"" id=""lblCompanyName"">Cargando...</span>
                        </div>
                    </div>
                    <div class=""mb-4"">
                        <label class=""small fw-bold text-muted text-uppercase mb-1"">Servidor de Datos (Web)</label>
                        <div class=""p-3 bg-light rounded-3 border d-flex align-items-center gap-2"">
                            <i class=""bi bi-pc-display-horizontal text-secondary fs-4"">");
            // lblServerSource receives data.serverName as given. lblSdkServerSource shows one of
            // three states, chosen by comparing the SDK address with that same server name.
            WriteLiteral(@"</i>
                            <span class=""text-dark"" id=""lblServerSource"">Cargando...</span>
                        </div>
                    </div>
                    <div class=""mb-4"">
                        <label class=""small fw-bold text-muted text-uppercase mb-1"">Servidor de Datos (Robot SDK)</label>
                        <div class=""p-3 bg-light rounded-3 border d-flex align-items-center gap-2"">
                            <i class=""bi bi-robot text-primary fs-4""></i>
                            <span class=""text-dark"" id=""lblSdkServerSource"">Cargando...</span>
                        </div>
                    </div>
                    <div class=""alert alert-secondary border-0 p-3 small mb-0 rounded-3"">
                        <i class=""bi bi-shield-check text-success me-2""></i> Todas las conexiones son encriptadas y verificadas contra el esquema oficial del sistema.
                    </di");
            // The global flag means the function is defined only once per window, even when this
            // fragment is injected several times. The auto-run block after it sits outside the
            // guard and fires on every injection.
            WriteLiteral("v>\n                </div>\n            </div>\n        </div>\n    </div>\n</div>\n\n<script>\n    // Script inline (NO en ");
            WriteLiteral(@"@section Scripts) para que funcione tanto en carga directa
    // como en lazy-load via fetch+DOMParser desde configuracion.cshtml.
    // Cuando se carga via lazy-load, ");
            // consultarSalud parses the JSON before touching the DOM. A network failure or
            // non-JSON body therefore goes straight to the catch block and leaves every label as
            // it was, except the table grid.
            WriteLiteral(@"@section Scripts queda fuera de #spa-home-content
    // y el parser nunca lo encuentra, dejando todo en ""Cargando..."" permanente.

    if (typeof window._saludScriptLoaded === 'undefined') {
        window._saludScriptLoaded = true;

        window.consultarSalud = async function() {
            try {
                const res = await fetch('/api/system/status');
                const data = await res.json();

                // Actualizar hora de escaneo
                const lblScan = document.getElementById('lblLastScan');
                if (lblScan) {
                    const ahora = new Date().toLocaleTimeString('es-MX', { hour12: true });
                    lblScan.innerText = `Sincronizado: ${ahora}`;
                }

                if (data.conectado) {
                    // 1. Base de Datos
                    const lblDB = document.getElementById('lblStatusDB');
                    if (lblDB) {
                        lblDB.innerText = ""Conectado"";
                        lblDB.className = ""fw-bold m-0 mt-1 text-success"";
                    }
                    const cardDB = document.getElementById('cardStatusDB');
                    if (cardDB) cardDB.classList.replace('border-primary', 'border-success');
                    const infoDBName = document.getElementById('infoDBName');
                    if (infoDBName) infoDBName.innerText = `Catálogo: ${data.dbName}`;

                    // 2. Robot RPA
                    const lblRobot = document.getElementById('lblStatusRobot');
                    const iconRobot = document.getElementById('iconRobot');
                    const cardRobot = document.getElementById('cardStatusRobot');

                    if (data.bridgeStatus) {
                        if (lblRobot) { lblRobot.innerText = ""Robot Activo""; lblRobot.className = ""fw-bold m-0 mt-1 text-success""; }
                        if (iconRobot) iconRobot.className = ""bi bi-robot fs-1 text-success"";
                        if (cardRobot) { cardRobot.classList.replace('border-secondary', 'border-success'); cardRobot.classList.replace('border-d");
            // A reply with bridgeStatus false turns the label, icon and card red. The two replace
            // calls move the card from either border-secondary or border-success to border-danger.
            WriteLiteral(@"anger', 'border-success'); }
                    } else {
                        if (lblRobot) { lblRobot.innerText = ""Robot Apagado""; lblRobot.className = ""fw-bold m-0 mt-1 text-danger""; }
                        if (iconRobot) iconRobot.className = ""bi bi-robot fs-1 text-danger"";
                        if (cardRobot) { cardRobot.classList.replace('border-secondary', 'border-danger'); cardRobot.classList.replace('border-success', 'border-danger'); }
                    }

                    // 3. Tablas
                    let htmlTablas = '';
                    if (data.tablas && data.tablas.length > 0) {
                        data.tablas.forEach(t => {
                            const icon = t.existe ? 'bi-check-circle-fill text-success' : 'bi-x-circle-fill text-danger';
                            htmlTablas += `
                                <div class=""col-md-6"">
                                    <div class=""card border shadow-sm p-3 bg-white"" style=""border-radius:10px;"">
   ");
            // Each table tile shows t.nombre, with a green check when t.existe is truthy and a red
            // cross otherwise. If tablas is empty or missing, htmlTablas stays an empty string and
            // the || fallback shows the no-tables message instead.
            WriteLiteral(@"                                     <div class=""d-flex justify-content-between align-items-center"">
                                            <span class=""small fw-bold text-dark"">${t.nombre}</span>
                                            <i class=""bi ${icon}""></i>
                                        </div>
                                    </div>
                                </div>`;
                        });
                    }
                    const gridTablas = document.getElementById('gridTablas');
                    if (gridTablas) gridTablas.innerHTML = htmlTablas || '<p class=""text-center text-muted col-12"">No se encontraron tablas de sistema.</p>';

                    // 4. Info Global
                    const lblCompany = document.getElementById('lblCompanyName');
                    if (lblCompany) lblCompany.innerText = data.companyName || ""No identificada"";
                    const lblServer = document.getElementById('lblServerSource');
  ");
            // The SDK label has three cases; for example, with serverName SRV1: bridgeStatus false
            // or sdkIp Desconectado gives Robot no disponible in muted text; sdkIp SRV1 gives
            // Sincronizado in green; sdkIp SRV2 gives Desincronizado in red. Because the match is
            // an exact string comparison, a different spelling of the same host counts as out of
            // sync.
            WriteLiteral(@"                  if (lblServer) lblServer.innerText = data.serverName;

                    const sdkLbl = document.getElementById('lblSdkServerSource');
                    if (sdkLbl) {
                        if (!data.bridgeStatus || data.sdkIp === ""Desconectado"") {
                            sdkLbl.innerText = ""Robot no disponible"";
                            sdkLbl.className = ""text-muted"";
                        } else if (data.sdkIp === data.serverName) {
                            sdkLbl.innerHTML = `<i class=""bi bi-check-circle-fill me-1""></i> Sincronizado: ${data.sdkIp}`;
                            sdkLbl.className = ""text-success fw-bold"";
                        } else {
                            sdkLbl.innerHTML = `<i class=""bi bi-exclamation-triangle-fill me-1""></i> Desincronizado: ${data.sdkIp}`;
                            sdkLbl.className = ""text-da");
            // A reply whose conectado is falsy, including an error body without that field, marks
            // only the database card as disconnected and opens a Swal alert when Swal is loaded.
            // The robot card, tables and global labels keep whatever they showed before.
            WriteLiteral(@"nger fw-bold"";
                        }
                    }

                } else {
                    const lblDB = document.getElementById('lblStatusDB');
                    if (lblDB) { lblDB.innerText = ""Desconectado""; lblDB.className = ""fw-bold m-0 mt-1 text-danger""; }
                    const cardDB = document.getElementById('cardStatusDB');
                    if (cardDB) cardDB.classList.replace('border-primary', 'border-danger');
                    if (typeof Swal !== 'undefined') {
                        Swal.fire({
                            icon: 'error',
                            title: 'Error de Conexión',
                            text: 'No se pudo conectar a la base de datos SQL Server. Por favor revisa los ajustes del sistema.',
                            confirmButtonColor: '#0d6efd'
                        });
                    }
                }
            } catch (err) {
                console.error(err);
                const gridTablas = document.getElementById('gridTablas');
                if (gridTablas) gridTablas.innerHTML = `<div class=""c");
            // The catch logs the error and rewrites only the table grid, so the status cards keep
            // their previous or initial text. Because the auto-run sits outside the global guard,
            // every injection of this fragment triggers another status fetch.
            WriteLiteral(@"ol-12 text-center text-danger py-4 fw-bold""><i class=""bi bi-exclamation-triangle-fill me-2""></i> Fallo de comunicación con la API de sistema.</div>`;
            }
        };
    }

    // Auto-ejecutar: funciona tanto en DOMContentLoaded (carga directa) como al inyectar via lazy-load
    if (document.readyState === 'loading') {
        document.addEventListener('DOMContentLoaded', () => { consultarSalud(); });
    } else {
        // DOM ya está listo (inyección lazy-load) — ejecutar inmediatamente con un micro-delay
        // para dar tiempo al DOM parser de configuracion.cshtml a insertar el HTML
        setTimeout(() => { consultarSalud(); }, 150);
    }
</script>
");
        }
        #pragma warning restore 1998
        #nullable restore
        /// <summary>
        /// Filled by Razor's property injection at page activation. The private setter limits
        /// assignment to that step, and default! only silences nullable warnings until then.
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
        /// Injected HTML helper typed to dynamic, matching the RazorPage&lt;dynamic&gt; base class.
        /// </summary>
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public IHtmlHelper<dynamic> Html { get; private set; } = default!;
        #nullable disable
    }
}
#pragma warning restore 1591
