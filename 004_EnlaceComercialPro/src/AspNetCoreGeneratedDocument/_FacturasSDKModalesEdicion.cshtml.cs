/*
 * Renders the invoice status-change dialog as fixed HTML: a hidden Bootstrap modal with id
 * modalEditarFactura. It holds a required folio field and a required status select. ExecuteAsync
 * writes the markup in order through WriteLiteral and reads no model or helper, so the output
 * never varies. The save and cancel buttons are type button with no handler written here, and the
 * inputs are not in a form, so nothing here sends the values.
 */
#pragma warning disable 1591

[assembly: global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemAttribute(typeof(AspNetCoreGeneratedDocument.Modulos_Facturacion_Views__FacturasSDKModalesEdicion), @"mvc.1.0.view", @"/Modulos/Facturacion/Views/_FacturasSDKModalesEdicion.cshtml")]
namespace AspNetCoreGeneratedDocument
{
    #line hidden
    /// <summary>
    /// Registered under its own view path, separate from the lookup dialog. Each partial is
    /// rendered on its own, and their distinct ids let both sit on one page.
    /// </summary>
    [global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemMetadataAttribute("Identifier", "/Modulos/Facturacion/Views/_FacturasSDKModalesEdicion.cshtml")]
    [global::System.Runtime.CompilerServices.CreateNewOnMetadataUpdateAttribute]
    internal sealed class Modulos_Facturacion_Views__FacturasSDKModalesEdicion : global::Microsoft.AspNetCore.Mvc.Razor.RazorPage<
#nullable restore
dynamic
#nullable disable
    >
    {
        #pragma warning disable 1998
        /// <summary>
        /// Async with no await, hence warning 1998 is off. The returned task is complete once the
        /// last literal is written.
        /// </summary>
        public async override global::System.Threading.Tasks.Task ExecuteAsync()
        {

WriteLiteral("\n\n<div");

// This id differs from the lookup dialog's modalConsultaFactura, so a script can open one dialog
// without the other.
WriteLiteral(" id=\"modalEditarFactura\"");

WriteLiteral(" class=\"modal modal-blur fade\"");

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

WriteLiteral(">Actualizar Estado de Factura</h5>\n                <button");

WriteLiteral(" type=\"button\"");

WriteLiteral(" class=\"btn-close\"");

WriteLiteral(" data-bs-dismiss=\"modal\"");

WriteLiteral(" aria-label=\"Close\"");

// An onclick attribute with zero value parts, so the header close button renders an empty onclick
// and closes through data-bs-dismiss.
BeginWriteAttribute("onclick", " onclick=\"", 1468, "\"", 1561, 0);
EndWriteAttribute();
WriteLiteral("></button>\n            </div>\n            <div");

WriteLiteral(" class=\"modal-body\"");

WriteLiteral(">\n\n                <div");

WriteLiteral(" class=\"row\"");

WriteLiteral(">");

// Here the label's for value matches the input id EditarFactura_Folio, so clicking the label
// focuses the field.
WriteLiteral(@"<div class=""col-md-12""><div class=""form-group"">
                            <label for=""EditarFactura_Folio"" class=""form-label required"">Folio</label> <input type=""text"" id=""EditarFactura_Folio"" name=""EditarFactura_Folio"" class=""form-control"" required=""required"">
                        </div></div></div>
                <div");

WriteLiteral(" class=\"row\"");

WriteLiteral(">");

WriteLiteral("<div");

WriteLiteral(" class=\"col-md-12\"");

// Uses the same status codes as the lookup dialog (2 En espera, 3 Realizada, 4 Cancelada) but in a
// different order. An untouched select reads 2 here, not 3.
WriteLiteral(@"><div class=""form-group"">
                            <label for=""EditarFactura_Estatus"" class=""form-label required"">Estatus</label> <select id=""EditarFactura_Estatus"" name=""EditarFactura_Estatus"" class=""form-control"" required=""required""><option value=""2"">En espera</option><option value=""3"">Realizada</option><option value=""4"">Cancelada</option></select>
                        </div></div></div></div>
            <div");

WriteLiteral(" class=\"modal-footer\"");

WriteLiteral(">\n                <button");

WriteLiteral(" type=\"button\"");

// The save button's id SDK_btn_UpdateFactura is what a handler is attached to. Because of type
// button, a click on its own submits nothing.
WriteLiteral(" id=\"SDK_btn_UpdateFactura\"");

WriteLiteral(" class=\"btn btn-primary\"");

WriteLiteral(">\n                    <!-- Download SVG icon from http://tabler.io/icons/icon/device-floppy -" +
"->\n                    <svg");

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

WriteLiteral(" d=\"M6 4h10l4 4v10a2 2 0 0 1 -2 2h-12a2 2 0 0 1 -2 -2v-12a2 2 0 0 1 2 -2\"");

WriteLiteral("></path><path");

WriteLiteral(" d=\"M12 14m-2 0a2 2 0 1 0 4 0a2 2 0 1 0 -4 0\"");

WriteLiteral("></path><path");

WriteLiteral(" d=\"M14 4l0 4l-6 0l0 -4\"");

WriteLiteral("></path></svg> Guardar\n                </button>\n                <button");

WriteLiteral(" type=\"button\"");

// This cancel button has no id. It is reached through data-bs-dismiss, which closes the modal and
// leaves the field values as they were.
WriteLiteral(" class=\"btn\"");

WriteLiteral(" data-bs-dismiss=\"modal\"");

WriteLiteral(">\n                    <!-- Download SVG icon from http://tabler.io/icons/icon/x -->\n        " +
"            <svg");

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

            WriteLiteral("\n");
        }
        #pragma warning restore 1998
        /// <summary>
        /// Set by the view activator from the request's services before ExecuteAsync runs. This
        /// page reads none of these helpers.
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
