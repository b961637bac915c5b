/*
 * Renders the page shown when a user tries to open an ERP module that their current licence does
 * not include. ExecuteAsync first sets the page title and layout. It then reads the required
 * module name from ViewBag, falling back to "Avanzado". Next it writes the inline styles and
 * markup as fixed text. The module name is written at one point in the middle of that text, so the
 * order of the writes decides where the name appears on the page.
 */
#pragma warning disable 1591

[assembly: global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemAttribute(typeof(AspNetCoreGeneratedDocument.Views_Shared_PremiumRequired), @"mvc.1.0.view", @"/Views/Shared/PremiumRequired.cshtml")]
namespace AspNetCoreGeneratedDocument
{
    #line hidden
    using System;
    using System.Linq;
    using System.Threading.Tasks;
    using Microsoft.AspNetCore.Mvc;
    using Microsoft.AspNetCore.Mvc.Rendering;
    using Microsoft.AspNetCore.Mvc.ViewFeatures;

    /// <summary>
    /// Binds this page to /Views/Shared/PremiumRequired.cshtml. Its model type is dynamic, and the
    /// body never reads Model; its only input is ViewBag.RequiredModule.
    /// </summary>
    [global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemMetadataAttribute("Identifier", "/Views/Shared/PremiumRequired.cshtml")]
    [global::System.Runtime.CompilerServices.CreateNewOnMetadataUpdateAttribute]
    internal sealed class Views_Shared_PremiumRequired : global::Microsoft.AspNetCore.Mvc.Razor.RazorPage<dynamic>
    {
        #pragma warning disable 1998
        /// <summary>
        /// Writes all output in one pass with no awaits, which is why warning 1998 (async method
        /// without await) is disabled around it.
        /// </summary>
        public async override global::System.Threading.Tasks.Task ExecuteAsync()
        {
#nullable restore
            ViewData["Title"] = "Módulo Exclusivo / Premium";
            Layout = "~/Views/Shared/_Layout.cshtml";
            // The as cast yields null for a missing entry or for a value that is not a string,
            // such as an int. In both cases the ?? operator supplies "Avanzado", so
            // moduloRequerido is never null when Replace is called on it later.
            string moduloRequerido = ViewBag.RequiredModule as string ?? "Avanzado";
#nullable disable
            // The stylesheet is split across several consecutive literals, and the splits fall
            // mid-token, for example "70" followed by "0" to make a font weight of 700. Any edit
            // must treat the joined text as one piece. The [data-bs-theme="dark"] rules override
            // colours only when that attribute is set on an ancestor element.
            WriteLiteral("\n<style>\n    .premium-container {\n        display: flex;\n        flex-direction: column;\n        align-items: center;\n        justify-content: center;\n        min-height: 80vh;\n        text-align: center;\n        animation: fadeIn 0.8s ease-out;\n    }\n    \n    .premium-icon-box {\n        width: 100px;\n        height: 100px;\n        background: linear-gradient(135deg, #FFD700 0%, #F59E0B 100%);\n        border-radius: 50%;\n        display: flex;\n        align-items: center;\n        justify-content: center;\n        box-shadow: 0 10px 25px rgba(245, 158, 11, 0.4);\n        margin-bottom: 30px;\n    }\n\n    .premium-icon {\n        font-size: 3rem;\n        color: white;\n    }\n\n    .premium-title {\n        font-weight: 800;\n        font-size: 2.2rem;\n        color: #1e293b;\n        margin-bottom: 15px;\n    }\n\n    .premium-subtitle {\n        font-size: 1.1rem;\n        color: #64748b;\n        max-width: 600px;\n        line-height: 1.6;\n        margin-bottom: 30px;\n    }\n\n    .premium-module-name {\n        font-weight: 70");
            WriteLiteral("0;\n        color: #f59e0b;\n        background: #fef3c7;\n        padding: 4px 12px;\n        border-radius: 20px;\n        font-size: 1.2rem;\n    }\n\n    .premium-btn {\n        background: #0f172a;\n        color: white;\n        padding: 12px 30px;\n        border-radius: 30px;\n        font-weight: 600;\n        text-decoration: none;\n        transition: all 0.3s;\n        box-shadow: 0 4px 15px rgba(15, 23, 42, 0.2);\n    }\n    \n    .premium-btn:hover {\n        background: #1e293b;\n        transform: translateY(-2px);\n        box-shadow: 0 6px 20px rgba(15, 23, 42, 0.3);\n        color: white;\n    }\n\n    .back-link {\n        margin-top: 25px;\n        color: #64748b;\n        text-decoration: none;\n        font-size: 0.95rem;\n        font-weight: 500;\n        transition: color 0.3s;\n    }\n\n    .back-link:hover {\n        color: #3b82f6;\n    }\n\n    [data-bs-theme=\"dark\"] .premium-title { color: #f8fafc; }\n    [data-bs-theme=\"dark\"] .premium-subtitle { color: #cbd5e1; }\n    [data-bs-theme=\"dark\"] .premium-module-name { bac");
            WriteLiteral("kground: rgba(245, 158, 11, 0.2); }\n    [data-bs-theme=\"dark\"] .premium-btn { background: #3b82f6; box-shadow: 0 4px 15px rgba(59, 130, 246, 0.3); }\n    [data-bs-theme=\"dark\"] .premium-btn:hover { background: #2563eb; }\n\n    ");
            // This chunk ends right after the opening span tag of premium-module-name. That
            // placement puts the next Write inside the highlighted badge.
            WriteLiteral("@keyframes fadeIn {\n        from { opacity: 0; transform: translateY(20px); }\n        to { opacity: 1; transform: translateY(0); }\n    }\n</style>\n\n<div class=\"container\">\n    <div class=\"premium-container\">\n        <div class=\"premium-icon-box\">\n            <i class=\"bi bi-gem premium-icon\"></i>\n        </div>\n        \n        <h1 class=\"premium-title\">Mejora tu Plan de Sistema</h1>\n        \n        <p class=\"premium-subtitle\">\n            Estás intentando acceder a una zona protegida del ERP.<br/>\n            El módulo <span class=\"premium-module-name\">");
#nullable restore
// Each Replace removes every occurrence of its text, not just a prefix or suffix. For example,
// "MOD_VENTAS_GRP" becomes "VENTAS", while "Avanzado" passes through unchanged. Write HTML-encodes
// the string, so markup in the ViewBag value appears as plain text.
Write(moduloRequerido.Replace("MOD_", "").Replace("_GRP", ""));
#nullable disable
            // Closes the badge and ends the page. The contact button is a mail link, and the back
            // link calls the browser's history.back(), so neither one goes through a server route.
            WriteLiteral(@"</span> no está incluido en tu licencia actual o requiere una actualización.
        </p>

        <a href=""mailto:soporte@proveedor.example"" class=""premium-btn"">
            <i class=""bi bi-briefcase me-2""></i> Contactar a mi Distribuidor
        </a>

        <a href=""javascript:history.back()"" class=""back-link"">
            <i class=""bi bi-arrow-left me-1""></i> Volver a la página anterior
        </a>
    </div>
</div>
");
        }
        #pragma warning restore 1998
        /// <summary>
        /// These properties are assigned by the Razor page activator, because of RazorInject,
        /// before ExecuteAsync runs. The private setters mean that only this injection sets them.
        /// The default! initialiser silences null warnings until injection happens.
        /// </summary>
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public Microsoft.AspNetCore.Mvc.ViewFeatures.IModelExpressionProvider ModelExpressionProvider { get; private set; } = default!;
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public Microsoft.AspNetCore.Mvc.IUrlHelper Url { get; private set; } = default!;
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public Microsoft.AspNetCore.Mvc.IViewComponentHelper Component { get; private set; } = default!;
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public Microsoft.AspNetCore.Mvc.Rendering.IJsonHelper Json { get; private set; } = default!;
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public Microsoft.AspNetCore.Mvc.Rendering.IHtmlHelper<dynamic> Html { get; private set; } = default!;
    }
}
#pragma warning restore 1591
