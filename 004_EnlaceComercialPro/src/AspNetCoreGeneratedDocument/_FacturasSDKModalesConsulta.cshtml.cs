/*
 * Renders the invoice lookup dialog as fixed HTML. The dialog is a hidden Bootstrap modal with id
 * modalConsultaFactura. It has required fields for recipient RFC, status, folio and a start and
 * end date, plus optional concept, UUID, reference and description fields. ExecuteAsync writes
 * every fragment in document order through WriteLiteral, so tags only nest correctly while the
 * calls keep their sequence. No model, ViewData or injected helper is read, so every request gets
 * identical markup. The fields sit in no form element and both footer buttons have type button, so
 * nothing here sends the values anywhere; the field ids are the handles for reading them.
 */
#pragma warning disable 1591

[assembly: global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemAttribute(typeof(AspNetCoreGeneratedDocument.Modulos_Facturacion_Views__FacturasSDKModalesConsulta), @"mvc.1.0.view", @"/Modulos/Facturacion/Views/_FacturasSDKModalesConsulta.cshtml")]
namespace AspNetCoreGeneratedDocument
{
    #line hidden
    /// <summary>
    /// Registers the page under its view path, so it is found by that path (a partial named
    /// _FacturasSDKModalesConsulta in that folder), not by the class name.
    /// </summary>
    [global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemMetadataAttribute("Identifier", "/Modulos/Facturacion/Views/_FacturasSDKModalesConsulta.cshtml")]
    [global::System.Runtime.CompilerServices.CreateNewOnMetadataUpdateAttribute]
    internal sealed class Modulos_Facturacion_Views__FacturasSDKModalesConsulta : global::Microsoft.AspNetCore.Mvc.Razor.RazorPage<
#nullable restore
dynamic
#nullable disable
    >
    {
        #pragma warning disable 1998
        /// <summary>
        /// Declared async but contains no await, which is why warning 1998 is switched off around
        /// it. It writes all output synchronously and returns an already finished task.
        /// </summary>
        public async override global::System.Threading.Tasks.Task ExecuteAsync()
        {

WriteLiteral("\n\n<div");

// Scripts open and close the dialog by this id. The Bootstrap classes modal and fade give it the
// modal behaviour and the fade-in transition.
WriteLiteral(" id=\"modalConsultaFactura\"");

WriteLiteral(" class=\"modal modal-blur fade\"");

// Starts with display none and aria-hidden, so the dialog is neither visible nor announced by
// screen readers until the modal is shown.
WriteLiteral(" style=\"display: none\"");

WriteLiteral(" aria-hidden=\"true\"");

WriteLiteral(">\n    <div");

WriteLiteral(" class=\"modal-dialog modal-lg modal-dialog-centered\"");

WriteLiteral(" role=\"document\"");

WriteLiteral(">\n        <div");

WriteLiteral(" class=\"modal-content\"");

WriteLiteral(">\n            <div");

WriteLiteral(" class=\"modal-header\"");

WriteLiteral(">\n                <h5");

WriteLiteral(" class=\"modal-title\"");

WriteLiteral(">Consultar Factura</h5>\n                <button");

WriteLiteral(" type=\"button\"");

WriteLiteral(" class=\"btn-close\"");

// data-bs-dismiss lets Bootstrap's own handler close the modal, with no page code needed.
WriteLiteral(" data-bs-dismiss=\"modal\"");

WriteLiteral(" aria-label=\"Close\"");

// Opens and closes an onclick attribute with zero value parts between them, so the close button
// renders with an empty onclick and closes through data-bs-dismiss.
BeginWriteAttribute("onclick", " onclick=\"", 1416, "\"", 1509, 0);
EndWriteAttribute();
WriteLiteral("></button>\n            </div>\n            <div");

WriteLiteral(" class=\"modal-body\"");

WriteLiteral(">\n                <div");

WriteLiteral(" class=\"row\"");

WriteLiteral(">\n                    <div");

WriteLiteral(" class=\"col-md-4\"");

WriteLiteral(">");

// Every field id in this dialog carries the ConsultarFactura_ prefix. This keeps the ids apart
// from the edit dialog's EditarFactura_ ids when both partials are on one page.
WriteLiteral(@"<div class=""form-group"">
                            <label for=""RFCReceptor"" class=""form-label required"">RFC Receptor</label> <input type=""text"" id=""ConsultarFactura_RFCReceptor"" name=""ConsultarFactura_RFCReceptor"" class=""form-control"" required=""required"">
                        </div></div>
                    <div");

WriteLiteral(" class=\"col-md-4\"");

WriteLiteral(">");

// Option values are status codes: 3 Realizada, 2 En espera, 4 Cancelada. Realizada is listed
// first, so an untouched select reads 3. The edit dialog uses the same codes but lists En espera
// first, so its default is 2.
WriteLiteral(@"<div class=""form-group"">
                            <label for=""Estado"" class=""form-label required"">Estado</label> <select id=""ConsultarFactura_TipoEstatus"" name=""ConsultarFactura_TipoEstatus"" class=""form-control"" required=""required""><option value=""3"">Realizada</option><option value=""2"">En espera</option><option value=""4"">Cancelada</option></select>
                        </div></div>
                    <div");

WriteLiteral(" class=\"col-md-4\"");

WriteLiteral(">");

WriteLiteral(@"<div class=""form-group"">
                            <label for=""Folio"" class=""form-label required"">Folio</label> <input type=""text"" id=""ConsultarFactura_Folio"" name=""ConsultarFactura_Folio"" class=""form-control"" required=""required"">
                        </div></div>
                </div>
                <div");

WriteLiteral(" class=\"row\"");

WriteLiteral(">\n                    <div");

WriteLiteral(" class=\"col-md-6\"");

WriteLiteral(">");

// Date inputs give their value as year-month-day text, or an empty string when no date is picked.
// Script reading these ids gets text, not a date object.
WriteLiteral(@"<div class=""form-group"">
                            <label for=""FechaInicial"" class=""form-label required"">F. Inicial</label> <input type=""date"" id=""ConsultarFactura_FechaInicial"" name=""ConsultarFactura_FechaInicial"" class=""form-control"" required=""required"">
                        </div></div>
                    <div");

WriteLiteral(" class=\"col-md-6\"");

WriteLiteral(">");

WriteLiteral(@"<div class=""form-group"">
                            <label for=""FechaFinal"" class=""form-label required"">F. Final</label> <input type=""date"" id=""ConsultarFactura_FechaFinal"" name=""ConsultarFactura_FechaFinal"" class=""form-control"" required=""required"">
                        </div></div>
                    
                    <div");

WriteLiteral(" class=\"col-md-4\"");

WriteLiteral(">");

// From here on the fields have no required attribute, so concept, UUID, reference and description
// act as optional filters.
WriteLiteral(@"<div class=""form-group"">
                            <label for=""Concepto"" class=""form-label"">Concepto</label> <input type=""text"" id=""ConsultarFactura_Concepto"" name=""ConsultarFactura_Concepto"" class=""form-control"">
                        </div></div>
                    <div");

WriteLiteral(" class=\"col-md-4\"");

WriteLiteral(">");

WriteLiteral(@"<div class=""form-group"">
                            <label for=""UUID"" class=""form-label"">UUID</label> <input type=""text"" id=""ConsultarFactura_UUID"" name=""ConsultarFactura_UUID"" class=""form-control"">
                        </div></div>
                    <div");

WriteLiteral(" class=\"col-md-4\"");

WriteLiteral(">");

WriteLiteral(@"<div class=""form-group"">
                            <label for=""IdReferencia"" class=""form-label"">Referencia</label> <input type=""text"" id=""ConsultarFactura_IdReferencia"" name=""ConsultarFactura_IdReferencia"" class=""form-control"">
                        </div></div>
                    <div");

WriteLiteral(" class=\"col-md-4\"");

WriteLiteral(">");

// Unlike the other fields, this input's name is plain Descripcion while its id keeps the
// ConsultarFactura_ prefix. Code that reads by name and code that reads by id need different keys
// for this field.
WriteLiteral(@"<div class=""form-group"">
                            <label for=""Descripcion"" class=""form-label"">Descripción</label> <input type=""text"" name=""Descripcion"" id=""ConsultarFactura_Descripcion"" class=""form-control"">
                        </div></div>
                </div>
            </div>
            <div");

WriteLiteral(" class=\"modal-footer\"");

WriteLiteral(">\n                <button");

WriteLiteral(" type=\"button\"");

// With type button a click submits no enclosing form, and no handler is written in this markup.
// The id SDK_btn_ConsultarFactura is what a handler is attached to.
WriteLiteral(" id=\"SDK_btn_ConsultarFactura\"");

WriteLiteral(" class=\"btn btn-primary\"");

WriteLiteral(">\n                    <!-- Download SVG icon from http://tabler.io/icons/icon/check -->\n                    " +
"<svg");

WriteLiteral(" xmlns=\"http://www.w3.org/2000/svg\"");

WriteLiteral(" width=\"24\"");

WriteLiteral(" height=\"24\"");

WriteLiteral(" viewBox=\"0 0 24 24\"");

WriteLiteral(" fill=\"none\"");

// The inline icon strokes with currentColor, so it follows the button's text colour instead of a
// fixed one.
WriteLiteral(" stroke=\"currentColor\"");

WriteLiteral(" stroke-width=\"2\"");

WriteLiteral(" stroke-linecap=\"round\"");

WriteLiteral(" stroke-linejoin=\"round\"");

WriteLiteral(" class=\"icon icon-2\"");

WriteLiteral("><path");

WriteLiteral(" d=\"M5 12l5 5l10 -10\"");

WriteLiteral("></path></svg> Consultar\n                </button>\n                <button");

WriteLiteral(" type=\"button\"");

// This cancel button closes the modal through data-bs-dismiss and also has its own id. The edit
// dialog's cancel button has no id, so only this one of the two can be picked out by id.
WriteLiteral(" id=\"SDK_btn_cerrar_SAT_LIMPIAR\"");

WriteLiteral(" class=\"btn\"");

WriteLiteral(" data-bs-dismiss=\"modal\"");

WriteLiteral(">\n                    <!-- Download SVG icon from http://tabler.io/icons/icon/x -->\n                    <svg");

WriteLiteral(" xmlns=\"http://www.w3.org/2000/svg\"");

WriteLiteral(" width=\"24\"");

WriteLiteral(" height=\"24\"");

WriteLiteral(" viewBox=\"0 0 24 24\"");

WriteLiteral(" fill=\"none\"");

WriteLiteral(" stroke=\"currentColor\"");

WriteLiteral(" stroke-width=\"2\"");

WriteLiteral(" stroke-linecap=\"round\"");

WriteLiteral(" stroke-linejoin=\"round\"");

WriteLiteral(" class=\"icon icon-2\"");

WriteLiteral("><path");

WriteLiteral(" d=\"M18 6l-12 12\"");

WriteLiteral("></path><path");

WriteLiteral(" d=\"M6 6l12 12\"");

WriteLiteral("></path></svg>\n                    Cancelar\n                </button>\n            </" +
"div>\n        </div>\n    </div>\n</div>\n");

            // Ends the output with a newline after the closing div.
            WriteLiteral("\n");
        }
        #pragma warning restore 1998
        /// <summary>
        /// Properties marked for injection are set by the view activator from the request's
        /// services before ExecuteAsync runs. The private setters stop other code from replacing
        /// them, and this page reads none of them.
        /// </summary>
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.ViewFeatures.IModelExpressionProvider ModelExpressionProvider { get; private set; }
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.IUrlHelper Url { get; private set; }
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.IViewComponentHelper Component { get; private set; }
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.Rendering.IJsonHelper Json { get; private set; }
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.Rendering.IHtmlHelper<dynamic> Html { get; private set; }
    }
}
#pragma warning restore 1591
