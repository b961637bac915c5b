/*
 * Renders the detail page of one help-desk ticket from a TicketDetalle model, and registers this
 * page class for the /Views/Crm/HelpDesk/Detalle.cshtml path. ExecuteAsync first derives a few
 * values from Model.Ticket: the closed flag, the tab query string and the level default. It uses
 * them to write the header, the action pills, the modals, the conversation, the collapsible cards
 * and, only for open tickets, the reply box and the Responder button. A Scripts section then runs
 * browser code that fills the remaining cards by fetching JSON from
 * /Crm/HelpDesk/api/ticket/{id}/… and posts every change back. The element ids written in the
 * markup are the only link between the two halves. HrefSeguro filters the remote-support link
 * before it reaches an href.
 */
[assembly: global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemAttribute(typeof(AspNetCoreGeneratedDocument.Views_Crm_HelpDesk_Detalle), @"mvc.1.0.view", @"/Views/Crm/HelpDesk/Detalle.cshtml")]
namespace AspNetCoreGeneratedDocument;

/// <summary>
/// /Views/Crm/HelpDesk/Detalle.cshtml
/// </summary>
[global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemMetadataAttribute("Identifier", "/Views/Crm/HelpDesk/Detalle.cshtml")]
[global::System.Runtime.CompilerServices.CreateNewOnMetadataUpdateAttribute]
internal sealed class Views_Crm_HelpDesk_Detalle : global::Microsoft.AspNetCore.Mvc.Razor.RazorPage<EnlaceComercialPro.Modulos.Soporte.Modelos.TicketDetalle>
{
    /// <summary>
    /// Writes the whole response in one pass: the locals at the top are computed once and shared by
    /// the header, the body and both sections. The two DefineSection calls only register callbacks,
    /// which run when the layout renders the sections. The body text in between is written straight
    /// to the output in document order.
    /// </summary>
    public override async global::System.Threading.Tasks.Task ExecuteAsync()
    {
        // The body and the HeaderActions and Scripts sections below are placed by this layout.
        // With ASP.NET Core's default behaviour, a section that is defined but never rendered by
        // the layout raises an error at render time.
        Layout = "~/Views/Shared/_Layout.cshtml";

// Every server-side value on the page comes from this ticket, and so does the idTicket used by
// every script call. A null Model or a null Ticket throws a NullReferenceException at its first
// member access here or below.
var t = Model.Ticket;
    // Maps priority codes to Bootstrap badge classes. The lookup further down falls back to
    // bg-secondary for any code that is not a key.
    var prioridadClasses = new Dictionary<string, string>
    {
        ["CRITICA"] = "bg-danger",
        ["ALTA"]    = "bg-warning text-dark",
        ["MEDIA"]   = "bg-info text-dark",
        ["BAJA"]    = "bg-secondary"
    };
    // Two spellings of the in-progress state (EN_PROCESO, EN_PROGRESO) and two of the waiting
    // state (ESPERA, EN_ESPERA_CLIENTE) map to the same class, so either code gets the same
    // colour.
    var estadoClasses = new Dictionary<string, string>
    {
        ["NUEVO"]           = "bg-secondary",
        ["EN_PROCESO"]      = "bg-primary",
        ["EN_PROGRESO"]     = "bg-primary",
        ["ESPERA"]          = "bg-warning text-dark",
        ["EN_ESPERA_CLIENTE"] = "bg-warning text-dark",
        ["RESUELTO"]        = "bg-success-subtle text-success",
        ["CERRADO"]         = "bg-success-subtle text-success",
        ["CANCELADO"]       = "bg-dark"
    };
    // Checks with ContainsKey before indexing, so an unknown code such as "URGENTE" yields
    // bg-secondary rather than a KeyNotFoundException. Dictionary.ContainsKey throws
    // ArgumentNullException if the code itself is null.
    var prioridadClass = prioridadClasses.ContainsKey(t.Prioridad) ? prioridadClasses[t.Prioridad] : "bg-secondary";
    var estadoClass    = estadoClasses.ContainsKey(t.Estado) ? estadoClasses[t.Estado] : "bg-secondary";
    // Treats CERRADO, CANCELADO and RESUELTO as terminal. This one flag hides the pause pill, the
    // reply box and the Responder button, and it disables the four level buttons.
    // EN_ESPERA_CLIENTE is not terminal, so a paused ticket keeps all of them.
    var cerrado = t.Estado == "CERRADO" || t.Estado == "CANCELADO" || t.Estado == "RESUELTO";
    // Only the presence of the key is tested, so ?istab=0 or a bare ?istab also count as tab mode.
    // qsTab then carries a normalised "?istab=1" into the back link and into every linked-ticket
    // link, so navigation stays in tab mode.
    var isTab = Context.Request.Query.ContainsKey("istab");
    var qsTab = isTab ? "?istab=1" : "";

WriteLiteral("\n");

        // Registers the header back link. Its script intercepts the click only when the page runs
        // in an iframe whose parent exposes TabManager. In that case it closes the tab named by
        // the frame id minus its "iframe-" prefix, so a frame "iframe-tk42" closes tab "tk42".
        // Otherwise the link navigates normally to the list.
        DefineSection("HeaderActions", async() => {
            WriteLiteral(@"
    <a href=""/Crm/HelpDesk");
            // Writes either nothing or "?istab=1" straight after the path, so the link becomes
            // /Crm/HelpDesk or /Crm/HelpDesk?istab=1.
            Write(qsTab);
            WriteLiteral(@""" id=""btnVolverListado"" class=""btn btn-outline-light btn-sm"" title=""Volver al listado"">
        <i class=""bi bi-arrow-left""></i> Volver al listado
    </a>
    <script>
    document.addEventListener('DOMContentLoaded', function () {
        var btnVolver = document.getElementById('btnVolverListado');
        if (btnVolver) {
            btnVolver.addEventListener('click', function (e) {
                if (window.self !== window.top && window.parent && window.parent.TabManager && window.frameElement) {
                    e.preventDefault();
                    window.parent.TabManager.closeTab(window.frameElement.id.replace(/^iframe-/, ''));
                }
            });
        }
    });
    </script>
");
        }
        );
// Page-local styles, written as several literal chunks that together form one style block.
// .hd-footer-modal uses margins of 1rem -1.5rem -5rem, which cancel the container's 1.5rem side
// padding and 5rem bottom padding. The sticky footer therefore spans the full card width and sits
// flush with its bottom edge.
WriteLiteral(@"
<style>
    .hd-detalle { max-width: 720px; margin: 0 auto; padding: 1rem 1.5rem 5rem;
        background: #fff; border-radius: 12px; box-shadow: 0 4px 20px rgba(0,0,0,.08); }
    .hd-titulo { font-size: 1.5rem; font-weight: 700; color: #0f172a; margin: 0 0 4px; text-align: center; }
    .hd-subtitulo { font-size: 1rem; font-weight: 600; color: #0f172a; margin: 0 0 4px; }
    .hd-cliente-line { font-size: 0.85rem; color: #475569; margin-bottom: 0.75rem; }
    .hd-pills { display: flex; flex-wrap: wrap; gap: 6px; margin: 0.75rem 0 1rem; }
    .hd-pill { border-radius: 8px; padding: 5px 12px; font-size: 0.78rem; font-weight: 500;
        border: 1.5px solid; background: #fff; cursor: pointer; transition: all .15s; white-space: nowrap; }
    .hd-pill:hover:not([disabled]) { background: #f8fafc; }
    .hd-pill.pill-warn    { color: #b45309; border-color: #fbbf24; background: #fef3c7; }
    .hd-pill.pill-info    { color: #0369a1; border-color: #7dd3fc; background: #f0f9ff; }
    .hd-pill.pill-success { color: #047857; border-color: #6ee7b7; background: #ecfdf5; }
    .hd-pill.pill-danger  { color: #b91c1c; border-color: #fc");
// .hd-pill[disabled] dims the pills and shows a not-allowed cursor, and the hover rule skips
// disabled pills through :not([disabled]).
WriteLiteral(@"a5a5; background: #fef2f2; }
    .hd-pill.pill-violet  { color: #6d28d9; border-color: #c4b5fd; background: #f5f3ff; }
    .hd-pill.pill-teal    { color: #115e59; border-color: #5eead4; background: #f0fdfa; }
    .hd-pill[disabled]    { opacity: 0.55; cursor: not-allowed; }
    .hd-card { background: #fff; border: 1px solid #e2e8f0; border-radius: 12px;
        padding: 0.85rem 1rem; margin-bottom: 0.8rem; }
    .hd-card-title { font-size: 0.9rem; font-weight: 600; color: #0f172a; display: flex; align-items: center; gap: 6px; margin: 0 0 0.5rem; }
    .hd-poliza-warn { padding: 0.5rem 0.9rem; background: #fefce8; border: 1px solid #fde68a; border-radius: 8px;
        color: #92400e; font-size: 0.85rem; margin-bottom: 0.8rem; }
    .hd-licencias-card { background: #ecfdf5; border: 1px solid #6ee7b7; border-radius: 12px; padding: 0.85rem 1rem; margin-bottom: 0.8rem; }
    .hd-mensaje-comentario { background: #f8fafc; border: 1px solid #e2e8f0;
        border-radius: 10px; padding: 0.8rem 1rem; margin-bot");
// The .email modifier turns a message bubble from the default yellow to blue. The conversation
// loop adds it to every message that is not internal.
WriteLiteral(@"tom: 0.8rem; }
    .hd-mensaje { padding: 0.7rem 1rem; border-radius: 10px; margin-bottom: 0.5rem;
        background: #fefce8; border: 1px solid #fde68a; font-size: 0.85rem; }
    .hd-mensaje.email { background: #f0f9ff; border-color: #bae6fd; }
    .hd-mensaje-head { display: flex; justify-content: space-between; align-items: center; margin-bottom: 4px; font-size: 0.8rem; }
    .hd-cronometro-display {
        font-size: 1.75rem; font-weight: 700; font-variant-numeric: tabular-nums;
        color: #0f172a; letter-spacing: 2px; }
    .hd-tiempo-row { display: grid; grid-template-columns: auto 1fr auto; gap: 0.8rem; align-items: center; }
    .hd-footer-modal { position: sticky; bottom: 0; left: 0; right: 0;
        background: #fff; border-top: 1px solid #e2e8f0; padding: 0.75rem 1.5rem;
        display: flex; justify-content: center; gap: 0.5rem; margin: 1rem -1.5rem -5rem;
        box-shadow: 0 -2px 8px rgba(0,0,0,.04); }
    .hd-sectio");
// .badge-nivel-rojo and .badge-nuevo style the level and state badges in the header. .badge-nuevo
// is also what the time script restores when the stopwatch stops.
WriteLiteral(@"n-title { font-size: 0.75rem; font-weight: 700; color: #64748b; letter-spacing: 1px; margin: 1rem 0 0.5rem; }
    .badge-nivel-rojo { background: #ef4444; color: #fff; padding: 4px 10px; border-radius: 6px; font-size: 0.7rem; font-weight: 700; }
    .badge-nuevo { background: #f1f5f9; color: #475569; padding: 4px 10px; border-radius: 6px; font-size: 0.7rem; font-weight: 700; }
</style>

<div class=""hd-detalle"">
    <!-- ═══ Header del ticket (estilo modal) ═══ -->
    <h2 class=""hd-titulo"">Ticket #TK-");
        // The heading reads "Ticket #TK-" followed by the number, so ticket 42 shows as "Ticket
        // #TK-42".
        Write(t.IdTicket);
        WriteLiteral(@"</h2>
    <div class=""d-flex justify-content-between align-items-start mb-2"">
        <div>
            <div class=""hd-subtitulo"">");
        // RazorPage.Write HTML-encodes its argument, so a title containing "<b>" appears as
        // literal text rather than markup. The same holds for every Write of ticket or message
        // data below.
        Write(t.Titulo);
        WriteLiteral(@"</div>
            <div class=""hd-cliente-line"">
                <i class=""bi bi-person-circle me-1""></i>");
        // Only null is replaced by an em dash. An empty ProspectoNombre prints nothing, unlike the
        // company and assignee checks below, which also treat empty as absent.
        Write(t.ProspectoNombre ?? "—");
        WriteLiteral("\n");

        // The company is appended after a middle dot only when it is neither null nor empty, so
        // the line never ends in a dangling separator.
        if (!string.IsNullOrEmpty(t.ProspectoEmpresa))
        {

        WriteLiteral(" <span> · ");

        Write(t.ProspectoEmpresa);

        WriteLiteral("</span> ");

        }

        WriteLiteral("                <span class=\"ms-2\"><i class=\"bi bi-headset me-1\"></i>");
        // Both null and empty assignee show "sin asignar".
        Write(string.IsNullOrEmpty(t.AsignadoA) ? "sin asignar" : t.AsignadoA);
        WriteLiteral(@"</span>
            </div>
        </div>
        <div class=""text-end"">
            <span class=""badge-nivel-rojo"">Nivel ");
        // Nivel is nullable, and a null level is shown as 1. The same GetValueOrDefault(1) drives
        // the header dropdown and the level card, so all three places agree on the current level.
        Write(t.Nivel.GetValueOrDefault(1));
        WriteLiteral("</span>\n            <span class=\"badge-nuevo ms-1\">");
        // Shows the raw state code, for example EN_PROCESO, not a translated label.
        Write(t.Estado);
        WriteLiteral(@"</span>
        </div>
    </div>

    <!-- ═══ Pills de acción rápida (estilo original) ═══ -->
    <div class=""hd-pills"">
        <div class=""dropdown d-inline-block"">
            <button class=""hd-pill pill-warn dropdown-toggle"" type=""button"" data-bs-toggle=""dropdown"" aria-expanded=""false"">
                <i class=""bi bi-arrow-left-right me-1""></i>Cambiar nivel...
            </button>
            <ul class=""dropdown-menu"">
");

        // Lists every level from 1 to 4 except the current one. Nivel 2 yields N1, N3 and N4, and
        // a null level (treated as 1) yields N2 to N4. A level outside 1–4, such as 5, lists all
        // four. Each item carries data-nivel, which the shared level handler in the script reads.
        for (int nv = 1; nv <= 4; nv++)
        {
            if (nv != t.Nivel.GetValueOrDefault(1))
                {
                    WriteLiteral("                    <li><button class=\"dropdown-item btn-cambiar-nivel\" data-nivel=\"");
                    Write(nv);
                    WriteLiteral("\">Cambiar a N");
                    Write(nv);
                    WriteLiteral("</button></li>\n");
                }
        }

        // The Clasificar pill only scrolls to the element with id cardClasificacion, so that id
        // must stay in step with the card's markup.
        WriteLiteral("            </ul>\n        </div>\n        <button class=\"hd-pill pill-info\" type=\"button\" onclick=\"document.getElementById(\'cardClasificacion\').scrollIntoView({behavior:\'smooth\'})\"><i class=\"bi bi-tag me-1\"></i>Clasificar</button>\n");

        // The pause pill is offered only when the ticket is neither already waiting on the client
        // nor terminal. Its data-estado value is posted as-is by the .btn-estado handler in the
        // script.
        if (t.Estado != "EN_ESPERA_CLIENTE" && !cerrado)
        {

        WriteLiteral(@"            <button class=""hd-pill pill-warn btn-estado"" data-estado=""EN_ESPERA_CLIENTE""><i class=""bi bi-pause-circle me-1""></i>Pausar (esperando cliente)</button>
");

        }

        // Merge, Split, both IA pills and the summary pill carry only ids. Their click handlers,
        // which open modals or call endpoints, are attached in the Scripts section by those ids,
        // so renaming an id silently leaves a button inert.
        WriteLiteral(@"        <button class=""hd-pill"" style=""color:#475569;border-color:#cbd5e1"" type=""button"" onclick=""document.getElementById('cardAdjuntos').scrollIntoView({behavior:'smooth'})""><i class=""bi bi-paperclip me-1""></i>Adjuntar</button>
        <button class=""hd-pill pill-info"" type=""button"" onclick=""document.getElementById('cardVinculos').scrollIntoView({behavior:'smooth'})""><i class=""bi bi-link-45deg me-1""></i>Vincular</button>
        <button class=""hd-pill pill-danger"" type=""button"" id=""btnMerge"" title=""Fusionar este ticket con otro (duplicado)""><i class=""bi bi-diagram-3 me-1""></i>Merge</button>
        <button class=""hd-pill pill-danger"" type=""button"" id=""btnSplit"" title=""Dividir este ticket en otro nuevo""><i class=""bi bi-arrows-collapse-vertical me-1""></i>Split</button>
        <button class=""hd-pill pill-violet"" type=""button"" id=""btnIaClasifica"" title=""IA clasifica con Gemini/Groq""><i class=""bi bi-stars me-1""></i>IA clasifica</button>
        <button class=""hd-pill pill-teal"" type=""button"" id=""btnIaSugiere"" title=""IA genera draft de respuesta""><i class=""bi bi-magic me-1""></i>IA sugiere respuesta</button>
        <button class=""hd-pill pill-success"" type=""button"" id=""btnEnviarResumen""><i class=""bi bi-envelope-paper me-1""></i>Enviar resumen al cliente</button>
    </div>

");

        // Each modal's inputs are read by id in its confirm handler. Each error box starts hidden
        // with d-none and is shown by removing that class.
        WriteLiteral(@"    <div class=""modal fade"" id=""modalMerge"" tabindex=""-1"">
        <div class=""modal-dialog"">
            <div class=""modal-content"">
                <div class=""modal-header""><h5 class=""modal-title"">Merge: fusionar este ticket con otro</h5><button type=""button"" class=""btn-close"" data-bs-dismiss=""modal""></button></div>
                <div class=""modal-body"">
                    <p class=""small text-muted"">Este ticket se marcará como CERRADO/DUPLICATE y sus mensajes se copiarán al destino.</p>
                    <label class=""form-label small"">ID del ticket destino *</label>
                    <input type=""number"" id=""mergeIdDest"" class=""form-control"" min=""1"" placeholder=""ej. 12"">
                    <label class=""form-label small mt-2"">Razón</label>
                    <input type=""text"" id=""mergeRazon"" class=""form-control"" placeholder=""opcional"">
                    <div class=""alert alert-danger d-none mt-2"" id=""mergeError""></div>
                </div>
                <div class=""modal-footer""><button c");
        WriteLiteral(@"lass=""btn btn-secondary"" data-bs-dismiss=""modal"">Cancelar</button><button class=""btn btn-danger"" id=""btnConfirmarMerge"">Fusionar</button></div>
            </div>
        </div>
    </div>

    <div class=""modal fade"" id=""modalSplit"" tabindex=""-1"">
        <div class=""modal-dialog"">
            <div class=""modal-content"">
                <div class=""modal-header""><h5 class=""modal-title"">Split: crear ticket hijo</h5><button type=""button"" class=""btn-close"" data-bs-dismiss=""modal""></button></div>
                <div class=""modal-body"">
                    <label class=""form-label small"">Título del nuevo ticket *</label>
                    <input type=""text"" id=""splitTitulo"" class=""form-control"" maxlength=""250"">
                    <label class=""form-label small mt-2"">Descripción</label>
                    <textarea id=""splitDesc"" class=""form-control"" rows=""3""></textarea>
                    <label class=""form-label small mt-2"">Prioridad</label>
                    <select id=""splitPrio"" class=""form-select"">
 ");
        // MEDIA is preselected here, and the Split button resets the select to MEDIA each time the
        // modal opens.
        WriteLiteral(@"                       <option value=""CRITICA"">Crítica</option>
                        <option value=""ALTA"">Alta</option>
                        <option value=""MEDIA"" selected>Media</option>
                        <option value=""BAJA"">Baja</option>
                    </select>
                    <div class=""alert alert-danger d-none mt-2"" id=""splitError""></div>
                </div>
                <div class=""modal-footer""><button class=""btn btn-secondary"" data-bs-dismiss=""modal"">Cancelar</button><button class=""btn btn-danger"" id=""btnConfirmarSplit"">Crear hijo</button></div>
            </div>
        </div>
    </div>

    <div class=""modal fade"" id=""modalEnviarResumen"" tabindex=""-1"">
        <div class=""modal-dialog"">
            <div class=""modal-content"">
                <div class=""modal-header""><h5 class=""modal-title""><i class=""bi bi-envelope-paper me-1""></i>Enviar resumen al cliente</h5><button type=""button"" class=""btn-close"" data-bs-dismiss=""modal""></button></div>
                <div class=""mo");
        WriteLiteral("dal-body\">\n                    <label class=\"form-label small\">Destinatario (correo) *</label>\n" +
                    "                    <input type=\"email\" id=\"resDestino\" class=\"form-control\" placeholder=\"cliente@empresa.example\"");
        // Pre-fills the recipient with the prospect's email, or leaves it empty when none is
        // stored. The value is attribute-encoded on output, and the user can overwrite it before
        // sending.
        BeginWriteAttribute("value", " value=\"", 12101, "\"", 12134, 1);
        WriteAttributeValue("", 12109, t.ProspectoEmail ?? "", 12109, 25, false);
        EndWriteAttribute();
        WriteLiteral(@">
                    <label class=""form-label small mt-2"">Mensaje adicional al inicio (opcional)</label>
                    <textarea id=""resMensaje"" class=""form-control"" rows=""3"" placeholder=""Hola, te adjuntamos el resumen del ticket...""></textarea>
                    <div class=""form-check mt-2"">
                        <input id=""resInternas"" class=""form-check-input"" type=""checkbox"">
                        <label class=""form-check-label small"" for=""resInternas"">Incluir notas internas (NO recomendado)</label>
                    </div>
                    <div class=""alert alert-danger d-none mt-2"" id=""resError""></div>
                </div>
                <div class=""modal-footer""><button class=""btn btn-secondary"" data-bs-dismiss=""modal"">Cancelar</button><button class=""btn btn-success"" id=""btnConfirmarResumen""><i class=""bi bi-send me-1""></i>Enviar</button></div>
            </div>
        </div>
    </div>

    <div class=""modal fade"" id=""modalIaClasif"" tabindex=""-1"">
        <div class=""modal-dialog""");
        // The IA modal's body starts with a spinner. The IA clasifica handler resets it to the
        // spinner on every click before replacing it with the result or an error.
        WriteLiteral(@">
            <div class=""modal-content"">
                <div class=""modal-header""><h5 class=""modal-title""><i class=""bi bi-stars me-1""></i>IA: clasificación sugerida</h5><button type=""button"" class=""btn-close"" data-bs-dismiss=""modal""></button></div>
                <div class=""modal-body"" id=""iaClasifBody""><div class=""text-muted text-center py-3""><span class=""spinner-border spinner-border-sm me-2""></span>Consultando IA…</div></div>
                <div class=""modal-footer""><button class=""btn btn-secondary"" data-bs-dismiss=""modal"">Cerrar</button></div>
            </div>
        </div>
    </div>

    <!-- ═══ Póliza + Licencias (compacto horizontal) ═══ -->
    <div id=""cardPolizaLic"" style=""display:none"">
        <div id=""bodyPolizaLic""></div>
    </div>

    <!-- ═══ Comentario inicial del creador (look del original) ═══ -->
    <div class=""hd-mensaje-comentario"">
        <div class=""d-flex justify-content-between align-items-center mb-1"">
            <span><i class=""bi bi-person-circle me-1""></i><strong>");

        // Shows the creator's name and the creation time above the ticket's description, as the
        // first entry of the conversation.
        Write(t.CreadoPor);

        WriteLiteral(@"</strong></span>
            <small class=""text-muted"">");

        // Uses the current culture, so "tt" gives that culture's AM/PM designator, or nothing
        // where the culture has none. Under an English culture, day 5 of month 3 at 14:07:09
        // prints as "05/3/…, 2:07:09 PM": the day is zero-padded, the month and hour are not.
        Write(t.FechaCreacion.ToString("dd/M/yyyy, h:mm:ss tt"));

        WriteLiteral("</small>\n        </div>\n        <div style=\"white-space:pre-wrap;color:#334155;font-size:0.9rem\">");

        // white-space:pre-wrap keeps the description's line breaks and repeated spaces, while the
        // text itself stays encoded.
        Write(t.Descripcion);

        WriteLiteral(@"</div>
    </div>

    <!-- ═══ Tiempo invertido (estilo original) ═══ -->
    <div class=""hd-card"">
        <div class=""d-flex justify-content-between align-items-center mb-2"">
            <h6 class=""hd-card-title mb-0""><i class=""bi bi-stopwatch text-primary""></i>Tiempo invertido</h6>
            <span class=""badge-nuevo"" id=""cronometroEstadoBadge"">Detenido</span>
        </div>
        <div class=""hd-tiempo-row"">
            <div>
                <div class=""hd-cronometro-display"" id=""cronometroDisplay"">00:00:00</div>
                <div class=""d-flex gap-1 mt-1"">
                    <button class=""btn btn-success btn-sm"" id=""btnIniciarTiempo"" type=""button""><i class=""bi bi-play-fill""></i> Iniciar</button>
                    <button class=""btn btn-danger btn-sm"" id=""btnDetenerTiempo"" type=""button"" disabled><i class=""bi bi-stop-fill""></i> Detener</button>
                </div>
            </div>
            <div>
                <label class=""form-label small text-muted mb-1"">Tipo de actividad</label>
    ");

        WriteLiteral(@"            <select class=""form-select form-select-sm"" id=""selTipoTiempo""></select>
            </div>
            <div class=""text-end"">
                <div class=""small text-muted"">Total /<br/>facturable</div>
                <div class=""fw-bold""><span id=""badgeTotalMin"">0</span> / <span id=""badgeFacturable"">0</span> min</div>
                <button class=""btn btn-outline-primary btn-sm mt-1"" type=""button"" data-bs-toggle=""collapse"" data-bs-target=""#boxManualTiempo"">+ Manual</button>
            </div>
        </div>
        <div class=""collapse mt-2"" id=""boxManualTiempo"">
            <div class=""row g-1"">
                <div class=""col-md-4""><input type=""number"" class=""form-control form-control-sm"" id=""manualMinutos"" placeholder=""Minutos"" min=""1"" max=""1440""></div>
                <div class=""col-md-6""><input type=""text"" class=""form-control form-control-sm"" id=""manualDesc"" placeholder=""Descripción""></div>
                <div class=""col-md-2""><button class=""btn btn-sm btn-outline-primary w-100"" id=""btnMan");
        WriteLiteral(@"ualTiempo"" type=""button""><i class=""bi bi-plus-lg""></i></button></div>
            </div>
        </div>
        <div class=""mt-2 small"">
            <strong class=""text-muted"">Historial</strong>
            <ul class=""list-group list-group-flush"" id=""listaTiempo"">
                <li class=""list-group-item text-muted text-center small"">Cargando…</li>
            </ul>
        </div>
    </div>

    <!-- ═══ Detenida: detener Tiempo aún si no corre — wire-up de display ═══ -->

    <!-- ═══ RESPUESTAS (mensajes) ═══ -->
    <div class=""hd-section-title"">RESPUESTAS</div>
    <div id=""conversacionBox"">
");

        // An empty list shows a placeholder instead of the loop. A null Mensajes collection throws
        // here.
        if (Model.Mensajes.Count == 0)
        {

        WriteLiteral("            <div class=\"text-muted text-center py-3 small\">Sin mensajes todavía.</div>\n");

        }
        else
        {
            // Writes one bubble per message in the order the model supplies them. Internal notes
            // get an amber lock icon and the default yellow style. All other messages get the
            // email class and a blue envelope icon.
            foreach (var m in Model.Mensajes)
            {

        WriteLiteral("                <div");

        // Builds the class from a fixed "hd-mensaje" and a conditional part, giving "hd-mensaje
        // email" for client-visible messages and plain "hd-mensaje" for internal notes.
        BeginWriteAttribute("class", " class=\"", 17316, "\"", 17362, 2);
        WriteAttributeValue("", 17324, "hd-mensaje", 17324, 10, true);
        WriteAttributeValue(" ", 17334, m.Interno ? "" : "email", 17335, 27, false);
        EndWriteAttribute();

        WriteLiteral(">\n                    <div class=\"hd-mensaje-head\">\n                        <span><i");

        // Composes the icon class from three parts, for example "bi bi-lock-fill me-1" for an
        // internal note.
        BeginWriteAttribute("class", " class=\"", 17447, "\"", 17508, 3);
        WriteAttributeValue("", 17455, "bi", 17455, 2, true);
        WriteAttributeValue(" ", 17457, m.Interno ? "bi-lock-fill" : "bi-envelope", 17458, 45, false);
        WriteAttributeValue(" ", 17503, "me-1", 17504, 5, true);
        EndWriteAttribute();

        // The icon colour follows the same Interno test: amber for notes, blue for emails.
        BeginWriteAttribute("style", " style=\"", 17509, "\"", 17559, 2);
        WriteAttributeValue("", 17517, "color:", 17517, 6, true);
        WriteAttributeValue("", 17523, m.Interno ? "#d97706" : "#3b82f6", 17523, 36, false);
        EndWriteAttribute();

        WriteLiteral("></i><strong>");

        Write(m.Remitente);

        WriteLiteral("</strong></span>\n                        <small class=\"text-muted\">");

        // Same culture-dependent format as the header timestamp, so both sort visually the same
        // way.
        Write(m.FechaCreacion.ToString("dd/M/yyyy, h:mm:ss tt"));

        WriteLiteral("</small>\n                    </div>\n                    <div style=\"white-space:pre-wrap;color:#334155\">");

        // The message body keeps its line breaks through pre-wrap, and Write encodes it.
        Write(m.Cuerpo);

        WriteLiteral("</div>\n                </div>\n");

            }
        }

        WriteLiteral("    </div>\n\n");

        // Groups attachments, links, CSAT, classification, level and technical context in a
        // details element that starts collapsed. Most of its lists are filled by the script after
        // load.
        WriteLiteral(@"    <details class=""mt-3"">
        <summary class=""small text-muted"" style=""cursor:pointer"">Más opciones (clasificación, adjuntos, vínculos, CSAT, niveles, cliente, técnico)</summary>
        <div class=""row g-2 mt-2"">
            <div class=""col-md-6"">
                <div class=""hd-card mb-2"" id=""cardAdjuntos"">
                    <h6 class=""hd-card-title""><i class=""bi bi-paperclip text-primary""></i>Adjuntos <small class=""text-muted ms-auto"">máx 25 MB</small></h6>
                    <ul class=""list-group list-group-flush mb-2 small"" id=""listaAdjuntos""><li class=""list-group-item text-muted small text-center"">Cargando…</li></ul>
                    <form id=""formAdjunto"" enctype=""multipart/form-data"">
                        <input type=""file"" class=""form-control form-control-sm mb-1"" id=""archivoAdjunto"" required>
                        <button type=""submit"" class=""btn btn-sm btn-primary w-100""><i class=""bi bi-upload me-1""></i>Subir</button>
                    </form>
                </div>
               ");

        // The vínculo type values RELATED, DUPLICATE, BLOCKS and PARENT are posted unchanged as
        // tipo by the Vincular handler.
        WriteLiteral(@" <div class=""hd-card mb-2"" id=""cardVinculos"">
                    <h6 class=""hd-card-title""><i class=""bi bi-link-45deg text-primary""></i>Tickets vinculados</h6>
                    <ul class=""list-group list-group-flush mb-2 small"" id=""listaVinculos""><li class=""list-group-item text-muted small text-center"">Cargando…</li></ul>
                    <div class=""input-group input-group-sm"">
                        <input type=""number"" class=""form-control"" id=""vinIdOtro"" placeholder=""#ID"" min=""1"">
                        <select class=""form-select"" id=""vinTipo"" style=""max-width:120px"">
                            <option value=""RELATED"">Relacionado</option><option value=""DUPLICATE"">Duplicado</option><option value=""BLOCKS"">Bloquea</option><option value=""PARENT"">Padre</option>
                        </select>
                        <button class=""btn btn-outline-primary"" id=""btnVincular"" type=""button""><i class=""bi bi-plus-lg""></i></button>
                    </div>
                </div>
                <div class");
        // The CSAT box holds "Cargando…" until its script replaces it with one of three states.
        WriteLiteral(@"=""hd-card mb-2"">
                    <h6 class=""hd-card-title""><i class=""bi bi-chat-heart text-primary""></i>Encuesta CSAT</h6>
                    <div id=""boxCsat""><div class=""text-muted small"">Cargando…</div></div>
                </div>
            </div>
            <div class=""col-md-6"">
                <div class=""hd-card mb-2"" id=""cardClasificacion"">
                    <h6 class=""hd-card-title""><i class=""bi bi-tags text-primary""></i>Clasificación</h6>
                    <label class=""form-label small text-muted mb-1"">Categoría</label>
                    <select class=""form-select form-select-sm mb-2"" id=""selCategoria""><option value="""">(sin categoría)</option></select>
                    <label class=""form-label small text-muted mb-1"">Tags</label>
                    <div id=""boxTags"" class=""d-flex flex-wrap gap-1 mb-2""></div>
                    <button class=""btn btn-sm btn-primary w-100"" id=""btnGuardarClasif""><i class=""bi bi-save me-1""></i>Guardar clasificación</button>
                </div>
");

        // Recomputed with the same default as the header, so the card and the dropdown agree on
        // the current level.
        int nivelActual = t.Nivel.GetValueOrDefault(1);
        WriteLiteral("                <div class=\"hd-card mb-2\">\n                    <h6 class=\"hd-card-title\"><i class=\"bi bi-bar-chart-steps text-primary\"></i>Nivel de atención</h6>\n                    <p class=\"small text-muted mb-2\">Nivel actual: <strong>N");
        Write(nivelActual);
        WriteLiteral("</strong> ");
        // Appends "(máximo)" only at level 4, the top of the 1–4 range used by both loops.
        Write(nivelActual == 4 ? "(máximo)" : "");
        WriteLiteral("</p>\n                    <div class=\"btn-group btn-group-sm w-100\" role=\"group\">\n");

        // Highlights the current level with btn-primary and outlines the others. For an open
        // ticket at level 3, N3 is primary and N1, N2 and N4 are outlined. The current level's
        // button stays clickable and would post the same level again.
        for (int nv = 1; nv <= 4; nv++)
        {
            var nivelClass = nv == nivelActual ? "btn-primary" : "btn-outline-secondary";

        WriteLiteral("                            <button type=\"button\"");

        BeginWriteAttribute("class", " class=\"", 21718, "\"", 21744, 3);
        WriteAttributeValue("", 21726, "btn", 21726, 3, true);
        WriteAttributeValue(" ", 21729, nivelClass, 21730, 4, false);
        WriteAttributeValue(" ", 21734, "btn-nivel", 21735, 10, true);
        EndWriteAttribute();

        WriteLiteral(" data-nivel=\"");

        Write(nv);

        WriteLiteral("\" ");

        // Writes a bare disabled attribute on every level button of a terminal ticket, so none of
        // the four can be clicked.
        Write(cerrado ? "disabled" : "");

        WriteLiteral(">N");

        Write(nv);

        WriteLiteral("</button>\n");

        }

        WriteLiteral("                    </div>\n                </div>\n");

        // The technical-context card appears only when at least one of product, zone or remote
        // link is non-empty. Each row inside is then tested on its own, so the card never shows an
        // empty row.
        if (!string.IsNullOrEmpty(t.Producto) || !string.IsNullOrEmpty(t.Zona) || !string.IsNullOrEmpty(t.LinkSoporteRemoto))
        {

        WriteLiteral("                    <div class=\"hd-card mb-2\">\n                        <h6 class=\"hd-card-title\"><i class=\"bi bi-info-circle text-primary\"></i>Contexto técnico</h6>\n                        <dl class=\"row mb-0 small\">\n");

        if (!string.IsNullOrEmpty(t.Producto))
        {

        WriteLiteral(" <dt class=\"col-sm-4\">Producto</dt><dd class=\"col-sm-8\">");

        Write(t.Producto);

        WriteLiteral("</dd> ");

        }

        if (!string.IsNullOrEmpty(t.Zona))
        {

        WriteLiteral(" <dt class=\"col-sm-4\">Zona</dt><dd class=\"col-sm-8\">");

        Write(t.Zona);

        WriteLiteral("</dd> ");

        }

        // The remote-support link opens in a new tab, and rel="noopener" keeps the opened page
        // from reaching this window through window.opener.
        if (!string.IsNullOrEmpty(t.LinkSoporteRemoto))
        {

        WriteLiteral(@"                                <dt class=""col-sm-4"">Soporte remoto</dt>
                                <dd class=""col-sm-8""><a");

        BeginWriteAttribute("href", " href=\"", 22761, "\"", 22788, 1);
        // The href value passes through HrefSeguro first, so a link that fails its checks renders
        // as "#" while the row itself still appears.
        WriteAttributeValue("", 22768, HrefSeguro(t.LinkSoporteRemoto), 22768, 20, false);
        EndWriteAttribute();

        WriteLiteral(" target=\"_blank\" rel=\"noopener\"><i class=\"bi bi-display me-1\"></i>Conectar</a></dd>\n");

        }

        WriteLiteral("                        </dl>\n                    </div>\n");

        }

        WriteLiteral("            </div>\n        </div>\n    </details>\n\n    <!-- ═══ Plantillas y caja de respuesta (oculta hasta click \"Responder\") ═══ -->\n");

        // The reply box is rendered only for open tickets and starts hidden. Both the Responder
        // button and IA sugiere reveal it. The script checks for its elements before using them,
        // because on terminal tickets they are absent.
        if (!cerrado)
        {

        WriteLiteral("        <div id=\"boxResponder\" class=\"hd-card mt-3\" style=\"display:none\">\n            <div class=\"d-flex gap-2 mb-2\">\n                <select class=\"form-select form-select-sm\" id=\"selPlantilla\" style=\"max-width:280px\">\n                    <option value=\"\">— Insertar plantilla —</option>\n                </select>\n                <button class=\"btn btn-outline-secondary btn-sm\" id=\"btnInsertarPlantilla\" type=\"button\"><i class=\"bi bi-clipboard-plus\"></i> Pegar</button>\n            </div>\n            <textarea id=\"nuevoMensaje\" class=\"form-control mb-2\" rows=\"3\" placeholder=\"Escribe una respuesta…\"></textarea>\n            <div class=\"d-flex justify-content-between align-items-center\">\n                <div class=\"form-check\">\n                    <input class=\"form-check-input\" type=\"checkbox\" id=\"msgInterno\">\n                    <label class=\"form-check-label small text-muted\" for=\"msgInterno\">Nota interna (no visible para el cliente)</label>\n                </div>\n                <button class=\"btn btn-primary btn-sm\" id=\"btnEnviarMensaje\"><i class=\"bi bi-send me-1\"></i>Enviar</button>\n            </div>\n        </div>\n");

        }

        WriteLiteral(@"
    <!-- ═══ Footer fijo estilo modal (Cerrar / Responder) ═══ -->
    <div class=""hd-footer-modal"">
        <button type=""button"" class=""btn btn-outline-secondary px-4"" id=""btnCerrarVista"">Cerrar</button>
");

        // Without the Responder button, a terminal ticket's footer offers only Cerrar.
        if (!cerrado)
        {

        WriteLiteral("            <button type=\"button\" class=\"btn btn-primary px-4\" id=\"btnAbrirResponder\">Responder</button>\n");

        }

        WriteLiteral("    </div>\n</div>\n\n");

        // The whole script runs inside one immediately invoked function, so its helpers and state
        // stay out of the global scope. The one exception is window.__allTags.
        DefineSection("Scripts", async() => {
            WriteLiteral(@"
<script>
(function () {
    var idTicket = ");

            // The numeric id is written unquoted, so idTicket is a JavaScript number. That lets
            // the merge and link handlers compare it with === against parseInt results.
            Write(t.IdTicket);

            // Sends the reply only when the trimmed text is non-empty, posting {cuerpo, interno}.
            // On success it reloads the page so the server-side conversation shows the new
            // message. On failure it alerts and re-enables the button; while the request runs the
            // button stays disabled, which blocks double sends.
            WriteLiteral(@";

    // ─── Enviar mensaje ──────────────────────────────────────────
    var btnMsg = document.getElementById('btnEnviarMensaje');
    if (btnMsg) {
        btnMsg.addEventListener('click', async function () {
            var cuerpo = document.getElementById('nuevoMensaje').value.trim();
            if (!cuerpo) return;
            var interno = document.getElementById('msgInterno').checked;
            this.disabled = true;
            try {
                var r = await fetch('/Crm/HelpDesk/api/ticket/' + idTicket + '/mensaje', {
                    method: 'POST',
                    headers: { 'Content-Type': 'application/json' },
                    body: JSON.stringify({ cuerpo, interno })
                });
                var d = await r.json();
                if (!d.ok) throw new Error(d.error || 'Error');
                location.reload();
            } catch (e) {
                alert('Error al enviar: ' + e.message);
                this.disabled = false;
            }
        });
    }

   ");

            // Fetches the client's policy and licenses in parallel with Promise.all, so a failure
            // of either request jumps to the catch and shows one error line. The card is shown
            // only when there is a policy or at least one license; otherwise it stays hidden.
            WriteLiteral(@" // ─── Póliza + Licencias del cliente ──────────────────────────
    (async function () {
        var card = document.getElementById('cardPolizaLic');
        var body = document.getElementById('bodyPolizaLic');
        try {
            var [pr, lr] = await Promise.all([
                fetch('/Crm/HelpDesk/api/ticket/' + idTicket + '/poliza').then(r => r.json()),
                fetch('/Crm/HelpDesk/api/ticket/' + idTicket + '/licencias-cliente').then(r => r.json())
            ]);
            var poliza = pr.ok ? pr.poliza : null;
            var licencias = lr.ok ? lr.rows : [];

            // Si no hay póliza NI licencias, ocultamos la card entera (no es relevante).
            if (!poliza && licencias.length === 0) {
                card.style.display = 'none';
                return;
            }
            card.style.display = '';

            var html = '';
            // ─── Barra horizontal de póliza (estilo original) ─
            if (poliza) {
                var diasV = poliza.diasParaVencer");
            // Remaining hours are total minus consumed: 20 total and 7.5 consumed print "12.5h
            // restantes / 20h totales", and a null total omits that span. The expiry colour is red
            // below 0 days, amber below 30 and green otherwise, so 45 is green, 10 amber and -3
            // red. An undefined diasParaVencer fails both comparisons and shows green.
            WriteLiteral(@";
                var horasRest = (poliza.horasTotales != null) ? (poliza.horasTotales - poliza.horasConsumidas) : null;
                var vencFmt = poliza.fechaVencimiento ? new Date(poliza.fechaVencimiento).toLocaleDateString('es-MX') : '—';
                html += '<div class=""hd-poliza-bar"">';
                html += '  <i class=""bi bi-shield-check"" style=""font-size:1.25rem;color:#059669""></i>';
                html += '  <strong>Póliza ' + escTxt(poliza.nivelSoporte || poliza.tipoPoliza) + '</strong>';
                if (poliza.nombre) html += ' — ' + escTxt(poliza.nombre);
                if (horasRest != null) {
                    html += '  <span class=""ms-2""><strong>' + horasRest + 'h</strong> restantes / ' + poliza.horasTotales + 'h totales</span>';
                }
                html += '  <span class=""ms-auto small ' + (diasV < 0 ? 'text-danger' : (diasV < 30 ? 'text-warning' : 'text-success')) + '"">vence ' + vencFmt + '</span>';
                html += '</div>';
            } else {
      ");
            // Counts VIGENTE licenses as active and accepts both PORVENCER and POR_VENCER as
            // expiring. Rows VIGENTE, VIGENTE, POR_VENCER and VENCIDA give a header of 4 with "2
            // activas" and "1 por vencer". The expiring badge is omitted when its count is 0.
            WriteLiteral(@"          html += '<div class=""alert alert-warning py-2 small"">Cliente sin póliza activa.</div>';
            }
            // ─── Card de licencias (estilo original) ─
            if (licencias.length) {
                var activas = licencias.filter(l => l.estatus === 'VIGENTE').length;
                var porVencer = licencias.filter(l => l.estatus === 'PORVENCER' || l.estatus === 'POR_VENCER').length;
                html += '<div class=""hd-card"">';
                html += '  <div class=""d-flex justify-content-between align-items-center mb-2"">';
                html += '    <h6 class=""hd-card-title mb-0""><i class=""bi bi-key text-primary""></i>Licencias del cliente (' + licencias.length + ')</h6>';
                html += '    <div>';
                html += '      <span class=""badge bg-success"">' + activas + ' activas</span>';
                if (porVencer > 0) html += ' <span class=""badge bg-warning text-dark"">' + porVencer + ' por vencer</span>';
                html += '    </div>';
                html");
            // Each license row repeats the status test to pick its badge colour, and shows "s/v"
            // when there is no expiry date. escTxt is declared further down, but function
            // declarations are hoisted inside the enclosing function, so it is already callable
            // here.
            WriteLiteral(@" += '  </div>';
                licencias.forEach(function (l) {
                    var color = l.estatus === 'VIGENTE' ? 'success' : ((l.estatus === 'PORVENCER' || l.estatus === 'POR_VENCER') ? 'warning text-dark' : 'secondary');
                    var vencInfo = l.fechaVencimiento ? new Date(l.fechaVencimiento).toLocaleDateString('es-MX') : 's/v';
                    html += '<div class=""d-flex justify-content-between align-items-start border-top pt-2 mt-2"">';
                    html += '  <div>';
                    html += '    <strong>' + escTxt(l.producto) + '</strong>';
                    html += '    <span class=""badge bg-light text-dark border ms-1 small"">Adquirida con nosotros</span>';
                    html += '    <div class=""small text-muted"">' + escTxt(l.numeroSerie || '') + (l.tipoLicencia ? ' · ' + escTxt(l.tipoLicencia) : '') + (l.usuarios ? ' · ' + l.usuarios + ' usuarios' : '') + '</div>';
                    html += '  </div>';
                    html += '  <div class=""text-end"">';
");
            // The HTML is built as one string and assigned to innerHTML once at the end, so a
            // partially built card is never shown. fmtHMS clamps negatives to 0 and zero-pads each
            // part, so 3725 seconds becomes "01:02:05".
            WriteLiteral(@"                    html += '    <span class=""badge bg-' + color + '"">' + escTxt(l.estatus) + '</span>';
                    html += '    <div class=""small text-muted"">' + vencInfo + '</div>';
                    html += '  </div>';
                    html += '</div>';
                });
                html += '</div>';
            }
            body.innerHTML = html;
        } catch (e) {
            body.innerHTML = '<small class=""text-danger"">Error: ' + escTxt(e.message) + '</small>';
        }
    })();

    // ─── Tiempo tracking ─────────────────────────────────────────
    var tipoMap = {};
    function fmtHMS(totalSecs) {
        if (totalSecs < 0) totalSecs = 0;
        var h = Math.floor(totalSecs / 3600);
        var m = Math.floor((totalSecs % 3600) / 60);
        var s = totalSecs % 60;
        return [h, m, s].map(v => String(v).padStart(2, '0')).join(':');
    }
    function fmtMin(min) {
        if (min < 60) return min + ' min';
        var h = Math.floor(min / 60), m = min % 60;
        r");
            // fmtMin prints 45 as "45 min", 125 as "2h 5min" and 120 as "2h". startTicker clears
            // any earlier interval, so only one ticker runs at a time. Each tick recomputes the
            // elapsed time from the stored start rather than counting ticks, so delayed timers do
            // not drift. The ticker stops itself if the display element disappears.
            WriteLiteral(@"eturn h + 'h' + (m > 0 ? ' ' + m + 'min' : '');
    }
    var cronoInicioUtc = null;
    var cronoInterval = null;

    function startTicker(inicioUtc) {
        cronoInicioUtc = new Date(inicioUtc);
        if (cronoInterval) clearInterval(cronoInterval);
        cronoInterval = setInterval(() => {
            var el = document.getElementById('cronometroDisplay');
            if (!el) { clearInterval(cronoInterval); cronoInterval = null; return; }
            var s = Math.floor((Date.now() - cronoInicioUtc.getTime()) / 1000);
            el.textContent = fmtHMS(s);
        }, 1000);
    }
    function stopTicker() {
        if (cronoInterval) { clearInterval(cronoInterval); cronoInterval = null; }
        cronoInicioUtc = null;
        var disp = document.getElementById('cronometroDisplay');
        if (disp) disp.textContent = '00:00:00';
        var est = document.getElementById('cronometroEstado');
        if (est) est.textContent = 'Sin cronómetro activo';
    }

    async function cargarTipos() {
      ");
            // Fills the activity select and tipoMap, keyed by codigo, which later supplies icons,
            // colours and names to the time history. Any failure is swallowed, leaving an empty
            // select. setText, setHTML and toggle all do nothing when their id is not on the page.
            WriteLiteral(@"  try {
            var r = await fetch('/Crm/HelpDesk/api/tiempo/tipos');
            var d = await r.json();
            if (!d.ok) return;
            var sel = document.getElementById('selTipoTiempo');
            sel.innerHTML = d.rows.map(t => { tipoMap[t.codigo] = t; return `<option value=""${escTxt(t.codigo)}"">${escTxt(t.nombre)}</option>`; }).join('');
        } catch {}
    }

    function setText(id, txt) { var el = document.getElementById(id); if (el) el.textContent = txt; }
    function setHTML(id, html) { var el = document.getElementById(id); if (el) el.innerHTML = html; }
    function toggle(id, addCls, rmCls) {
        var el = document.getElementById(id); if (!el) return;
        if (addCls) el.classList.add(addCls);
        if (rmCls) el.classList.remove(rmCls);
    }

    async function cargarTiempo() {
        var ul = document.getElementById('listaTiempo');
        try {
            var r = await fetch('/Crm/HelpDesk/api/ticket/' + idTicket + '/tiempo');
            var d = await r.json();
       ");
            // Shows total and billable minutes through fmtMin, defaulting each to 0, and lists at
            // most the first 10 logs as returned. A running entry is labelled as running instead
            // of with its minutes. An activity code missing from tipoMap falls back to a clock
            // icon in slate.
            WriteLiteral(@"     if (!d.ok) { if (ul) ul.innerHTML = '<li class=""list-group-item text-danger small"">Error</li>'; return; }
            var total = (d.total || {});
            setText('badgeTotalMin', fmtMin(total.minutosTotal || 0));
            setText('badgeFacturable', fmtMin(total.minutosFacturables || 0));
            if (ul) {
                if (!d.logs || !d.logs.length) {
                    ul.innerHTML = '<li class=""list-group-item text-muted text-center small"">Sin registros</li>';
                } else {
                    ul.innerHTML = d.logs.slice(0, 10).map(l => {
                        var ti = tipoMap[l.tipoActividad] || {};
                        var ico = ti.icono || 'bi-clock';
                        var color = ti.color || '#64748b';
                        var label = l.enCurso ? '⏱ corriendo' : fmtMin(l.minutosCalculados);
                        return `
                        <li class=""list-group-item d-flex justify-content-between align-items-center px-0 py-2"">
                         ");
            // The first log with enCurso set is taken as the open stopwatch. Start and stop
            // buttons are swapped by toggling d-none rather than by rebuilding them.
            WriteLiteral(@"   <div>
                                <i class=""bi ${escTxt(ico)}"" style=""color:${escTxt(color)}""></i>
                                <strong>${label}</strong>
                                ${l.descripcion ? '<div class=""small text-muted"">' + escTxt(l.descripcion) + '</div>' : ''}
                            </div>
                            ${!l.esFacturable ? '<span class=""badge bg-secondary"">no fact.</span>' : ''}
                        </li>`;
                    }).join('');
                }
            }
            // Detectar cronómetro abierto del usuario
            var abierto = (d.logs || []).find(l => l.enCurso);
            var badgeEst = document.getElementById('cronometroEstadoBadge');
            if (abierto) {
                toggle('btnIniciarTiempo', 'd-none', null);
                toggle('btnDetenerTiempo', null, 'd-none');
                setText('cronometroEstado', 'Cronómetro corriendo · ' + (tipoMap[abierto.tipoActividad]?.nombre || abierto.tipoActividad));
                if (badgeEst) { b");
            // Appending "Z" makes the browser parse the server's start time as UTC, so
            // "…T14:00:00" becomes "…T14:00:00Z" instead of local time. The load sequence awaits
            // cargarTipos before cargarTiempo, so tipoMap is filled before the history looks up
            // icons and names. Starting the stopwatch posts the selected activity, then reloads
            // the time data.
            WriteLiteral(@"adgeEst.textContent = 'Corriendo'; badgeEst.className = 'badge bg-success'; }
                startTicker(abierto.inicioUtc + 'Z');  // forzar UTC
            } else {
                toggle('btnIniciarTiempo', null, 'd-none');
                toggle('btnDetenerTiempo', 'd-none', null);
                if (badgeEst) { badgeEst.textContent = 'Detenido'; badgeEst.className = 'badge-nuevo'; }
                stopTicker();
            }
        } catch (e) { if (ul) ul.innerHTML = '<li class=""list-group-item text-danger small"">' + escTxt(e.message) + '</li>'; }
    }

    (async function () { await cargarTipos(); await cargarTiempo(); })();

    document.getElementById('btnIniciarTiempo').addEventListener('click', async function () {
        var tipo = document.getElementById('selTipoTiempo').value;
        this.disabled = true;
        try {
            await fetch('/Crm/HelpDesk/api/ticket/' + idTicket + '/tiempo/iniciar', {
                method: 'POST', headers: { 'Content-Type': 'application/json' },
      ");
            // Stopping posts without a body and refreshes. The manual entry parses minutes as a
            // base-10 integer, so "2.5" becomes 2 and "abc" becomes NaN. NaN, 0 and negatives are
            // all rejected with an alert before any request.
            WriteLiteral(@"          body: JSON.stringify({ tipo })
            });
            await cargarTiempo();
        } finally { this.disabled = false; }
    });
    document.getElementById('btnDetenerTiempo').addEventListener('click', async function () {
        this.disabled = true;
        try {
            await fetch('/Crm/HelpDesk/api/ticket/' + idTicket + '/tiempo/detener', { method: 'POST' });
            await cargarTiempo();
        } finally { this.disabled = false; }
    });
    document.getElementById('btnManualTiempo').addEventListener('click', async function () {
        var min = parseInt(document.getElementById('manualMinutos').value, 10);
        if (!min || min <= 0) { alert('Minutos inválidos'); return; }
        var tipo = document.getElementById('selTipoTiempo').value;
        var desc = document.getElementById('manualDesc').value.trim();
        this.disabled = true;
        try {
            var r = await fetch('/Crm/HelpDesk/api/ticket/' + idTicket + '/tiempo/manual', {
                method: 'POST', ");
            // Manual entries are always posted as billable, and the inputs are cleared only after
            // the server answers ok. fmtSize shows 512 as "512 B", 1536 as "1.5 KB" and 3145728 as
            // "3.0 MB". escTxt maps null and undefined to an empty string and replaces & < > " '
            // with entities.
            WriteLiteral(@"headers: { 'Content-Type': 'application/json' },
                body: JSON.stringify({ minutos: min, tipo, descripcion: desc, esFacturable: true })
            });
            var d = await r.json();
            if (!d.ok) throw new Error(d.error || 'Error');
            document.getElementById('manualMinutos').value = '';
            document.getElementById('manualDesc').value = '';
            await cargarTiempo();
        } catch (e) { alert('Error: ' + e.message); }
        finally { this.disabled = false; }
    });

    // ─── Adjuntos ────────────────────────────────────────────────
    function fmtSize(b) {
        if (b < 1024) return b + ' B';
        if (b < 1024 * 1024) return (b / 1024).toFixed(1) + ' KB';
        return (b / 1024 / 1024).toFixed(1) + ' MB';
    }
    function escTxt(s) { return String(s == null ? '' : s).replace(/[&<>""']/g, c => ({'&':'&amp;','<':'&lt;','>':'&gt;','""':'&quot;',""'"":'&#39;'}[c])); }

    async function cargarAdjuntos() {
        var ul = document.getElementById('l");
            // A failed response and an empty list both show "Sin adjuntos", so the two cases look
            // the same to the user. Each file name links to its download route by idAdjunto and is
            // escaped, as is the uploader.
            WriteLiteral(@"istaAdjuntos');
        try {
            var r = await fetch('/Crm/HelpDesk/api/ticket/' + idTicket + '/adjuntos');
            var d = await r.json();
            if (!d.ok || !d.rows.length) {
                ul.innerHTML = '<li class=""list-group-item text-muted small text-center"">Sin adjuntos</li>';
                return;
            }
            ul.innerHTML = d.rows.map(a => `
                <li class=""list-group-item d-flex justify-content-between align-items-center px-0 py-2"">
                    <div>
                        <a href=""/Crm/HelpDesk/adjuntos/${a.idAdjunto}/descargar"" target=""_blank"" class=""text-decoration-none"">
                            <i class=""bi bi-file-earmark me-1""></i>${escTxt(a.nombreOriginal)}
                        </a>
                        <div class=""small text-muted"">${fmtSize(a.tamanoBytes)} · ${escTxt(a.subidoPor || '')}</div>
                    </div>
                </li>`).join('');
        } catch (e) { ul.innerHTML = '<li class=""list-group-item text-dange");
            // The upload sends the file under the form field "archivo". No Content-Type header is
            // set, so the browser supplies the multipart boundary itself. On success the form is
            // reset and the list is reloaded.
            WriteLiteral(@"r small"">Error</li>'; }
    }
    cargarAdjuntos();

    var formAdj = document.getElementById('formAdjunto');
    if (formAdj) {
        formAdj.addEventListener('submit', async function (e) {
            e.preventDefault();
            var f = document.getElementById('archivoAdjunto').files[0];
            if (!f) return;
            var fd = new FormData(); fd.append('archivo', f);
            var btn = this.querySelector('button'); btn.disabled = true;
            try {
                var r = await fetch('/Crm/HelpDesk/api/ticket/' + idTicket + '/adjuntos', { method: 'POST', body: fd });
                var d = await r.json();
                if (!d.ok) throw new Error(d.error || 'Error');
                this.reset(); cargarAdjuntos();
            } catch (err) { alert('Error: ' + err.message); }
            finally { btn.disabled = false; }
        });
    }

    // ─── Vínculos ────────────────────────────────────────────────
    async function cargarVinculos() {
        var ul = document.getElementBy");
            // Lists related tickets with their type badge. Each link points to that ticket's
            // detail page.
            WriteLiteral(@"Id('listaVinculos');
        try {
            var r = await fetch('/Crm/HelpDesk/api/ticket/' + idTicket + '/vinculos');
            var d = await r.json();
            if (!d.ok || !d.rows.length) {
                ul.innerHTML = '<li class=""list-group-item text-muted small text-center"">Sin vínculos</li>';
                return;
            }
            ul.innerHTML = d.rows.map(v => `
                <li class=""list-group-item d-flex justify-content-between align-items-center px-0 py-2"">
                    <div>
                        <a href=""/Crm/HelpDesk/detalle/${v.idTicketRelacionado}");
            // The server writes the same tab query string into every related-ticket link, so
            // following a link keeps tab mode.
            Write(qsTab);
            // Remove buttons are wired after each render, because assigning innerHTML replaces the
            // old nodes and their listeners. After a confirmed DELETE the list is reloaded
            // whatever the response was.
            WriteLiteral(@""" class=""text-decoration-none"">
                            <span class=""badge bg-secondary me-1"">${escTxt(v.tipo)}</span>
                            #${v.idTicketRelacionado} ${escTxt(v.tituloRelacionado || '')}
                        </a>
                    </div>
                    <button class=""btn btn-sm btn-outline-danger"" data-id=""${v.idVinculo}"" title=""Quitar""><i class=""bi bi-x""></i></button>
                </li>`).join('');
            ul.querySelectorAll('[data-id]').forEach(b => {
                b.addEventListener('click', async function () {
                    if (!confirm('¿Quitar este vínculo?')) return;
                    await fetch('/Crm/HelpDesk/api/vinculos/' + this.dataset.id, { method: 'DELETE' });
                    cargarVinculos();
                });
            });
        } catch (e) { ul.innerHTML = '<li class=""list-group-item text-danger small"">Error</li>'; }
    }
    cargarVinculos();

    var btnVin = document.getElementById('btnVincular');
    if (btnVin) {
        b");
            // Rejects NaN, 0 and a link to the ticket itself. idTicket is a number, so === against
            // the parsed id works; pasting "42" on ticket 42 is refused.
            WriteLiteral(@"tnVin.addEventListener('click', async function () {
            var idOtro = parseInt(document.getElementById('vinIdOtro').value, 10);
            var tipo = document.getElementById('vinTipo').value;
            if (!idOtro || idOtro === idTicket) { alert('ID inválido'); return; }
            this.disabled = true;
            try {
                var r = await fetch('/Crm/HelpDesk/api/ticket/' + idTicket + '/vinculos', {
                    method: 'POST',
                    headers: { 'Content-Type': 'application/json' },
                    body: JSON.stringify({ idTicketOtro: idOtro, tipo })
                });
                var d = await r.json();
                if (!d.ok) throw new Error(d.error || 'Error');
                document.getElementById('vinIdOtro').value = '';
                cargarVinculos();
            } catch (e) { alert('Error: ' + e.message); }
            finally { this.disabled = false; }
        });
    }

    // ─── CSAT: estado actual + botón generar invitación ───────────
   ");
            // CSAT has three states. If an invitation was answered, it shows stars and the score.
            // If one was sent but not answered, it shows the survey URL. If there is none, it
            // offers a generate button. A score of 3 draws three filled stars followed by two
            // muted ones.
            WriteLiteral(@" (async function () {
        var box = document.getElementById('boxCsat');
        if (!box) return;
        try {
            var r = await fetch('/Crm/HelpDesk/api/ticket/' + idTicket + '/csat');
            var d = await r.json();
            if (!d.ok) { box.innerHTML = '<small class=""text-muted"">No disponible</small>'; return; }
            var inv = d.invitacion;
            if (inv && inv.fechaRespuesta) {
                var stars = '';
                for (var i = 1; i <= 5; i++) stars += '<i class=""bi bi-star' + (i <= inv.calificacion ? '-fill text-warning' : ' text-muted') + '""></i> ';
                box.innerHTML = '<div class=""mb-2"">' + stars + ' <strong>' + inv.calificacion + '/5</strong></div>' +
                    (inv.comentario ? '<blockquote class=""small text-muted mb-0"" style=""border-left:3px solid #2563eb;padding-left:8px"">' + (inv.comentario.replace(/[<>""']/g, c => ({'<':'&lt;','>':'&gt;','""':'&quot;',""'"":'&#39;'}[c]))) + '</blockquote>' : '<small class=""text-muted"">Sin comentario</sm");
            // The survey URL is built from the current origin plus the invitation's hashUnico. The
            // copy button writes the read-only input's value to the clipboard and swaps its icon
            // to a check mark.
            WriteLiteral(@"all>');
            } else if (inv) {
                var url = window.location.origin + '/Crm/Csat/' + inv.hashUnico;
                box.innerHTML = '<div class=""alert alert-info py-2 small mb-2"">Encuesta enviada · esperando respuesta del cliente</div>' +
                    '<div class=""input-group input-group-sm""><input type=""text"" class=""form-control"" readonly value=""' + escTxt(url) + '""><button class=""btn btn-outline-secondary"" type=""button"" onclick=""navigator.clipboard.writeText(this.previousElementSibling.value);this.innerHTML=\'<i class=bi bi-check></i>\'""><i class=""bi bi-clipboard""></i></button></div>';
            } else {
                box.innerHTML = '<p class=""small text-muted mb-2"">Sin encuesta. Genera el link al cierre del ticket.</p>' +
                    '<button class=""btn btn-sm btn-outline-primary w-100"" id=""btnGenCsat""><i class=""bi bi-send-plus me-1""></i>Generar encuesta</button>';
                document.getElementById('btnGenCsat').addEventListener('click', async function () {
            ");
            // Generating an invitation reloads the page so the box re-renders in its "sent" state.
            // Templates are loaded only when the reply box exists, since the select lives inside
            // it.
            WriteLiteral(@"        this.disabled = true;
                    try {
                        var rg = await fetch('/Crm/HelpDesk/api/ticket/' + idTicket + '/csat/invitar', { method: 'POST' });
                        var dg = await rg.json();
                        if (!dg.ok) throw new Error(dg.error || 'Error');
                        location.reload();
                    } catch (e) { alert('Error: ' + e.message); this.disabled = false; }
                });
            }
        } catch (e) { box.innerHTML = '<small class=""text-danger"">Error: ' + escTxt(e.message) + '</small>'; }
    })();

    // ─── Cargar plantillas en dropdown ────────────────────────────
    (async function () {
        var sel = document.getElementById('selPlantilla');
        if (!sel) return;
        try {
            var r = await fetch('/Crm/HelpDesk/api/plantillas');
            var d = await r.json();
            if (!d.ok) return;
            d.rows.forEach(p => {
                var opt = document.createElement('option');
                opt.");
            // Each template option's value holds the full template body, and its label is prefixed
            // with the category in brackets when there is one. Pegar appends the selected body
            // after a blank line when the textarea already has text, and otherwise inserts it
            // alone.
            WriteLiteral(@"value = p.cuerpo;
                opt.textContent = (p.categoria ? '[' + p.categoria + '] ' : '') + p.nombre;
                sel.appendChild(opt);
            });
        } catch {}
    })();

    var btnPlantilla = document.getElementById('btnInsertarPlantilla');
    if (btnPlantilla) {
        btnPlantilla.addEventListener('click', function () {
            var val = document.getElementById('selPlantilla').value;
            if (!val) return;
            var ta = document.getElementById('nuevoMensaje');
            ta.value = (ta.value ? ta.value + '\n\n' : '') + val;
            ta.focus();
        });
    }

    // ─── Cargar categorías + tags + clasificación actual ──────────
    (async function () {
        try {
            // Categorías
            var rc = await fetch('/Crm/HelpDesk/api/categorias');
            var dc = await rc.json();
            var selC = document.getElementById('selCategoria');
            if (dc.ok) {
                dc.rows.forEach(c => {
                    var opt = docume");
            // Categories, tags and the current classification are fetched one after another. The
            // stored category is selected only after its options exist. Tags are kept on
            // window.__allTags, and the ticket's tag ids go into a Set for the checked state.
            WriteLiteral(@"nt.createElement('option');
                    opt.value = c.idCategoria;
                    opt.textContent = c.rutaCompleta || c.nombre;
                    selC.appendChild(opt);
                });
            }
            // Tags disponibles
            var rt = await fetch('/Crm/HelpDesk/api/tags');
            var dt = await rt.json();
            var boxTags = document.getElementById('boxTags');
            window.__allTags = dt.ok ? dt.rows : [];
            // Clasificación actual del ticket
            var rcur = await fetch('/Crm/HelpDesk/api/ticket/' + idTicket + '/clasificacion');
            var dcur = await rcur.json();
            var selectedTagIds = new Set();
            if (dcur.ok) {
                if (dcur.clasificacion.idCategoria) selC.value = dcur.clasificacion.idCategoria;
                (dcur.clasificacion.tags || []).forEach(t => selectedTagIds.add(t.idTag));
            }
            // Render checkbox-style chips de tags
            boxTags.innerHTML = window.__allTags.map(");
            // Each chip's label carries data-id, which the save handler reads back. Selected ids
            // come from the Set, so they must match the type the tag list returns. Any failure
            // here is only logged to the console.
            WriteLiteral(@"t => `
                <label class=""badge text-white"" style=""background:${escTxt(t.color)};cursor:pointer;padding:6px 10px;font-weight:500"" data-id=""${escTxt(t.idTag)}"">
                    <input type=""checkbox"" class=""form-check-input me-1"" ${selectedTagIds.has(t.idTag) ? 'checked' : ''} style=""vertical-align:-2px""> ${escTxt(t.nombre)}
                </label>`).join('');
        } catch (e) { console.error(e); }
    })();

    var btnGuardar = document.getElementById('btnGuardarClasif');
    if (btnGuardar) {
        btnGuardar.addEventListener('click', async function () {
            var idCategoria = document.getElementById('selCategoria').value || null;
            var idsTags = Array.from(document.querySelectorAll('#boxTags input:checked'))
                .map(cb => parseInt(cb.closest('label').dataset.id, 10))
                .filter(x => !isNaN(x));
            this.disabled = true;
            try {
                var r = await fetch('/Crm/HelpDesk/api/ticket/' + idTicket + '/clasificacion', {
                    method");
            // On save, an empty category becomes null, and the checked tags are read from their
            // labels' data-id. Ids that parse to NaN are dropped. After a successful save the
            // button shows "Guardado" for 1.5 seconds, then returns to its label and is enabled
            // again.
            WriteLiteral(@": 'POST',
                    headers: { 'Content-Type': 'application/json' },
                    body: JSON.stringify({ idCategoria: idCategoria ? parseInt(idCategoria, 10) : null, idsTags })
                });
                var d = await r.json();
                if (!d.ok) throw new Error(d.error || 'Error');
                this.innerHTML = '<i class=""bi bi-check-circle me-1""></i>Guardado';
                setTimeout(() => { this.innerHTML = '<i class=""bi bi-save me-1""></i>Guardar clasificación'; this.disabled = false; }, 1500);
            } catch (e) { alert('Error: ' + e.message); this.disabled = false; }
        });
    }

    // ─── Cambiar nivel manualmente (botones grandes del card + dropdown del header) ─
    document.querySelectorAll('.btn-nivel, .btn-cambiar-nivel').forEach(b => {
        b.addEventListener('click', async function () {
            var nivel = parseInt(this.dataset.nivel, 10);
            if (!confirm('¿Cambiar nivel del ticket a N' + nivel + '?')) return;
            this.di");
            // One handler serves the card's level buttons and the header dropdown items, posting
            // the data-nivel value after a confirm. Success reloads the page so badges and the
            // disabled state are rendered again by the server.
            WriteLiteral(@"sabled = true;
            try {
                var r = await fetch('/Crm/HelpDesk/api/ticket/' + idTicket + '/nivel', {
                    method: 'POST',
                    headers: { 'Content-Type': 'application/json' },
                    body: JSON.stringify({ nivel })
                });
                var d = await r.json();
                if (!d.ok) throw new Error(d.error || 'Error');
                location.reload();
            } catch (e) {
                alert('Error: ' + e.message);
                this.disabled = false;
            }
        });
    });

    // ─── Cambiar estado ──────────────────────────────────────────
    document.querySelectorAll('.btn-estado').forEach(b => {
        b.addEventListener('click', async function () {
            var estado = this.dataset.estado;
            if (!confirm('¿Cambiar estado del ticket a ""' + estado + '""?')) return;
            this.disabled = true;
            try {
                var r = await fetch('/Crm/HelpDesk/api/ticket/' + idTicke");
            // State changes post the button's data-estado value, for example EN_ESPERA_CLIENTE
            // from the pause pill, and reload on success. Cerrar uses the same iframe and
            // TabManager test as the header link to close the tab; outside a tab it goes back in
            // history.
            WriteLiteral(@"t + '/estado', {
                    method: 'POST',
                    headers: { 'Content-Type': 'application/json' },
                    body: JSON.stringify({ estado })
                });
                var d = await r.json();
                if (!d.ok) throw new Error(d.error || 'Error');
                location.reload();
            } catch (e) {
                alert('Error al cambiar estado: ' + e.message);
                this.disabled = false;
            }
        });
    });

    // ─── Cerrar la vista (footer) — cierra el tab si está en TabManager ─
    var btnCerrar = document.getElementById('btnCerrarVista');
    if (btnCerrar) {
        btnCerrar.addEventListener('click', function () {
            if (window.self !== window.top && window.parent && window.parent.TabManager && window.frameElement) {
                window.parent.TabManager.closeTab(window.frameElement.id.replace(/^iframe-/, ''));
            } else {
                window.history.back();
            }
        });
    }

  ");
            // Opening the summary modal hides any earlier error. A new bootstrap.Modal is created
            // on each click, and the confirm handler later finds it with getInstance.
            WriteLiteral(@"  // ─── Enviar resumen al cliente (con modal de destinatario) ──
    var btnRes = document.getElementById('btnEnviarResumen');
    if (btnRes) {
        btnRes.addEventListener('click', function () {
            document.getElementById('resError').classList.add('d-none');
            new bootstrap.Modal(document.getElementById('modalEnviarResumen')).show();
        });
    }
    var btnConfirmRes = document.getElementById('btnConfirmarResumen');
    if (btnConfirmRes) {
        btnConfirmRes.addEventListener('click', async function () {
            var err = document.getElementById('resError'); err.classList.add('d-none');
            var dest = document.getElementById('resDestino').value.trim();
            if (!dest) { err.textContent = 'Destinatario requerido'; err.classList.remove('d-none'); return; }
            this.disabled = true;
            try {
                var r = await fetch('/Crm/HelpDesk/api/ticket/' + idTicket + '/enviar-resumen', {
                    method: 'POST', headers: { 'Content-");
            // An empty extra message is sent as null, and internal notes are included only when
            // the box is ticked. After an ok response the modal closes and the page reloads to
            // show the note the server recorded. Errors show inside the modal instead of in an
            // alert.
            WriteLiteral(@"Type': 'application/json' },
                    body: JSON.stringify({
                        destinatario: dest,
                        mensajeAdicional: document.getElementById('resMensaje').value.trim() || null,
                        incluirNotasInternas: document.getElementById('resInternas').checked
                    })
                });
                var d = await r.json();
                if (!d.ok) throw new Error(d.error || 'Error');
                bootstrap.Modal.getInstance(document.getElementById('modalEnviarResumen')).hide();
                alert('Resumen enviado a ' + dest + '. Se anotó como nota interna del ticket.');
                location.reload();
            } catch (e) { err.textContent = e.message; err.classList.remove('d-none'); }
            finally { this.disabled = false; }
        });
    }

    // ─── Merge ──
    var btnMerge = document.getElementById('btnMerge');
    if (btnMerge) {
        btnMerge.addEventListener('click', function () {
            document.getEle");
            // Opening Merge clears the target id, the reason and the error. Confirming rejects
            // NaN, 0 and the ticket's own id, then asks once more because this ticket will be
            // closed.
            WriteLiteral(@"mentById('mergeError').classList.add('d-none');
            document.getElementById('mergeIdDest').value = '';
            document.getElementById('mergeRazon').value = '';
            new bootstrap.Modal(document.getElementById('modalMerge')).show();
        });
    }
    var btnConfMerge = document.getElementById('btnConfirmarMerge');
    if (btnConfMerge) {
        btnConfMerge.addEventListener('click', async function () {
            var err = document.getElementById('mergeError'); err.classList.add('d-none');
            var dest = parseInt(document.getElementById('mergeIdDest').value, 10);
            if (!dest || dest === idTicket) { err.textContent = 'ID destino inválido'; err.classList.remove('d-none'); return; }
            if (!confirm('¿Fusionar ticket #' + idTicket + ' en #' + dest + '? Este ticket se cerrará.')) return;
            this.disabled = true;
            try {
                var r = await fetch('/Crm/HelpDesk/api/ticket/' + idTicket + '/merge', {
                    method: 'POST', h");
            // After a successful merge the browser goes to the target ticket. It adds ?istab=1
            // whenever the page is framed, using the frame test rather than qsTab. Split's opening
            // handler clears its fields and resets the priority.
            WriteLiteral(@"eaders: { 'Content-Type': 'application/json' },
                    body: JSON.stringify({ idTicketDestino: dest, razon: document.getElementById('mergeRazon').value.trim() || null })
                });
                var d = await r.json();
                if (!d.ok) throw new Error(d.error || 'Error');
                bootstrap.Modal.getInstance(document.getElementById('modalMerge')).hide();
                alert('Fusionado. Redirigiendo al destino #' + dest + '.');
                window.location.href = '/Crm/HelpDesk/detalle/' + dest + (window.self !== window.top ? '?istab=1' : '');
            } catch (e) { err.textContent = e.message; err.classList.remove('d-none'); }
            finally { this.disabled = false; }
        });
    }

    // ─── Split ──
    var btnSplit = document.getElementById('btnSplit');
    if (btnSplit) {
        btnSplit.addEventListener('click', function () {
            document.getElementById('splitError').classList.add('d-none');
            document.getElementById('splitTitu");
            // Split requires a non-empty trimmed title. An empty description is sent as null along
            // with the selected priority.
            WriteLiteral(@"lo').value = '';
            document.getElementById('splitDesc').value = '';
            document.getElementById('splitPrio').value = 'MEDIA';
            new bootstrap.Modal(document.getElementById('modalSplit')).show();
        });
    }
    var btnConfSplit = document.getElementById('btnConfirmarSplit');
    if (btnConfSplit) {
        btnConfSplit.addEventListener('click', async function () {
            var err = document.getElementById('splitError'); err.classList.add('d-none');
            var titulo = document.getElementById('splitTitulo').value.trim();
            if (!titulo) { err.textContent = 'Título requerido'; err.classList.remove('d-none'); return; }
            this.disabled = true;
            try {
                var r = await fetch('/Crm/HelpDesk/api/ticket/' + idTicket + '/split', {
                    method: 'POST', headers: { 'Content-Type': 'application/json' },
                    body: JSON.stringify({
                        tituloNuevo: titulo,
                        descripcio");
            // On success the new ticket's id is taken from idTicketNuevo for the alert, then the
            // page reloads. IA clasifica resets the body to the spinner and shows the modal before
            // the request, so the user sees progress at once.
            WriteLiteral(@"n: document.getElementById('splitDesc').value.trim() || null,
                        prioridad: document.getElementById('splitPrio').value
                    })
                });
                var d = await r.json();
                if (!d.ok) throw new Error(d.error || 'Error');
                bootstrap.Modal.getInstance(document.getElementById('modalSplit')).hide();
                alert('Ticket hijo creado: #' + d.idTicketNuevo);
                location.reload();
            } catch (e) { err.textContent = e.message; err.classList.remove('d-none'); }
            finally { this.disabled = false; }
        });
    }

    // ─── IA clasifica ──
    var btnIaC = document.getElementById('btnIaClasifica');
    if (btnIaC) {
        btnIaC.addEventListener('click', async function () {
            var body = document.getElementById('iaClasifBody');
            body.innerHTML = '<div class=""text-muted text-center py-3""><span class=""spinner-border spinner-border-sm me-2""></span>Consultando IA…</div>';
      ");
            // Renders the suggested category, priority, level, skills and reasoning, escaping the
            // text fields. An empty skills list shows "—". The result is only displayed; nothing
            // is applied to the ticket.
            WriteLiteral(@"      new bootstrap.Modal(document.getElementById('modalIaClasif')).show();
            try {
                var r = await fetch('/Crm/HelpDesk/api/ticket/' + idTicket + '/ia/clasificar', { method: 'POST' });
                var d = await r.json();
                if (!d.ok) throw new Error(d.error || 'Error');
                var c = d.clasificacion;
                body.innerHTML = `
                    <dl class=""row mb-0"">
                        <dt class=""col-sm-4"">Categoría sugerida</dt><dd class=""col-sm-8""><strong>${escTxt(c.categoria)}</strong></dd>
                        <dt class=""col-sm-4"">Prioridad</dt><dd class=""col-sm-8"">${escTxt(c.prioridad)}</dd>
                        <dt class=""col-sm-4"">Nivel sugerido</dt><dd class=""col-sm-8"">N${c.nivelSugerido}</dd>
                        <dt class=""col-sm-4"">Skills</dt><dd class=""col-sm-8"">${(c.skills || []).map(s => '<span class=""badge bg-light text-dark border me-1"">'+escTxt(s)+'</span>').join('') || '—'}</dd>
                        <dt class=""col");
            // Remembers the pill's HTML so that finally can restore it, even when the request
            // fails.
            WriteLiteral(@"-sm-4"">Razonamiento</dt><dd class=""col-sm-8 small text-muted"">${escTxt(c.razonamiento || '—')}</dd>
                    </dl>
                    <p class=""small text-muted mt-2"">Esta clasificación es <em>sugerencia</em> de la IA. Aplícala manualmente en la sección Clasificación si corresponde.</p>`;
            } catch (e) {
                body.innerHTML = '<div class=""alert alert-warning"">' + escTxt(e.message) + '</div>';
            }
        });
    }

    // ─── IA sugiere respuesta ──
    var btnIaS = document.getElementById('btnIaSugiere');
    if (btnIaS) {
        btnIaS.addEventListener('click', async function () {
            this.disabled = true;
            var oldHtml = this.innerHTML;
            this.innerHTML = '<span class=""spinner-border spinner-border-sm me-1""></span>IA pensando...';
            try {
                var r = await fetch('/Crm/HelpDesk/api/ticket/' + idTicket + '/ia/sugerir-respuesta', { method: 'POST' });
                var d = await r.json();
                if (!d.ok) ");
            // The suggestion replaces any text already in the reply textarea. It is placed only
            // when the reply box exists, which means on open tickets only. The Responder button
            // reveals the hidden box, centres it in view and focuses the textarea.
            WriteLiteral(@"throw new Error(d.error || 'Error');
                var box = document.getElementById('boxResponder');
                if (box) {
                    box.style.display = '';
                    var ta = document.getElementById('nuevoMensaje');
                    if (ta) { ta.value = d.sugerencia || ''; ta.focus(); }
                    box.scrollIntoView({behavior:'smooth', block:'center'});
                }
            } catch (e) {
                alert('IA no disponible: ' + e.message);
            } finally {
                this.disabled = false;
                this.innerHTML = oldHtml;
            }
        });
    }

    // ─── Footer: botón ""Responder"" abre la caja oculta y hace scroll ──
    var btnAbrir = document.getElementById('btnAbrirResponder');
    if (btnAbrir) {
        btnAbrir.addEventListener('click', function () {
            var box = document.getElementById('boxResponder');
            if (box) {
                box.style.display = '';
                box.scrollIntoView({behavior:'");
            // Closes the script's immediately invoked function and the script element.
            WriteLiteral("smooth\', block:\'center\'});\n                var ta = document.getElementById(\'nuevoMensaje\');\n                if (ta) ta.focus();\n            }\n        });\n    }\n})();\n</script>\n");

        }
        );
    }
    // Only absolute links whose scheme cannot run script are kept; anything else becomes "#".
    private static string HrefSeguro(string url)
    {
        // A string that does not parse as an absolute URI returns "#". The input is accepted only
        // when it carries a scheme that the next check can test.
        if (!global::System.Uri.TryCreate(url, global::System.UriKind.Absolute, out var u)) return "#";
        // Uri.Scheme is normalised to lower case, so "JavaScript:" and "VBSCRIPT:" still match the
        // lower-case names compared below.
        var s = u.Scheme;
        // When the link is accepted, the input string is returned unchanged rather than the parsed
        // Uri, so the href keeps exactly the text that was stored.
        return s == "javascript" || s == "vbscript" || s == "data" ? "#" : url;
    }
    /// <summary>
    /// The RazorInject properties are set by the page activator before ExecuteAsync runs. The
    /// default! initialisers only silence nullable warnings until then.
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
    /// Html is typed to TicketDetalle, so its expression helpers resolve members of the page's
    /// model.
    /// </summary>
    [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
    public global::Microsoft.AspNetCore.Mvc.Rendering.IHtmlHelper<EnlaceComercialPro.Modulos.Soporte.Modelos.TicketDetalle> Html { get; private set; } = default!;
}
