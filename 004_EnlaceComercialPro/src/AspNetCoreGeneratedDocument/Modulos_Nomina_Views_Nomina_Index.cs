/*
 * Renders the payroll start page by writing HTML fragments and values to the response in the order
 * they appear on screen. All of its data comes from the controller: ViewBag supplies the company
 * list, the selected database, a table notice and the dashboard, and TempData supplies one-shot
 * success and error messages. The page keeps no state of its own. The selected database string
 * drives the billing banner, the preselected option in the company selector and the closing hint.
 * The selector form posts to the Seleccionar action, and the dashboard cards appear only when a
 * NominaDashboard object was supplied.
 */
#pragma warning disable 1591
[assembly: global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemAttribute(typeof(AspNetCoreGeneratedDocument.Modulos_Nomina_Views_Nomina_Index), @"mvc.1.0.view", @"/Modulos/Nomina/Views/Nomina/Index.cshtml")]
namespace AspNetCoreGeneratedDocument
{
    using global::System;
    using global::System.Collections.Generic;
    using global::System.Linq;
    using global::System.Threading.Tasks;
    using global::Microsoft.AspNetCore.Mvc;
    using global::Microsoft.AspNetCore.Mvc.Rendering;
    using global::Microsoft.AspNetCore.Mvc.ViewFeatures;

    /// <summary>
    /// The model type is dynamic, but the page never reads Model; everything comes through ViewBag,
    /// ViewData and TempData.
    /// </summary>
    [global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemMetadata("Identifier", "/Modulos/Nomina/Views/Nomina/Index.cshtml")]
    [global::System.Runtime.CompilerServices.CreateNewOnMetadataUpdate]
    internal sealed class Modulos_Nomina_Views_Nomina_Index : global::Microsoft.AspNetCore.Mvc.Razor.RazorPage<dynamic>
    {
        #pragma warning disable 1998
        /// <summary>
        /// The page is built in one pass with no await, so the order of the Write calls is the
        /// order of the HTML; moving a block moves it on the page.
        /// </summary>
        public async override global::System.Threading.Tasks.Task ExecuteAsync()
        {
            // Set before any output, so this body is wrapped in the shared layout.
            Layout = "_Layout";
            ViewData["Modulo"] = "Nomina";
            ViewData["Title"] = "Nómina";

            // Lista de empresas y empresa seleccionada (ambas llegan del controlador vía ViewBag)
            var empresas    = ViewBag.NominaEmpresas as IReadOnlyList<EnlaceComercialPro.Modulos.Plataforma.Servicios.NominaEmpresa>
                              ?? new List<EnlaceComercialPro.Modulos.Plataforma.Servicios.NominaEmpresa>();
            // The as-cast gives null when the ViewBag entry is missing or is not a string, and
            // later checks treat that the same as an empty selection.
            var seleccionada = ViewBag.NominaEmpresaDb as string;
            // Matching ignores case, so a selection of EMP01 finds a company whose Db is emp01. If
            // nothing matches, the name stays null and the banner falls back to the raw selected
            // value.
            var empresaNombre = empresas.FirstOrDefault(e => string.Equals(e.Db, seleccionada, StringComparison.OrdinalIgnoreCase))?.Nombre;
            // Si la URL usa ?db= (modo editor), conservarlo en el POST del selector.
            var dbQuery = Context.Request.Query.ContainsKey("db") ? "?db=" + seleccionada : "";

            // The text passed to WriteLiteral is emitted unencoded, while Write HTML-encodes
            // string values such as the messages and company names below.
            WriteLiteral("<h4 class=\"mb-3\"><i class=\"bi bi-cash-coin me-1\"></i>Nómina</h4>\r\n");
            WriteLiteral("\r\n");

            // Reading TempData through its indexer marks the entry for removal, so a message set
            // before a redirect shows on one page load only.
            if (TempData["nominaMsg"] != null)
            {
                WriteLiteral("    <div class=\"alert alert-success py-2\"><i class=\"bi bi-check-circle me-1\"></i>");
                Write(TempData["nominaMsg"]);
                WriteLiteral("</div>\r\n");
            }
            if (TempData["nominaErr"] != null)
            {
                WriteLiteral("    <div class=\"alert alert-danger py-2\"><i class=\"bi bi-exclamation-triangle me-1\"></i>");
                Write(TempData["nominaErr"]);
                WriteLiteral("</div>\r\n");
            }
            // Besides showing this notice, NominaTabla also decides whether the selector is
            // offered when the company list is empty.
            if (ViewBag.NominaTabla != null)
            {
                WriteLiteral("    <div class=\"alert alert-info py-2\"><i class=\"bi bi-table me-1\"></i>");
                Write(ViewBag.NominaTabla);
                WriteLiteral("</div>\r\n");
            }

            WriteLiteral("\r\n");
            // IsNullOrEmpty treats a missing selection and an empty one alike, so both show the
            // warning instead of the banner.
            if (!string.IsNullOrEmpty(seleccionada))
            {
                WriteLiteral("    <div class=\"alert alert-primary py-2 d-flex justify-content-between align-items-center flex-wrap gap-2\">\r\n");
                WriteLiteral("        <span><i class=\"bi bi-database-check me-1\"></i><b>Facturacion:</b>\r\n");
                WriteLiteral("            <span class=\"badge bg-primary\">");
                Write(empresaNombre ?? seleccionada);
                WriteLiteral("</span>\r\n            <span class=\"text-muted small\">(");
                Write(seleccionada);
                WriteLiteral(")</span>\r\n        </span>\r\n    </div>\r\n");
            }
            else
            {
                WriteLiteral("    <div class=\"alert alert-warning py-2\"><i class=\"bi bi-exclamation-triangle me-1\"></i>Selecciona la empresa a la que se facturará la nómina.</div>\r\n");
            }

            WriteLiteral("\r\n");
            // The selector is hidden only when there are no companies and no table notice. With a
            // notice but an empty list, the form still renders with just the placeholder option.
            if (empresas.Count == 0 && ViewBag.NominaTabla == null)
            {
                WriteLiteral("    <div class=\"alert alert-secondary py-2\">No hay empresas de facturación disponibles.</div>\r\n");
            }
            else
            {
                WriteLiteral("    <!-- Selector de empresa (siempre visible: antes de elegir, y como forma de cambiar) -->\r\n");
                WriteLiteral("    <form method=\"post\" action=\"");
                // Produces the Seleccionar action URL, followed by ?db=EMP01 when the current
                // request carried a db query key and EMP01 is selected.
                Write(Url.Action("Seleccionar") + dbQuery);
                WriteLiteral("\">\r\n        ");
                Write(Html.AntiForgeryToken());
                WriteLiteral("\r\n        <div class=\"row g-2 mb-3\">\r\n");
                WriteLiteral("            <div class=\"col-auto align-self-end\">\r\n");
                WriteLiteral("                <label class=\"form-label small mb-0 fw-semibold\">Empresa de facturación</label>\r\n");
                // The field name db is what the Seleccionar action receives, and changing the
                // choice submits the form at once.
                WriteLiteral("                <select name=\"db\" class=\"form-select\" required onchange=\"this.form.submit()\">\r\n");
                WriteLiteral("                    <option value=\"\">— Selecciona —</option>\r\n");
                foreach (var e in empresas)
                {
                    WriteLiteral("                    <option value=\"");
                    Write(e.Db);
                    WriteLiteral("\"");
                    // This uses the same case-insensitive comparison as the name lookup, so the
                    // banner and the preselected option always agree.
                    if (string.Equals(e.Db, seleccionada, StringComparison.OrdinalIgnoreCase))
                    {
                        WriteLiteral(" selected=\"selected\"");
                    }
                    WriteLiteral(">");
                    // Each option reads as Nombre (Db, Ejercicio), while the submitted value is Db
                    // alone.
                    Write(e.Nombre);
                    WriteLiteral(" (");
                    Write(e.Db);
                    WriteLiteral(", ");
                    Write(e.Ejercicio);
                    WriteLiteral(")</option>\r\n");
                }
                WriteLiteral("                </select>\r\n            </div>\r\n        </div>\r\n    </form>\r\n");
            }

            WriteLiteral("\r\n");
            // When the ViewBag entry is missing or of another type, the cast yields null and the
            // whole dashboard section is skipped.
            var dash = ViewBag.NominaDash as EnlaceComercialPro.Modulos.Nomina.Servicios.NominaDashboard;
            if (dash is not null)
            {
                WriteLiteral("    <!-- KPIs -->\r\n    <div class=\"row g-2 mb-3\">\r\n");
                // Each tuple holds a label, a preformatted value and an icon class, and the array
                // order sets the card order. N0 groups thousands with no decimals and N2 keeps two
                // decimals, using the current culture; under en-US, 1234 shows as 1,234 and
                // 15000.5 as $15,000.50.
                foreach (var (etq, val, ico) in new[] {
                    ("Activos", dash.Kpis.Activos.ToString("N0"), "bi-person-check"),
                    ("Registrados", dash.Kpis.Total.ToString("N0"), "bi-people"),
                    ("Bajas", dash.Kpis.Bajas.ToString("N0"), "bi-person-x"),
                    ("Masa salarial/mes", "$" + dash.Kpis.MasaSalarialMensual.ToString("N2"), "bi-cash-stack"),
                    ("SBC promedio", "$" + dash.Kpis.SbcPromedio.ToString("N2"), "bi-graph-up"),
                })
                {
                    WriteLiteral("        <div class=\"col\"><div class=\"card text-center h-100\">\r\n");
                    WriteLiteral("            <div class=\"card-body py-2\">\r\n                <i class=\"bi ");
                    Write(ico);
                    WriteLiteral("\"></i>\r\n                <div class=\"small text-muted\">");
                    Write(etq);
                    WriteLiteral("</div>\r\n                <div class=\"h5 mb-0\">");
                    Write(val);
                    WriteLiteral("</div>\r\n            </div></div></div>\r\n");
                }
                WriteLiteral("    </div>\r\n\r\n");

                // The period line is written only when a calculated payroll exists. Inicio and Fin
                // appear in their own default string form.
                if (dash.UltimoCalculado is not null)
                {
                    WriteLiteral("    <div class=\"alert alert-info py-2 mb-3\">\r\n");
                    WriteLiteral("        <i class=\"bi bi-clock-history me-1\"></i>Última nómina calculada: <b>");
                    Write(dash.UltimoCalculado.Etiqueta);
                    WriteLiteral("</b>\r\n        (");
                    Write(dash.UltimoCalculado.Inicio);
                    WriteLiteral(" → ");
                    Write(dash.UltimoCalculado.Fin);
                    WriteLiteral(") — Neto <b>");
                    // The first $ is literal text and the second starts the interpolation, so a
                    // Neto of 9876.5 shows as $9,876.50 under en-US.
                    Write($"${dash.UltimoCalculado.Neto:N2}");
                    WriteLiteral("</b>\r\n    </div>\r\n");
                }
            }

            // This repeats the empty-selection check from the banner, so the closing hint matches
            // whichever banner was shown.
            if (string.IsNullOrEmpty(seleccionada))
            {
                WriteLiteral("    <div class=\"alert alert-secondary\">Selecciona una empresa para ver la información de su nómina.</div>\r\n");
            }
            else
            {
                WriteLiteral("    <!-- Lo que sigue (Empleados/Imports/Hub Nómina) usa el prefijo fijo nom_/imp_ de la tabla seleccionada -->\r\n");
            }
            WriteLiteral("\r\n");
        }
        #pragma warning restore 1998
        /// <summary>
        /// Properties marked RazorInject are filled in by the framework when the page is activated;
        /// Url builds the form action and Html emits the antiforgery token.
        /// </summary>
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInject]
        public IModelExpressionProvider ModelExpressionProvider { get; private set; }
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInject]
        public IUrlHelper Url { get; private set; }
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInject]
        public IViewComponentHelper Component { get; private set; }
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInject]
        public IJsonHelper Json { get; private set; }
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInject]
        public IHtmlHelper<dynamic> Html { get; private set; }
    }
}
#pragma warning restore 1591
