/*
 * Renders the sidebar menu as HTML list items from a read-only list of menu entries. ExecuteAsync
 * first writes the ViewBag value Coordinador, then walks the entries in order. An entry with a
 * section name and no URL becomes a header item, an entry with a URL becomes a link item with an
 * icon and label, and an entry with neither writes nothing. Each link's class string and stub
 * marker are worked out from the entry's flags before any of its markup is written. The injected
 * helper properties are set before ExecuteAsync runs, and Html is the only one this page reads.
 */
#pragma warning disable 1591

namespace AspNetCoreGeneratedDocument
{
    using System.Collections.Generic;
    using System.Threading.Tasks;
    using Microsoft.AspNetCore.Mvc;
    using Microsoft.AspNetCore.Mvc.Rendering;
    using Microsoft.AspNetCore.Mvc.ViewFeatures;
    #nullable restore
#line 1 "/home/devuser/source/repos/EnlaceSuite/EnlaceSuite.Shared/Views/Shared/Components/Sidebar/Default.cshtml"
using EnlaceSuite.Shared;

#line default
#line hidden
#nullable disable
#nullable restore
#line 2 "/home/devuser/source/repos/EnlaceSuite/EnlaceSuite.Shared/Views/Shared/Components/Sidebar/Default.cshtml"
using EnlaceSuite.Shared.Models;

#line default
#line hidden
#nullable disable
    [global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemMetadataAttribute("Identifier", "/Views/Shared/Components/Sidebar/Default.cshtml")]
    [global::System.Runtime.CompilerServices.CreateNewOnMetadataUpdateAttribute]
    #nullable restore
    internal sealed class Views_Shared_Components_Sidebar_Default : global::Microsoft.AspNetCore.Mvc.Razor.RazorPage<System.Collections.Generic.IReadOnlyList<EnlaceSuite.Shared.Models.SuiteMenuItem>>
    {
        #pragma warning disable 1998
        public override async global::System.Threading.Tasks.Task ExecuteAsync()
        {
WriteLiteral("\r\n");
#nullable restore
#line 5 "/home/devuser/source/repos/EnlaceSuite/EnlaceSuite.Shared/Views/Shared/Components/Sidebar/Default.cshtml"
// ViewBag is dynamic, so this value is resolved at run time; Write HTML-encodes it, and a null
// value writes nothing.
Write(ViewBag.Coordinador);

#line default
#line hidden
#nullable disable
WriteLiteral("\r\n");
#nullable restore
#line 7 "/home/devuser/source/repos/EnlaceSuite/EnlaceSuite.Shared/Views/Shared/Components/Sidebar/Default.cshtml"
 // Model must not be null, or the foreach throws; an empty list writes no menu items.
 foreach (var item in Model) {

#line default
#line hidden
#nullable disable
#nullable restore
#line 8 "/home/devuser/source/repos/EnlaceSuite/EnlaceSuite.Shared/Views/Shared/Components/Sidebar/Default.cshtml"
        // Only a section name with no URL makes a header; an entry that has both goes to the link
        // branch, and its Seccion is not shown.
        if (!string.IsNullOrEmpty(item.Seccion) && string.IsNullOrEmpty(item.Url)) {
        

#line default
#line hidden
#nullable disable
WriteLiteral("    <li class=\"sidebar-header\">");
#nullable restore
#line 9 "/home/devuser/source/repos/EnlaceSuite/EnlaceSuite.Shared/Views/Shared/Components/Sidebar/Default.cshtml"
                           Write(item.Seccion);

#line default
#line hidden
#nullable disable
WriteLiteral("</li>\r\n");
#nullable restore
#line 10 "/home/devuser/source/repos/EnlaceSuite/EnlaceSuite.Shared/Views/Shared/Components/Sidebar/Default.cshtml"
        } else if (!string.IsNullOrEmpty(item.Url)) {
            // Classes are appended in a fixed order. For example, an active, non-stub entry with
            // Variant "coord" gives "sidebar-link active coord-link".
            var linkClass = "sidebar-link";
            if (item.Activo) linkClass += " active";
            if (item.Stub)   linkClass += " menu-link-stub";
            // The comparison is exact and case-sensitive, so "Coord" adds no class.
            if (item.Variant == "coord") linkClass += " coord-link";
            // A null value here means no data-stub attribute is written at all.
            var dataStub = item.Stub ? "stub" : null;

        

#line default
#line hidden
#nullable disable
WriteLiteral("    <li class=\"sidebar-item\">\r\n        <a");
// This branch is taken only when Url is non-empty, so href always has a value; the value is
// attribute-encoded as it is written.
BeginWriteAttribute("href", " href=\"", 1052, "\"", 1068, 1);
#nullable restore
#line 19 "/home/devuser/source/repos/EnlaceSuite/EnlaceSuite.Shared/Views/Shared/Components/Sidebar/Default.cshtml"
WriteAttributeValue("", 1059, item.Url, 1059, 9, false);

#line default
#line hidden
#nullable disable
EndWriteAttribute();
BeginWriteAttribute("class", " class=\"", 1068, "\"", 1085, 1);
#nullable restore
#line 19 "/home/devuser/source/repos/EnlaceSuite/EnlaceSuite.Shared/Views/Shared/Components/Sidebar/Default.cshtml"
WriteAttributeValue("", 1076, linkClass, 1076, 9, false);

#line default
#line hidden
#nullable disable
EndWriteAttribute();
WriteLiteral(" ");
#nullable restore
#line 19 "/home/devuser/source/repos/EnlaceSuite/EnlaceSuite.Shared/Views/Shared/Components/Sidebar/Default.cshtml"
                                               // Html.Raw skips encoding. That matters here because
                                               // the only text it can emit is empty or the fixed
                                               // data-stub="stub", since dataStub is either "stub"
                                               // or null.
                                               Write(Html.Raw(dataStub is null ? "" : $" data-stub=\"{dataStub}\""));

#line default
#line hidden
#nullable disable
WriteLiteral(">\r\n            <i");
// The class joins the literal "bi" and Icono with a space. For example, Icono "bi-house" gives
// class="bi bi-house".
BeginWriteAttribute("class", " class=\"", 1170, "\"", 1192, 2);
WriteAttributeValue("", 1178, "bi", 1178, 2, true);
#nullable restore
#line 20 "/home/devuser/source/repos/EnlaceSuite/EnlaceSuite.Shared/Views/Shared/Components/Sidebar/Default.cshtml"
WriteAttributeValue(" ", 1180, item.Icono, 1181, 11, false);

#line default
#line hidden
#nullable disable
EndWriteAttribute();
WriteLiteral("></i>\r\n            ");
#nullable restore
#line 21 "/home/devuser/source/repos/EnlaceSuite/EnlaceSuite.Shared/Views/Shared/Components/Sidebar/Default.cshtml"
        // The label is HTML-encoded, so markup in Etiqueta shows as text.
        Write(item.Etiqueta);

#line default
#line hidden
#nullable disable
WriteLiteral("\r\n        </a>\r\n    </li>\r\n");
#nullable restore
#line 24 "/home/devuser/source/repos/EnlaceSuite/EnlaceSuite.Shared/Views/Shared/Components/Sidebar/Default.cshtml"
        }
    }

#line default
#line hidden
#nullable disable
WriteLiteral("\r\n");
        }
        #pragma warning restore 1998
        #nullable restore
        /// <summary>
        /// These properties start as default! and are filled in when the page is activated. Reading
        /// them earlier gives null.
        /// </summary>
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.ViewFeatures.IModelExpressionProvider ModelExpressionProvider { get; private set; } = default!;
        #nullable disable
        #nullable restore
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.IUrlHelper Url { get; private set; } = default!;
        #nullable disable
        #nullable restore
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.IViewComponentHelper Component { get; private set; } = default!;
        #nullable disable
        #nullable restore
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.Rendering.IJsonHelper Json { get; private set; } = default!;
        #nullable disable
        #nullable restore
        /// <summary>
        /// Typed to the same list model as the page, and used above for Raw.
        /// </summary>
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.Rendering.IHtmlHelper<System.Collections.Generic.IReadOnlyList<EnlaceSuite.Shared.Models.SuiteMenuItem>> Html { get; private set; } = default!;
        #nullable disable
    }
}
#pragma warning restore 1591
