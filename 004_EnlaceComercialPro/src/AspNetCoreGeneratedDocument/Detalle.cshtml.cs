/*
 * Renders the detail page for one license, the page's model. It first works out how many days
 * remain until expiry, then picks a colour and a status word from that count. It then writes a
 * header, four summary cards and four tabs: summary, movement history, renewal form and
 * certificate upload. A Scripts section adds browser functions that call JSON endpoints under
 * /Crm/Licencias/api/{id}/. Those functions use the license id embedded as ID_LIC and the
 * anti-forgery token written at the end of that section. A successful renewal or upload reloads
 * the page so the server-side values are computed again.
 */
#pragma warning disable 1591

[assembly: global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemAttribute(typeof(AspNetCoreGeneratedDocument.Views_Crm_Licencias_Detalle), @"mvc.1.0.view", @"/Views/Crm/Licencias/Detalle.cshtml")]
namespace AspNetCoreGeneratedDocument
{
    using System;
    using System.Threading.Tasks;
    using Microsoft.AspNetCore.Mvc;
    using Microsoft.AspNetCore.Mvc.Rendering;
    using Microsoft.AspNetCore.Mvc.ViewFeatures;
    /// <summary>
    /// This metadata ties the class to the same /Views/Crm/Licencias/Detalle.cshtml path that the
    /// assembly-level attribute registers.
    /// </summary>
    [Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemMetadataAttribute("Identifier", "/Views/Crm/Licencias/Detalle.cshtml")]
    [global::System.Runtime.CompilerServices.CreateNewOnMetadataUpdateAttribute]
    internal sealed class Views_Crm_Licencias_Detalle : Microsoft.AspNetCore.Mvc.Razor.RazorPage<EnlaceComercialPro.Modulos.Soporte.Modelos.Licencia>
    {
        #pragma warning disable 1998
        /// <summary>
        /// Writes the whole page top to bottom in one pass. Nothing is awaited, which is why
        /// warning 1998 is suppressed around this method.
        /// </summary>
        public async override global::System.Threading.Tasks.Task ExecuteAsync()
        {
            Layout = "~/Views/Shared/_Layout.cshtml";

            // Only the presence of the istab key matters, not its value: "?istab=0" still yields
            // "?istab=1". The result is appended to the back link so the list reopens in the same
            // mode.
            var qsTab = Context.Request.Query.ContainsKey("istab") ? "?istab=1" : "";
            // The page needs a non-null model, because every section below dereferences lic
            // without a check.
            EnlaceComercialPro.Modulos.Soporte.Modelos.Licencia lic = Model;
            // Counts whole days between the expiry date and today, with time of day dropped on
            // both sides. For example, an expiry 10 days ahead gives 10 and one 3 days past gives
            // -3. With no expiry date the value is int.MaxValue, so every threshold below treats
            // the license as far from expiring.
            int diasVence = lic.FechaVencimiento.HasValue
                ? (lic.FechaVencimiento.Value.Date - DateTime.Today).Days
                : int.MaxValue;
            // Thresholds: below 0 is red, 0–15 is amber, 16–30 is yellow, anything else is green.
            // For example, 20 days falls past the 15 test and into the 30 test, giving "#eab308".
            // A license with no expiry date ends up green.
            string colorVence = diasVence < 0 ? "#dc2626" : diasVence <= 15 ? "#f59e0b" : diasVence <= 30 ? "#eab308" : "#16a34a";
            // Day 0 (expiring today) counts as "POR VENCER", not "VENCIDA". The word-level cut is
            // at 30 days, so 16–30 and 0–15 share the same label despite different colours.
            string vigTxt = diasVence < 0 ? "VENCIDA" : (diasVence <= 30 ? "POR VENCER" : "VIGENTE");

            // The mov-* rules are matched by class names that cargarMovimientos builds as "mov-"
            // plus the movement tipo. A tipo with no rule here gets only the base .mov-tipo
            // styling.
            WriteLiteral(@"
<style>
    .lic-hero { background: linear-gradient(135deg, #991b1b 0%, #dc2626 100%); color:#fff; border-radius:14px; padding:24px; margin-bottom:16px }
    .kpi-card { background:#fff; border:1px solid #e2e8f0; border-radius:10px; padding:14px; height:100% }
    .kpi-label { font-size:.7rem; text-transform:uppercase; color:#64748b; letter-spacing:.04em }
    .kpi-value { font-size:1.5rem; font-weight:700; line-height:1.1; margin-top:4px }
    .mov-tipo { display:inline-block; padding:2px 8px; border-radius:6px; font-size:.7rem; font-weight:600; letter-spacing:.04em }
    .mov-RENOVACION { background:#dcfce7; color:#166534 }
    .mov-TRANSFERENCIA { background:#dbeafe; color:#1e40af }
    .mov-CAMBIO_AGENTE { background:#ede9fe; color:#6d28d9 }
    .mov-CAMBIO_ESTATUS { background:#fef3c7; color:#a16207 }
    .mov-AJUSTE { background:#dbeafe; color:#1e40af }
    .mov-COMPRA { background:#dcfce7; color:#166534 }
    .mov-UPGRADE { background:#ede9fe; color:#6d28d9 }
    .mov-CERTIFICADO { background:#fce7f3; color:#9d174d }
</style>

<div class=""container-fluid py-3"">
    <a href=""/Crm/Licencias");
            // Carries the istab flag back to the list URL; with an empty qsTab the link is just
            // /Crm/Licencias.
            Write(qsTab);
            WriteLiteral(@""" class=""btn btn-sm btn-outline-secondary mb-2""><i class=""bi bi-arrow-left me-1""></i>Volver al listado</a>

    <div class=""lic-hero"">
        <div class=""d-flex justify-content-between align-items-start"">
            <div>
                <div class=""small opacity-75"">");
            // Razon can be missing; the placeholder keeps the header line from collapsing.
            Write(lic.EmpresaRazon ?? "(sin empresa)");
            WriteLiteral(@"</div>
                <h3 class=""mb-1 fw-bold""><i class=""bi bi-key me-2""></i>");
            Write(lic.Producto);
            WriteLiteral(@"</h3>
                <div class=""small opacity-90"">
");
#nullable restore
            // The serie and tipo spans are written only for non-empty strings. The users count
            // that follows is always shown.
            if (!string.IsNullOrEmpty(lic.NumeroSerie))
            {

            WriteLiteral(" <span>Serie: <strong>");
#nullable restore
            Write(lic.NumeroSerie);

            WriteLiteral("</strong></span> ");
#nullable restore
            }
            if (!string.IsNullOrEmpty(lic.TipoLicencia))
            {

            WriteLiteral(" <span> · Tipo: <strong>");
#nullable restore
            Write(lic.TipoLicencia);

            WriteLiteral("</strong></span> ");
#nullable restore
            }

            WriteLiteral("                    <span> · Usuarios: <strong>");
#nullable restore
            Write(lic.Usuarios);

            WriteLiteral(@"</strong></span>
                </div>
            </div>
            <div class=""text-end"">
                <span class=""badge fs-6"" style=""background:rgba(255,255,255,.2);color:#fff;border:1px solid rgba(255,255,255,.3)"">");
#nullable restore
            // Shows the status word computed from diasVence, not the stored Estatus, which is
            // printed separately just below.
            Write(vigTxt);

            WriteLiteral("</span>\n                <div class=\"small mt-2 opacity-90\">Estatus: <strong>");
#nullable restore
            Write(lic.Estatus);

            WriteLiteral(@"</strong></div>
            </div>
        </div>
    </div>

    <div class=""row g-2 mb-3"">
        <div class=""col-md-3""><div class=""kpi-card"">
            <div class=""kpi-label"">Adquirida</div>
            <div class=""kpi-value"">");
#nullable restore
            // Dates use a fixed dd/MM/yyyy pattern, with an em dash when the date is absent.
            Write(lic.FechaAdquisicion.HasValue ? lic.FechaAdquisicion.Value.ToString("dd/MM/yyyy") : "—");

            WriteLiteral("</div>\n        </div></div>\n        <div class=\"col-md-3\"><div class=\"kpi-card\">\n            <div class=\"kpi-label\">Vence</div>\n            <div class=\"kpi-value\"");
            // Opens a style attribute built from two parts: the literal "color:" and the computed
            // colorVence.
            BeginWriteAttribute("style", " style=\"", 3197, "\"", 3221, 2);
            WriteAttributeValue("", 3205, "color:", 3205, 6, true);
#nullable restore
            // The false flag marks colorVence as a computed value rather than literal template
            // text.
            WriteAttributeValue("", 3211, colorVence, 3211, 10, false);

            EndWriteAttribute();
            WriteLiteral(">");
#nullable restore
            Write(lic.FechaVencimiento.HasValue ? lic.FechaVencimiento.Value.ToString("dd/MM/yyyy") : "—");

            WriteLiteral("</div>\n");
#nullable restore
            // The relative-days line is written only when an expiry date exists, so the
            // int.MaxValue placeholder is never displayed.
            if (lic.FechaVencimiento.HasValue)
            {

            WriteLiteral("                <small class=\"text-muted\">");
#nullable restore
            // A count of -3 prints "Hace 3 días" and 0 prints "En 0 días"; non-negative counts use
            // the "En" form.
            Write(diasVence >= 0 ? $"En {diasVence} días" : $"Hace {Math.Abs(diasVence)} días");

            WriteLiteral("</small>\n");
#nullable restore
            }

            WriteLiteral(@"        </div></div>
        <div class=""col-md-3""><div class=""kpi-card"">
            <div class=""kpi-label"">Usuarios</div>
            <div class=""kpi-value"">");
#nullable restore
            Write(lic.Usuarios);

            WriteLiteral("</div>\n        </div></div>\n        <div class=\"col-md-3\"><div class=\"kpi-card\">\n            <div class=\"kpi-label\">Certificado</div>\n            <div class=\"kpi-value\" style=\"font-size:.95rem\">\n");
#nullable restore
            // "Cargado" depends only on RutaCertificado being a non-empty string; the stored path
            // itself is not examined.
            if (!string.IsNullOrEmpty(lic.RutaCertificado))
            {

            WriteLiteral("                    <span class=\"text-success\"><i class=\"bi bi-file-earmark-check\"></i> Cargado</span>\n");
#nullable restore
            }
            else
            {

            WriteLiteral("                    <span class=\"text-muted\"><i class=\"bi bi-file-earmark-x\"></i> Sin certificado</span>\n");
#nullable restore
            }

            // Clicking the Movimientos tab calls cargarMovimientos every time, so history is
            // fetched lazily and refreshed on each visit. Until the first call, the container
            // shows the "Cargando..." placeholder.
            WriteLiteral(@"            </div>
        </div></div>
    </div>

    <ul class=""nav nav-tabs mb-3"" role=""tablist"">
        <li class=""nav-item""><a class=""nav-link active"" data-bs-toggle=""tab"" href=""#tabResumen"">Resumen</a></li>
        <li class=""nav-item""><a class=""nav-link"" data-bs-toggle=""tab"" href=""#tabMovimientos"" onclick=""cargarMovimientos()"">Movimientos</a></li>
        <li class=""nav-item""><a class=""nav-link"" data-bs-toggle=""tab"" href=""#tabRenovar"">Renovar</a></li>
        <li class=""nav-item""><a class=""nav-link"" data-bs-toggle=""tab"" href=""#tabCertificado"">Certificado</a></li>
    </ul>

    <div class=""tab-content"">
        <div class=""tab-pane fade show active"" id=""tabResumen"">
            <div class=""card border-0 shadow-sm"">
                <div class=""card-body small"">
                    <div class=""row"">
                        <div class=""col-md-6"">
                            <p><strong>Producto:</strong> ");
#nullable restore
            Write(lic.Producto);

            WriteLiteral("</p>\n                            <p><strong>Número de serie:</strong> ");
#nullable restore
            Write(lic.NumeroSerie ?? "—");

            WriteLiteral("</p>\n                            <p><strong>Tipo:</strong> ");
#nullable restore
            Write(lic.TipoLicencia ?? "—");

            WriteLiteral("</p>\n                            <p><strong>Usuarios:</strong> ");
#nullable restore
            Write(lic.Usuarios);

            WriteLiteral(@"</p>
                        </div>
                        <div class=""col-md-6"">
                            <p><strong>Creado por:</strong> ");
#nullable restore
            Write(lic.CreadoPor ?? "—");

            WriteLiteral("</p>\n                            <p><strong>Fecha creación:</strong> ");
#nullable restore
            // Unlike the neighbouring fields there is no dash fallback, so a missing creation date
            // leaves nothing after the label.
            Write(lic.FechaCreacion?.ToString("dd/MM/yyyy"));

            WriteLiteral("</p>\n                            <p><strong>Notas:</strong> ");
#nullable restore
            Write(lic.Notas ?? "—");

            WriteLiteral(@"</p>
                        </div>
                    </div>
                </div>
            </div>
        </div>

        <div class=""tab-pane fade"" id=""tabMovimientos"">
            <div class=""card border-0 shadow-sm"">
                <div class=""card-header bg-white d-flex justify-content-between align-items-center"">
                    <strong>Historial de movimientos</strong>
                    <button class=""btn btn-sm btn-outline-primary"" onclick=""cargarMovimientos()""><i class=""bi bi-arrow-clockwise""></i></button>
                </div>
                <div class=""table-responsive"" id=""movimientosContenedor"">
                    <div class=""text-center text-muted py-4""><i class=""bi bi-hourglass-split""></i> Cargando...</div>
                </div>
            </div>
        </div>

        <div class=""tab-pane fade"" id=""tabRenovar"">
            <div class=""card border-0 shadow-sm"">
                <div class=""card-header bg-white""><strong>Renovar licencia</strong></div>
                <div class");
            // The min, max and default of 12 on renMeses are browser-side input attributes. The
            // script applies its own fallback of 12 when the value cannot be parsed.
            WriteLiteral(@"=""card-body"">
                    <p class=""small text-muted"">Extiende vigencia desde la fecha actual de vencimiento (o desde hoy si ya venció).</p>
                    <div class=""mb-3"">
                        <label class=""form-label small"">Meses a extender</label>
                        <input id=""renMeses"" type=""number"" min=""1"" max=""60"" value=""12"" class=""form-control"">
                    </div>
                    <div class=""mb-3"">
                        <label class=""form-label small"">Costo de renovación</label>
                        <input id=""renCosto"" type=""number"" min=""0"" step=""0.01"" class=""form-control"" placeholder=""Ej.: 4250.00"">
                    </div>
                    <div class=""mb-3"">
                        <label class=""form-label small"">Notas</label>
                        <textarea id=""renNotas"" class=""form-control"" rows=""2"" placeholder=""Forma de pago, condiciones...""></textarea>
                    </div>
                    <button class=""btn btn-success"" onclick=""renovarLic");
            WriteLiteral(@"encia()""><i class=""bi bi-arrow-repeat me-1""></i>Renovar</button>
                </div>
            </div>
        </div>

        <div class=""tab-pane fade"" id=""tabCertificado"">
            <div class=""card border-0 shadow-sm"">
                <div class=""card-header bg-white""><strong>Certificado (CSD / FIEL / archivo)</strong></div>
                <div class=""card-body"">
");
#nullable restore
            // Only the file-name part of the stored path is shown, via Path.GetFileName; the
            // directory portion stays hidden.
            if (!string.IsNullOrEmpty(lic.RutaCertificado))
            {

            WriteLiteral("                        <div class=\"alert alert-success small mb-3\">\n                            <i class=\"bi bi-file-earmark-check me-1\"></i>Certificado actual: <code>");
#nullable restore
            Write(System.IO.Path.GetFileName(lic.RutaCertificado));

            WriteLiteral("</code>\n                        </div>\n");
#nullable restore
            }

            // The button is type="button", so the form never submits natively; subirCertificado
            // reads certFile and posts it through fetch.
            WriteLiteral(@"                    <p class=""small text-muted"">Sube el archivo del certificado. Tamaño máximo 15 MB.</p>
                    <form id=""formCert"" enctype=""multipart/form-data"">
                        <div class=""mb-3"">
                            <input id=""certFile"" name=""archivo"" type=""file"" class=""form-control"" required>
                        </div>
                        <button type=""button"" class=""btn btn-warning"" onclick=""subirCertificado()"">
                            <i class=""bi bi-upload me-1""></i>Subir certificado
                        </button>
                    </form>
                </div>
            </div>
        </div>
    </div>
</div>

");
            // Registers the "Scripts" section for the layout to render. ID_LIC is emitted as a
            // bare JavaScript number from IdLicencia.
            DefineSection("Scripts", async() => {
                WriteLiteral(@"
    <script>
        const ID_LIC = ");
#nullable restore
                Write(lic.IdLicencia);

#nullable disable
                // getCsrf returns the hidden token written by Html.AntiForgeryToken at the end of
                // this section, or an empty string if it is absent. escHtml escapes the five
                // HTML-significant characters. cargarMovimientos expects a response shaped like
                // {ok, movimientos}. A missing or empty list shows "Sin movimientos aún.", while a
                // network failure, unparsable JSON or ok false all land in the catch and show
                // "Error al cargar.".
                WriteLiteral(@";
        function getCsrf() { var t = document.querySelector('input[name=""__RequestVerificationToken""]'); return t ? t.value : ''; }
        function escHtml(s) { return String(s).replace(/&/g,'&amp;').replace(/</g,'&lt;').replace(/>/g,'&gt;').replace(/""/g,'&quot;').replace(/'/g,'&#39;'); }

        async function cargarMovimientos() {
            const cont = document.getElementById('movimientosContenedor');
            cont.innerHTML = '<div class=""text-center text-muted py-4""><i class=""bi bi-hourglass-split""></i> Cargando...</div>';
            try {
                const r = await fetch(`/Crm/Licencias/api/${ID_LIC}/movimientos`);
                const d = await r.json();
                if (!d.ok) throw new Error('error');
                if (!d.movimientos || d.movimientos.length === 0) {
                    cont.innerHTML = '<div class=""text-center text-muted py-4"">Sin movimientos aún.</div>';
                    return;
                }
                let h = '<table class=""table table-sm mb-0 align-middle""><thead class=""table-light""><tr>'
                    + '<th class=""ps-3"">Fecha</th><th>Tipo</th><th>Anterior → Nuevo</th><th>Descripción</th><th clas");
                // Each row formats the date with the es-MX locale and escapes tipo both as text
                // and as the class suffix. The arrow and new value appear only when valorNuevo is
                // truthy, and usuario falls back to an em dash.
                WriteLiteral(@"s=""pe-3"">Usuario</th>'
                    + '</tr></thead><tbody>';
                for (const m of d.movimientos) {
                    h += `<tr>
                        <td class=""ps-3 small"">${new Date(m.fecha).toLocaleString('es-MX')}</td>
                        <td><span class=""mov-tipo mov-${escHtml(m.tipo||'')}"">${escHtml(m.tipo||'')}</span></td>
                        <td class=""small"">${(m.valorAnterior||'').replace(/</g,'&lt;')}${m.valorNuevo ? ' <i class=""bi bi-arrow-right text-muted""></i> '+m.valorNuevo.replace(/</g,'&lt;') : ''}</td>
                        <td class=""small"">${(m.descripcion||'').replace(/</g,'&lt;')}</td>
                        <td class=""pe-3 small"">${escHtml(m.usuario||'—')}</td>
                    </tr>`;
                }
                h += '</tbody></table>';
                cont.innerHTML = h;
            } catch (e) { cont.innerHTML = '<div class=""text-center text-danger py-4"">Error al cargar.</div>'; }
        }

        async function renovarLicencia() {
            const mesesExtras = parseInt(d");
                // parseInt(...) || 12 turns an empty, non-numeric or zero entry into 12; for
                // example, "0" parses to 0, which is falsy, so 12 months are requested. A cost
                // that parses to NaN is sent as null. Cancelling the confirm sends nothing, and
                // success reloads the page so the new expiry is recomputed.
                WriteLiteral(@"ocument.getElementById('renMeses').value, 10) || 12;
            const costoRenovacion = parseFloat(document.getElementById('renCosto').value);
            const notas = document.getElementById('renNotas').value;
            if (!confirm(`¿Renovar ${mesesExtras} meses?`)) return;
            try {
                const r = await fetch(`/Crm/Licencias/api/${ID_LIC}/renovar`, {
                    method: 'POST',
                    headers: { 'Content-Type':'application/json','RequestVerificationToken': getCsrf() },
                    body: JSON.stringify({ mesesExtras, costoRenovacion: isNaN(costoRenovacion)?null:costoRenovacion, notas })
                });
                const d = await r.json();
                if (d.ok) { alert('Renovada.'); location.reload(); }
                else alert('Error: ' + (d.error || ''));
            } catch (e) { alert('Error: ' + e.message); }
        }

        async function subirCertificado() {
            const input = document.getElementById('certFile');
            ");
                // Sends the first selected file as multipart field "archivo". No Content-Type
                // header is set, so the browser supplies the multipart boundary, while the token
                // travels in the RequestVerificationToken header as in renovarLicencia.
                WriteLiteral(@"if (!input.files || input.files.length === 0) { alert('Selecciona un archivo.'); return; }
            const fd = new FormData();
            fd.append('archivo', input.files[0]);
            try {
                const r = await fetch(`/Crm/Licencias/api/${ID_LIC}/subir-certificado`, {
                    method: 'POST',
                    headers: { 'RequestVerificationToken': getCsrf() },
                    body: fd
                });
                const d = await r.json();
                if (d.ok) { alert('Certificado cargado.'); location.reload(); }
                else alert('Error: ' + (d.error || ''));
            } catch (e) { alert('Error: ' + e.message); }
        }

    </script>
");
#nullable restore
                // Written after the script, but getCsrf runs only on user clicks, by which point
                // this hidden input is already in the page.
                Write(Html.AntiForgeryToken());

#nullable disable
                WriteLiteral("\n");
            }
            );
        }
        #pragma warning restore 1998
        /// <summary>
        /// Properties filled by injection before the page runs. Html is typed over Licencia,
        /// matching the page model.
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
        public global::Microsoft.AspNetCore.Mvc.Rendering.IHtmlHelper<EnlaceComercialPro.Modulos.Soporte.Modelos.Licencia> Html { get; private set; }
    }
}
#pragma warning restore 1591
