/*
 * Renders a customer dashboard page as HTML: it reads metrics, notices and the selected period
 * from ViewBag, works out visibility flags from the user's claims and roles, then writes each
 * block only when its flag allows it. ExecuteAsync does all the writing in document order: an
 * inline Styles section, a greeting with a month picker, metric cards, a monthly sales and
 * collections table, recommendations and notices side by side, and a top-customers list. Values
 * come from one DashboardMetrics instance and are formatted by a shared local Money function using
 * the es-MX culture. A Scripts section writes two script tags through WriteScriptTagAsync. That
 * method shares the tag-helper context field with the scope manager, so each Begin must be matched
 * by its End before the next tag starts.
 */
#pragma warning disable 1591

[assembly: global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemAttribute(typeof(AspNetCoreGeneratedDocument.Modulos_Ventas_Views_IndexCliente), @"mvc.1.0.view", @"/Modulos/Ventas/Views/IndexCliente.cshtml")]
namespace AspNetCoreGeneratedDocument
{
    using global::System;
    using global::System.Collections.Generic;
    using global::System.Globalization;
    using global::System.Linq;
    using global::System.Threading.Tasks;
    using global::Microsoft.AspNetCore.Mvc;
    using global::Microsoft.AspNetCore.Mvc.Rendering;
    using global::Microsoft.AspNetCore.Mvc.ViewFeatures;
    using global::Microsoft.AspNetCore.Razor.TagHelpers;
    using global::EnlaceComercialPro.Models;
    using global::EnlaceComercialPro.Modulos.Ventas.Servicios;

    #nullable restore
    [global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemMetadataAttribute("Identifier", "/Modulos/Ventas/Views/IndexCliente.cshtml")]
    [global::System.Runtime.CompilerServices.CreateNewOnMetadataUpdateAttribute]
    internal sealed class Modulos_Ventas_Views_IndexCliente : global::Microsoft.AspNetCore.Mvc.Razor.RazorPage<dynamic>
    #nullable disable
    {
        /// <summary>
        /// Shared, immutable src attribute for the first script tag. The leading "~/" is resolved
        /// against the application base path when the tag helpers run in WriteScriptTagAsync.
        /// </summary>
        private static readonly TagHelperAttribute __tagHelperAttribute_0 = new TagHelperAttribute("src", "~/js/EnlaceComercialPro.TagHelpers.ScriptNonceTagHelper.js", HtmlAttributeValueStyle.DoubleQuotes);
        /// <summary>
        /// Second script's src attribute. It is handed to WriteScriptTagAsync the same way as the
        /// first, with a different unique id.
        /// </summary>
        private static readonly TagHelperAttribute __tagHelperAttribute_1 = new TagHelperAttribute("src", "~/js/EnlaceComercialPro.Modulos.Ventas.Tableroclienteanalisis.js", HtmlAttributeValueStyle.DoubleQuotes);
        #pragma warning disable 0649
        /// <summary>
        /// Current tag-helper context. WriteScriptTagAsync sets it from the scope manager's Begin
        /// and restores it from End, so it is only meaningful between those two calls.
        /// </summary>
        private global::Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperExecutionContext __tagHelperExecutionContext;
        #pragma warning restore 0649
        /// <summary>
        /// Runs every tag helper added to the current execution context. One runner serves both
        /// script tags because they are written one after the other.
        /// </summary>
        private global::Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperRunner __tagHelperRunner = new global::Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperRunner();
        #pragma warning disable 0169
        private string __tagHelperStringValueBuffer;
        #pragma warning restore 0169
        private global::Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperScopeManager __backed__tagHelperScopeManager = null;
        /// <summary>
        /// Created lazily on first use and then reused. It is wired to the page's
        /// Start/EndTagHelperWritingScope, so tag-helper content is buffered apart from the main
        /// output while a tag is processed.
        /// </summary>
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
        /// <summary>
        /// These three fields hold the helper instances for the script tag being written. They are
        /// replaced on each call to WriteScriptTagAsync, so they only describe the most recent tag.
        /// </summary>
        private global::Microsoft.AspNetCore.Mvc.Razor.TagHelpers.UrlResolutionTagHelper __Microsoft_AspNetCore_Mvc_Razor_TagHelpers_UrlResolutionTagHelper;
        private global::EnlaceComercialPro.TagHelpers.ScriptNonceTagHelper __EnlaceComercialPro_TagHelpers_ScriptNonceTagHelper;
        private global::Microsoft.AspNetCore.Mvc.TagHelpers.ScriptTagHelper __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper;

        #pragma warning disable 1998
        /// <summary>
        /// Writes the entire page top to bottom. Every block is guarded by one of the can-view
        /// flags computed at the start, so a user with none of them sees only the greeting banner
        /// and the empty two-column row.
        /// </summary>
        public override async global::System.Threading.Tasks.Task ExecuteAsync()
        {
            // The shared layout renders the Styles and Scripts sections this page defines below.
            Layout = "~/Views/Shared/_Layout.cshtml";
            ViewData["Title"] = "Mi Tablero";
            // The "client" theme value is put in ViewData for anything that reads it. The
            // dark/light switch in the styles below depends only on a data-theme="light"
            // attribute.
            ViewData["Theme"] = "client";

            // If ViewBag.Metrics is missing or is not a DashboardMetrics, a fresh instance is used
            // so the code below can still read its members. With dynamic ViewBag, the "as" cast
            // yields null for a wrong type rather than throwing.
            var m = ViewBag.Metrics as DashboardMetrics ?? new DashboardMetrics();
            var avisos = ViewBag.Avisos as IEnumerable<Aviso> ?? new List<Aviso>();
            // ViewBag.Mes and ViewBag.Año are read dynamically. When either is null, the server's
            // local clock supplies the current month or year. These two values drive the period
            // label, the month picker value and the highlighted column in the monthly table.
            int iMonthDefault = ViewBag.Mes ?? DateTime.Now.Month;
            int iYearDefault  = ViewBag.Año ?? DateTime.Now.Year;
            // One es-MX culture object is shared by the Money formatter and the notice timestamps,
            // so currency symbols, separators and month abbreviations follow that culture whatever
            // the server's own culture is.
            var mx = new System.Globalization.CultureInfo("es-MX");
            // Uses the first claim of type "FirstName". Falling back to an empty string keeps the
            // Contains checks below from failing when the claim is absent; an empty value simply
            // matches neither "Cliente" nor "Administrador".
            var firstName = User.Claims.FirstOrDefault(c => c.Type == "FirstName")?.Value ?? "";

            // A user counts as a client if the FirstName claim contains "Cliente" (case-sensitive
            // ordinal match) or if they are in either the "Cliente" or "Clientes" role.
            var isClient = firstName.Contains("Cliente") || User.IsInRole("Cliente") || User.IsInRole("Clientes");
            // Each block flag is true for clients and for users whose FirstName claim contains
            // "Administrador". Because they are separate variables, any one block's rule can be
            // changed alone, and every later if-test reads them by name.
            var canViewVentas   = isClient || firstName.Contains("Administrador");
            var canViewCobranza = isClient || firstName.Contains("Administrador");
            var canViewVencido  = isClient || firstName.Contains("Administrador");
            var canViewCredito  = isClient || firstName.Contains("Administrador");
            var canViewAvisos   = isClient || firstName.Contains("Administrador");

            // The greeting name prefers the FirstName claim, then the identity's name, then an
            // empty string. With no claim and no identity name, the greeting reads "¡Hola,  👋 !".
            var clientDisplayName = User.Claims.FirstOrDefault(c => c.Type == "FirstName")?.Value ?? User.Identity?.Name ?? "";
            // The Count check is needed because Max throws on an empty sequence; with no customers
            // topMax is 0. For amounts 500, 250 and 100, topMax is 500, and it becomes the shared
            // scale for every progress bar in the top-customers list.
            decimal topMax = m.TopClientesUnified.Count > 0 ? m.TopClientesUnified.Max(p => p.MontoFactura) : 0m;

            // "C0" gives a currency string with no decimals, using the culture's symbol and
            // grouping. For example, 1234567.89 is rounded to "$1,234,568". Every amount on the
            // page goes through this, so display precision can be changed in one place.
            string Money(decimal v) => v.ToString("C0", mx);

            WriteLiteral("\r\n");
            // Defines the "Styles" section as one block of CSS. Dark mode comes from the :root
            // custom properties, and any element with data-theme="light" overrides them for its
            // subtree. Markup below uses these class names directly, such as card-metric, val-mes,
            // chart-bar-current, rec-card--, badge-alerta and aging-track, so renaming a class
            // here means changing the matching literal or written value in ExecuteAsync.
            DefineSection("Styles", async() => {
                WriteLiteral(@"
    <style>
        /* ═══════════════════════════════════════════════════════════════════
           VARIABLES — Dark Mode (default)
        ═══════════════════════════════════════════════════════════════════ */
        :root {
            --bg-card:        linear-gradient(145deg, rgba(255,255,255,.04), rgba(255,255,255,.02));
            --border-card:    rgba(255,255,255,.08);
            --shadow-card:    0 4px 24px rgba(0,0,0,.35);
            --text-muted:     #94a3b8;
            --text-soft:      #cbd5e1;
            --text-heading:   rgba(255,255,255,.9);
            --divider:        rgba(255,255,255,.06);
            --accent:         #c9184a;
            --accent-alt:     #6b0f2a;
            --accent-text:    #ff6b8a;
            --accent-soft:    rgba(201,24,74,.15);
            --accent-border:  rgba(201,24,74,.3);
            --track-bg:       rgba(255,255,255,.08);
            --praise-bg:      rgba(16,185,129,.12);
            --praise-border:  rgba(16,185,129,.25);
            --praise-icon-bg: rgba(16,185,129,.2);
            --greet-bg:       linear-gradient(135deg,#c9184a,#6b0f2a);
            --feature-icon-bg:linear-gradient(135deg,rgba(99,102,241,.15),rgba(6,182,212,.1));
        }
        .tableclient-root {
            font-family: 'Inter', 'Segoe UI', system-ui, -apple-system, sans-serif;
            -webkit-font-smoothing: antialiased;
        }
        /* ═══════════════════════════════════════════════════════════════════
           LIGHT MODE overrides — activated by [data-theme=""light""]
        ═══════════════════════════════════════════════════════════════════ */
        [data-theme=""light""] {
            --bg-card:        linear-gradient(145deg, rgba(255,255,255,.9), rgba(248,250,252,.95));
            --border-card:    rgba(15,23,42,.08);
            --shadow-card:    0 4px 24px rgba(15,23,42,.06);
            --text-muted:     #64748b;
            --text-soft:      #475569;
            --text-heading:   #0f172a;
            --divider:        rgba(15,23,42,.05);
            --accent-soft:    rgba(192,57,43,.08);
            --accent-border:  rgba(192,57,43,.2);
            --track-bg:       rgba(15,23,42,.06);
            --praise-bg:      rgba(16,185,129,.1);
            --praise-border:  rgba(16,185,129,.2);
            --praise-icon-bg: rgba(16,185,129,.15);
            --greet-bg:       linear-gradient(135deg,#be185d,#68100b);
            --feature-icon-bg:linear-gradient(135deg,rgba(99,102,241,.1),rgba(6,182,212,.08));
        }
        [data-theme=""light""] .card {
            background: var(--bg-card) !important;
            border-color: var(--border-card) !important;
            box-shadow: var(--shadow-card) !important;
        }
        /* ── Animaciones ─────────────────────────────────────────── */
        @keyframes fadeInUp { from { opacity:0; transform:translateY(18px); } to { opacity:1; transform:translateY(0); } }
        @keyframes countUp  { from { opacity:0; transform:scale(.8); }       to { opacity:1; transform:scale(1);   } }
        @keyframes shimmer  { 0%{background-position:-200% 0} 100%{background-position:200% 0} }
        @keyframes slideInLeft{ from{opacity:0;transform:translateX(-18px)} to{opacity:1;transform:translateX(0)} }
        .anim-1{animation:fadeInUp .5s cubic-bezier(.22,1,.36,1) .05s both}
        .anim-2{animation:fadeInUp .5s cubic-bezier(.22,1,.36,1) .15s both}
        .anim-3{animation:fadeInUp .5s cubic-bezier(.22,1,.36,1) .25s both}
        .anim-4{animation:fadeInUp .5s cubic-bezier(.22,1,.36,1) .35s both}
        .anim-5{animation:fadeInUp .5s cubic-bezier(.22,1,.36,1) .45s both}
        .num-anim{animation:countUp .7s cubic-bezier(.34,1.56,.64,1) .3s both}
        /* ── Cards ───────────────────────────────────────────────── */
        .card { background:var(--bg-card); border:1px solid var(--border-card); border-radius:20px; box-shadow:var(--shadow-card); }
        .card-metric { transition:transform .3s cubic-bezier(.22,1,.36,1),box-shadow .3s ease; position:relative; overflow:hidden; }
        .card-metric::before { content:''; position:absolute; inset:0; border-radius:20px; background:linear-gradient(135deg,rgba(255,255,255,.06) 0%,transparent 60%); pointer-events:none; }
        .card-metric:hover { transform:translateY(-4px); box-shadow:0 20px 50px rgba(0,0,0,.25); }
        .card-metric::after { content:''; position:absolute; bottom:0; left:0; right:0; height:3px; border-radius:0 0 20px 20px; opacity:0; transition:opacity .3s ease; }
        .card-metric:hover::after { opacity:1; }
        .card-total   ::after { background:linear-gradient(90deg,#c9184a,#ff6b8a); box-shadow:0 0 14px rgba(240,119,89,.5); }
        .card-cobranza::after { background:linear-gradient(90deg,#0B5FAD,#33A6D6); box-shadow:0 0 14px rgba(11,95,173,.5); }
        .card-vencido ::after { background:linear-gradient(90deg,#ef4444,#f97316); box-shadow:0 0 14px rgba(239,68,68,.5); }
        .card-credito ::after { background:linear-gradient(90deg,#10b981,#34d399); box-shadow:0 0 14px rgba(16,185,129,.5); }
        /* ── Metric value container ──────────────────────────────── */
        .val-wrap { display:flex; flex-wrap:wrap; align-items:baseline; gap:3px; min-height:38px; }
        .val-mes  { font-size:18px !important; font-weight:900; color:var(--text-heading) !important; transition:color .2s; letter-spacing:-.01em; line-height:1.1; }
        .card-metric:hover .val-mes { color:#fff !important; }
        .val-sep  { font-size:12px; color:var(--text-muted); opacity:.5; margin:0 3px; font-weight:400; }
        .val-año  { font-size:14px; font-weight:700; color:var(--text-muted) !important; transition:color .2s; }
        .card-total    .card-metric:hover .val-año { color:var(--accent) !important; }
        .card-cobranza .card-metric:hover .val-año { color:var(--accent) !important; }
        /* ── Metric icon container ───────────────────────────────── */
        .metric-icon-wrap { width:36px; height:36px; border-radius:10px; display:flex; align-items:center; justify-content:center; flex-shrink:0; }
        .aging-track { background:var(--track-bg); border-radius:99px; height:6px; overflow:hidden; position:relative; }
        .aging-bar   { border-radius:99px; height:100%; transition:width .9s cubic-bezier(.22,1,.36,1); }
        .aging-bar::after { content:''; position:absolute; inset:0; background:linear-gradient(90deg,transparent 0%,rgba(255,255,255,.35) 50%,transparent 100%); background-size:200% 100%; animation:shimmer 2s ease-in-out .5s infinite; }
        /* ── Chart area ──────────────────────────────────────────── */
        .chart-area { display:flex; align-items:flex-end; gap:12px; height:140px; padding:0 4px; }
        .chart-bar-group { display:flex; flex-direction:column; align-items:center; gap:6px; flex:1; height:100%; justify-content:flex-end; }
        .chart-bar-single { width:36px; min-height:4px; border-radius:6px 6px 3px 3px; background:linear-gradient(180deg,var(--accent),var(--accent-alt)); box-shadow:0 0 12px rgba(201,24,74,.3); transition:height .8s cubic-bezier(.22,1,.36,1),box-shadow .3s ease; position:relative; cursor:pointer; }
        .chart-bar-single:hover { box-shadow:0 0 20px rgba(201,24,74,.5); }
        .chart-bar-pair { display:flex; gap:3px; align-items:flex-end; }
        .chart-bar-solid { width:14px; min-height:4px; border-radius:4px 4px 2px 2px; background:linear-gradient(180deg,var(--accent),var(--accent-alt)); box-shadow:0 0 10px rgba(201,24,74,.25); transition:height .8s cubic-bezier(.22,1,.36,1); position:relative; cursor:pointer; }
        .chart-bar-dim { width:14px; min-height:4px; border-radius:4px 4px 2px 2px; background:rgba(148,163,184,.25); transition:height .8s cubic-bezier(.22,1,.36,1); }
        [data-theme=""light""] .chart-bar-dim { background:rgba(148,163,184,.3); }
        .chart-bar-solid:hover { box-shadow:0 0 18px rgba(107,15,42,.4); }
        .chart-bar-current { box-shadow:0 0 18px rgba(201,24,74,.5) !important; }
        .chart-bar-tooltip { position:absolute; bottom:calc(100% + 5px); left:50%; transform:translateX(-50%) translateY(4px); background:var(--bg-card); border:1px solid var(--border-card); border-radius:8px; padding:4px 10px; white-space:nowrap; z-index:20; opacity:0; transition:opacity .18s; pointer-events:none; box-shadow:0 8px 24px rgba(0,0,0,.4); font-size:11px; font-weight:700; color:var(--text-heading); }
        .chart-bar-single:hover .chart-bar-tooltip, .chart-bar-solid:hover .chart-bar-tooltip { opacity:1; }
        .chart-legend { display:flex; flex-wrap:wrap; gap:10px 16px; justify-content:flex-end; margin-top:14px; }
        .chart-legend-item { display:inline-flex; align-items:center; gap:6px; font-size:11px; font-weight:600; letter-spacing:.01em; color:var(--text-muted); }
        .chart-legend-swatch { width:10px; height:10px; border-radius:3px; flex-shrink:0; }
        .chart-label { font-size:10px; font-weight:700; color:var(--text-muted); text-align:center; line-height:1.2; }
        /* ── Greeting ────────────────────────────────────────────── */
        .greeting-banner { background:var(--greet-bg); border-radius:20px; padding:24px 28px; position:relative; overflow:hidden; color:#fff !important; box-shadow:0 8px 32px rgba(201,24,74,.3); }
        .greeting-banner::before { content:''; position:absolute; right:-20px; top:-30px; width:180px; height:180px; border-radius:50%; background:rgba(255,255,255,.08); }
        .greeting-banner::after  { content:''; position:absolute; right:60px; bottom:-50px; width:120px; height:120px; border-radius:50%; background:rgba(255,255,255,.05); }
        /* ── Feature / alert icon ────────────────────────────────── */
        .feature-icon-wrap { width:40px; height:40px; border-radius:12px; display:flex; align-items:center; justify-content:center; flex-shrink:0; background:var(--feature-icon-bg); }
        /* ── Praise alert variants ───────────────────────────────── */
        .praise-alert { background:var(--praise-bg) !important; border:1px solid var(--praise-border) !important; }
        .praise-icon-wrap { width:30px; height:30px; border-radius:9px; display:flex; align-items:center; justify-content:center; background:var(--praise-icon-bg); flex-shrink:0; }
        /* ── Section label ───────────────────────────────────────── */
        .section-label { font-size:11px; font-weight:800; text-transform:uppercase; letter-spacing:.12em; color:var(--text-muted); margin-bottom:18px; display:flex; align-items:center; gap:8px; }
        .section-label::after { content:''; flex:1; height:1px; background:linear-gradient(90deg,var(--border-card),transparent); }
        /* ── Bottom accent line ──────────────────────────────────── */
        .card-accent-line::after { content:''; position:absolute; bottom:0; left:0; right:0; height:3px; border-radius:0 0 20px 20px; }
        /* ── Aviso priority badges ───────────────────────────────── */
        .badge-alerta    { display:inline-flex; align-items:center; gap:4px; padding:2px 8px; border-radius:99px; font-size:9px; font-weight:800; letter-spacing:.06em; background:rgba(239,68,68,.15); color:#ef4444; text-transform:uppercase; }
        .badge-importante{ display:inline-flex; align-items:center; gap:4px; padding:2px 8px; border-radius:99px; font-size:9px; font-weight:800; letter-spacing:.06em; background:rgba(249,115,22,.15); color:#f97316; text-transform:uppercase; }
        .aviso-divider  { height:1px; background:var(--divider); }
        /* ── Top-clients card ────────────────────────────────────── */
        .card-top {
            background: linear-gradient(145deg, rgba(255,255,255,.04), rgba(255,255,255,.02)) !important;
            overflow: hidden; position: relative;
            transition: transform .3s cubic-bezier(.22,1,.36,1), box-shadow .3s ease;
        }
        .card-top::before {
            content: ''; position: absolute; inset: 0; border-radius: 20px;
            background: linear-gradient(135deg, rgba(245,158,11,.06) 0%, transparent 60%);
            pointer-events: none; transition: opacity .3s;
        }
        .card-top:hover { transform: translateY(-4px); box-shadow: 0 20px 50px rgba(0,0,0,.25); }
        .card-top::after {
            content: ''; position: absolute; bottom: 0; left: 0; right: 0; height: 3px;
            border-radius: 0 0 20px 20px;
            background: linear-gradient(90deg, #f59e0b, #fcd34d);
            opacity: 0; transition: opacity .3s ease;
            box-shadow: 0 0 14px rgba(245,158,11,.5);
        }
        .card-top:hover::after { opacity: 1; }
        .period-select {
            background: var(--bg-card) !important;
            border: 1px solid var(--border-card) !important;
            color: var(--text-heading) !important;
            font-size: 12px !important;
            border-radius: 8px !important;
        }
        /* ── Tag pills ───────────────────────────────────────────── */
        .tag { padding: 2px 8px; border-radius: 6px; font-size: 9px; font-weight: 800; letter-spacing: .06em; text-transform: uppercase; white-space: nowrap; }
        .tag-danger  { background: rgba(239,68,68,.18);  color: #ef4444; }
        .tag-warn    { background: rgba(245,158,11,.18); color: #f59e0b; }
        .tag-info    { background: rgba(99,102,241,.18); color: #6366f1; }
        .tag-success { background: rgba(16,185,129,.18); color: #10b981; }
        /* ── Semáforo de crédito ─────────────────────────────────── */
        .semaforo-wrap {
            display: flex; align-items: center; gap: 18px;
            background: var(--bg-card);
            border: 1px solid var(--border-card);
            border-radius: 20px; padding: 16px 22px; position: relative; overflow: hidden;
            flex-wrap: wrap;
        }
        .semaforo-bar { position: absolute; left: 0; top: 0; width: 5px; bottom: 0; border-radius: 20px 0 0 20px; transition: background .4s ease; }
        .semaforo-dot { width: 12px; height: 12px; border-radius: 50%; flex-shrink: 0; transition: background .4s ease, box-shadow .4s ease; }
        .semaforo-chip {
            display: inline-flex; align-items: center; gap: 6px;
            padding: 7px 13px 7px 10px; border-radius: 999px;
            background: var(--divider);
            border: 1px solid var(--divider);
            font-size: 11px; font-weight: 700; color: var(--text-soft);
            letter-spacing: .01em;
            transition: color .3s ease, background .3s ease, border-color .3s ease;
        }
        .semaforo-chip .dot {
            width: 9px; height: 9px; border-radius: 50%; background: #22c55e;
            box-shadow: 0 0 8px rgba(34,197,94,.6);
        }
        .semaforo-chip.is-reviewing {
            color: #f59e0b;
            background: rgba(245,158,11,.12);
            border-color: rgba(245,158,11,.35);
        }
        .semaforo-chip.is-reviewing .dot {
            background: #f59e0b;
            box-shadow: 0 0 10px rgba(245,158,11,.6);
            animation: pulse 1.4s ease-in-out infinite;
        }
        .semaforo-chip.is-attention {
            color: #ef4444;
            background: rgba(239,68,68,.12);
            border-color: rgba(239,68,68,.35);
        }
        .semaforo-chip.is-attention .dot {
            background: #ef4444;
            box-shadow: 0 0 10px rgba(239,68,68,.7);
        }
        @keyframes pulse {
            0%,100% { opacity: .55; } 50% { opacity: 1; }
        }
        [data-theme=""light""] .semaforo-wrap { background: #fff; border-color: #eceff3; }
        [data-theme=""light""] .semaforo-chip { background: #f5f7fa; border-color: #e3e7ee; color: #4b5563; }
        [data-theme=""light""] .semaforo-chip.is-reviewing { background: #fff7ed; border-color: #fed7aa; color: #92400e; }
        [data-theme=""light""] .semaforo-chip.is-reviewing .dot { background: #f59e0b; }
        [data-theme=""light""] .semaforo-chip.is-attention { background: #fef2f2; border-color: #fecaca; color: #b91c1c; }
        [data-theme=""light""] .semaforo-chip.is-attention .dot { background: #ef4444; }
        /* ── Recommendations panel ───────────────────────────────── */
        .rec-card {
            background: #1a0a10;
            border: 1px solid rgba(201,24,74,.35);
            border-radius: 20px; padding: 20px 24px;
            position: relative; overflow: hidden;
            transition: transform .3s cubic-bezier(.22,1,.36,1), box-shadow .3s ease;
            height: 100%;
        }
        .rec-card:hover { transform: translateY(-4px); box-shadow: 0 20px 50px rgba(0,0,0,.35), 0 0 0 1px rgba(201,24,74,.5) inset; border-color: rgba(201,24,74,.55); }
        .rec-card::before {
            content: ''; position: absolute; inset: 0; border-radius: 20px;
            background:
                radial-gradient(ellipse at 85% 15%, rgba(201,24,74,.14) 0%, transparent 52%),
                radial-gradient(ellipse at 10% 95%, rgba(216,180,95,.08) 0%, transparent 55%),
                linear-gradient(135deg, rgba(255,255,255,.035) 0%, transparent 50%);
            pointer-events: none;
        }
        .rec-card::after {
            content: ''; position: absolute; left: 0; top: 12px; bottom: 12px; width: 3px;
            border-radius: 0 4px 4px 0;
            background: linear-gradient(180deg, #c9184a, #6b0f2a);
            box-shadow: 0 0 12px rgba(201,24,74,.6);
        }
        .rec-card--encargada::after {
            background: linear-gradient(180deg, #d8b45f, #a8843a);
            box-shadow: 0 0 12px rgba(216,180,95,.55);
        }
        .rec-card__tag {
            position: absolute; top: 14px; right: 14px;
            display: inline-flex; align-items: center; gap: 6px;
            padding: 4px 10px; border-radius: 999px;
            background: rgba(216,180,95,.12);
            border: 1px solid rgba(216,180,95,.4);
            color: #d8b45f;
            font-size: 9px; font-weight: 800; letter-spacing: .14em; text-transform: uppercase;
            animation: pulse 2s ease-in-out infinite;
        }
        @keyframes pulse {
            0%,100% { box-shadow: 0 0 0 0 rgba(216,180,95,.45); }
            50%     { box-shadow: 0 0 0 8px rgba(216,180,95,0); }
        }
        [data-theme=""light""] .rec-card {
            background: #fff;
            border-color: rgba(201,24,74,.18);
        }
        [data-theme=""light""] .rec-card::before {
            background:
                radial-gradient(ellipse at 85% 15%, rgba(201,24,74,.14) 0%, transparent 50%),
                radial-gradient(ellipse at 10% 95%, rgba(184,137,46,.12) 0%, transparent 55%),
                linear-gradient(135deg, rgba(15,23,42,.02) 0%, transparent 50%);
        }
        [data-theme=""light""] .rec-card:hover { border-color: rgba(201,24,74,.45); }
        [data-theme=""light""] .rec-card__tag { background: rgba(184,137,46,.14); border-color: rgba(184,137,46,.45); color: #8a6a1f; }
        .rec-icon-wrap { width: 38px; height: 38px; border-radius: 11px; display: flex; align-items: center; justify-content: center; flex-shrink: 0; position: relative; z-index: 1; }
        .rec-title { font-size: 13px; font-weight: 800; color: var(--text-heading); margin: 0; line-height: 1.4; transition: color .3s ease; position: relative; z-index: 1; }
        .rec-text  { font-size: 12px; color: var(--text-muted); margin: 6px 0 0; line-height: 1.6; transition: color .3s ease; position: relative; z-index: 1; }
        /* ── Responsive breakpoint: grid of 2 → 1 column stacks
           right following Enlace theme conventions */
        .dashboard-row-2 { display: grid; grid-template-columns: 1fr 1fr; gap: 1.5rem; }
        @media (max-width: 48rem) {
            .dashboard-row-2 { grid-template-columns: minmax(0, 1fr); gap: 1rem; }
        }
        /* ── Utilities ──────────────────── */
        .tc-text-soft  { color: var(--text-soft)  !important; }
        .tc-text-muted { color: var(--text-muted) !important; }
    </style>
");
            }
            );
            // Opens the root wrapper that the closing "</div>" written near the end of
            // ExecuteAsync closes. Every conditional block in between must leave its own tags
            // balanced.
            WriteLiteral(@"
<div class=""tableclient-root"" id=""mi-tablero-wrapper"">
    <div class=""greeting-banner anim-1 mb-4"">
        <div class=""position-relative"" style=""z-index:1;"">
            <div class=""d-flex align-items-start justify-content-between flex-wrap gap-3"">
                <div>
                    <div style=""font-size:11px;font-weight:700;letter-spacing:.1em;text-transform:uppercase;opacity:.75;margin-bottom:6px;"">
                        Mi Tablero &middot; Período ");
            // The label prints the year and month as plain integers, so month 3 shows as "/ 3"
            // with no padding. This differs from the zero-padded value given to the month input
            // further on.
            Write(iYearDefault);
            WriteLiteral(" / ");
            Write(iMonthDefault);
            WriteLiteral(@"
                    </div>
                    <h2 style=""font-size:26px;font-weight:900;margin:0 0 4px;letter-spacing:-.02em;line-height:1.1;"">
                        ¡Hola, ");
            // Write HTML-encodes the name, so markup characters in the claim value appear as text
            // rather than being parsed.
            Write(clientDisplayName);
            WriteLiteral(@" 👋 !
                    </h2>
                    <p style=""font-size:13px;opacity:.8;margin:0;max-width:480px;line-height:1.5;"">
                        Aquí tienes tu resumen de actividad.
                    </p>
                </div>
                <input type=""month"" id=""periodoTablero"" class=""form-control form-control-sm period-select"" style=""width:auto;""");
            WriteLiteral(" value=\"");
            // An input of type month needs a "yyyy-MM" value. The D2 format pads month 3 to "03",
            // giving a value like "<year>-03"; without the padding the browser would treat the
            // value as invalid and show the field empty.
            Write($"{iYearDefault}-{iMonthDefault:D2}");
            WriteLiteral(@""" />
            </div>
        </div>
    </div>
");
            // The whole "Indicadores" heading and row are written only if at least one metric card
            // will appear, so no empty row or stray label is left behind.
            if (canViewVentas | canViewCobranza | canViewVencido | canViewCredito)
            {
                WriteLiteral(@"
    <div class=""section-label anim-1"">Indicadores</div>
    <div class=""row g-3 mb-4"">
");
                // The sales card shows the month total and the year total side by side, separated
                // by a slash, both formatted by Money.
                if (canViewVentas)
                {
                    WriteLiteral(@"
        <div class=""col-md-6 anim-2"">
            <div class=""card card-metric card-accent-line p-4 h-100"" style=""--card-accent:linear-gradient(90deg,#c9184a,#ff6b8a);border-color:rgba(201,24,74,.15);background:linear-gradient(145deg,rgba(201,24,74,.04),rgba(107,15,42,.04));"">
                <div class=""d-flex align-items-center gap-2 mb-3"">
                    <div class=""metric-icon-wrap"" style=""background:linear-gradient(135deg,rgba(201,24,74,.2),rgba(107,15,42,.15));"">
                        <i class=""ti ti-file-invoice"" style=""font-size:16px;color:var(--accent);""></i>
                    </div>
                    <div>
                        <div style=""font-size:11px;font-weight:800;text-transform:uppercase;letter-spacing:.1em;color:var(--accent);line-height:1;"">Ventas</div>
                        <div style=""font-size:9px;color:var(--text-muted);margin-top:2px;letter-spacing:.04em;"">MES / AÑO</div>
                    </div>
                </div>
                <div class=""val-wrap num-anim"">
                    <span class=""val-mes"">");
                    Write(Money(m.VentasMes));
                    WriteLiteral(@"</span>
                    <span class=""val-sep"">/</span>
                    <span class=""val-año"">");
                    Write(Money(m.VentasAño));
                    WriteLiteral(@"</span>
                </div>
            </div>
        </div>
");
                }
                // Same month/year layout as the sales card, reading CobranzaMes and CobranzaAño.
                if (canViewCobranza)
                {
                    WriteLiteral(@"
        <div class=""col-md-6 anim-2"">
            <div class=""card card-metric card-accent-line p-4 h-100"" style=""--card-accent:linear-gradient(90deg,#0B5FAD,#33A6D6);border-color:rgba(11,95,173,.15);background:linear-gradient(145deg,rgba(11,95,173,.04),rgba(51,166,214,.04));"">
                <div class=""d-flex align-items-center gap-2 mb-3"">
                    <div class=""metric-icon-wrap"" style=""background:linear-gradient(135deg,rgba(11,95,173,.2),rgba(51,166,214,.15));"">
                        <i class=""ti ti-wallet"" style=""font-size:16px;color:var(--accent-alt);""></i>
                    </div>
                    <div>
                        <div style=""font-size:11px;font-weight:800;text-transform:uppercase;letter-spacing:.1em;color:var(--accent-alt);line-height:1;"">Cobranza</div>
                        <div style=""font-size:9px;color:var(--text-muted);margin-top:2px;letter-spacing:.04em;"">MES / AÑO</div>
                    </div>
                </div>
                <div class=""val-wrap num-anim"">
                    <span class=""val-mes"">");
                    Write(Money(m.CobranzaMes));
                    WriteLiteral(@"</span>
                    <span class=""val-sep"">/</span>
                    <span class=""val-año"">");
                    Write(Money(m.CobranzaAño));
                    WriteLiteral(@"</span>
                </div>
            </div>
        </div>
");
                }
                // A single figure with no year split. It is labelled as the current period.
                if (canViewVencido)
                {
                    WriteLiteral(@"
        <div class=""col-md-6 anim-3"">
            <div class=""card card-metric card-accent-line p-4 h-100"" style=""--card-accent:linear-gradient(90deg,#ef4444,#f97316);border-color:rgba(239,68,68,.15);background:linear-gradient(145deg,rgba(239,68,68,.04),rgba(249,115,22,.04));"">
                <div class=""d-flex align-items-center gap-2 mb-3"">
                    <div class=""metric-icon-wrap"" style=""background:linear-gradient(135deg,rgba(239,68,68,.2),rgba(249,115,22,.15));"">
                        <i class=""ti ti-alert-triangle"" style=""font-size:16px;color:#ef4444;""></i>
                    </div>
                    <div>
                        <div style=""font-size:11px;font-weight:800;text-transform:uppercase;letter-spacing:.1em;color:#ef4444;line-height:1;"">Saldo Vencido Facturas</div>
                        <div style=""font-size:9px;color:var(--text-muted);margin-top:2px;letter-spacing:.04em;"">PERIODO ACTUAL</div>
                    </div>
                </div>
                <div");
                    WriteLiteral(" class=\"val-wrap num-anim ");
                    // Adds the text-danger class only when the overdue invoice balance is strictly
                    // positive. A zero or negative balance leaves an extra trailing space in the
                    // class list, which is harmless.
                    Write(m.SaldoVencidoFacturas > 0 ? "text-danger" : "");
                    WriteLiteral(@""" style=""font-size:26px;font-weight:900;letter-spacing:-.02em;line-height:1;"">");
                    Write(Money(m.SaldoVencidoFacturas));
                    WriteLiteral(@"</div>
            </div>
        </div>
");
                }
                // The credit card shows SaldoTotalCR as its main figure, with SaldoVigenteCR and
                // SaldoVencidoCR underneath. Those two amounts are read separately from the
                // metrics and are not summed here.
                if (canViewCredito)
                {
                    WriteLiteral(@"
        <div class=""col-md-6 anim-4"">
            <div class=""card card-metric card-credito card-accent-line p-4 h-100"" style=""--card-accent:linear-gradient(90deg,#10b981,#34d399);background:linear-gradient(145deg,rgba(16,185,129,.04),rgba(34,197,94,.04));"">
                <div class=""d-flex align-items-center gap-2 mb-3"">
                    <div class=""metric-icon-wrap"" style=""background:linear-gradient(135deg,rgba(16,185,129,.2),rgba(34,197,94,.15));"">
                        <i class=""ti ti-currency-dollar"" style=""font-size:16px;color:#10b981;""></i>
                    </div>
                    <div>
                        <div style=""font-size:11px;font-weight:800;text-transform:uppercase;letter-spacing:.1em;color:#10b981;line-height:1;"">Saldo Total Créditos</div>
                        <div style=""font-size:9px;color:var(--text-muted);margin-top:2px;letter-spacing:.04em;"">DISPONIBLE</div>
                    </div>
                </div>
                <div class=""val-wrap num-anim"">
                    <span class=""val-mes"">");
                    Write(Money(m.SaldoTotalCR));
                    WriteLiteral(@"</span>
                </div>
                <div style=""display:flex;justify-content:space-between;margin-top:10px;font-size:11px;font-weight:700;"">
                    <span style=""color:#10b981;"">Vigente: ");
                    Write(Money(m.SaldoVigenteCR));
                    WriteLiteral(@"</span>
                    <span");
                    WriteLiteral(" class=\"val-wrap num-anim ");
                    // Same rule as the invoice card: the overdue credit amount turns red only when
                    // it is greater than zero.
                    Write(m.SaldoVencidoCR > 0 ? "text-danger" : "");
                    WriteLiteral("\">Vencido: ");
                    Write(Money(m.SaldoVencidoCR));
                    WriteLiteral(@"</span>
                </div>
            </div>
        </div>
");
                }
                // Closes the metrics row, which was opened only inside this if-block.
                WriteLiteral("    </div>\r\n");
            }
            WriteLiteral("\r\n");
            // The monthly table is written when sales or collections are visible. Its header
            // always lists every month in AcumuladoMensual, even if only one of the two data rows
            // is allowed.
            if (canViewVentas | canViewCobranza)
            {
                WriteLiteral(@"
    <div class=""section-label anim-3"">Análisis</div>
    <div class=""card card-accent-line p-4 mb-4 anim-4"" style=""--card-accent:linear-gradient(90deg,#0B5FAD,#33A6D6);"">
        <div class=""d-flex align-items-center gap-2 mb-3"">
            <div class=""metric-icon-wrap"" style=""background:linear-gradient(135deg,rgba(201,24,74,.15),rgba(107,15,42,.1));"">
                <i class=""ti ti-chart-line"" style=""font-size:16px;color:var(--accent);""></i>
            </div>
            <div style=""font-size:12px;font-weight:800;text-transform:uppercase;letter-spacing:.1em;color:var(--text-heading);"">Ventas &amp; Cobranzas ");
                Write(iYearDefault);
                WriteLiteral(@"</div>
        </div>
        <div class=""table-responsive"">
            <table class=""table table-sm mb-0"">
                <caption class=""visually-hidden"">Ventas y cobranza ");
                Write(iYearDefault);
                WriteLiteral(@"</caption>
                <thead>
                    <tr>
                        <th></th>");
                // The header and both data rows loop over the same AcumuladoMensual sequence in
                // the same order, so each cell lines up under its month name. Reordering or
                // filtering one loop but not the others would shift the columns.
                foreach (var bar in m.AcumuladoMensual)
                {
                    WriteLiteral("\r\n                        <th");
                    WriteLiteral(" class=\"mes-col ");
                    // A column gets chart-bar-current when its Mes equals the selected month. If
                    // no entry matches, for example when the sequence lacks that month, no column
                    // is highlighted.
                    Write(bar.Mes == iMonthDefault ? "chart-bar-current" : "");
                    WriteLiteral("\">");
                    Write(bar.NombreMes);
                    WriteLiteral("</th>");
                }
                WriteLiteral(@"
                    </tr>
                </thead>
                <tbody>");
                // The sales row gets its own visibility check inside the table, so a user allowed
                // only collections sees just the header and the collections row.
                if (canViewVentas)
                {
                    WriteLiteral("\r\n                    <tr>\r\n                        <th>Ventas</th>");
                    foreach (var bar in m.AcumuladoMensual)
                    {
                        WriteLiteral("\r\n                        <td");
                        WriteLiteral(" class=\"mes-col ");
                        Write(bar.Mes == iMonthDefault ? "chart-bar-current" : "");
                        WriteLiteral("\">");
                        Write(Money(bar.Ventas));
                        WriteLiteral("</td>");
                    }
                    WriteLiteral("\r\n                    </tr>");
                }
                // The collections row mirrors the sales row, using Cobranza for each month with
                // the same current-month class.
                if (canViewCobranza)
                {
                    WriteLiteral("\r\n                    <tr>\r\n                        <th>Cobranza</th>");
                    foreach (var bar in m.AcumuladoMensual)
                    {
                        WriteLiteral("\r\n                        <td");
                        WriteLiteral(" class=\"mes-col ");
                        Write(bar.Mes == iMonthDefault ? "chart-bar-current" : "");
                        WriteLiteral("\">");
                        Write(Money(bar.Cobranza));
                        WriteLiteral("</td>");
                    }
                    WriteLiteral("\r\n                    </tr>");
                }
                WriteLiteral(@"
                </tbody>
            </table>
        </div>
    </div>
");
            }
            // Opens the two-column grid. It is written whatever the flags are, so its closing tag
            // further down is always written too, and each of its two cards may or may not fill a
            // column.
            WriteLiteral("\r\n    <div class=\"dashboard-row-2 mb-4\">\r\n");
            // The recommendations card appears if any metric flag is set. The flags are passed on
            // to TableroClienteAnalisis.Generate, so it receives exactly the permissions this page
            // computed.
            if (canViewVentas | canViewCobranza | canViewVencido | canViewCredito)
            {
                WriteLiteral(@"
        <div class=""card card-accent-line p-4 h-100"" style=""--card-accent:linear-gradient(90deg,#c9184a,#6b0f2a);"">
            <div class=""d-flex align-items-center gap-2 mb-3"">
                <div class=""metric-icon-wrap"" style=""background:linear-gradient(135deg,rgba(107,15,42,.15),rgba(201,24,74,.1));"">
                    <i class=""ti ti-sparkles"" style=""font-size:16px;color:var(--accent-alt);""></i>
                </div>
                <div style=""font-size:12px;font-weight:800;text-transform:uppercase;letter-spacing:.1em;color:var(--text-heading);"">Recomendaciones</div>
            </div>
            <div style=""display:flex;flex-direction:column;gap:10px;"">
");
                // Each item from Generate supplies Tono, Icono, Titulo and Texto. Tono is appended
                // to "rec-card--" to pick a style variant such as rec-card--encargada, and Icono
                // is added after "ti " as an icon class. Both end up inside class attributes, so
                // they are expected to be single class-name tokens.
                foreach (var r in TableroClienteAnalisis.Recomendaciones(m, canViewVentas, canViewCobranza, canViewVencido, canViewCredito))
                {
                    WriteLiteral("                <div");
                    WriteLiteral(" class=\"rec-card anim-5 rec-card--");
                    Write(r.Tono);
                    WriteLiteral(@""">
                    <div style=""display:flex;align-items:flex-start;gap:12px;"">
                        <div class=""rec-icon-wrap"" style=""padding:0;background:transparent;"">
                            <i");
                    WriteLiteral(" class=\"ti ");
                    Write(r.Icono);
                    WriteLiteral(@" fs-5""></i>
                        </div>
                        <div style=""flex:1;min-width:0;"">
                            <p class=""rec-title"">");
                    Write(r.Titulo);
                    WriteLiteral("</p>\r\n                            <p class=\"rec-text\">");
                    Write(r.Texto);
                    WriteLiteral(@"</p>
                        </div>
                    </div>
                </div>
");
                }
                // Closes the recommendations list and card. These two tags are written only when
                // the card was opened.
                WriteLiteral("            </div>\r\n        </div>\r\n");
            }
            // The notices card fills the grid's other column on its own flag, independent of the
            // metric flags.
            if (canViewAvisos)
            {
                WriteLiteral(@"
        <div class=""card card-accent-line p-4 h-100"" style=""--card-accent:linear-gradient(90deg,#7C3AED,#C0A062);"">
            <div class=""d-flex align-items-center gap-2 mb-3"">
                <div class=""metric-icon-wrap"" style=""background:linear-gradient(135deg,rgba(124,58,237,.15),rgba(192,160,98,.1));"">
                    <i class=""ti ti-speakerphone"" style=""font-size:16px;color:#7C3AED;""></i>
                </div>
                <div style=""font-size:12px;font-weight:800;text-transform:uppercase;letter-spacing:.1em;color:var(--text-heading);"">Avisos de Créditos y Cobranza</div>
            </div>
");
                // Any() is checked before rendering, so an empty sequence, or one that defaulted
                // because ViewBag.Avisos was missing or not an IEnumerable<Aviso>, shows a "no
                // current notices" placeholder instead of an empty list.
                if (!avisos.Any())
                {
                    WriteLiteral(@"            <div style=""text-align:center;padding:20px 0;color:var(--text-muted);"">
                <i class=""ti ti-bell-off"" style=""font-size:28px;display:block;margin-bottom:6px;opacity:.4;""></i>
                <span style=""font-size:12px;"">No hay avisos vigentes.</span>
            </div>
");
                }
                else
                {
                    WriteLiteral("            <div>\r\n");
                    // Each notice is preceded by a divider, so the first item also gets a top
                    // rule. Notices are shown in the order the sequence gives them; nothing here
                    // sorts them.
                    foreach (var a in avisos)
                    {
                        WriteLiteral(@"                <div class=""aviso-divider""></div>
                <div style=""padding:10px 0;"">
                    <div style=""display:flex;align-items:center;gap:8px;margin-bottom:4px;font-size:13px;font-weight:800;color:var(--text-heading);"">");
                        Write(a.Titulo);
                        WriteLiteral(" ");
                        // Prioridad 2 shows the red "Alerta" badge and 1 the orange badge; any
                        // other value, such as 0, shows the title with no badge at all.
                        if (a.Prioridad == 2)
                        {
                            WriteLiteral("<span class=\"badge-alerta\"><i class=\"ti ti-alert-triangle\" style=\"font-size:9px;\"></i>Alerta</span>");
                        }
                        else if (a.Prioridad == 1)
                        {
                            WriteLiteral("<span class=\"badge-importante\"><i class=\"ti ti-flag\" style=\"font-size:9px;\"></i>Important</span>");
                        }
                        WriteLiteral("\r\n                    </div>\r\n                    <div style=\"font-size:11px;color:var(--text-muted);line-height:1.5;\">");
                        Write(a.Contenido);
                        WriteLiteral("</div>\r\n                    <div style=\"font-size:10px;color:var(--text-muted);opacity:.6;margin-top:4px;\">");
                        // The timestamp uses the es-MX culture, so the MMM month abbreviation is
                        // in Spanish, with a 24-hour HH:mm time after a middle dot.
                        Write(a.FechaPublicacion.ToString("dd MMM yyyy · HH:mm", mx));
                        WriteLiteral("</div>\r\n                </div>\r\n");
                    }
                    WriteLiteral("            </div>\r\n");
                }
                WriteLiteral("        </div>\r\n");
            }
            WriteLiteral("    </div>\r\n");
            // The top-customers card depends only on the sales flag. Its "Orden" select offers
            // MesYAño and NomYCorto values, but this server code never reads them; the list is
            // written in the order TopClientesUnified already has.
            if (canViewVentas)
            {
                WriteLiteral(@"
    <div class=""section-label anim-4"">Clientes</div>
    <div class=""card card-top card-accent-line p-4 mb-4 anim-5"" style=""--card-accent:linear-gradient(90deg,#f59e0b,#fcd34d);"">
        <div class=""d-flex align-items-center justify-content-between flex-wrap gap-2 mb-3"">
            <div class=""d-flex align-items-center gap-2"">
                <div class=""metric-icon-wrap"" style=""background:linear-gradient(135deg,rgba(245,158,11,.15),rgba(252,211,77,.08));"">
                    <i class=""ti ti-crown"" style=""font-size:16px;color:#f59e0b;""></i>
                </div>
                <div style=""font-size:12px;font-weight:800;text-transform:uppercase;letter-spacing:.1em;color:var(--text-heading);"">Top 5 Clientes</div>
            </div>
            <div class=""d-flex align-items-center gap-2"">
                <span style=""font-size:10px;color:var(--text-muted);font-weight:600;letter-spacing:.04em;text-transform:uppercase;"">Orden</span>
                <select id=""topClientesOrdenInline"" class=""form-select form-select-sm period-select"" style=""width:auto;min-width:150px;font-size:11px;padding:4px 28px 4px 10px;"">
                    <option value=""MesYAño"" selected>Mes / Año</option>
                    <option value=""NomYCorto"">Nombre A→Z</option>
                </select>
            </div>
        </div>
");
                // With no customers the card shows a message instead of bars. This branch matches
                // the topMax rule above, which is 0 for an empty list.
                if (!m.TopClientesUnified.Any())
                {
                    WriteLiteral("        <p style=\"font-size:12px;color:var(--text-muted);\">Sin actividad de clientes registrada.</p>\r\n");
                }
                else
                {
                    WriteLiteral("        <div style=\"display:flex;flex-direction:column;gap:10px;\">\r\n");
                    // Each row shows the name and amount, then a progress bar scaled against the
                    // largest amount in the list, so the top customer's bar is always full.
                    foreach (var c in m.TopClientesUnified)
                    {
                        WriteLiteral(@"            <div class=""top-client-row"">
                <div style=""display:flex;align-items:center;justify-content:space-between;font-size:11px;color:var(--text-muted);margin-bottom:5px;gap:8px;"">
                    <span style=""color:var(--text-heading);font-weight:800;font-size:13px;overflow:hidden;text-overflow:ellipsis;white-space:nowrap;"">");
                        Write(c.Nombre);
                        WriteLiteral("</span>\r\n                    <span style=\"white-space:nowrap;font-weight:700;\">");
                        Write(Money(c.MontoFactura));
                        WriteLiteral("</span>\r\n                </div>\r\n                <progress class=\"aging-track\" style=\"width:100%;height:10px;\"");
                        WriteLiteral(" max=\"");
                        // A progress max of 0 would be invalid, so 1 is used when topMax is not
                        // positive. For a list whose amounts are all 0, every bar then renders
                        // empty against a max of 1.
                        Write(topMax > 0 ? topMax : 1m);
                        WriteLiteral("\" value=\"");
                        // Negative amounts are clamped to 0 so the bar never gets a value below
                        // its minimum; the text amount above still shows the real value through
                        // Money.
                        Write(c.MontoFactura > 0 ? c.MontoFactura : 0m);
                        WriteLiteral("\" title=\"");
                        Write(c.Nombre);
                        WriteLiteral("\">");
                        Write(Money(c.MontoFactura));
                        WriteLiteral("</progress>\r\n            </div>\r\n");
                    }
                    WriteLiteral("        </div>\r\n");
                }
                WriteLiteral("    </div>\r\n");
            }
            WriteLiteral("\r\n");
            WriteLiteral("</div>\r\n");
            // The Scripts section writes the two script tags in a fixed order. Each goes through
            // WriteScriptTagAsync with its own unique id, because the scope manager keys
            // tag-helper state by that id.
            DefineSection("Scripts", async() => {
                WriteLiteral("\r\n    ");
                await WriteScriptTagAsync(__tagHelperAttribute_0, "tablero-cliente-script-1");
                WriteLiteral("\r\n    ");
                await WriteScriptTagAsync(__tagHelperAttribute_1, "tablero-cliente-script-2");
                WriteLiteral("\r\n");
            }
            );
        }
        #pragma warning restore 1998

        /// <summary>
        /// Writes one script element through the tag-helper pipeline. It begins a scope, attaches
        /// URL resolution, the ScriptNonceTagHelper and the MVC script helper, sets the src and the
        /// version flag, runs the helpers, writes the result and ends the scope. Because it
        /// overwrites the shared context field, calls must be awaited one after another, never run
        /// in parallel.
        /// </summary>
        private async Task WriteScriptTagAsync(TagHelperAttribute srcAttribute, string uniqueId)
        {
            // Begin pushes a new execution context for a script tag with a start and end tag. The
            // empty body delegate means the element has no inner content unless a helper supplies
            // some.
            __tagHelperExecutionContext = __tagHelperScopeManager.Begin("script", TagMode.StartTagAndEndTag, uniqueId, async() => {
            }
            );
            __Microsoft_AspNetCore_Mvc_Razor_TagHelpers_UrlResolutionTagHelper = CreateTagHelper<global::Microsoft.AspNetCore.Mvc.Razor.TagHelpers.UrlResolutionTagHelper>();
            __tagHelperExecutionContext.Add(__Microsoft_AspNetCore_Mvc_Razor_TagHelpers_UrlResolutionTagHelper);
            __EnlaceComercialPro_TagHelpers_ScriptNonceTagHelper = CreateTagHelper<global::EnlaceComercialPro.TagHelpers.ScriptNonceTagHelper>();
            __tagHelperExecutionContext.Add(__EnlaceComercialPro_TagHelpers_ScriptNonceTagHelper);
            __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper = CreateTagHelper<global::Microsoft.AspNetCore.Mvc.TagHelpers.ScriptTagHelper>();
            __tagHelperExecutionContext.Add(__Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper);
            // The src attribute's value is passed to the script helper as a string so it can
            // resolve the "~/" path and append a version. The same attribute is also recorded on
            // the context so it appears in the output.
            __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper.Src = (string)srcAttribute.Value;
            __tagHelperExecutionContext.AddTagHelperAttribute(srcAttribute);
            // AppendVersion true makes the script helper add a version query string derived from
            // the file's content, so browsers fetch a new copy after the file changes.
            __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper.AppendVersion = true;
            __tagHelperExecutionContext.AddTagHelperAttribute("asp-append-version", __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper.AppendVersion, HtmlAttributeValueStyle.DoubleQuotes);
            // All three helpers run here in their configured order. The nonce helper can then add
            // its attribute before the element is finalised.
            await __tagHelperRunner.RunAsync(__tagHelperExecutionContext);
            // If no helper set the element's content, the empty body delegate is run to fill it,
            // which keeps the script element explicitly open and closed.
            if (!__tagHelperExecutionContext.Output.IsContentModified)
            {
                await __tagHelperExecutionContext.SetOutputContentAsync();
            }
            // Writes the finished element into the current output, which is the Scripts section
            // buffer because this runs inside that section's delegate.
            Write(__tagHelperExecutionContext.Output);
            // End pops the scope and returns the previous context, or null. Skipping it would
            // leave this tag's context active for whatever comes next.
            __tagHelperExecutionContext = __tagHelperScopeManager.End();
        }

        #nullable restore
        /// <summary>
        /// These properties are marked for injection and are filled in by the view activation
        /// process before ExecuteAsync runs; the default! initial values only satisfy nullable
        /// analysis until then.
        /// </summary>
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.ViewFeatures.IModelExpressionProvider ModelExpressionProvider { get; private set; } = default!;
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.IUrlHelper Url { get; private set; } = default!;
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.IViewComponentHelper Component { get; private set; } = default!;
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.Rendering.IJsonHelper Json { get; private set; } = default!;
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.Rendering.IHtmlHelper<dynamic> Html { get; private set; } = default!;
        #nullable disable
    }
}
#pragma warning restore 1591
