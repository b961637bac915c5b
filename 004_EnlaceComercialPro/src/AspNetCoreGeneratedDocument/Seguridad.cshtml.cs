#pragma warning disable 1591
[assembly: global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemAttribute(typeof(AspNetCoreGeneratedDocument.Modulos_Inventarios_Views_ProductosSDK), @"mvc.1.0.view", @"/Modulos/Inventarios/Views/ProductosSDK.cshtml")]

[assembly: global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemAttribute(typeof(AspNetCoreGeneratedDocument.Modulos_Inventarios_Views_ProductosSDK), @"mvc.1.0.view", @"/Modulos/Inventarios/Views/ProductosSDK.cshtml")]
namespace AspNetCoreGeneratedDocument
{
    using System;
    using System.Linq;
    using System.Threading.Tasks;
    using Microsoft.AspNetCore.Mvc;
    using Microsoft.AspNetCore.Mvc.Rendering;
    using Microsoft.AspNetCore.Mvc.ViewFeatures;
    [global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemMetadataAttribute("Identifier", "/Modulos/Inventarios/Views/ProductosSDK.cshtml")]
    #nullable restore
    internal sealed class Modulos_Inventarios_Views_ProductosSDK : Microsoft.AspNetCore.Mvc.Razor.RazorPage<dynamic>
    #nullable disable
    {
        private static readonly global::Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute __tagHelperAttribute_0 = new global::Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute("src", (object)"~/js/productos_sdk.js", global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
        #line hidden
        #pragma warning disable 0169
        private string __tagHelperStringValueBuffer;
        #pragma warning restore 0169
        private global::Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperExecutionContext __tagHelperExecutionContext;
        private global::Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperRunner __tagHelperRunner = new global::Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperRunner();
        private global::Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperScopeManager __backed__tagHelperScopeManager = null;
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
        private global::Microsoft.AspNetCore.Mvc.Razor.TagHelpers.UrlResolutionTagHelper __Microsoft_AspNetCore_Mvc_Razor_TagHelpers_UrlResolutionTagHelper;
        private global::EnlaceComercialPro.TagHelpers.ScriptNonceTagHelper __EnlaceComercialPro_TagHelpers_ScriptNonceTagHelper;
        private global::Microsoft.AspNetCore.Mvc.TagHelpers.ScriptTagHelper __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper;
        #pragma warning disable 1998
        public async override global::System.Threading.Tasks.Task ExecuteAsync()
        {

    ViewData["Title"] = "Productos SDK y Servicio CAD";
    ViewData["ActivePage"] = "ProductosSDK";
    Layout = "~/Views/Shared/_Layout.cshtml";

    var cspNonce = Context.Items[EnlaceComercialPro.CspNonceMiddleware.Key] as string ?? "";

WriteLiteral("\r\n");
Write(Html.AntiForgeryToken());
WriteLiteral("\r\n");
DefineSection("Styles", async() => {
WriteLiteral(@"
    <link rel=""stylesheet"" href=""https://cdn.jsdelivr.net/npm/sweetalert2@11/dist/sweetalert2.min.css"">
");
}
);
WriteLiteral(@"<style>
.corner-badge { position:absolute; top:-8px; right:-8px; font-size:.55rem; padding:3px 7px; border-radius:3px; letter-spacing:.5px; font-weight:700; z-index:2; }
.corner-badge.bg-dxf  { background:#ffc107; color:#000; }
.corner-badge.bg-cdsk { background:#fd7e14; color:#fff; }
.corner-badge.bg-cad  { background:#21d4fd; color:#000; }
.corner-badge.bg-ins  { background:#20c997; color:#fff; }
.product-card { border:1px solid #000039; border-radius:10px; transition:transform .2s,box-shadow .2s; overflow:visible; }
.product-card:hover { transform:translateY(-4px); box-shadow:0 8px 24px #0c0c231a; }
.product-card .btn-download { background:#000039; color:#fff; border:none; transition:background .2s; }
.product-card .btn-download:hover { background:#000052; color:#fff; }
.product-card .btn-download:disabled { background:#000039; opacity:.6; }
.product-image-wrap { position:relative; }
.file-icon { width:100px; height:100px; display:flex; align-items:center; justify-content:center; border-radius:50%; font-size:2.8rem; color:#fff; box-shadow:0 4px 12px #0000002e; }
.icon-dxf  { background:linear-gradient(135deg,#ffc107,#e0a800); }
.icon-cdsk { background:linear-gradient(135deg,#fd7e14,#e96b10); }
.icon-cad  { background:linear-gradient(135deg,#21d4fd,#2dc2e8); }
.icon-ins  { background:linear-gradient(135deg,#20c997,#1ab586); }
.section-header { border-bottom:3px solid #000039; padding-bottom:.5rem; display:inline-block; }
.section-icon { width:40px; height:40px; border-radius:50%; display:inline-flex; align-items:center; justify-content:center; color:#fff; font-size:1rem; }
.hero { padding:3rem 0 2rem; background:radial-gradient(ellipse at top,#eaf1ff 0%,#fff 60%); }
.hero h1 { letter-spacing:-.5px; }
#");
WriteLiteral(@"{ background:#000039; border-color:#000039; }
.card-separator { height:4px; width:100%; background:linear-gradient(90deg,#000039,#2b3b74,#a7b7ff,#ffc107,#21d4fd,#20c997); background-size:200% 200%; animation:barMove 8s linear infinite }
@keyframes barMove { 0% { background-position:0% 50% } 100% { background-position:200% 50% } }
/* Modal Apple Blue (scoped) */
.modal .modal-content { border-radius:16px; border:1px solid #000039; box-shadow:0 12px 34px #0c0c233d, 0 0 0 .5px #2b3b74; overflow:hidden; }
.modal .modal-header { background:#fff; border-bottom:1px solid #a7b7ff; padding:1rem 1.25rem; }
.modal .modal-footer { background:#fff; border-top:5px solid #000039; padding:.9rem 1.25rem; justify-content:flex-end; }
.modal .modal-title { font-weight:800; letter-spacing:-.02em; color:#000039; }
.modal .btn-close { filter:invert(1) grayscale(1); opacity:.9; }
.modal .modal-footer .btn-primary { background:#000039; border-color:#000039; border-radius:10px; font-weight:700; padding:.45rem 1rem; }
.modal .modal-footer .btn-primary:hover { background:#000052; border-color:#000052; }
.modal .modal-footer .btn-secondary { background:#fff; border:1px solid #000039; color:#000039; border-radius:10px; font-weight:700; padding:.45rem 1rem; }
.modal .modal-footer .btn-secondary:hover { background:#eaf1ff; }
/* Badges */
.badge { font-size:.65rem; border-radius:5px; }
.badge.bg-primary { background:#000039 !important; }
.badge.bg-secondary { background:#fff !important; color:#000039; border:1px solid #000039; }
</style>

<div class=""hero"">
    <div class=""container text-center"">
        <h1 class=""display-5 fw-bold mb-3"">DESCARGAR SDK</h1>
    </div>
</div>

<div class=""container mb-4"">
    <div id=""errorBox"" class=""alert alert-danger d-none mx-auto"" style=""max-width:480px;""></div>
</div>

<div class=""container pb-5"">
    <!-- SDKs Section -->
    <div class=""text-center mb-4"">
        <h4 class=""fw-bold section-header""><span class=""section-icon me-2""><i class=""fas fa-code""></i></span>SDKs y Recursos para Desarrolladores</h4>
    </div>
    <div class=""row g-4 justify-content-center mb-5"" id=""sdkContainer""></div>

    <!-- Separator -->
    <div class=""card-separator rounded-pill mb-5""></div>

    <!-- CAD Services Section -->
    <div class=""text-center mb-4"">
        <h4 class=""fw-bold section-header""><span class=""section-icon me-2""><i class=""fas fa-cube""></i></span>Servicios CAD (DXF &amp; DWG)</h4>
    </div>
    <div class=""row g-4 justify-content-center"" id=""cadContainer""></div>
</div>

<!-- Modal disclaimer -->
<div class=""modal fade"" id=""disclaimerModal"" tabindex=""-1"" aria-hidden=""true"" aria-labelledby=""modalTitle"">
    <div class=""modal-dialog modal-dialog-centered"">
        <div class=""modal-content"">
            <div class=""modal-header"">
                <h5 class=""modal-title"" id=""disclaimerModalLabel"">Aviso importante</h5>
                <button type=""button"" class=""btn-close"" data-bs-dismiss=""modal"" aria-label=""Cerrar""></button>
            </div>
            <div class=""modal-body"">
                <p>Te recomendamos descargar el archivo <strong>.DXF</strong> o <strong>.DWG</strong> cuando estés trabajando en donde ocupará espacio la máquina. No casarás la máquina si usas el equipo completo.</p>
                <br />
                <div class=""mt-3"">
                    <div class=""form-check"">
                        <input class=""form-check-input"" type=""checkbox""");
BeginWriteAttribute("value", " value=\"", 7790, "\"", 7798, 0);
EndWriteAttribute();
WriteLiteral(@" id=""disclaimerCheck"">
                        <label class=""form-check-label"" for=""disclaimerCheck"">No mostrar este aviso de nuevo</label>
                    </div>
                </div>
            </div>
            <div class=""modal-footer"">
                <button type=""button"" class=""btn btn-primary"" id=""btnAceptarModal"" data-bs-dismiss=""modal"">Aceptar</button>
            </div>
        </div>
    </div>
</div>

");
DefineSection("Scripts", async() => {
    WriteLiteral("\r\n    ");
    __tagHelperExecutionContext = __tagHelperScopeManager.Begin("script", global::Microsoft.AspNetCore.Razor.TagHelpers.TagMode.StartTagAndEndTag, "productos-sdk-script-1", async() => {
    }
    );
    __Microsoft_AspNetCore_Mvc_Razor_TagHelpers_UrlResolutionTagHelper = CreateTagHelper<global::Microsoft.AspNetCore.Mvc.Razor.TagHelpers.UrlResolutionTagHelper>();
    __tagHelperExecutionContext.Add(__Microsoft_AspNetCore_Mvc_Razor_TagHelpers_UrlResolutionTagHelper);
    __EnlaceComercialPro_TagHelpers_ScriptNonceTagHelper = CreateTagHelper<global::EnlaceComercialPro.TagHelpers.ScriptNonceTagHelper>();
    __tagHelperExecutionContext.Add(__EnlaceComercialPro_TagHelpers_ScriptNonceTagHelper);
    __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper = CreateTagHelper<global::Microsoft.AspNetCore.Mvc.TagHelpers.ScriptTagHelper>();
    __tagHelperExecutionContext.Add(__Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper);
    __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper.Src = (string)__tagHelperAttribute_0.Value;
    __tagHelperExecutionContext.AddTagHelperAttribute(__tagHelperAttribute_0);
    __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper.AppendVersion = true;
    __tagHelperExecutionContext.AddTagHelperAttribute("asp-append-version", __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper.AppendVersion, global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
    await __tagHelperRunner.RunAsync(__tagHelperExecutionContext);
    if (!__tagHelperExecutionContext.Output.IsContentModified)
    {
        await __tagHelperExecutionContext.SetOutputContentAsync();
    }
    Write(__tagHelperExecutionContext.Output);
    __tagHelperExecutionContext = __tagHelperScopeManager.End();
    WriteLiteral("\r\n    ");
    __tagHelperExecutionContext = __tagHelperScopeManager.Begin("script", global::Microsoft.AspNetCore.Razor.TagHelpers.TagMode.StartTagAndEndTag, "productos-sdk-script-2", async() => {
    WriteLiteral(@"
        import { apiCall } from '/js/fetch-wrapper.js';

        // ==================== Global Vars ====================
        let pendingDownload = null;

        function showError(msg) {
            const box = document.getElementById('errorBox');
            if (!box) return;
            box.textContent = msg;
            box.classList.remove('d-none');
            box.scrollIntoView({ behavior: 'smooth', block: 'start' });
        }
        function clearError() {
            const box = document.getElementById('errorBox');
            if (!box) return;
            box.textContent = '';
            box.classList.add('d-none');
        }

        // ==================== Product Lists ====================
        const sdkList = [
            { apiKey: 'SDK EADMIN', displayName: 'SDK EAdmin', icon: 'fa-code' },
            { apiKey: 'SDK SIMULADOR', displayName: 'SDK Simulador', icon: 'fa-calculator' },
            { apiKey: 'HTTP400 TIENDA', displayName: 'HTTP400 Tienda', icon: 'fa-shopping-cart' },
            { apiKey: 'MANUAL DEL USUARIO MAESTRO', displayName: 'Manual Maestro', icon: 'fa-book-open' },
            { apiKey: 'MANUAL DEL USUARIO ADMINISTRADOR', displayName: 'Manual Admin', icon: 'fa-user-shield' }
        ];
        const cadList = [
            { id: 80, cadKey: 'CAD', cadColor: 'bg-cad', icon: 'fa-cube', title: 'DADOS Y ESTANTES', file: '/archivos/Sistema_Estantería_dados.dwg' },
            { id: 81, cadKey: 'CAD', cadColor: 'bg-cad', icon: 'fa-cube', title: '1 POSICIÓN', file: '/archivos/1_espacio_1121.dwg' },
            { id: 82, cadKey: 'CAD', cadColor: 'bg-cad', icon: 'fa-cube', title: '2 POSICIONES', file: '/archivos/2_espacios_4481.dwg' },
            { id: 83, cadKey: 'CAD', cadColor: 'bg-cad', icon: 'fa-cube', title: '3 POSICIONES', file: '/archivos/3_espacios_6721.dwg' },
            { id: 84, cadKey: 'CAD', cadColor: 'bg-cad', icon: 'fa-cube', title: '4 POSICIONES', file: '/archivos/4_espacios_8761.dwg' },
            { id: 85, cadKey: 'CAD', cadColor: 'bg-cad', icon: 'fa-cube', title: '5 POSICIONES', file: '/archivos/5_espacios_11201.dwg' },
            { id: 86, cadKey: 'CAD', cadColor: 'bg-cad', icon: 'fa-cube', title: '6 POSICIONES', file: '/archivos/6_espacios_13441.dwg' },
            { id: 87, cadKey: 'CAD', cadColor: 'bg-cad', icon: 'fa-cube', title: '7 POSICIONES', file: '/archivos/7_espacios_15681.dwg' },
            { id: 88, cadKey: 'CAD', cadColor: 'bg-cad', icon: 'fa-cube', title: '8 POSICIONES', file: '/archivos/8_espacios_17921.dwg' },
            { id: 89, cadKey: 'CAD', cadColor: 'bg-cad', icon: 'fa-cube', title: '9 POSICIONES', file: '/archivos/9_espacios_20161.dwg' },
            { id: 90, cadKey: 'CAD', cadColor: 'bg-cad', icon: 'fa-cube', title: '10 POSICIONES', file: '/archivos/10_espacios_22401.dwg' },
            { id: 91, cadKey: 'CAD', cadColor: 'bg-cad', icon: 'fa-cube', title: '11 POSICIONES', file: '/archivos/11_espacios_24641.dwg' },
            { id: 92, cadKey: 'CAD', cadColor: 'bg-cad', icon: 'fa-cube', title: '12 POSICIONES', file: '/archivos/12_espacios_26881.dwg' },
            { id: 93, cadKey: 'CAD', cadColor: 'bg-cad', icon: 'fa-cube', title: '13 POSICIONES', file: '/archivos/13_espacios_30561.dwg' },
            { id: 94, cadKey: 'CAD', cadColor: 'bg-cad', icon: 'fa-cube', title: '14 POSICIONES', file: '/archivos/14_espacios_31361.dwg' },
            { id: 95, cadKey: 'CAD', cadColor: 'bg-cad', icon: 'fa-cube', title: '15 POSICIONES', file: '/archivos/15_espacios_33601.dwg' },
            { id: 96, cadKey: 'CAD', cadColor: 'bg-cad', icon: 'fa-cube', title: '16 POSICIONES', file: '/archivos/16_espacios_35841.dwg' },
            { id: 97, cadKey: 'CAD', cadColor: 'bg-cad', icon: 'fa-cube', title: '17 POSICIONES', file: '/archivos/17_espacios_38081.dwg' },
            { id: 98, cadKey: 'CAD', cadColor: 'bg-cad', icon: 'fa-cube', title: '18 POSICIONES', file: '/archivos/18_espacios_40321.dwg' },
            { id: 99, cadKey: 'CAD', cadColor: 'bg-cad', icon: 'fa-cube', title: '19 POSICIONES', file: '/archivos/19_espacios_42561.dwg' },
            { id: 100, cadKey: 'CAD', cadColor: 'bg-cad', icon: 'fa-cube', title: '20 POSICIONES', file: '/archivos/20_espacios_44801.dwg' },
            { id: 101, cadKey: 'CAD', cadColor: 'bg-cad', icon: 'fa-cube', title: '21 POSICIONES', file: '/archivos/21_espacios_47641.dwg' },
            { id: 102, cadKey: 'CAD', cadColor: 'bg-cad', icon: 'fa-cube', title: '22 POSICIONES', file: '/archivos/22_espacios_48881.dwg' },
            { id: 103, cadKey: 'CAD', cadColor: 'bg-cad', icon: 'fa-cube', title: '23 POSICIONES', file: '/archivos/23_espacios_51121.dwg' },
            { id: 104, cadKey: 'CAD', cadColor: 'bg-cad', icon: 'fa-cube', title: '24 POSICIONES', file: '/archivos/24_espacios_7530.dwg' },
            { id: 105, cadKey: 'CAD', cadColor: 'bg-cad', icon: 'fa-cube', title: '25 POSICIONES', file: '/archivos/25_espacios_72321.dwg' },
            { id: 106, cadKey: 'CAD', cadColor: 'bg-cad', icon: 'fa-cube', title: '26 POSICIONES', file: '/archivos/26_espacios_74561.dwg' },
            { id: 107, cadKey: 'CAD', cadColor: 'bg-cad', icon: 'fa-cube', title: '27 POSICIONES', file: '/archivos/27_espacios_76801.dwg' },
            { id: 108, cadKey: 'CAD', cadColor: 'bg-cad', icon: 'fa-cube', title: '28 POSICIONES', file: '/archivos/28_espacios_79441.dwg' },
            { id: 109, cadKey: 'CAD', cadColor: 'bg-cad', icon: 'fa-cube', title: '29 POSICIONES', file: '/archivos/29_espacios_81281.dwg' },
            { id: 110, cadKey: 'CAD', cadColor: 'bg-cad', icon: 'fa-cube', title: '30 POSICIONES', file: '/archivos/30_espacios_83841.dwg' },
            { id: 111, cadKey: 'CAD', cadColor: 'bg-cad', icon: 'fa-cube', title: '31 POSICIONES', file: '/archivos/31_espacios_80821.dwg' },
            { id: 112, cadKey: 'CAD', cadColor: 'bg-cad', icon: 'fa-cube', title: '32 POSICIONES', file: '/archivos/32_espacios_88121.dwg' },
            { id: 113, cadKey: 'CAD', cadColor: 'bg-cad', icon: 'fa-cube', title: '33 POSICIONES', file: '/archivos/33_espacios_92401.dwg' },
            { id: 114, cadKey: 'CAD', cadColor: 'bg-cad', icon: 'fa-cube', title: '34 POSICIONES', file: '/archivos/34_espacios_94641.dwg' },
            { id: 115, cadKey: 'CAD', cadColor: 'bg-cad', icon: 'fa-cube', title: '35 POSICIONES', file: '/archivos/35_espacios_96881.dwg' },
            { id: 116, cadKey: 'CAD', cadColor: 'bg-cad', icon: 'fa-cube', title: '36 POSICIONES', file: '/archivos/36_espacios_99121.dwg' },
            { id: 117, cadKey: 'CAD', cadColor: 'bg-cad', icon: 'fa-cube', title: '37 POSICIONES', file: '/archivos/37_espacios_101361.dwg' },
            { id: 118, cadKey: 'CAD', cadColor: 'bg-cad', icon: 'fa-cube', title: '38 POSICIONES', file: '/archivos/38_espacios_105241.dwg' },
            { id: 119, cadKey: 'CAD', cadColor: 'bg-cad', icon: 'fa-cube', title: '39 POSICIONES', file: '/archivos/39_espacios_105841.dwg' },
            { id: 120, cadKey: 'CAD', cadColor: 'bg-cad', icon: 'fa-cube', title: '40 POSICIONES', file: '/archivos/40_espacios_110801.dwg' }
        ];
        const insList = [
            { id: 121, cadKey: 'INSTRUCTIVOS', cadColor: 'bg-ins', icon: 'fa-book-open', title: 'VIDEO FUNCIONAMIENTO SISTEMA PARKING FLOWER', file: 'https://youtu.be/6CnYguc5mUg' }
        ];
        const dxfList = [
            { id: 160, cadKey: 'DXF', cadColor: 'bg-dxf', icon: 'fa-drafting-compass', title: 'DADOS Y ESTANTES', file: '/archivos/Sistema_Estantería_dados.dxf' },
            { id: 161, cadKey: 'DXF', cadColor: 'bg-dxf', icon: 'fa-drafting-compass', title: '1 POSICIÓN', file: '");
    WriteLiteral(@"/archivos/1_espacio_1121.dxf' },
            { id: 162, cadKey: 'DXF', cadColor: 'bg-dxf', icon: 'fa-drafting-compass', title: '2 POSICIONES', file: '/archivos/2_espacios_4481.dxf' },
            { id: 163, cadKey: 'DXF', cadColor: 'bg-dxf', icon: 'fa-drafting-compass', title: '3 POSICIONES', file: '/archivos/3_espacios_6721.dxf' },
            { id: 164, cadKey: 'DXF', cadColor: 'bg-dxf', icon: 'fa-drafting-compass', title: '4 POSICIONES', file: '/archivos/4_espacios_8761.dxf' },
            { id: 165, cadKey: 'DXF', cadColor: 'bg-dxf', icon: 'fa-drafting-compass', title: '5 POSICIONES', file: '/archivos/5_espacios_11201.dxf' },
            { id: 166, cadKey: 'DXF', cadColor: 'bg-dxf', icon: 'fa-drafting-compass', title: '6 POSICIONES', file: '/archivos/6_espacios_13441.dxf' },
            { id: 167, cadKey: 'DXF', cadColor: 'bg-dxf', icon: 'fa-drafting-compass', title: '7 POSICIONES', file: '/archivos/7_espacios_15681.dxf' },
            { id: 168, cadKey: 'DXF', cadColor: 'bg-dxf', icon: 'fa-drafting-compass', title: '8 POSICIONES', file: '/archivos/8_espacios_17921.dxf' },
            { id: 169, cadKey: 'DXF', cadColor: 'bg-dxf', icon: 'fa-drafting-compass', title: '9 POSICIONES', file: '/archivos/9_espacios_20161.dxf' },
            { id: 170, cadKey: 'DXF', cadColor: 'bg-dxf', icon: 'fa-drafting-compass', title: '10 POSICIONES', file: '/archivos/10_espacios_22401.dxf' },
            { id: 171, cadKey: 'DXF', cadColor: 'bg-dxf', icon: 'fa-drafting-compass', title: '11 POSICIONES', file: '/archivos/11_espacios_24641.dxf' },
            { id: 172, cadKey: 'DXF', cadColor: 'bg-dxf', icon: 'fa-drafting-compass', title: '12 POSICIONES', file: '/archivos/12_espacios_26881.dxf' },
            { id: 173, cadKey: 'DXF', cadColor: 'bg-dxf', icon: 'fa-drafting-compass', title: '13 POSICIONES', file: '/archivos/13_espacios_30561.dxf' },
            { id: 174, cadKey: 'DXF', cadColor: 'bg-dxf', icon: 'fa-drafting-compass', title: '14 POSICIONES', file: '/archivos/14_espacios_31361.dxf' },
            { id: 175, cadKey: 'DXF', cadColor: 'bg-dxf', icon: 'fa-drafting-compass', title: '15 POSICIONES', file: '/archivos/15_espacios_33601.dxf' },
            { id: 176, cadKey: 'DXF', cadColor: 'bg-dxf', icon: 'fa-drafting-compass', title: '16 POSICIONES', file: '/archivos/16_espacios_35841.dxf' },
            { id: 177, cadKey: 'DXF', cadColor: 'bg-dxf', icon: 'fa-drafting-compass', title: '17 POSICIONES', file: '/archivos/17_espacios_38081.dxf' },
            { id: 178, cadKey: 'DXF', cadColor: 'bg-dxf', icon: 'fa-drafting-compass', title: '18 POSICIONES', file: '/archivos/18_espacios_40321.dxf' },
            { id: 179, cadKey: 'DXF', cadColor: 'bg-dxf', icon: 'fa-drafting-compass', title: '19 POSICIONES', file: '/archivos/19_espacios_42561.dxf' },
            { id: 180, cadKey: 'DXF', cadColor: 'bg-dxf', icon: 'fa-drafting-compass', title: '20 POSICIONES', file: '/archivos/20_espacios_44801.dxf' },
            { id: 181, cadKey: 'DXF', cadColor: 'bg-dxf', icon: 'fa-drafting-compass', title: '21 POSICIONES', file: '/archivos/21_espacios_47641.dxf' },
            { id: 182, cadKey: 'DXF', cadColor: 'bg-dxf', icon: 'fa-drafting-compass', title: '22 POSICIONES', file: '/archivos/22_espacios_48881.dxf' },
            { id: 183, cadKey: 'DXF', cadColor: 'bg-dxf', icon: 'fa-drafting-compass', title: '23 POSICIONES', file: '/archivos/23_espacios_51121.dxf' },
            { id: 184, cadKey: 'DXF', cadColor: 'bg-dxf', icon: 'fa-drafting-compass', title: '24 POSICIONES', file: '/archivos/24_espacios_7530.dxf' },
            { id: 185, cadKey: 'DXF', cadColor: 'bg-dxf', icon: 'fa-drafting-compass', title: '25 POSICIONES', file: '/archivos/25_espacios_72321.dxf' },
            { id: 186, cadKey: 'DXF', cadColor: 'bg-dxf', icon: 'fa-drafting-compass', title: '26 POSICIONES', file: '/archivos/26_espacios_74561.dxf' },
            { id: 187, cadKey: 'DXF', cadColor: 'bg-dxf', icon: 'fa-drafting-compass', title: '27 POSICIONES', file: '/archivos/27_espacios_76801.dxf' },
            { id: 188, cadKey: 'DXF', cadColor: 'bg-dxf', icon: 'fa-drafting-compass', title: '28 POSICIONES', file: '/archivos/28_espacios_79441.dxf' },
            { id: 189, cadKey: 'DXF', cadColor: 'bg-dxf', icon: 'fa-drafting-compass', title: '29 POSICIONES', file: '/archivos/29_espacios_81281.dxf' },
            { id: 190, cadKey: 'DXF', cadColor: 'bg-dxf', icon: 'fa-drafting-compass', title: '30 POSICIONES', file: '/archivos/30_espacios_83841.dxf' },
            { id: 191, cadKey: 'DXF', cadColor: 'bg-dxf', icon: 'fa-drafting-compass', title: '31 POSICIONES', file: '/archivos/31_espacios_80821.dxf' },
            { id: 192, cadKey: 'DXF', cadColor: 'bg-dxf', icon: 'fa-drafting-compass', title: '32 POSICIONES', file: '/archivos/32_espacios_88121.dxf' },
            { id: 193, cadKey: 'DXF', cadColor: 'bg-dxf', icon: 'fa-drafting-compass', title: '33 POSICIONES', file: '/archivos/33_espacios_92401.dxf' },
            { id: 194, cadKey: 'DXF', cadColor: 'bg-dxf', icon: 'fa-drafting-compass', title: '34 POSICIONES', file: '/archivos/34_espacios_94641.dxf' },
            { id: 195, cadKey: 'DXF', cadColor: 'bg-dxf', icon: 'fa-drafting-compass', title: '35 POSICIONES', file: '/archivos/35_espacios_96881.dxf' },
            { id: 196, cadKey: 'DXF', cadColor: 'bg-dxf', icon: 'fa-drafting-compass', title: '36 POSICIONES', file: '/archivos/36_espacios_99121.dxf' },
            { id: 197, cadKey: 'DXF', cadColor: 'bg-dxf', icon: 'fa-drafting-compass', title: '37 POSICIONES', file: '/archivos/37_espacios_1013611.dxf' },
            { id: 198, cadKey: 'DXF', cadColor: 'bg-dxf', icon: 'fa-drafting-compass', title: '38 POSICIONES', file: '/archivos/38_espacios_105241.dxf' },
            { id: 199, cadKey: 'DXF', cadColor: 'bg-dxf', icon: 'fa-drafting-compass', title: '39 POSICIONES', file: '/archivos/39_espacios_105841.dxf' },
            { id: 200, cadKey: 'DXF', cadColor: 'bg-dxf', icon: 'fa-drafting-compass', title: '40 POSICIONES', file: '/archivos/40_espacios_110801.dxf' }
        ];
        const cdskList = [
            { id: 240, cadKey: 'CDSK', cadColor: 'bg-cdsk', icon: 'fa-puzzle-piece', title: 'DADOS Y ESTANTES', file: '/archivos/Sistema_Estantería_dados.cdsk' },
            { id: 241, cadKey: 'CDSK', cadColor: 'bg-cdsk', icon: 'fa-puzzle-piece', title: '1 POSICIÓN', file: '/archivos/1_espacio_1121.cdsk' },
            { id: 242, cadKey: 'CDSK', cadColor: 'bg-cdsk', icon: 'fa-puzzle-piece', title: '2 POSICIONES', file: '/archivos/2_espacios_4481.cdsk' },
            { id: 243, cadKey: 'CDSK', cadColor: 'bg-cdsk', icon: 'fa-puzzle-piece', title: '3 POSICIONES', file: '/archivos/3_espacios_6721.cdsk' },
            { id: 244, cadKey: 'CDSK', cadColor: 'bg-cdsk', icon: 'fa-puzzle-piece', title: '4 POSICIONES', file: '/archivos/4_espacios_8761.cdsk' },
            { id: 245, cadKey: 'CDSK', cadColor: 'bg-cdsk', icon: 'fa-puzzle-piece', title: '5 POSICIONES', file: '/archivos/5_espacios_11201.cdsk' },
            { id: 246, cadKey: 'CDSK', cadColor: 'bg-cdsk', icon: 'fa-puzzle-piece', title: '6 POSICIONES', file: '/archivos/6_espacios_13441.cdsk' },
            { id: 247, cadKey: 'CDSK', cadColor: 'bg-cdsk', icon: 'fa-puzzle-piece', title: '7 POSICIONES', file: '/archivos/7_espacios_15681.cdsk' },
            { id: 248, cadKey: 'CDSK', cadColor: 'bg-cdsk', icon: 'fa-puzzle-piece', title: '8 POSICIONES', file: '/archivos/8_espacios_17921.cdsk' },
            { id: 249, cadKey: 'CDSK', cadColor: 'bg-cdsk', icon: 'fa-puzzle-piece', title: '9 POSICIONES', file: '/archivos/9_espacios_20161.cdsk' },
            { id: 250, cadKey: 'CDSK', cadColor: 'bg-cdsk', icon: 'fa-puzzle-piece', title: '10 POSICIONES', file: '/archivos/10_espacios_22401.cdsk' },
            { id: 251, cadKey: 'CDSK', cadColor: 'bg-cdsk', icon: 'fa-puzzle-piece', title: '11 POSICIONES', file: '/archivos/11_espacios_24641.cdsk' },
            { id: 252, cadKey: 'CDSK', cadColor: 'bg-cdsk', icon: 'fa-puzzle-piece', title: '12 POSICIONES', file: '/archivos/12_espacios_26881.cdsk' },
            { id: 253, cadKey: 'CDSK', cadColor: 'bg-cdsk', icon: 'fa-puzzle-piece', title: '13 POSICIONES', file: '/archivos/13_espacios_30561.cdsk' },
            { id: 254, cadKey: 'CDSK', cadColor: 'bg-cdsk', icon: 'fa-puzzle-piece', title: '14 POSICIONES', file: '/archivos/14_espacios_31361.cdsk' },
            { id: 255, cadKey: 'CDSK', cadColor: 'bg-cdsk', icon: 'fa-puzzle-piece', title: '15 POSICIONES', file: '/archivos/15_espacios_33601.cdsk' },
            { id: 256, cadKey: 'CDSK', cadColor: 'bg-cdsk', icon: 'fa-puzzle-piece', title: '16 POSICIONES', file: '/archivos/16_espacios_35841.cdsk' },
            { id: 257, cadKey: 'CDSK', cadColor: 'bg-cdsk', icon: 'fa-puzzle-piece', title: '17 POSICIONES', file: '/archivos/17_espacios_38081.cdsk' },
            { id: 258, cadKey: 'CDSK', cadColor: 'bg-cdsk', icon: 'fa-puzzle-piece', title: '18 POSICIONES', file: '/archivos/18_espacios_40321.cdsk' },
            { id: 259, cadKey: 'CDSK', cadColor: 'bg-cdsk', icon: 'fa-puzzle-piece', title: '19 POSICIONES', file: '/archivos/19_espacios_42561.cdsk' },
            { id: 260, cadKey: 'CDSK', cadColor: 'bg-cdsk', icon: 'fa-puzzle-piece', title: '20 POSICIONES', file: '/archivos/20_espacios_44801.cdsk' },
            { id: 261, cadKey: 'CDSK', cadColor: 'bg-cdsk', icon: 'fa-puzzle-piece', title: '21 POSICIONES', file: '/archivos/21_espacios_47641.cdsk' },
            { id: 262, cadKey: 'CDSK', cadColor: 'bg-cdsk', icon: 'fa-puzzle-piece', title: '22 POSICIONES', file: '/archivos/22_espacios_48881.cdsk' },
            { id: 263, cadKey: 'CDSK', cadColor: 'bg-cdsk', icon: 'fa-puzzle-piece', title: '23 POSICIONES', file: '/archivos/23_espacios_51121.cdsk' },
            { id: 264, cadKey: 'CDSK', cadColor: 'bg-cdsk', icon: 'fa-puzzle-piece', title: '24 POSICIONES', file: '/archivos/24_espacios_7530.cdsk' },
            { id: 265, cadKey: 'CDSK', cadColor: 'bg-cdsk', icon: 'fa-puzzle-piece', title: '25 POSICIONES', file: '/archivos/25_espacios_72321.cdsk' },
            { id: 266, cadKey: 'CDSK', cadColor: 'bg-cdsk', icon: 'fa-puzzle-piece', title: '26 POSICIONES', file: '/archivos/26_espacios_74561.cdsk' },
           ");
    WriteLiteral(@" { id: 267, cadKey: 'CDSK', cadColor: 'bg-cdsk', icon: 'fa-puzzle-piece', title: '27 POSICIONES', file: '/archivos/27_espacios_76801.cdsk' },
            { id: 268, cadKey: 'CDSK', cadColor: 'bg-cdsk', icon: 'fa-puzzle-piece', title: '28 POSICIONES', file: '/archivos/28_espacios_79441.cdsk' },
            { id: 269, cadKey: 'CDSK', cadColor: 'bg-cdsk', icon: 'fa-puzzle-piece', title: '29 POSICIONES', file: '/archivos/29_espacios_81281.cdsk' },
            { id: 270, cadKey: 'CDSK', cadColor: 'bg-cdsk', icon: 'fa-puzzle-piece', title: '30 POSICIONES', file: '/archivos/30_espacios_83841.cdsk' },
            { id: 271, cadKey: 'CDSK', cadColor: 'bg-cdsk', icon: 'fa-puzzle-piece', title: '31 POSICIONES', file: '/archivos/31_espacios_80821.cdsk' },
            { id: 272, cadKey: 'CDSK', cadColor: 'bg-cdsk', icon: 'fa-puzzle-piece', title: '32 POSICIONES', file: '/archivos/32_espacios_88121.cdsk' },
            { id: 273, cadKey: 'CDSK', cadColor: 'bg-cdsk', icon: 'fa-puzzle-piece', title: '33 POSICIONES', file: '/archivos/33_espacios_92401.cdsk' },
            { id: 274, cadKey: 'CDSK', cadColor: 'bg-cdsk', icon: 'fa-puzzle-piece', title: '34 POSICIONES', file: '/archivos/34_espacios_94641.cdsk' },
            { id: 275, cadKey: 'CDSK', cadColor: 'bg-cdsk', icon: 'fa-puzzle-piece', title: '35 POSICIONES', file: '/archivos/35_espacios_96881.cdsk' },
            { id: 276, cadKey: 'CDSK', cadColor: 'bg-cdsk', icon: 'fa-puzzle-piece', title: '36 POSICIONES', file: '/archivos/36_espacios_99121.cdsk' },
            { id: 277, cadKey: 'CDSK', cadColor: 'bg-cdsk', icon: 'fa-puzzle-piece', title: '37 POSICIONES', file: '/archivos/37_espacios_1013611.cdsk' },
            { id: 278, cadKey: 'CDSK', cadColor: 'bg-cdsk', icon: 'fa-puzzle-piece', title: '38 POSICIONES', file: '/archivos/38_espacios_105241.cdsk' },
            { id: 279, cadKey: 'CDSK', cadColor: 'bg-cdsk', icon: 'fa-puzzle-piece', title: '39 POSICIONES', file: '/archivos/39_espacios_105841.cdsk' },
            { id: 280, cadKey: 'CDSK', cadColor: 'bg-cdsk', icon: 'fa-puzzle-piece', title: '40 POSICIONES', file: '/archivos/40_espacios_110801.cdsk' }
        ];

        // ==================== Helpers ====================
        function isYouTube(url) {
            return url && (url.includes('youtu.be/') || url.includes('youtube.com'));
        }
        function normalizeUrl(url) {
            if (!url) return url;
            const trimmed = url.trim();
            if (trimmed.startsWith('/') || trimmed.startsWith('http://') || trimmed.startsWith('https://')) return trimmed;
            if (trimmed.startsWith('www.')) return 'https://' + trimmed;
            return '/' + trimmed.replace(/^[\\\/]+/, '');
        }
        function firstWord(str) {
            return (str || '').split(/\s+/)[0] || '';
        }
        function iconClass(cadColor) {
            switch (cadColor) {
                case 'bg-dxf': return 'fa-drafting-compass';
                case 'bg-cdsk': return 'fa-puzzle-piece';
                case 'bg-cad': return 'fa-cube';
                case 'bg-ins': return 'fa-book-open';
                default: return 'fa-file-alt';
            }
        }
        function icon(iconName, cadKey) {
            const name = iconName || iconClass(cadKey);
            return `<i class=""fas ${name}""></i>`;
        }

        async function downloadFile(url, filename, fetchIp, fetchUserAgent, fetchIdUsuario, fetchCorreo) {
            try {
                let data;
                if (typeof apiCall === 'function') {
                    try {
                        data = await apiCall({
                            method: 'POST',
                            url: '/api/inventarios/downloads',
                            data: {
                                File: `${url}`,
                                FileName: `${firstWord(filename)}`,
                                IP: `${fetchIp}`,
                                UserAgent: `${fetchUserAgent}`,
                                IdUsuario: `${fetchIdUsuario}`,
                                CorreoElectronico: `${fetchCorreo}`
                            }
                        });
                    } catch (e) {
                        console.warn('apiCall fall");
    WriteLiteral(@"ó, intentando fetch manual._', e);
                    }
                }
                if (!data) {
                    const resp = await fetch('/api/inventarios/downloads', {
                        method: 'POST',
                        headers: {
                            'Content-Type': 'application/json',
                            'Accept': 'application/json',
                            'X-Requested-With': 'XMLHttpRequest'
                        },
                        credentials: 'same-origin',
                        body: JSON.stringify({
                            File: `${url}`,
                            FileName: `${firstWord(filename)}`,
                            IP: `${fetchIp}`,
                            UserAgent: `${fetchUserAgent}`,
                            IdUsuario: `${fetchIdUsuario}`,
                            CorreoElectronico: `${fetchCorreo}`
                        })
                    });
                    if (!resp.ok) return;
                    data = await resp.json();
                }
                if (!data || !data.success) return;
                const abs = data.absoluteUrl || data.relativeUrl;
                const rel = data.relativeUrl || data.absoluteUrl;
                const newWindow = window.open(abs, '_blank');
                if (newWindow) { try { newWindow.opener = null; } catch (_) { } }
                setTimeout(() => {
                    if (!newWindow) {
                        const link = document.createElement('a');
                        link.href = rel;
                        link.target = '_blank';
                        link.rel = 'noopener';
                        document.body.appendChild(link);
                        link.click();
                        document.body.removeChild(link);
                    }
                }, 800);
            } catch (err) {
                console.error(err);
                Swal.fire({ icon: 'error', title: 'Error', text: 'No se pudo completar la descarga.' });
            }
        }

        // ==================== Render ====================
        function renderCards() {
            const sdkContainer = document.getElementById('sdkContainer');
            const cadContainer = document.getElementById('cadContainer');
            if (!sdkContainer || !cadContainer) {
                return;
            }

            const sdkHtml = sdkList.map(item => {
                const safeTitle = firstWord(item.displayName);
                return `
                    <div class=""col-12 col-sm-6 col-md-4 col-lg-3 d-flex"">
                        <div class=""product-card card border-0 shadow-sm text-center rounded-3 p-3 mb-4 flex-fill"">
                            <div class=""product-image-wrap d-flex align-items-center justify-content-center"">
                                <div class=""file-icon""><i class=""fas fa-code""></i></div>
                            </div>
                            <h6 class=""fw-bold mt-2"" title=""${safeTitle}"">
                                ${safeTitle}
                            </h6>
                            <button class=""btn btn-download btn-sdk w-100 btn-sm mt-auto"">
                                <i class=""fas fa-download me-1""></i> Descargar ${safeTitle}
                            </button>
                        </div>
                    </div>`;
            }).join('');
            sdkContainer.innerHTML = sdkHtml + `
                                    <div class=""col-12 col-sm-6 col-md-4 col-lg-3 d-flex"">
                                        <div class=""product-card card border-0 shadow-sm text-center rounded-3 p-3 mb-4 flex-fill"">
                                            <div class=""product-image-wrap d-flex align-items-center justify-content-center"">
                                                <a class=""file-icon d-flex align-items-center justify-content-center""
                                                    href=""https://www.guiaitutorialesyayuda.com/picado"" style=""text-decoration:none"">
                                                    <div class=""file-icon icon-cdsk""><i class=""fas fa-graduation-cap""></i></div>
                                                </a>
                                            </div>
                                            <h6 class=""fw-bold mt-2"" title=""ADMINISTRA TIENDAS"">ADMINISTRA
                                                TIENDAS</h6>
                                            <a href=""https://www.guiaitutorialesyayuda.com/picado"" class=""btn btn-download btn-sdk w-100 btn-sm mt-auto"" target=""_blank""
                                        rel=""noopener"" style=""text-decoration:none;"" >
                                        <i class=""fas fa-play-circle me-1""></i>VIDEOTUTORIAL_PASO_A_PASO <br>ADMINISTRACIÓN O PICADO VENTA <br> DE PRODUCTOS
                                        
                                            </a>
                                    </div>
                                    </div >
                                    ${sdkList.some(i => i.icon === 'fa-cube') ? '' : ''}
                                    `;
            renderSection(cadContainer, cadList.concat(insList, dxfList, cdskList));
        }

        function renderSection(container, items) {
            container.innerHTML = items.map(item => {
                const cadKey = item.cadKey;
                const cadColor = item.cadColor;
                const title = item.title || '';
                const file = item.file || '';
                const isLink = isYouTube(file);
                const safeTitle = title ? title.charAt(0).toUpperCase() + title.slice(1).toLowerCase() : '';
                return `
                    <div class=""col-12 col-sm-6 col-md-4 col-lg-3 d-flex"">
                        <div class=""product-card card border-0 shadow-sm text-center rounded-3 p-3 mb-4 flex-fill "">
                            <div class=""product-image-wrap d-flex align-items-center justify-content-center"">
                                <div class=""file-icon icon-${cadColor}"">
                                    ${icon(item.icon, cadKey)}
                                </div>
                            </div>
                            <h6 class=""fw-bold mt-2"" title=""${safeTitle}"">
                                ${safeTitle}
                            </h6>
                            <button class=""btn btn-download btn-cad"" data-file=""${file}"" data-title=""${safeTitle}"">
                                <i class=""fas ${isLink ? ""fa-play-circle"" : ""fa-download""} me-1""></i>
                                ${isLink ? ""VIDEO INFO"" : ""Descargar""}
                            </button>
                        </div>
                    </div>`;
            }).join('');

            container.querySelectorAll('button.btn-cad').forEach(btn => {
                btn.addEventListener('click', async (ev) => {
                    const file = btn.dataset.file;
                    if (!file) return;
                    const fileUrl = normalizeUrl(file);
                    pendingDownload = { url: fileUrl, title: btn.dataset.title || 'archivo' };
                    if (isYouTube(fileUrl)) {
                        Swal.fire({ icon: 'success', title: '¡Éxito!', text: 'Es un video, realiza la descarga.', timer: 1500, showConfirmButton: true });
                        window.open(fileUrl, '_blank', 'noopener');
                        return;
                    }
                    const fetchIp = await fetch('https://api.ipify.org?format=json')
                        .then(r => r.json())
                        .then(d => d.ip)
                        .catch(() => 'unknown');
                    const fetchUserAgent = navigator.userAgent;
                    const fetchIdUsuario = '@userInfo.HIdUsuario';
                    const fetchCorreo = '@userInfo.HCorreoElectronico';
                    await downloadFile(fileUrl, btn.dataset.title, fetchIp, fetchUserAgent, fetchIdUsuario, fetchCorreo);
                    btn.disabled = true;
                    const originalHtml = btn.innerHTML;
                    btn.innerHTML = '<i class=""fas fa-check-circle me-1""></i>Descargado';
                    setTimeout(() => {
                        btn.disabled = false;
                        btn.innerHTML = originalHtml;
                    }, 3000);
                });
            });


            document.querySelectorAll('#sdkContainer button.btn-sdk').forEach(btn => {
    btn.addEventListener('click', async (ev) => {
        const item = sdkList[Array.from(document.querySelectorAll('#sdkContainer button.btn-sdk')).indexOf(btn)];
        if (!item) return;
        const sdkUrl = '/archivos/' + (item.apiKey.replace(/\s+/g, '_') + '.gz');
        pendingDownload = { url: sdkUrl, title: item.displayName };

               
                const fetchIp = await fetch('https://api.ipify.org?format=json')
                    .then(r => r.json())
                    .then(d => d.ip)
                    .catch(() => 'unknown');
                const fetchUserAgent = navigator.userAgent;
                const fetchIdUsuario = '@userInfo.HIdUsuario';
                const fetchCorreo = '@userInfo.HCorreoElectronico';
                        await downloadFile(sdkUrl, item.displayName, fetchIp, fetchUserAgent, fetchIdUsuario, fetchCorreo);
                btn.disabled = true;
                const originalHtml = btn.innerHTML;
                btn.innerHTML = '<i class=""fas fa-check-circle me-1""></i>Descargado';
                setTimeout(() => {
                    btn.disabled = false;
                    btn.innerHTML = originalHtml;
                }, 3000);
            });
            });
        }

        // Inicializar

        Swal.fire({
            icon: 'warning',
            title: 'Aviso importante',
            html: `<div class=""text-start""><p class=""mb-2"">Te recomendamos descargar el archivo <strong>.DXF</strong> o <strong>.DWG</strong> cuando estés trabajando en donde ocupará espacio la máquina. No casarás la máquina si usas el equipo completo.</p></div>`,
            confirmButtonText: 'Aceptar',
            confirmButtonColor: '#000039',
            allowOutsideClick: false,
            showCancelButton: false,
            width: 460,
            heightAuto: true,
            customClass: {
                popup: 'swal2-appleblue'
            }
        }).then(() => {
            try { localStorage.setItem('hideSdkNotice', '1'); } catch (_) { }
            renderCards();
        });
        if (window.matchMedia('(max-width:768px)').matches) { try { localStorage.setItem('hideSdkNotice', '1'); } catch (_) { } }
    ");
    }
    );
    __EnlaceComercialPro_TagHelpers_ScriptNonceTagHelper = CreateTagHelper<global::EnlaceComercialPro.TagHelpers.ScriptNonceTagHelper>();
    __tagHelperExecutionContext.Add(__EnlaceComercialPro_TagHelpers_ScriptNonceTagHelper);
    BeginAddHtmlAttributeValues(__tagHelperExecutionContext, "nonce", 1, global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
    AddHtmlAttributeValue("", 9135, cspNonce, 9135, 19, false);
    EndAddHtmlAttributeValues(__tagHelperExecutionContext);
    await __tagHelperRunner.RunAsync(__tagHelperExecutionContext);
    if (!__tagHelperExecutionContext.Output.IsContentModified)
    {
        await __tagHelperExecutionContext.SetOutputContentAsync();
    }
    Write(__tagHelperExecutionContext.Output);
    __tagHelperExecutionContext = __tagHelperScopeManager.End();
    WriteLiteral("\r\n");
}
);
        }
        #pragma warning restore 1998
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInject]
        public global::Microsoft.AspNetCore.Mvc.ViewFeatures.IModelExpressionProvider ModelExpressionProvider { get; private set; }
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInject]
        public global::Microsoft.AspNetCore.Mvc.IUrlHelper Url { get; private set; }
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInject]
        public global::Microsoft.AspNetCore.Mvc.IViewComponentHelper Component { get; private set; }
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInject]
        public global::Microsoft.AspNetCore.Mvc.Rendering.IJsonHelper Json { get; private set; }
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInject]
        public global::Microsoft.AspNetCore.Mvc.Rendering.IHtmlHelper<dynamic> Html { get; private set; }
    }
}
#pragma warning restore 1591
