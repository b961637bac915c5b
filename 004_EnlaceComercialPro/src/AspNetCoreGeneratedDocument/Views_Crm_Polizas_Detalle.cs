/*
 * Renders the detail page for one support policy: it derives the hour figures, usage percentage
 * and days to expiry from the model on the server, then writes a header, four KPI cards and six
 * tabs. A "Scripts" section injects the policy id and browser functions. Two of these load
 * movements and linked tickets as JSON on demand. Three post consume, renew and adjust requests
 * with the antiforgery token that the same section writes. Those three reload the page on success,
 * so the server-side figures are recomputed. An "istab" query flag is carried into the back link.
 */
[assembly: global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemAttribute(typeof(AspNetCoreGeneratedDocument.Views_Crm_Polizas_Detalle), @"mvc.1.0.view", @"/Views/Crm/Polizas/Detalle.cshtml")]
namespace AspNetCoreGeneratedDocument
{
    #pragma warning disable 1591

    /// <summary>
    /// Ties this page class to the view path under which it is looked up.
    /// </summary>
    [global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemMetadataAttribute("Identifier", "/Views/Crm/Polizas/Detalle.cshtml")]
    [global::System.Runtime.CompilerServices.CreateNewOnMetadataUpdateAttribute]
    internal sealed class Views_Crm_Polizas_Detalle : global::Microsoft.AspNetCore.Mvc.Razor.RazorPage<EnlaceComercialPro.Modulos.Soporte.Modelos.PolizaSoporte>
    {
        /// <summary>
        /// Runs once per request. It computes all derived values first, because the markup below
        /// reads them. It then registers the Scripts section and streams the body, in document
        /// order.
        /// </summary>
        public override async global::System.Threading.Tasks.Task ExecuteAsync()
        {
            // The layout must render the "Scripts" section defined below; ASP.NET Core throws when
            // a page defines a section that its layout never renders.
            Layout = "~/Views/Shared/_Layout.cshtml";
            // Only the presence of the key matters, so "?istab" with any value or none counts. It
            // is normalised to "?istab=1" on the back link.
            bool isTab = Context.Request.Query.ContainsKey("istab");
            var p = Model;
            decimal consumidas = p.HorasConsumidas;
            // A null total is read as 0. That turns the percentage to 0 and makes the remaining
            // hours equal to minus the consumed hours.
            int totales = p.HorasTotales ?? 0;
            // Can go negative when consumption exceeds the bag, e.g. 45 consumed of 40 gives -5.
            decimal restantes = totales - consumidas;
            // The totales > 0 guard avoids a decimal divide-by-zero. Example: 37.5 of 40 gives
            // 93.75, which Math.Round to one decimal (midpoint to even) makes 93.8. 45 of 40 gives
            // 112.5, which Min caps at 100, so the bar never overflows.
            decimal pctUsado = totales > 0 ? System.Math.Min(100m, System.Math.Round(consumidas / totales * 100, 1)) : 0m;
            // .Date drops the time of day, so a policy due later today gives 0. Past due dates
            // give negative days. Today is the server's local date.
            int diasVence = (p.FechaVencimiento.Date - System.DateTime.Today).Days;
            // Holds a CSS colour picked by thresholds. Negative days give red, 0–15 amber, 16–30
            // yellow, and anything later green. For example, 10 days picks "#f59e0b".
            string claseVence = diasVence < 0 ? "#dc2626" : (diasVence <= 15 ? "#f59e0b" : (diasVence <= 30 ? "#eab308" : "#16a34a"));
            // Holds a CSS colour for usage. 90 or more gives red, 80 to 89.9 amber, and below 80
            // blue. Because pctUsado is capped, any overuse lands on red.
            string claseConsumo = pctUsado >= 90 ? "#dc2626" : (pctUsado >= 80 ? "#f59e0b" : "#2563eb");
            WriteLiteral("\r\n");

            // The section body is captured as a delegate and written where the layout renders it,
            // not at this point in the page. The functions inside rely on element ids that the
            // body markup below creates.
            DefineSection("Scripts", async() => {
                WriteLiteral("\r\n    <script>\r\n        const ID_POL = ");
                // The id is written unquoted after "const ID_POL =". It must render as a
                // JavaScript literal, because every endpoint URL in the script is built from it.
                Write(Model.IdPoliza);
                // Both loaders first replace their container with a "Cargando..." placeholder,
                // then fetch JSON from the server. A response without ok, a network failure or a
                // non-JSON body is thrown and caught, and the container then shows "Error al
                // cargar.". An empty or missing list shows a message instead of a table. The
                // ticket loader sums horasConsumidas, counting non-numeric values as 0. It colours
                // each estado from a fixed map and falls back to slate for unknown states. Text
                // fields pass through esc() before they are inserted as HTML.
                WriteLiteral(@";
        function getCsrf() { var t = document.querySelector('input[name=""__RequestVerificationToken""]'); return t ? t.value : ''; }
        function esc(s) { return String(s).replace(/[&<>""']/g, c => ({'&':'&amp;','<':'&lt;','>':'&gt;','""':'&quot;',""'"":'&#39;'})[c]); }

        async function cargarMovimientos() {
            const cont = document.getElementById('movimientosContenedor');
            cont.innerHTML = '<div class=""text-center text-muted py-4""><i class=""bi bi-hourglass-split""></i> Cargando...</div>';
            try {
                const r = await fetch(`/Crm/Polizas/api/${ID_POL}/movimientos`);
                const d = await r.json();
                if (!d.ok) throw new Error('error');
                if (!d.movimientos || d.movimientos.length === 0) {
                    cont.innerHTML = '<div class=""text-center text-muted py-4"">Sin movimientos aún.</div>';
                    return;
                }
                let h = '<table class=""table table-sm mb-0 align-middle""><thead class=""table-light""><tr>'
                    + '<th class=""ps-3"">Fecha</th><th>Tipo</th><th class=""text-end"">Horas</th><th>Ticket</th><th>Descripción</th><th class=""pe-3"">Usuario</th>'
                    + '</tr></thead><tbody>';
                for (const m of d.movimientos) {
                    h += `<tr>
                        <td class=""ps-3 small"">${new Date(m.fecha).toLocaleString('es-MX')}</td>
                        <td><span class=""mov-tipo mov-${esc(m.tipo)}"">${esc(m.tipo)}</span></td>
                        <td class=""text-end"">${m.horas != null ? Number(m.horas).toFixed(2) : '—'}</td>
                        <td>${m.idTicket ? '<a href=""/Crm/HelpDesk/ticket/'+esc(encodeURIComponent(m.idTicket))+'"">TK-'+esc(m.idTicket)+'</a>' : '—'}</td>
                        <td class=""small"">${(m.descripcion||'').replace(/</g,'&lt;')}</td>
                        <td class=""pe-3 small"">${esc(m.usuario||'—')}</td>
                    </tr>`;
                }
                h += '</tbody></table>';
                cont.innerHTML = h;
            } catch (e) { cont.innerHTML = '<div class=""text-center text-danger py-4"">Error al cargar.</div>'; }
        }

        async function cargarTicketsVinculados() {
            const cont = document.getElementById('ticketsContenedor');
            cont.innerHTML = '<div class=""text-center text-muted py-4""><i class=""bi bi-hourglass-split""></i> Cargando...</div>';
            try {
                const r = await fetch(`/Crm/Polizas/api/${ID_POL}/tickets-vinculados`);
                const d = await r.json();
                if (!d.ok) throw new Error('error');
                if (!d.tickets || d.tickets.length === 0) {
                    cont.innerHTML = '<div class=""text-center text-muted py-4"">Sin tickets que hayan consumido horas de esta póliza.</div>';
                    return;
                }
                let totalHoras = d.tickets.reduce((s, t) => s + (Number(t.horasConsumidas) || 0), 0);
                let h = '<div class=""px-3 pt-3 pb-2 small text-muted"">' +
                    `<strong>${d.tickets.length}</strong> ticket(s) · Total consumido: <strong class=""text-warning"">${totalHoras.toFixed(1)}h</strong>` +
                    '</div>';
                h += '<table class=""table table-sm mb-0 align-middle"">'
                    + '<thead class=""table-light""><tr>'
                    + '<th class=""ps-3"">Ticket</th><th>Título</th><th>Estado</th><th>Prioridad</th>'
                    + '<th class=""text-end"">Horas</th><th class=""text-end"">Consumos</th><th class=""pe-3"">Último consumo</th>'
                    + '</tr></thead><tbody>';
                const estColors = {'NUEVO':'#3b82f6','EN_PROCESO':'#f59e0b','EN_ESPERA_CLIENTE':'#a16207','RESUELTO':'#16a34a','CERRADO':'#64748b','CANCELADO':'#94a3b8'};
                for (const t of d.tickets) {
                    const estC = estColors[t.estado] || '#64748b';
                    h += `<tr>
                        <td class=""ps-3""><a href=""/Crm/HelpDesk/ticket/${esc(encodeURIComponent(t.idTicket))}"" target=""_blank"" class=""fw-semibold text-decoration-none"">TK-${esc(t.idTicket)}</a></td>
                        <td>${(t.titulo||'').replace(/</g,'&lt;') || '<span class=""text-muted"">—</span>'}</td>
                        <td>${t.estado ? '<span class=""badge"" style=""background:'+estC+';color:#fff"">'+esc(t.estado)+'</span>' : '<span class=""text-muted"">—</span>'}</td>
                        <td class=""small"">${esc(t.prioridad || '—')}</td>
                        <td class=""text-end fw-semibold text-warning"">${Number(t.horasConsumidas).toFixed(2)}h</td>
                        <td class=""text-end small"">${esc(t.consumosCount)}</td>
                        <td class=""pe-3 small text-muted"">${new Date(t.ultimoConsumo).toLocaleString('es-MX')}</td>
                    </tr>`;
                }
                h += '</tbody></table>';
                cont.innerHTML = h;
            } catch (e) { cont.innerHTML = '<div class=""text-center text-danger py-4"">Error al cargar.</div>'; }
        }

        async function consumirHoras() {
            const horas = parseFloat(document.getElementById('consHoras').value);
            const idTicket = parseInt(document.getElementById('consTicket').value, 10);
            const descripcion = document.getElementById('consDesc').value;
            if (!horas || horas <= 0) { alert('Horas requerido (>0).'); return; }
            try {
                const r = await fetch(`/Crm/Polizas/api/${ID_POL}/consumir`, {
                    method: 'POST',
                    headers: { 'Content-Type':'application/json','RequestVerificationToken': getCsrf() },
                    body: JSON.stringify({ horas, idTicket: isNaN(idTicket)?null:idTicket, descripcion })
                });
                const d = await r.json();
                if (d.ok) { alert('Consumo registrado.'); location.reload(); }
                else alert('Error: ' + (d.error || ''));
            } catch (e) { alert('Error: ' + e.message); }
        }

        async function renovarPoliza() {
            const mesesExtras = parseInt(document.getElementById('renMeses').value, 10) || 12;
            const horasAdicionales = parseInt(document.getElementById('renHoras').value, 10);
            const notas = document.getElementById('renNotas').value;
            if (!confirm(`¿Renovar ${mesesExtras} meses` + (horasAdicionales?` + ${horasAdicionales}h`:'') + '? Esto resetea el consumo.')) return;
            try {
                const r = await fetch(`/Crm/Polizas/api/${ID_POL}/renovar`, {
                    method: 'POST',
                    headers: { 'Content-Type':'application/json','RequestVerificationToken': getCsrf() },
                    body: JSON.stringify({ mesesExtras, horasAdicionales: isNaN(horasAdicionales)?null:horasAdicionales, notas })
                });
                const d = await r.json();
                if (d.ok) { alert('Renovada.'); location.reload(); }
                else alert('Error: ' + (d.error || ''));
            } catch (e) { alert('Error: ' + e.message); }
        }

        async function ajustarBolsa() {
            const horasAjuste = parseInt(document.getElementById('ajuHoras').value, 10);
            const motivo = document.getElementById('ajuMotivo').value.trim();
            if (isNaN(horasAjuste) || horasAjuste === 0) { alert('Ajuste debe ser distinto de 0.'); return; }
            if (!motivo) { alert('Motivo requerido.'); return; }
            try {
                const r = await fetch(`/Crm/Polizas/api/${ID_POL}/ajustar`, {
                    method: 'POST',
                    headers: { 'Content-Type':'application/json','RequestVerificationToken': getCsrf() },
                    body: JSON.stringify({ horasAjuste, motivo })
                });
                const d = await r.json();
                if (d.ok) { alert('Ajuste aplicado.'); location.reload(); }
                else alert('Error: ' + (d.error || ''));
            } catch (e) { alert('Error: ' + e.message); }
        }

        ");
                // consumirHoras rejects blank, NaN and non-positive hours, and sends a non-numeric
                // ticket id as null. renovarPoliza falls back to 12 months when the field is blank
                // or 0, and asks for confirmation because renewal resets consumption. ajustarBolsa
                // needs a non-zero integer and a non-empty trimmed reason. All three POST JSON
                // with the token from getCsrf() in the RequestVerificationToken header, then
                // reload on ok or alert the error.
                WriteLiteral("\r\n    </script>\r\n    ");
                // Writes the hidden __RequestVerificationToken input that getCsrf() looks up.
                // Without it, the POST requests would carry an empty token header.
                Write(Html.AntiForgeryToken());
                WriteLiteral("\r\n");
            }
            );
            // The progress bar fill colour is interpolated from claseConsumo, so it matches the
            // consumed and remaining figures. The mov-* classes are keyed by the movement type
            // text that cargarMovimientos puts into the class name. A type without a rule keeps
            // only the base badge style.
            WriteLiteral("\r\n<style>\r\n    .poliza-hero { background: linear-gradient(135deg, #1e3a8a 0%, #2563eb 100%); color:#fff; border-radius:14px; padding:24px; margin-bottom:16px }\r\n    .kpi-card { background:#fff; border:1px solid #e2e8f0; border-radius:10px; padding:14px; height:100% }\r\n    .kpi-label { font-size:.7rem; text-transform:uppercase; color:#64748b; letter-spacing:.04em }\r\n    .kpi-value { font-size:1.5rem; font-weight:700; line-height:1.1; margin-top:4px }\r\n    .progress-bolsa { height:10px; border-radius:6px; background:#e2e8f0; overflow:hidden }\r\n    .progress-bolsa > span { display:block; height:100%; background:");
            Write(claseConsumo);
            WriteLiteral(@"; transition:.3s }
    .mov-tipo { display:inline-block; padding:2px 8px; border-radius:6px; font-size:.7rem; font-weight:600; letter-spacing:.04em }
    .mov-CONSUMO { background:#fef3c7; color:#a16207 }
    .mov-RENOVACION { background:#dcfce7; color:#166534 }
    .mov-AJUSTE { background:#dbeafe; color:#1e40af }
    .mov-UPGRADE { background:#ede9fe; color:#6d28d9 }
    .mov-SUSPENSION { background:#fee2e2; color:#991b1b }
</style>

<div class=""container-fluid py-3"">
    <a href=""/Crm/Polizas");
            // Keeps the tab mode when returning to the list.
            Write(isTab ? "?istab=1" : "");
            WriteLiteral(@""" class=""btn btn-sm btn-outline-secondary mb-2""><i class=""bi bi-arrow-left me-1""></i>Volver al listado</a>

    <div class=""poliza-hero"">
        <div class=""d-flex justify-content-between align-items-start"">
            <div>
                <div class=""small opacity-75"">");
            // Write HTML-encodes the value. A null company name shows a placeholder text.
            Write(p.EmpresaRazon ?? "(sin empresa)");
            WriteLiteral("</div>\r\n                <h3 class=\"mb-1 fw-bold\"><i class=\"bi bi-shield-check me-2\"></i>");
            // Falls back to the policy type when the name is null.
            Write(p.Nombre ?? p.TipoPoliza);
            WriteLiteral("</h3>\r\n                <div class=\"small opacity-90\">\r\n                    Tipo: <strong>");
            Write(p.TipoPoliza);
            WriteLiteral("</strong>\r\n");
            // Level and billing cycle are each shown only when non-empty. The leading " · "
            // separates them from the type.
            if (!string.IsNullOrEmpty(p.NivelSoporte)) {
                WriteLiteral(" <span> · Nivel: <strong>");
                Write(p.NivelSoporte);
                WriteLiteral("</strong></span> ");
            }
            if (!string.IsNullOrEmpty(p.CicloFacturacion)) {
                WriteLiteral(" <span> · Ciclo: <strong>");
                Write(p.CicloFacturacion);
                WriteLiteral("</strong></span> ");
            }
            WriteLiteral(@"                </div>
            </div>
            <div class=""text-end"">
                <span class=""badge fs-6"" style=""background:rgba(255,255,255,.2);color:#fff;border:1px solid rgba(255,255,255,.3)"">");
            Write(p.Estatus);
            WriteLiteral("</span>\r\n                <div class=\"small mt-2 opacity-90\">Tarifa mensual: <strong>");
            // Money shows a null rate as zero currency.
            Write(Money(p.TarifaMensual));
            WriteLiteral("</strong></div>\r\n            </div>\r\n        </div>\r\n    </div>\r\n\r\n    <div class=\"row g-2 mb-3\">\r\n        <div class=\"col-md-3\"><div class=\"kpi-card\">\r\n            <div class=\"kpi-label\">Horas totales</div>\r\n            <div class=\"kpi-value\">");
            // Shows 0 when HorasTotales is null, matching the derived figures.
            Write(totales);
            WriteLiteral("</div>\r\n        </div></div>\r\n        <div class=\"col-md-3\"><div class=\"kpi-card\">\r\n            <div class=\"kpi-label\">Horas consumidas</div>\r\n            <div class=\"kpi-value\"");
            // Builds the style attribute from the fixed "color:" and the usage colour. The
            // consumed value therefore turns amber or red at the same thresholds as the bar.
            BeginWriteAttribute("style", " style=\"", 3530, "\"", 3555, 2);
            WriteAttributeValue("", 3538, "color:", 3538, 6, true);
            WriteAttributeValue("", 3544, claseConsumo, 3544, 11, false);
            EndWriteAttribute();
            WriteLiteral(">");
            // "N1" uses the request's current culture for separators, e.g. 37.5 renders as "37.5"
            // or "37,5".
            Write(consumidas.ToString("N1"));
            WriteLiteral("</div>\r\n            <div class=\"progress-bolsa mt-2\"><span");
            // The width uses InvariantCulture so that CSS always gets a dot decimal, e.g.
            // "width:93.8%". A comma separator from another culture would make the width invalid.
            BeginWriteAttribute("style", " style=\"", 3641, "\"", 3722, 3);
            WriteAttributeValue("", 3649, "width:", 3649, 6, true);
            WriteAttributeValue("", 3655, pctUsado.ToString(System.Globalization.CultureInfo.InvariantCulture), 3655, 66, false);
            WriteAttributeValue("", 3721, "%", 3721, 1, true);
            EndWriteAttribute();
            WriteLiteral("></span></div>\r\n            <small class=\"text-muted\">");
            // Shows the same capped value, so any overuse reads "100% usado".
            Write(pctUsado);
            WriteLiteral("% usado</small>\r\n        </div></div>\r\n        <div class=\"col-md-3\"><div class=\"kpi-card\">\r\n            <div class=\"kpi-label\">Horas restantes</div>\r\n            <div class=\"kpi-value\"");
            // The remaining-hours value shares the usage colour and can display a negative number.
            BeginWriteAttribute("style", " style=\"", 3961, "\"", 3986, 2);
            WriteAttributeValue("", 3969, "color:", 3969, 6, true);
            WriteAttributeValue("", 3975, claseConsumo, 3975, 11, false);
            EndWriteAttribute();
            WriteLiteral(">");
            Write(restantes.ToString("N1"));
            WriteLiteral("</div>\r\n        </div></div>\r\n        <div class=\"col-md-3\"><div class=\"kpi-card\">\r\n            <div class=\"kpi-label\">Vence</div>\r\n            <div class=\"kpi-value\"");
            // Colours the due date with the expiry thresholds computed above.
            BeginWriteAttribute("style", " style=\"", 4175, "\"", 4199, 2);
            WriteAttributeValue("", 4183, "color:", 4183, 6, true);
            WriteAttributeValue("", 4189, claseVence, 4189, 10, false);
            EndWriteAttribute();
            WriteLiteral(">");
            // In a custom .NET format, "/" is replaced by the current culture's date separator.
            Write(p.FechaVencimiento.ToString("dd/MM/yyyy"));
            WriteLiteral("</div>\r\n            <small class=\"text-muted\">");
            // For example, -3 gives "Hace 3 días", and 0 (due today) gives "En 0 días".
            Write(diasVence >= 0 ? $"En {diasVence} días" : $"Hace {System.Math.Abs(diasVence)} días");
            // The Movimientos and Tickets tabs call their loaders on every click, so the data is
            // fetched on demand and refreshed each time. Until then, their containers show the
            // static loading placeholder.
            WriteLiteral("</small>\r\n        </div></div>\r\n    </div>\r\n\r\n    <ul class=\"nav nav-tabs mb-3\" role=\"tablist\">\r\n        <li class=\"nav-item\"><a class=\"nav-link active\" data-bs-toggle=\"tab\" href=\"#tabResumen\">Resumen</a></li>\r\n        <li class=\"nav-item\"><a class=\"nav-link\" data-bs-toggle=\"tab\" href=\"#tabMovimientos\" onclick=\"cargarMovimientos()\">Movimientos</a></li>\r\n        <li class=\"nav-item\"><a class=\"nav-link\" data-bs-toggle=\"tab\" href=\"#tabTickets\" onclick=\"cargarTicketsVinculados()\">Tickets vinculados</a></li>\r\n        <li class=\"nav-item\"><a class=\"nav-link\" data-bs-toggle=\"tab\" href=\"#tabConsumir\">Consumir horas</a></li>\r\n        <li class=\"nav-item\"><a class=\"nav-link\" data-bs-toggle=\"tab\" href=\"#tabRenovar\">Renovar</a></li>\r\n        <li class=\"nav-item\"><a class=\"nav-link\" data-bs-toggle=\"tab\" href=\"#tabAjustar\">Ajustar bolsa</a></li>\r\n    </ul>\r\n\r\n    <div class=\"tab-content\">\r\n        <div class=\"tab-pane fade show active\" id=\"tabResumen\">\r\n            <div class=\"card border-0 shadow-sm\">\r\n                <div class=\"card-bo");
            WriteLiteral(@"dy small"">
                    <div class=""row"">
                        <div class=""col-md-6"">
                            <p><strong>Fecha inicio:</strong> ");
            // The summary tab repeats the dates and rates, with "—" for null text fields.
            Write(p.FechaInicio.ToString("dd/MM/yyyy"));
            WriteLiteral("</p>\r\n                            <p><strong>Fecha vencimiento:</strong> ");
            Write(p.FechaVencimiento.ToString("dd/MM/yyyy"));
            WriteLiteral("</p>\r\n                            <p><strong>Cobertura:</strong> ");
            Write(p.Cobertura ?? "—");
            WriteLiteral("</p>\r\n                        </div>\r\n                        <div class=\"col-md-6\">\r\n                            <p><strong>Tarifa mensual:</strong> ");
            Write(Money(p.TarifaMensual));
            WriteLiteral("</p>\r\n                            <p><strong>Tarifa hora extra:</strong> ");
            // A null overtime rate also renders as zero currency through Money.
            Write(Money(p.TarifaHoraExtra));
            WriteLiteral("</p>\r\n                            <p><strong>Notas:</strong> ");
            Write(p.Notas ?? "—");
            // The "movimientosContenedor" id must match the lookup in cargarMovimientos. The
            // refresh button calls the same loader.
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

        <div class=""tab-pane fade"" id=""tabTickets"">
            <div class=""card border-0 shadow-sm"">
                <div class=""card-header bg-white d-flex justify-content-between align-items-center"">
  ");
            // "ticketsContenedor" is the target of cargarTicketsVinculados. The refresh button
            // reruns it.
            WriteLiteral(@"                  <strong>Tickets que consumieron horas</strong>
                    <button class=""btn btn-sm btn-outline-primary"" onclick=""cargarTicketsVinculados()""><i class=""bi bi-arrow-clockwise""></i></button>
                </div>
                <div class=""card-body p-0"" id=""ticketsContenedor"">
                    <div class=""text-center text-muted py-4""><i class=""bi bi-hourglass-split""></i> Cargando...</div>
                </div>
            </div>
        </div>

        <div class=""tab-pane fade"" id=""tabConsumir"">
            <div class=""card border-0 shadow-sm"">
                <div class=""card-header bg-white""><strong>Consumir horas de la bolsa</strong></div>
                <div class=""card-body"">
                    <p class=""small text-muted"">Resta horas de la bolsa contra esta póliza. Queda registrado en movimientos.</p>
                    <div class=""mb-3"">
                        <label class=""form-label small"">Horas a consumir</label>
                        <input id=""consHoras"" type=""number"" min=""");
            // The min and step of 0.25 guide the browser control. The script itself only checks
            // that the value is above zero before posting.
            WriteLiteral(@"0.25"" step=""0.25"" class=""form-control"" placeholder=""Ej.: 2.5"">
                    </div>
                    <div class=""mb-3"">
                        <label class=""form-label small"">Ticket asociado (opcional)</label>
                        <input id=""consTicket"" type=""number"" min=""1"" class=""form-control"" placeholder=""ID del ticket"">
                    </div>
                    <div class=""mb-3"">
                        <label class=""form-label small"">Descripción</label>
                        <textarea id=""consDesc"" class=""form-control"" rows=""2"" placeholder=""Ej.: visita técnica en sitio, instalación módulo X...""></textarea>
                    </div>
                    <button class=""btn btn-warning"" onclick=""consumirHoras()""><i class=""bi bi-clock-history me-1""></i>Registrar consumo</button>
                </div>
            </div>
        </div>

        <div class=""tab-pane fade"" id=""tabRenovar"">
            <div class=""card border-0 shadow-sm"">
                <div class=""card-header bg-white""><st");
            // The months field defaults to 12. The script parses it as an integer, and a blank or
            // 0 value also becomes 12. An empty extra-hours field is sent as null.
            WriteLiteral(@"rong>Renovar póliza</strong></div>
                <div class=""card-body"">
                    <p class=""small text-muted"">Extiende vigencia y/o agrega horas. Resetea el consumo a 0.</p>
                    <div class=""mb-3"">
                        <label class=""form-label small"">Meses a extender</label>
                        <input id=""renMeses"" type=""number"" min=""1"" max=""60"" value=""12"" class=""form-control"">
                    </div>
                    <div class=""mb-3"">
                        <label class=""form-label small"">Horas adicionales (opcional)</label>
                        <input id=""renHoras"" type=""number"" min=""0"" class=""form-control"" placeholder=""Ej.: 40"">
                    </div>
                    <div class=""mb-3"">
                        <label class=""form-label small"">Notas</label>
                        <textarea id=""renNotas"" class=""form-control"" rows=""2"" placeholder=""Motivo, condiciones...""></textarea>
                    </div>
                    <button class=""btn btn-succe");
            // The renew button goes through a confirm dialog before posting, because renewal sets
            // consumption back to 0.
            WriteLiteral(@"ss"" onclick=""renovarPoliza()""><i class=""bi bi-arrow-repeat me-1""></i>Renovar</button>
                </div>
            </div>
        </div>

        <div class=""tab-pane fade"" id=""tabAjustar"">
            <div class=""card border-0 shadow-sm"">
                <div class=""card-header bg-white""><strong>Ajustar bolsa (manual)</strong></div>
                <div class=""card-body"">
                    <p class=""small text-muted"">Suma o resta horas a la bolsa total sin renovar. Requiere motivo (auditoría).</p>
                    <div class=""mb-3"">
                        <label class=""form-label small"">Horas a ajustar (+/-)</label>
                        <input id=""ajuHoras"" type=""number"" step=""1"" class=""form-control"" placeholder=""Ej.: +10 o -5"">
                    </div>
                    <div class=""mb-3"">
                        <label class=""form-label small"">Motivo del ajuste <span class=""text-danger"">*</span></label>
                        <textarea id=""ajuMotivo"" class=""form-control"" rows=""2"" require");
            // The reason is checked by ajustarBolsa after trimming. Whitespace alone is refused
            // before any request is made.
            WriteLiteral("d placeholder=\"Ej.: cliente compró 10h adicionales fuera del ciclo\"></textarea>\r\n                    </div>\r\n                    <button class=\"btn btn-primary\" onclick=\"ajustarBolsa()\"><i class=\"bi bi-sliders me-1\"></i>Aplicar ajuste</button>\r\n                </div>\r\n            </div>\r\n        </div>\r\n    </div>\r\n</div>\r\n\r\n");
        }

        /// <summary>
        /// Formats a possibly null amount in Mexican Spanish currency with two decimals. Null
        /// becomes 0, e.g. 1500.5 gives "$1,500.50" and null gives "$0.00".
        /// </summary>
        private string Money(decimal? d)
        {
            return d.GetValueOrDefault().ToString("C2", System.Globalization.CultureInfo.GetCultureInfo("es-MX"));
        }

        /// <summary>
        /// Properties marked RazorInject are filled from dependency injection before ExecuteAsync
        /// runs.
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
        /// The model-typed HTML helper, used here to emit the antiforgery token inside the Scripts
        /// section.
        /// </summary>
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.Rendering.IHtmlHelper<EnlaceComercialPro.Modulos.Soporte.Modelos.PolizaSoporte> Html { get; private set; } = default!;
    }
}
#pragma warning restore 1591
