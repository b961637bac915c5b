/*
 * Builds a navigation strip of payroll section links from the signed-in user's claims, taking the
 * current section key as the page model. The general role claim sets an admin flag and an RH flag,
 * and the payroll permission claim supplies a list of granted permissions. These values decide
 * which tabs go into a list, in display order. The strip is written only when that list holds more
 * than one tab, and the tab whose key matches the model is highlighted.
 */
[assembly: global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemAttribute(typeof(AspNetCoreGeneratedDocument.Modulos_Nomina_Views_Prestaciones__Pestanas), @"mvc.1.0.view", @"/Modulos/Nomina/Views/Prestaciones/_Pestanas.cshtml")]
namespace AspNetCoreGeneratedDocument
{
    using EnlaceSuite.Shared;
    using System;
    using global::Microsoft.AspNetCore.Mvc;
    using System.Net.Http;
    using System.Linq;
    using Microsoft.AspNetCore.Mvc.Rendering;
    using Microsoft.AspNetCore.Mvc.ViewFeatures;
    using System.Collections.Generic;
    using Microsoft.AspNetCore.Authorization;
    using global::System.Threading.Tasks;
    [global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemMetadataAttribute("Identifier", "/Modulos/Nomina/Views/Prestaciones/_Pestanas.cshtml")]
    internal sealed class Modulos_Nomina_Views_Prestaciones__Pestanas : global::Microsoft.AspNetCore.Mvc.Razor.RazorPage<string>
    {
        #pragma warning disable 1998
        public override async global::System.Threading.Tasks.Task ExecuteAsync()
        {
            // A missing role claim gives an empty string, which matches no profile, so both flags
            // stay false.
            string role = User.Claims.FirstOrDefault(c => string.Equals(c.Type, ClaimEnlaceComercial.perfil, StringComparison.CurrentCultureIgnoreCase))?.Value ?? "";
            // The claim value is split on semicolons, blank entries are dropped and each entry is
            // trimmed, so "a; ;b" becomes ["a","b"].
            string[] roles = (User.Claims.FirstOrDefault(c => string.Equals(c.Type, ClaimEnlaceComercial.PerfilNomina, StringComparison.CurrentCultureIgnoreCase))?.Value ?? "")
                .Split(new[]{';'},StringSplitOptions.RemoveEmptyEntries).Select(t=>t.Trim()).ToArray();
            // RHAdmin appears in both this check and the RH check below, so that role is admin and
            // RH at once.
            bool _admin = string.Equals(role, Perfiles.SuperAdmin, StringComparison.CurrentCultureIgnoreCase)
                || string.Equals(role, Perfiles.Admin, StringComparison.CurrentCultureIgnoreCase)
                || string.Equals(role, Perfiles.RHAdmin, StringComparison.CurrentCultureIgnoreCase);
            bool _rh = string.Equals(role, Perfiles.RHAdmin, StringComparison.CurrentCultureIgnoreCase)
                || string.Equals(role, Perfiles.RHEmpleado, StringComparison.CurrentCultureIgnoreCase);
            // Admins pass every permission check. Other users need an exact match in the list, and
            // this match is case-sensitive, unlike the role comparisons above.
            Func<string,bool> tercero = t => _admin || roles.Contains(t);
            // Either payroll permission shows both payroll tabs together.
            bool verNom = tercero(PerfilesNomina.Nomina) || tercero(PerfilesNomina.Prenom);
            // RH roles never get the dispersion tab, even as admin. For RHAdmin, _admin is true
            // but _rh is also true, so this is false.
            bool verDisp = !_rh && tercero(PerfilesNomina.Dispersion);
            // A null model becomes empty, which matches no tab key, so no tab is highlighted.
            string sec = (Model ?? "").ToLowerInvariant();
            var tabs = new List<(string key,string label,string url,string icon)>();
            if (verNom)
            {
                tabs.Add(("nomina","Nomina","/Nomina?departamento=NOMINA","fa-users"));
                tabs.Add(("prenomina","Prenomina","/Nomina?departamento=PRENOMINA","fa-clock"));
            }
            if (verDisp) tabs.Add(("dispersion","Dispersion","/DispersionBancaria","fa-money-bill-transfer"));
            // With one tab or none, nothing is written. A user with only the dispersion permission
            // sees no strip.
            if (tabs.Count>1)
            {
            WriteLiteral("    <nav class=\"d-flex overflow-auto mb-3\" style=\"border-bottom:1px solid var(--border,#dee2e6);gap:.25rem\">\n");
         foreach(var t in tabs){
            WriteLiteral("            <a");
            BeginWriteAttribute("class", " class=\"", 1804, "\"", 1897, 2);
            WriteAttributeValue("", 1812, "text-decoration-none px-3 py-2 d-inline-flex align-items-center gap-2", 1812, 8, true);
            // This uses the same key comparison as the aria-current check below. Keep the two in
            // step so the highlighted tab is also the one marked as current.
            WriteAttributeValue(" ", 1820, string.Equals(t.key, sec, StringComparison.CurrentCultureIgnoreCase) ? "fw-bold text-success border-bottom border-success border-3" : "", 1821, 76, false);
            EndWriteAttribute();
            BeginWriteAttribute("href", " href=\"", 1898, "\"", 1911, 1);
            WriteAttributeValue("", 1905, t.url, 1905, 6, false);
            EndWriteAttribute();
            WriteLiteral(" ");
            Write(string.Equals(t.key, sec, StringComparison.CurrentCultureIgnoreCase) ? "aria-current=page" : "");
            WriteLiteral("><i");
            BeginWriteAttribute("class", " class=\"", 1970, "\"", 1993, 3);
            WriteAttributeValue("", 1978, "fas", 1978, 2, true);
            // The icon class from the tuple sits between the fixed "fas" and "fa-fw" classes.
            WriteAttributeValue(" ", 1980, t.icon, 1981, 8, false);
            WriteAttributeValue(" ", 1988, "fa-fw", 1989, 5, true);
            EndWriteAttribute();
            WriteLiteral("></i>");
            Write(t.label);
            WriteLiteral("</a>\n");
        }
            WriteLiteral("    </nav>\n");
            }
        }
        #pragma warning restore 1998
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.ViewFeatures.IModelExpressionProvider ModelExpressionProvider { get; private set; }
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.IUrlHelper Url { get; private set; }
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.IViewComponentHelper Component { get; private set; }
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.Rendering.IJsonHelper Json { get; private set; }
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.Rendering.IHtmlHelper<string> Html { get; private set; }
    }
}
