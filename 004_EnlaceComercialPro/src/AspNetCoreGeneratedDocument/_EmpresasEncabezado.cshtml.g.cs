#pragma warning disable 1591

[assembly: global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemAttribute(typeof(AspNetCoreGeneratedDocument.Modulos_Plataforma_Views__EmpresasEncabezado), @"mvc.1.0.view", @"/Modulos/Plataforma/Views/_EmpresasEncabezado.cshtml")]
namespace AspNetCoreGeneratedDocument
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using EnlaceComercialPro.Modulos.Plataforma.Servicios;
    using EnlaceComercialPro.Services.Contabilidad;
    #nullable restore
    [global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemMetadataAttribute("Identifier", "/Modulos/Plataforma/Views/_EmpresasEncabezado.cshtml")]
    #nullable disable
    [global::System.Runtime.CompilerServices.CreateNewOnMetadataUpdateAttribute]
    internal sealed class Modulos_Plataforma_Views__EmpresasEncabezado : global::Microsoft.AspNetCore.Mvc.Razor.RazorPage<bool>
    {
        private static readonly global::Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute __tagHelperAttribute_0 = new global::Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute("src", "~/Modulos/Plataforma/Scripts/Nomina.js", global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
        private global::Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperExecutionContext __tagHelperExecutionContext;
        private global::Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperRunner __tagHelperRunner = new global::Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperRunner();
        private string __tagHelperStringValueBuffer;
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
    var soloLectura = Model;
    var modo = ViewData["PlataformaModo"]?.ToString();
    var vista = ViewBag.PaginaActiva as string;
    var autenticado = User.Identity?.IsAuthenticated ?? false;
    var mostrarNomina = modo is "encabezado" or "header" or "login" or "selector";

    // ── Contexto de nómina: empresa activa ──
    INominaCompanyContext nominaCtx = null;
    INominaEmpresaCatalog nominaCat = null;
    string nominaEmpresaActiva = null;
    nominaCtx = Context.RequestServices.GetService(typeof(INominaCompanyContext)) as INominaCompanyContext;
    nominaCat = Context.RequestServices.GetService(typeof(INominaEmpresaCatalog)) as INominaEmpresaCatalog;
    if (mostrarNomina)
    {
        try
        {
            if (nominaCtx is { Resolved: true })
            {
                nominaEmpresaActiva = nominaCat?.Cached.FirstOrDefault(x =>
                    string.Equals(x.Db, nominaCtx.Db, StringComparison.OrdinalIgnoreCase))?.Nombre
                    ?? nominaCtx.Db;
            }
        }
        catch { }
    }

    // ── Contexto de contabilidad: empresa contable activa ──
    var mostrarContabilidad =
        modo == "contabilidad" && (
            vista is "LoginPlataforma" or "SelectorCuentasPlataforma"
         || (vista is "Plataforma/EmpresasNomina" or "Plataforma/SelectorEmpresasNomina") & soloLectura);
    if (!mostrarContabilidad)
    {
        mostrarContabilidad = soloLectura
            && (modo == "EmpresaContable" || modo == "ContabilidadEmpresas")
            && vista == "ContabilidadEmpresas";
    }
    EmpresaContable contabilidadEmpresaActiva = null;
    IReadOnlyList<EmpresaContable> contabilidadEmpresas = Array.Empty<EmpresaContable>();
    if (mostrarContabilidad && autenticado)
    {
        try
        {
            var contCtx = Context.RequestServices.GetService(typeof(IContabilidadEmpresaService)) as IContabilidadEmpresaService;
            if (contCtx is not null)
            {
                contabilidadEmpresas = await contCtx.DisponiblesAsync();
                var actualEnc = await contCtx.ActualAsync();
                if (actualEnc is not null)
                    contabilidadEmpresaActiva = actualEnc;
            }
        }
        catch { }
        if (contabilidadEmpresaActiva is not null)
            nominaEmpresaActiva = contabilidadEmpresaActiva.Nombre;
    }

            WriteLiteral("\r\n<div ");
            Write(nominaEmpresaActiva != null ? "data-empnom" : "");
            WriteLiteral("\r\n     class=\"emp-switcher d-flex align-items-start gap-2 ms-3 px-3 py-2\">\r\n    <div class=\"flex-grow-1\">\r\n        <div class=\"emp-nom-ctx-bar gap-2 mb-2 pb-2 align-items-center\">\r\n            <span class=\"flex-grow-1 small\"><i class=\"bi bi-diagram-3 me-1\"></i><strong>Empresa: </strong> ");
            if (nominaEmpresaActiva != null)
            {
                Write(nominaEmpresaActiva);
            }
            else
            {
                WriteLiteral("<span class=\"text-muted\">");
                WriteLiteral("—</span>");
            }
            WriteLiteral("</span>\r\n            <span class=\"small text-muted\">");
            Write(ViewData["PlataformaScopePath"]);
            WriteLiteral("</span>\r\n        </div>\r\n");
            if (mostrarNomina && autenticado)
            {
                var nominaDb = nominaCtx is { Resolved: true } ? nominaCtx.Db : "";
                var nomEmpresas = new List<NominaEmpresa>();
                if (nominaCat != null)
                {
                    try
                    {
                        var principalNomEmp = User;
                        var todasNomEmp = await nominaCat.ListAsync(false);
                        nomEmpresas = NominaAcceso.Filtrar(principalNomEmp, todasNomEmp);
                    }
                    catch { }
                }

                var currentNom = nomEmpresas.FirstOrDefault(e => string.Equals(e.Db, nominaDb, StringComparison.OrdinalIgnoreCase));
                var isLeadIndNom = modo == "header" ? "active" : "";
                WriteLiteral("        <a href=\"/Plataforma/EmpresasNomina\" class=\"");
                Write(isLeadIndNom);
                WriteLiteral("\">Cambiar Empresa</a>\r\n        <span class=\"small\">");
                Write(currentNom != null ? currentNom.Nombre : nominaDb.Length > 0 ? nominaDb : "—");
                WriteLiteral("</span>\r\n");
                if (nominaCtx is { Resolved: true } && nominaCtx.CorrespondeAEmpresa == false)
                {
                    WriteLiteral("        <span class=\"small text-muted\">Empresa de prueba</span>\r\n");
                }
                WriteLiteral("        <div class=\"emp-nom-chips d-flex flex-wrap gap-1 mt-1\">\r\n");
                if (nomEmpresas.Count == 0)
                {
                    WriteLiteral("            <span class=\"small text-muted emp-nom-empty\">Sin empresas configuradas</span>\r\n");
                }
                else
                {
                    foreach (var e in nomEmpresas)
                    {
                        var isActiveNom = string.Equals(e.Db, nominaDb, StringComparison.OrdinalIgnoreCase);
                        WriteLiteral("            <a href=\"#\"");
                        BeginWriteAttribute("class", " class=\"", 12679, "\"", 12800, 5);
                        WriteAttributeValue("", 12687, "emp-nom-chip", 12687, 12, true);
                        WriteAttributeValue(" ", 12699, "btn", 12700, 4, true);
                        WriteAttributeValue(" ", 12703, "btn-sm", 12704, 7, true);
                        WriteAttributeValue(" ", 12710, "btn-outline-secondary", 12711, 22, true);
                        WriteAttributeValue(" ", 12732, isActiveNom ? "active" : "", 12733, 67, false);
                        EndWriteAttribute();
                        WriteLiteral(" data-db=\"");
                        Write(e.Db);
                        WriteLiteral("\"");
                        BeginWriteAttribute("aria-current", " aria-current=\"", 12820, "\"", 12856, 1);
                        WriteAttributeValue("", 12835, isActiveNom ? "true" : null, 12835, 21, false);
                        EndWriteAttribute();
                        WriteLiteral(">\r\n                <i");
                        BeginWriteAttribute("class", " class=\"", 12880, "\"", 12950, 3);
                        WriteAttributeValue("", 12888, "bi", 12888, 2, true);
                        WriteAttributeValue(" ", 12890, isActiveNom ? "bi-check-circle-fill" : "bi-circle", 12891, 53, false);
                        WriteAttributeValue(" ", 12944, "small", 12945, 6, true);
                        EndWriteAttribute();
                        WriteLiteral("></i>\r\n                <span>");
                        Write(e.Nombre);
                        WriteLiteral("</span>\r\n                <small class=\"text-muted\">");
                        Write(e.Db);
                        WriteLiteral("</small>\r\n            </a>\r\n");
                    }
                }
                WriteLiteral("        </div>\r\n        <form method=\"post\" action=\"/Plataforma/CambiarEmpresaNomina\">\r\n            ");
                Write(Html.AntiForgeryToken());
                WriteLiteral("\r\n        </form>\r\n        <input type=\"text\" class=\"emp-nom-chipfilter ms-1\" placeholder=\"Buscar empresa…\"\r\n               aria-label=\"Filtrar empresas\" />\r\n");
            }
            if (mostrarContabilidad && autenticado)
            {
                WriteLiteral("        <div class=\"emp-nom-ctx-bar gap-2 mb-2 pb-2 align-items-center\">\r\n            <span class=\"flex-grow-1 small\"><i class=\"bi bi-diagram-3 me-1\"></i> Empresa: ");
                Write(contabilidadEmpresaActiva is not null ? contabilidadEmpresaActiva.Nombre : "—");
                WriteLiteral("</span>\r\n        </div>\r\n        <a href=\"/Plataforma/ContabilidadEmpresas\">Cambiar Empresa</a>\r\n        <div class=\"emp-nom-chips d-flex flex-wrap gap-1 mt-1\">\r\n");
                if (contabilidadEmpresas.Count == 0)
                {
                    WriteLiteral("            <span class=\"small text-muted emp-nom-empty\">Sin empresas de contabilidad</span>\r\n");
                }
                else
                {
                    foreach (var e in contabilidadEmpresas)
                    {
                        var isActiveCont = contabilidadEmpresaActiva is not null
                            && string.Equals(e.Db, contabilidadEmpresaActiva.Db, StringComparison.OrdinalIgnoreCase);
                        WriteLiteral("            <a href=\"#\"");
                        BeginWriteAttribute("class", " class=\"", 15210, "\"", 15331, 5);
                        WriteAttributeValue("", 15218, "emp-nom-chip", 15218, 12, true);
                        WriteAttributeValue(" ", 15230, "btn", 15231, 4, true);
                        WriteAttributeValue(" ", 15234, "btn-sm", 15235, 7, true);
                        WriteAttributeValue(" ", 15241, "btn-outline-secondary", 15242, 22, true);
                        WriteAttributeValue(" ", 15263, isActiveCont ? "active" : "", 15264, 67, false);
                        EndWriteAttribute();
                        WriteLiteral(" data-db=\"");
                        Write(e.Db);
                        WriteLiteral("\"");
                        BeginWriteAttribute("aria-current", " aria-current=\"", 15351, "\"", 15387, 1);
                        WriteAttributeValue("", 15366, isActiveCont ? "true" : null, 15366, 21, false);
                        EndWriteAttribute();
                        WriteLiteral(">\r\n                <i");
                        BeginWriteAttribute("class", " class=\"", 15411, "\"", 15481, 3);
                        WriteAttributeValue("", 15419, "bi", 15419, 2, true);
                        WriteAttributeValue(" ", 15421, isActiveCont ? "bi-check-circle-fill" : "bi-circle", 15422, 53, false);
                        WriteAttributeValue(" ", 15475, "small", 15476, 6, true);
                        EndWriteAttribute();
                        WriteLiteral("></i>\r\n                <span>");
                        Write(e.Nombre);
                        WriteLiteral("</span>\r\n");
                        if (e.Ligada)
                        {
                            WriteLiteral("                <i class=\"bi bi-link-45deg\" title=\"Ligada\"></i>\r\n");
                        }
                        WriteLiteral("                <small class=\"text-muted\">");
                        Write(e.Db);
                        WriteLiteral("</small>\r\n            </a>\r\n");
                    }
                }
                WriteLiteral("        </div>\r\n        <form method=\"post\" action=\"/Plataforma/CambiarEmpresaContable\">\r\n            ");
                Write(Html.AntiForgeryToken());
                WriteLiteral("\r\n        </form>\r\n        <input type=\"text\" class=\"emp-nom-chipfilter ms-1\" placeholder=\"Buscar empresa…\"\r\n               aria-label=\"Filtrar empresas\" />\r\n");
            }
            if (autenticado && !mostrarNomina && !mostrarContabilidad)
            {
                WriteLiteral("        <a href=\"/Plataforma/EmpresasNomina\" class=\"nav-link py-1 small\">\r\n");
                WriteLiteral("            <i class=\"bi bi-diagram-3 me-1\"></i> Cambiar Empresa\r\n        </a>\r\n");
            }
            WriteLiteral("    </div>\r\n</div>\r\n");
            __tagHelperExecutionContext = __tagHelperScopeManager.Begin("script", global::Microsoft.AspNetCore.Razor.TagHelpers.TagMode.StartTagAndEndTag, "6f9c00e5ad6376ced663b927e97b7047b98c29b833569", async() => {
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
            WriteLiteral("\r\n");
        }
        #pragma warning restore 1998
        #nullable restore
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.ViewFeatures.IModelExpressionProvider ModelExpressionProvider { get; private set; } = default!;
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.IUrlHelper Url { get; private set; } = default!;
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.IViewComponentHelper Component { get; private set; } = default!;
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.Rendering.IJsonHelper Json { get; private set; } = default!;
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.Rendering.IHtmlHelper<bool> Html { get; private set; } = default!;
        #nullable disable
    }
}
#pragma warning restore 1591
