/*
 * Renders the body and footer of the company-picker dialog. The body has a search box, a clickable
 * list of companies from ViewBag.Usuarios, and a profiles list that starts hidden with a loading
 * message. The footer has cancel and confirm buttons. Every company item carries its Clave in
 * data-clave and the class click-empresa-modal. The profiles list and the CONFIRMAR button both
 * start with display:none, and nothing in this markup changes that, so they stay hidden until
 * other code on the page shows them.
 */
#pragma warning disable 1591

[assembly: global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemAttribute(typeof(AspNetCoreGeneratedDocument.Modulos_Plataforma_Views_Usuarios__ModalPerfiles), @"mvc.1.0.view", @"/Modulos/Plataforma/Views/Usuarios/_ModalPerfiles.cshtml")]
namespace AspNetCoreGeneratedDocument
{
    #line hidden
    using System.Collections.Generic;
    using System.Threading.Tasks;
    using global::Microsoft.AspNetCore.Mvc;
    using global::Microsoft.AspNetCore.Mvc.Rendering;
    using global::Microsoft.AspNetCore.Mvc.ViewFeatures;

    [global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemMetadataAttribute("Identifier", "/Modulos/Plataforma/Views/Usuarios/_ModalPerfiles.cshtml")]
    [global::System.Runtime.CompilerServices.CreateNewOnMetadataUpdateAttribute]
    internal sealed class Modulos_Plataforma_Views_Usuarios__ModalPerfiles : global::Microsoft.AspNetCore.Mvc.Razor.RazorPage<
#nullable restore
#line (3,12)-(3,18) 50 "D:\EnlaceSuiteV10\Modulos\Plataforma\Views\Usuarios\_ModalPerfiles.cshtml"
object

#line default
#line hidden
#nullable disable
    >
    {
        #pragma warning disable 1998
        public async override global::System.Threading.Tasks.Task ExecuteAsync()
        {
            // The body is capped at 75% of the viewport height and scrolls vertically, so a long
            // company list does not stretch the dialog.
            WriteLiteral("<div class=\"modal-body p-4 bg-white\" style=\"max-height: 75vh; overflow-y: auto;\">\r\n");
            WriteLiteral(@"    <div class=""input-group shadow-sm rounded-pill border bg-light overflow-hidden mb-3"">
        <span class=""input-group-text bg-transparent border-0 text-enlace""><i class=""bi bi-search""></i></span>
");
            // Every key release in the search box calls filtrarEmpresaModal, so filtering runs on
            // each keystroke rather than on submit.
            WriteLiteral(@"        <input id=""busqueda-modal"" type=""text"" class=""form-control bg-transparent border-0 py-2 fw-bold"" placeholder=""Buscar empresa..."" onkeyup=""filtrarEmpresaModal()"">
    </div>
    <ul id=""lista-empresas-seleccion"" class=""list-group list-group-flush rounded-4 border""");
            // The attribute has zero value parts, so the list is written with an empty data-clave
            // attribute.
            BeginWriteAttribute("data-clave", "\r\n               data-clave=\"", 780, "\"", 807, 0);
            EndWriteAttribute();
            WriteLiteral(">\r\n");
#nullable restore
#line (15,10)-(21,13) 1 "D:\EnlaceSuiteV10\Modulos\Plataforma\Views\Usuarios\_ModalPerfiles.cshtml"
 // A missing ViewBag.Usuarios, or one of another type, falls back to an empty collection, which
 // leaves the selection list without items.
 foreach (var empresa in ViewBag.Usuarios as IEnumerable<EnlaceComercialPro.Services.Tablero> ?? [])
{

#line default
#line hidden
#nullable disable
            WriteLiteral("        <li class=\"list-group-item list-group-item-action fw-bold text-dark d-flex align-items-center click-empresa-modal\" style=\"cursor: pointer;\"");
            // This data-clave attribute has a single value part, the company key supplied on the
            // next call.
            BeginWriteAttribute("data-clave", "\r\n               data-clave=\"", 843, "\"", 870, 1);
#nullable restore
#line (16,47)-(16,61) 1 "D:\EnlaceSuiteV10\Modulos\Plataforma\Views\Usuarios\_ModalPerfiles.cshtml"
// The false argument marks the value as non-literal, so empresa.Clave is HTML-encoded before it is
// written into the attribute.
WriteAttributeValue("", 860, empresa.Clave, 860, 8, false);

#line default
#line hidden
#nullable disable
            EndWriteAttribute();
            WriteLiteral(">\r\n            <i class=\"bi bi-building text-enlace me-2\"></i>");
#nullable restore
#line (17,61)-(17,75) 1 "D:\EnlaceSuiteV10\Modulos\Plataforma\Views\Usuarios\_ModalPerfiles.cshtml"
// Write HTML-encodes the company name, so markup characters in a name appear as text.
Write(empresa.Nombre);

#line default
#line hidden
#nullable disable
            WriteLiteral("\r\n        </li>\r\n");
#nullable restore
#line (18,11)-(18,12) 1 "D:\EnlaceSuiteV10\Modulos\Plataforma\Views\Usuarios\_ModalPerfiles.cshtml"
}

#line default
#line hidden
#nullable disable
            WriteLiteral("    </ul>\r\n    <ul id=\"perfiles-attrs-modal\"");
            // Like the selection list, the profiles list starts with an empty data-clave
            // attribute.
            BeginWriteAttribute("data-clave", "\r\n               data-clave=\"", 1096, "\"", 1131, 0);
            EndWriteAttribute();
            // The list starts hidden, and its only item is a spinning icon with a loading message,
            // which stays until the list's contents are replaced.
            WriteLiteral(@"
        class=""list-group list-group-flush border text-dark bg-white rounded-4 shadow-sm"" style=""display:none;"">
        <li class=""p-3 text-center fw-bold text-muted""><i class=""bi bi-arrow-repeat spin""></i> Cargando perfiles de enlace...</li>
    </ul>
</div>
");
            // CANCELAR closes the dialog through Bootstrap's data-bs-dismiss. CONFIRMAR starts
            // hidden and has no handler in this markup.
            WriteLiteral(@"<div class=""modal-footer bg-light border-top p-4 shadow-sm"">
    <button type=""button"" class=""btn btn-outline-danger rounded-pill fw-bold px-4"" id=""btn-cancelar-crud"" data-bs-dismiss=""modal"">CANCELAR</button>
    <button type=""button"" class=""btn btn-enlace rounded-pill fw-bold px-4 shadow-sm"" id=""btn-confirmar-crud"" style=""display:none;"">CONFIRMAR</button>
</div>");
        }
        #pragma warning restore 1998
        /// <summary>
        /// The view engine assigns the RazorInject properties when it activates the page, before
        /// ExecuteAsync runs. Their setters are private, so nothing outside the class can replace
        /// them.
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
        public global::Microsoft.AspNetCore.Mvc.Rendering.IHtmlHelper<
#nullable restore
#line (3,12)-(3,18) 50 "D:\EnlaceSuiteV10\Modulos\Plataforma\Views\Usuarios\_ModalPerfiles.cshtml"
object

#line default
#line hidden
#nullable disable
        > Html { get; private set; } = default!;
    }
}
#pragma warning restore 1591
