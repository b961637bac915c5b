/*
 * Renders the payroll page. It sets the shared layout and page title, reads the request's CSP
 * nonce, and writes the payroll form, tab bar, detail grid and action buttons in the main body.
 * Three script tags go into a "Scripts" section and three hidden dialogs into a "Modales" section.
 * All of this runs inside ExecuteAsync, after the view engine has filled the injected helper
 * properties. The nonce read at the top is captured by the Scripts callback and written onto two
 * of the script tags. Each script tag goes through one cycle: begin a tag helper scope, attach
 * helpers, set attributes, run them, write the output and end the scope.
 */
#pragma warning disable 1591
[assembly: global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemAttribute(typeof(AspNetCoreGeneratedDocument.Modulos_Nomina_Views_NominasSDK_Index), @"mvc.1.0.view", @"/Modulos/Nomina/Views/NominasSDK/Index.cshtml")]

namespace AspNetCoreGeneratedDocument
{
    using System;
    using System.Threading.Tasks;
    using Microsoft.AspNetCore.Mvc;
    using Microsoft.AspNetCore.Mvc.Rendering;
    using Microsoft.AspNetCore.Mvc.ViewFeatures;
    #nullable restore
#line 1 "C:\Users\zalvonor\Documents\ProyectosDotnet\EnlaceSuite\Modulos\Nomina\Views\_ViewImports.cshtml"
using QuareNo.Motor.Datos
#nullable disable
    ;
#nullable restore
#line 2 "C:\Users\zalvonor\Documents\ProyectosDotnet\EnlaceSuite\Modulos\Nomina\Views\_ViewImports.cshtml"
using QuareNo.Motor.Modelo
#nullable disable
    ;
#nullable restore
#line 1 "C:\Users\zalvonor\Documents\ProyectosDotnet\EnlaceSuite\Modulos\Nomina\Views\NominasSDK\Index.cshtml"
using EnlaceComercialPro.Services

#nullable disable
    ;
#nullable restore
#line 1 "C:\Users\zalvonor\Documents\ProyectosDotnet\EnlaceSuite\Modulos\Nomina\Views\NominasSDK\Index.cshtml"
using Microsoft.AspNetCore.Html

#nullable disable
    ;
    #nullable restore
    // Ties the class to its view path, so the view engine can find the page under that identifier.
    // CreateNewOnMetadataUpdate makes a hot-reload update produce a new type instead of patching
    // this one in place.
    [global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemMetadataAttribute("Identifier", "/Modulos/Nomina/Views/NominasSDK/Index.cshtml")]
    [global::System.Runtime.CompilerServices.CreateNewOnMetadataUpdateAttribute]
    #nullable disable
    internal sealed class Modulos_Nomina_Views_NominasSDK_Index : global::Microsoft.AspNetCore.Mvc.Razor.RazorPage<
#nullable restore
#line 3 "C:\Users\zalvonor\Documents\ProyectosDotnet\EnlaceSuite\Modulos\Nomina\Views\NominasSDK\Index.cshtml"
object

#line default
#line hidden
#nullable disable
    >
    #nullable restore
    {
        #nullable disable
        /// <summary>
        /// Both src attributes are static and read-only, so every render of the page reuses the
        /// same instances. The _0 attribute feeds the first script tag and _1 feeds the second.
        /// </summary>
        private static readonly global::Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute __tagHelperAttribute_0 = new global::Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute("src", "", global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
        private static readonly global::Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute __tagHelperAttribute_1 = new global::Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute("src", "", global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
        /// <summary>
        /// Holds the context of the tag being built at the moment. Every Begin and End call
        /// reassigns it, so it only has meaning between a matching pair.
        /// </summary>
        private global::Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperExecutionContext __tagHelperExecutionContext;
        /// <summary>
        /// One runner per page instance executes whatever tag helpers are attached to the current
        /// context.
        /// </summary>
        private global::Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperRunner __tagHelperRunner = new global::Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperRunner();
        private global::Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperScopeManager __backed__tagHelperScopeManager = null;
        /// <summary>
        /// Built on first access and reused after that. It receives StartTagHelperWritingScope and
        /// EndTagHelperWritingScope, so a tag's child content is buffered rather than written
        /// straight into the page.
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
        /// These helper fields get fresh instances from CreateTagHelper for each script tag, so no
        /// helper state carries from one tag to the next.
        /// </summary>
        private global::Microsoft.AspNetCore.Mvc.Razor.TagHelpers.UrlResolutionTagHelper __Microsoft_AspNetCore_Mvc_Razor_TagHelpers_UrlResolutionTagHelper;
        private global::EnlaceComercialPro.TagHelpers.ScriptNonceTagHelper __EnlaceComercialPro_TagHelpers_ScriptNonceTagHelper;
        private global::Microsoft.AspNetCore.Mvc.TagHelpers.ScriptTagHelper __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper;
        #pragma warning disable 1998
        /// <summary>
        /// The method body awaits nothing directly; only the section callbacks await. That is why
        /// the async-without-await warning is switched off around it.
        /// </summary>
        public async override global::System.Threading.Tasks.Task ExecuteAsync()
        {
        #nullable restore
        #line 4 "C:\Users\zalvonor\Documents\ProyectosDotnet\EnlaceSuite\Modulos\Nomina\Views\NominasSDK\Index.cshtml"
  
    // The tilde path is resolved from the app root. The layout wraps this body and receives the
    // two sections defined below by name.
    Layout = "~/Views/Shared/_LayoutEnlace.cshtml";
    ViewData["Title"] = "Nomina - Timbrado CFDI 4.0";
    // Takes the nonce from the per-request Items bag. The as-cast plus ?? returns an empty string
    // when the entry is missing or is not a string, so the later attribute writes never get null.
    var cspNonce = Context.Items["CspNonce"] as string ?? "";
    // ViewData is shared with the layout for the same request, so these values are visible there.
    // Dependencias holds five names separated by commas.
    ViewData["Dependencias"] = "nav,grid,botones,select,modal";
    ViewData["ActivePage"] = "Nomina";

#line default
#line hidden
#nullable disable

            WriteLiteral("\r\n");
            // The callback is only stored at this point and runs when the layout renders the
            // "Scripts" section. It closes over cspNonce, so it uses the value read at the top of
            // the method.
            DefineSection("Scripts", async() => {
                WriteLiteral("\r\n");
                // The empty async body gives this tag no child content, so the output holds only
                // what the helpers produce.
                __tagHelperExecutionContext = __tagHelperScopeManager.Begin("script", global::Microsoft.AspNetCore.Razor.TagHelpers.TagMode.StartTagAndEndTag, "cd0daf7a374a88f5b2a0b54b46698671fc7e7547416606", async() => {
                }
                );
                // URL resolution, nonce and script helpers are all attached to this first tag, so
                // one run of the runner applies each of them to the same output.
                __Microsoft_AspNetCore_Mvc_Razor_TagHelpers_UrlResolutionTagHelper = CreateTagHelper<global::Microsoft.AspNetCore.Mvc.Razor.TagHelpers.UrlResolutionTagHelper>();
                __tagHelperExecutionContext.Add(__Microsoft_AspNetCore_Mvc_Razor_TagHelpers_UrlResolutionTagHelper);
                __EnlaceComercialPro_TagHelpers_ScriptNonceTagHelper = CreateTagHelper<global::EnlaceComercialPro.TagHelpers.ScriptNonceTagHelper>();
                __tagHelperExecutionContext.Add(__EnlaceComercialPro_TagHelpers_ScriptNonceTagHelper);
                __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper = CreateTagHelper<global::Microsoft.AspNetCore.Mvc.TagHelpers.ScriptTagHelper>();
                __tagHelperExecutionContext.Add(__Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper);
                // Src and AppendVersion are each set on the helper and also recorded on the
                // context. The helper acts on the value, and the attribute still shows in the
                // tag's attribute list. With AppendVersion true, ScriptTagHelper adds a
                // file-version query string to the src, so a changed file gets a new URL.
                __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper.Src = (string)__tagHelperAttribute_0.Value;
                __tagHelperExecutionContext.AddTagHelperAttribute(__tagHelperAttribute_0);
                __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper.AppendVersion = true;
                __tagHelperExecutionContext.AddTagHelperAttribute("asp-append-version", __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper.AppendVersion, global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
                // Opens a nonce attribute made of one value. The next call adds the captured
                // cspNonce as a non-literal value, and EndAddHtmlAttributeValues closes the
                // attribute.
                BeginAddHtmlAttributeValues(__tagHelperExecutionContext, "nonce", 1, global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
                #nullable restore
#line 17 "C:\Users\zalvonor\Documents\ProyectosDotnet\EnlaceSuite\Modulos\Nomina\Views\NominasSDK\Index.cshtml"
AddHtmlAttributeValue("", 670, cspNonce, 670, 19, false);

#line default
#line hidden
#nullable disable
                EndAddHtmlAttributeValues(__tagHelperExecutionContext);
                // Runs every attached helper against the context. Any of them may change the tag's
                // attributes or content.
                await __tagHelperRunner.RunAsync(__tagHelperExecutionContext);
                // The tag's own child content is rendered only when no helper has already set the
                // content. This way, content supplied by a helper is never overwritten.
                if (!__tagHelperExecutionContext.Output.IsContentModified)
                {
                    await __tagHelperExecutionContext.SetOutputContentAsync();
                }
                Write(__tagHelperExecutionContext.Output);
                // End pops this tag's scope and returns the enclosing context, if there is one.
                // This keeps Begin and End balanced before the next tag starts.
                __tagHelperExecutionContext = __tagHelperScopeManager.End();
                WriteLiteral("\r\n");
                // The second script attaches the same three helpers as the first but takes its src
                // from _1. This page writes no nonce attribute value for it.
                __tagHelperExecutionContext = __tagHelperScopeManager.Begin("script", global::Microsoft.AspNetCore.Razor.TagHelpers.TagMode.StartTagAndEndTag, "bb20ec8902fca3fafa317f733a7e48c8c1ad2e9d18614", async() => {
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
                // The third script attaches only the nonce helper. It has no src, no version
                // suffix and no URL resolution: just an empty body plus the nonce attribute
                // written below.
                __tagHelperExecutionContext = __tagHelperScopeManager.Begin("script", global::Microsoft.AspNetCore.Razor.TagHelpers.TagMode.StartTagAndEndTag, "028b84bfeaebaf622245de1d9be211406a160b1022554", async() => {
                }
                );
                __EnlaceComercialPro_TagHelpers_ScriptNonceTagHelper = CreateTagHelper<global::EnlaceComercialPro.TagHelpers.ScriptNonceTagHelper>();
                __tagHelperExecutionContext.Add(__EnlaceComercialPro_TagHelpers_ScriptNonceTagHelper);
                BeginAddHtmlAttributeValues(__tagHelperExecutionContext, "nonce", 1, global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
                #nullable restore
#line 44 "C:\Users\zalvonor\Documents\ProyectosDotnet\EnlaceSuite\Modulos\Nomina\Views\NominasSDK\Index.cshtml"
AddHtmlAttributeValue("", 1290, cspNonce, 1290, 19, false);

#line default
#line hidden
#nullable disable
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
            // Main body markup. Every button has type button, so clicking one never submits
            // formNomina. The defaults are 2 employees, 7 days paid and regimen 99. Tipo Nómina
            // offers O or E, and Tipo CFDI offers T or N. The Sucursal select has no options in
            // this markup. The prefix is capped at 3 characters only by the input's maxlength.
            // Each tab carries a data-tab id and a data-type name, and gridDetalle is the
            // 300-pixel container for the detail grid.
            WriteLiteral(@"
<form id=""formNomina"">
  <div class=""toolbar"">
    <div class=""toolbar-item""><label>N&uacute;mero de empleados</label><input class=""fc"" id=""fNumeroEmpleados"" style=""width:90px"" value=""2""></div>
    <div class=""toolbar-item""><label>Tipo N&oacute;mina</label><select class=""fc"" id=""fTipoNomina"" style=""width:80px""><option value=""O"">O</option><option value=""E"">E</option></select></div>
    <div class=""toolbar-item""><label>Fecha Pago</label><input class=""fc"" type=""date"" id=""fFechaPago"" style=""width:130px""></div>
    <div class=""toolbar-item""><label>Fecha Inicio Pago</label><input class=""fc"" type=""date"" id=""fFechaInicialPago"" style=""width:140px""></div>
    <div class=""toolbar-item""><label>Fecha Final Pago</label><input class=""fc"" type=""date"" id=""fFechaFinalPago"" style=""width:140px""></div>
    <div class=""toolbar-item""><label>Num Días Pagados</label><input class=""fc"" id=""fNumDiasPagados"" style=""width:80px"" value=""7""></div>
    <div class=""toolbar-item""><label>Tipo CFDI</label><select class=""fc"" id=""fTipoCFDI"" style=""width:80px""><option value=""T"">T</option><option value=""N"">N</option></select></div>
    <div class=""toolbar-item""><label>Tipo Regimen</label><input class=""fc"" id=""fTipoRegimen"" style=""width:100px"" value=""99""></div>
    <div class=""toolbar-item""><label>Sucursal</label><select class=""fc"" id=""fSucursal"" style=""width:100px""></select></div>
  </div>
  <div class=""toolbar-item mb-2""><label>Prefijo (3 caracteres)</label><input class=""fc"" id=""fPrefijo"" maxlength=""3"" style=""width:60px""></div>
  <div class=""toolbar"">
    <button type=""button"" class=""btn btn-sec btn-sm"" id=""btnListarNomEmp"">Nominas Emp.</button>
    <button type=""button"" class=""btn btn-primary btn-sm"" id=""btnGuardarNomina"">Guardar Nómina</button>
    <button type=""button"" class=""btn btn-ok btn-sm"" id=""btnTimbrar"">Timbrar</button>
    <button type=""button"" class=""btn btn-sec btn-sm"" id=""btnConsultaTimbradas"">Consulta Timbradas</button>
    <button type=""button"" class=""btn btn-sec btn-sm"" id=""btnConsultarTimbradosPeriodo"">Consultar Timbrados Periodo</button>
  </div>
  <div class=""tabs "">
    <button type=""button"" class=""tab active"" data-tab=""tabEmp"" data-type=""Empleado"">Empleados</button>
    <button type=""button"" class=""tab"" data-tab=""tabHorasExtras"" data-type=""HorasExtras"">Horas Extras</button>
    <button type=""button"" class=""tab"" data-tab=""tabHrAdicionales"" data-type=""hrAdicionales"">Hr. Adicionales</button>
    <button type=""button"" class=""tab"" data-tab=""tabPercepciones"" data-type=""Percepciones"">Percepciones</button>
    <button type=""button"" class=""tab"" data-tab=""tabDeducciones"" data-type=""Deducciones"">Deducciones</button>
    <button type=""button"" class=""tab"" data-tab=""tabHrsIncapacidad"" data-type=""HrsIncapacidad"">Hrs. Incapacidad</button>
    <button type=""button"" class=""tab"" data-tab=""tabOtrosPagos"" data-type=""OtrosPagos"">Otros Pagos</button>
    <button type=""button"" class=""tab"" data-tab=""tabPagoAguinaldo"" data-type=""PagoAguinaldo"">Pago Aguinaldo</button>
    <button type=""button"" class=""tab"" data-tab=""tabRetPagos"" data-type=""retPagos"">Ret. Pagos</button>
    <button type=""button"" class=""tab"" data-tab=""tabLiquidacion"" data-type=""Liquidación"">Liquidación</button>
  </div>
  <div class=""card table-wrap"" style=""margin-bottom:10px""><div class=""ag-theme-alpine"" id=""gridDetalle"" style=""height:300px""></div></div>
  <div class=""toolbar"">
    <button type=""button"" class=""btn btn-sec btn-sm"" id=""btnListarEmpleado"">Listar Empleado</button>
    <button type=""button"" class=""btn btn-primary btn-sm"" id=""btnGuardarEmpleado"">Guardar Empleado</button>
    <button type=""button"" class=""btn btn-ok btn-sm"" id=""btnConsultarTimbrados"">Consultar Timbrados</button>
    <button type=""button"" class=""btn btn-sec btn-sm"" id=""btnGenerarInformeMensual"">Generar Informe Mensual</button>
    <button type=""button"" class=""btn btn-sec btn-sm"" id=""btnCantidadNomina"">Cantidad de la Nomina</button>
  </div>
</form>

");
            // The dialogs are defined as a separate section, so the layout decides where they are
            // placed. Every overlay starts with the hidden class, and its close buttons carry
            // data-bs-dismiss="modal".
            DefineSection("Modales", async() => {
                // The employee picker holds gridListaEmpleados and a Seleccionar button. The
                // stamped-receipt dialog holds gridTimbrados and a summary label inside
                // divEdoCuenta, which also starts with display set to none.
                WriteLiteral(@"<div class=""modal-overlay hidden"" id=""modalEmpleado""><div class=""modal mod-lg""><div class=""modal-header""><h5>Seleccionar Empleado</h5><button type=""button"" class=""btn btn-sm btn-sec"" data-bs-dismiss=""modal"" aria-label=""Cerrar"">&times;</button></div><div class=""modal-body""><div class=""ag-theme-alpine"" id=""gridListaEmpleados"" style=""height:320px""></div></div><div class=""modal-footer""><button type=""button"" class=""btn btn-ok btn-sm"" id=""btnSeleccionarEmpleado"">Seleccionar</button></div></div></div>
<div class=""modal-overlay hidden"" id=""modalTimbrados""><div class=""modal mod-lg""><div class=""modal-header""><h5>Consulta Timbrados</h5><button type=""button"" class=""btn btn-sm btn-sec"" data-bs-dismiss=""modal"" aria-label=""Cerrar"">&times;</button></div><div class=""modal-body""><div id=""divEdoCuenta"" style=""display:none;padding:6px;background:var(--g50);border-radius:6px;margin-bottom:8px""><span id=""lblDetRegistros"" style=""font-weight:600""></span></div><div class=""ag-theme-alpine"" id=""gridTimbrados"" style=""height:280px""></div></d");
                // This write follows the previous one in the same output, so the closing div split
                // across the two calls is whole in the response. modalMensaje's body, txtMensaje,
                // starts empty, and its OK button only dismisses the dialog.
                WriteLiteral("iv></div></div></div>\r\n<div class=\"modal-overlay hidden\" id=\"modalMensaje\"><div class=\"modal mod-sm\"><div class=\"modal-header\"><h5>Mensaje</h5><button type=\"button\" class=\"btn btn-sm btn-sec\" data-bs-dismiss=\"modal\" aria-label=\"Cerrar\">&times;</button></div><div class=\"modal-body\" id=\"txtMensaje\"></div><div class=\"modal-footer\"><button type=\"button\" class=\"btn btn-primary btn-sm\" data-bs-dismiss=\"modal\">OK</button></div></div></div>\r\n");
            }
            );
        }
        #pragma warning restore 1998
        /// <summary>
        /// Properties marked RazorInject are assigned by the view activator before ExecuteAsync
        /// runs. The default! initializer only satisfies nullable analysis until that assignment
        /// happens.
        /// </summary>
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.ViewFeatures.IModelExpressionProvider ModelExpressionProvider { get; private set; } = default!;
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.IUrlHelper Url { get; private set; } = default!;
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.IViewComponentHelper Component { get; private set; } = default!;
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.Rendering.IJsonHelper Json { get; private set; } = default!;
        /// <summary>
        /// Html is typed to object, matching the page's model type, because the page declares no
        /// specific model.
        /// </summary>
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.Rendering.IHtmlHelper<
#nullable restore
#line 3 "C:\Users\zalvonor\Documents\ProyectosDotnet\EnlaceSuite\Modulos\Nomina\Views\NominasSDK\Index.cshtml"
object

#line default
#line hidden
#nullable disable
        > Html { get; private set; } = default!;
        #nullable disable
    }
}
#pragma warning restore 1591
