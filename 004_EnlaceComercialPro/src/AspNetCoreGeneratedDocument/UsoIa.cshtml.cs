/*
 * Renders the AI usage administration page inside the "_ModuleLayout" layout, with everything but
 * the nonce and the antiforgery token written as fixed markup. ExecuteAsync first sets the layout,
 * a ViewData flag and a local CSP nonce, then registers a "styles" section holding a versioned
 * stylesheet link, writes the page body, and registers a "scripts" section holding a versioned
 * script tag that carries the nonce. Both sections run tag helpers through shared state: one
 * runner, one lazily built scope manager, and a single execution-context field that each Begin/End
 * pair swaps in and out. Tables and charts contain only loading placeholders, and the data-ia-*
 * and data-th-* attributes mark the elements client script can find; the page carries no model
 * data.
 */
[assembly: global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemAttribute(typeof(AspNetCoreGeneratedDocument.Modulos_Plataforma_Views_UsoIa), @"mvc.1.0.view", @"/Modulos/Plataforma/Vistas/UsoIa.cshtml")]
namespace AspNetCoreGeneratedDocument
{
    using System;
    using System.Collections.Generic;
    using System.Threading.Tasks;


#line hidden
    using global::System.Diagnostics.CodeAnalysis;
    using global::System.Net.Http;
    using global::System.Threading;
    using global::Microsoft.AspNetCore.Mvc;
    using global::Microsoft.AspNetCore.Mvc.Rendering;
    using global::Microsoft.AspNetCore.Mvc.ViewFeatures;
    using global::Microsoft.AspNetCore.Diagnostics;
    using Microsoft.AspNetCore.Identity;
    using EnlaceComercialPro;

    using Microsoft.AspNetCore.Authorization;


#nullable restore
#line 2 "EnlaceComercialPro/Plataforma/Views/UsoIa.cshtml"

#line default
#line hidden

#nullable disable
    /// <summary>
    /// The "Identifier" metadata is the application path under which this view is registered and
    /// looked up, and RazorPage&lt;dynamic&gt; means the view accepts any model without a declared
    /// type. CreateNewOnMetadataUpdate makes hot reload build a new type rather than patch this
    /// one, so no state survives an edit.
    /// </summary>
    [global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemMetadataAttribute("Identifier", "/Modulos/Plataforma/Vistas/UsoIa.cshtml")]
    [global::System.Runtime.CompilerServices.CreateNewOnMetadataUpdateAttribute]
    internal sealed class Modulos_Plataforma_Views_UsoIa : global::Microsoft.AspNetCore.Mvc.Razor.RazorPage<dynamic>
    {
        #line hidden
        #pragma warning disable 0649
        /// <summary>
        /// Holds the context of whichever tag-helper element is being processed. It is always set
        /// from a Begin call before use and restored from the matching End, and warning 0649 is
        /// silenced because the field has no initializer.
        /// </summary>
        private global::Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperExecutionContext __tagHelperExecutionContext;
        #pragma warning restore 0649
        /// <summary>
        /// One runner serves every tag-helper element on the page, and the elements run one after
        /// another, so a single instance is enough.
        /// </summary>
        private global::Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperRunner __tagHelperRunner = new global::Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperRunner();
        #pragma warning disable 0169
        private string __tagHelperStringValueBuffer;
        #pragma warning restore 0169
        /// <summary>
        /// Backing field for the lazy property below; it stays null until the first tag-helper
        /// element asks for the scope manager.
        /// </summary>
        private global::Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperScopeManager __backed__tagHelperScopeManager = null;
        /// <summary>
        /// Builds the scope manager on first use and hands it the page's StartTagHelperWritingScope
        /// and EndTagHelperWritingScope delegates, so any child content of an element is buffered
        /// for its tag helpers instead of being written straight to the response.
        /// </summary>
        private global::Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperScopeManager __tagHelperScopeManager
        {
            get
            {
                // The null test makes creation happen once per page instance; later calls reuse
                // the same manager, which keeps Begin and End balanced on one stack.
                if (__backed__tagHelperScopeManager == null)
                {
                    __backed__tagHelperScopeManager = new global::Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperScopeManager(StartTagHelperWritingScope, EndTagHelperWritingScope);
                }
                return __backed__tagHelperScopeManager;
            }
        }
        /// <summary>
        /// These four fields hold the tag-helper instances of the element currently being built.
        /// CreateTagHelper assigns a fresh instance to each element, so the URL resolution field is
        /// overwritten when the scripts section runs after the styles section.
        /// </summary>
        private global::Microsoft.AspNetCore.Mvc.Razor.TagHelpers.UrlResolutionTagHelper __Microsoft_AspNetCore_Mvc_Razor_TagHelpers_UrlResolutionTagHelper;
        private global::Microsoft.AspNetCore.Mvc.TagHelpers.LinkTagHelper __Microsoft_AspNetCore_Mvc_TagHelpers_LinkTagHelper;
        private global::EnlaceComercialPro.TagHelpers.ScriptNonceTagHelper __EnlaceComercialPro_TagHelpers_ScriptNonceTagHelper;
        private global::Microsoft.AspNetCore.Mvc.TagHelpers.ScriptTagHelper __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper;
        /// <summary>
        /// rel is stored as an HtmlString, so it is copied into the output as written and not
        /// HTML-encoded again. It is passed only as a plain HTML attribute, not bound to a
        /// tag-helper property.
        /// </summary>
        private static readonly global::Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute __tagHelperAttribute_0 = new global::Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute("rel", new global::Microsoft.AspNetCore.Html.HtmlString("stylesheet"), global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
        /// <summary>
        /// The "~/" prefix in href and src below is application-relative. It is turned into a real
        /// path only because URL resolution and the link or script tag helper run on the element.
        /// </summary>
        private static readonly global::Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute __tagHelperAttribute_1 = new global::Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute("href", "~/css/uso-ia.css", global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
        private static readonly global::Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute __tagHelperAttribute_2 = new global::Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute("src", "~/js/uso-ia.js", global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
        #pragma warning disable 1998
        /// <summary>
        /// Warning 1998 is silenced because this method body awaits nothing itself; every await
        /// sits inside the section lambdas, which run later when the layout renders them.
        /// </summary>
        public override async global::System.Threading.Tasks.Task ExecuteAsync()
        {
#nullable restore
#line 4 "EnlaceComercialPro/Plataforma/Views/UsoIa.cshtml"

    // Setting Layout makes the page body render inside that layout. Both sections defined below
    // must be rendered by it, or ASP.NET Core raises an error that a section was defined but never
    // rendered.
    Layout = "_ModuleLayout";
    // This value is only placed in ViewData under "AssistantKind" for the layout and partials
    // rendered in the same request to read; nothing else in this view uses it.
    ViewData["AssistantKind"] = "quanovex-superuser";
    // "as string" yields null when the item is missing or is not a string, and the ?? turns that
    // into an empty string. The nonce variable is therefore never null when it is later added as
    // an attribute value.
    var cspNonce = Context.Items["CspNonce"] as string ?? "";

#line default
#line hidden
#nullable disable
            // DefineSection only stores this delegate. Its link tag is written when, and where,
            // the layout calls RenderSection for "styles", so it lands in the layout's output
            // position rather than at the top of the body.
            DefineSection("styles", async () => {
                WriteLiteral("\r\n");
                // SelfClosing mode produces a single <link ... /> tag. The empty child-content
                // delegate passed here matches that, since a link element has no body.
                __tagHelperExecutionContext = __tagHelperScopeManager.Begin("link", global::Microsoft.AspNetCore.Razor.TagHelpers.TagMode.SelfClosing, "2e45a23b43a08b3e9ba26c0de2d1608edcb777291", async() => {
                }
                );
                // URL resolution is added to the element before LinkTagHelper, and both run on the
                // same context, so the "~/" href is rewritten to a path the browser can use.
                __Microsoft_AspNetCore_Mvc_Razor_TagHelpers_UrlResolutionTagHelper = CreateTagHelper<global::Microsoft.AspNetCore.Mvc.Razor.TagHelpers.UrlResolutionTagHelper>();
                __tagHelperExecutionContext.Add(__Microsoft_AspNetCore_Mvc_Razor_TagHelpers_UrlResolutionTagHelper);
                __Microsoft_AspNetCore_Mvc_TagHelpers_LinkTagHelper = CreateTagHelper<global::Microsoft.AspNetCore.Mvc.TagHelpers.LinkTagHelper>();
                __tagHelperExecutionContext.Add(__Microsoft_AspNetCore_Mvc_TagHelpers_LinkTagHelper);
                // rel is added to the element as an ordinary HTML attribute, while href below is
                // also bound to the helper's Href property so the helper can both resolve it and
                // write it back.
                __tagHelperExecutionContext.AddHtmlAttribute(__tagHelperAttribute_0);
                // Href is read from the shared static attribute and added to the context as well,
                // so the rendered tag still shows href after LinkTagHelper processes it.
                __Microsoft_AspNetCore_Mvc_TagHelpers_LinkTagHelper.Href = (string)__tagHelperAttribute_1.Value;
                __tagHelperExecutionContext.AddTagHelperAttribute(__tagHelperAttribute_1);
                // With AppendVersion true, LinkTagHelper adds a version query value computed from
                // the stylesheet's content. A changed file then gets a new URL and browsers fetch
                // it instead of reusing a cached copy.
                __Microsoft_AspNetCore_Mvc_TagHelpers_LinkTagHelper.AppendVersion = true;
                __tagHelperExecutionContext.AddTagHelperAttribute("asp-append-version", __Microsoft_AspNetCore_Mvc_TagHelpers_LinkTagHelper.AppendVersion, global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
                // Runs every helper added to this context against its output before anything is
                // written.
                await __tagHelperRunner.RunAsync(__tagHelperExecutionContext);
                // If no helper replaced the element's content, the empty child-content delegate is
                // run to fill it; for this self-closing link the content is empty.
                if (!__tagHelperExecutionContext.Output.IsContentModified)
                {
                    await __tagHelperExecutionContext.SetOutputContentAsync();
                }
                // Writes the finished link element, then End pops the context so the field returns
                // to whatever element, if any, was open around it.
                Write(__tagHelperExecutionContext.Output);
                __tagHelperExecutionContext = __tagHelperScopeManager.End();
                WriteLiteral("\r\n");
            }
            );
            // Writes the page body as one literal, up to the opening of the checkout form. The
            // three tab buttons carry data-ia-tab values (estadisticas, modelo, recargas) that
            // match the data-ia-panel values of the three panels; only the first button and first
            // panel start with the "active" class. Default inputs are fixed here:
            // data-ia-ip-window-minutes is 60, and the monthly percent input accepts 0 to 100 in
            // steps of 0.5 and starts at 10.
            WriteLiteral(@"
<section class=""module-block"" data-ia-page>
    <div class=""module-block-head"">
        <div>
            <span class=""ai-consume-kicker"">Quanovex IA</span>
            <h2>Consumo del modelo contratado</h2>
        </div>
    </div>

    <div class=""ai-consume-tabs"" role=""tablist"" aria-label=""Vista de consumo IA"">
        <button type=""button"" class=""ai-tab-button active"" data-ia-tab=""estadisticas"">Estadísticas</button>
        <button type=""button"" class=""ai-tab-button"" data-ia-tab=""modelo"">Modelo</button>
        <button type=""button"" class=""ai-tab-button"" data-ia-tab=""recargas"">Recargas</button>
    </div>

    <div class=""ai-consume-panel active"" data-ia-panel=""estadisticas"">
        <div class=""ai-control-grid"">
            <section class=""ai-control-card"">
                <div class=""ai-control-card-head"">
                    <span class=""ai-control-icon"">S</span>
                    <div>
                        <strong>Sincronizar</strong>
                             <p>Actualiza recargas desde la nube y el propio modelo.</p>
                    </div>
                </div>
                <button type=""button"" class=""soft-btn"" data-ia-sync>Sincronizar consumo</button>
                      
                <small data-ia-sync-message>Sin sincronización reciente.</small>
            </section>
            <section class=""ai-control-card"">
                <div class=""ai-control-card-head"">
                    <span class=""ai-control-icon"">IP</span>
                    <div>
                        <strong>Permitir IP externa</strong>
                        <p>Autoriza temporalmente una IP para actualizar el modelo desde fuera de la oficina. Se cierra solo.</p>
                    </div>
                </div>
                <div class=""ai-control-form"">
                    <input type=""hidden"" data-ia-select />
                    <input type=""hidden"" data-ia-ip-window-minutes value=""60"" />
                    <button type=""button"" class=""soft-btn"" data-ia-allow-current-ip>Solicitar IP actual: <span data-ia-public-ip>...</span></button>
                    <small data-ia-ip-window hidden></small>
                    <small data-ia-ip-security hidden></small>
                </div>
            </section>
            <section class=""ai-control-card"">
                <div class=""ai-control-card-head"">
                    <span class=""ai-control-icon"">I</span>
                    <div>
                        <strong>Inferencia semanal</strong>
                        <p>Calcula una vez por semana como máximo la tendencia y posible caducidad del modelo.</p>
                    </div>
                </div>
                <button type=""button"" class=""soft-btn"" data-th-infer-consumption>Calcular tendencia IA</button>
                <small data-th-consumption-status>Sin inferencia registrada.</small>
            </section>
            <section class=""ai-control-card"">
                <div class=""ai-control-card-head"">
                    <span class=""ai-control-icon"">E</span>
                    <div>
                        <strong>Entrenar modelo</strong>
                        <p>Envía una muestra de datos sensibles para actualizar el gemelo. Requiere una IP autorizada.</p>
                    </div>
                </div>
                <button type=""button"" class=""soft-btn"" data-th-export-data>Entrenar Quanovex AI</button>
                <small hidden data-th-consumption-status>Sin envíos manuales.</small>
            </section>
            <section class=""ai-control-card"">
                <div class=""ai-control-card-head"">
                    <span class=""ai-control-icon"">CM</span>
                    <div>
                        <strong>Límite mensual IA</strong>
                        <p>Autoriza el porcentaje máximo de la tarifa prepagada que puede consumirse este mes gestionando IA.</p>
                    </div>
                </div>
                <div class=""ai-control-form"">
                    <input type=""hidden"" data-ia-monthly-limit-select />
                    <label for=""ia-monthly-role"">Planificación</label>
                    <select id=""ia-monthly-role"" data-ia-monthly-limit-role></select>
                    <label for=""ia-monthly-percent"">Porcentaje autorizado</label>
                    <div class=""ai-control-number-row"">
                        <input id=""ia-monthly-percent"" type=""number"" data-ia-monthly-limit-percent min=""0"" max=""100"" step=""0.5"" value=""10"" />
                        <span>%</span>
                    </div>
                    <button type=""button"" class=""soft-btn"" data-ia-monthly-limit-save>Guardar límite mensual</button>
                    <small data-ia-monthly-limit-status>Sin cambios recientes.</small>
                </div>
            </section>
        </div>

        <div class=""ai-consume-layout"">
            <aside class=""ai-consume-summary"">
                <span class=""ai-consume-kicker"">CONSUMO</span>
                <h3>Tráfico y diagnóstico IA</h3>
                <p>Controla cada mensaje del módulo IA y su origen según el rol que nos envía el mensaje.</p>
                <div class=""ai-rate-progress"">
                    <div>
                        <strong>Límite estimado del mes</strong>
                        <span data-ia-progress-label>RPM --</span>
                    </div>
                    <div class=""ai-rate-progress-track"" aria-hidden=""true"">
                        <span data-ia-progress-fill style=""width: 0%""></span>
                    </div>
                    <small data-ia-progress-meta>Añade precio cuando el editor confirme que el proveedor ha cambiado.</small>
                </div>
                <div class=""ai-consume-summary-grid"">
                    <div><strong>Coste IA</strong><span data-ia-consumo-usd>0,000000 USD</span></div>
                    <div><strong>Server Workers (Jobs) ML</strong><span data-ia-stats-calls>--</span></div>
                    <div><strong>Tipo</strong><span data-ia-stats-kind>--</span></div>
                    <div><strong>Último toque</strong><span data-ia-stats-date>--</span></div>
                    <div><strong>Precio actual</strong><span data-ia-precio>--</span></div>
                </div>
            </aside>

            <div class=""ai-consume-kpis"">
                <article>
                    <span>Consumo estimado del mes</span>
                    <strong data-ia-consumo-eur>0,0000 €</strong>
                    <small data-ia-consumo-barra>0,00 USD acumulados</small>
                </article>
                <article>
                    <span>Tokens consumidos</span>
                    <strong data-ia-stats-total>0</strong>
                    <small data-ia-stats-messages>0 mensajes</small>
                </article>
            </div>

            <section class=""ai-consume-chart-card"">
                <div class=""ai-consume-table-head"">
                    <div>
                        <span>Estadísticas</span>
                        <strong>Consumo diario del mes</strong>
                    </div>
                </div>
                <div class=""ai-consume-chart"" data-ia-stats-chart role=""img"" aria-label=""Consumo diario de tokens IA"">
                    <span>Cargando consumo...</span>
                </div>
            </section>

            <section class=""ai-consume-perf-card"">
                <div class=""ai-consume-table-head"">
                    <div>
                        <span>Rendimiento</span>
                        <strong>Consumo mensual por carpeta</strong>
                    </div>
                </div>
                <div class=""ai-consume-chart ai-consume-modules-chart"" data-ia-stats-folder-chart role=""img"" aria-label=""Consumo mensual por carpeta"">
                    <span>Cargando consumo por carpeta...</span>
                </div>
            </section>

            <section class=""ai-consume-perf-card"">
                <div class=""ai-consume-table-head"">
                    <div>
                        <span>Rendimiento</span>
                        <strong>Consumo mensual por usuario</strong>
                    </div>
                </div>
                <div class=""ai-consume-chart ai-consume-modules-chart"" data-ia-stats-user-chart role=""img"" aria-label=""Consumo mensual por carpeta"">
                    <span>Cargando consumo por usuarios...</span>
                </div>
            </section>

            <section class=""ai-consume-table-card ai-consume-module-ranking"">
                <div class=""ai-consume-table-head"">
                    <div>
                        <span>Rendimiento</span>
                        <strong>Pareto de carpetas</strong>
                    </div>
                </div>
                <div class=""table-wrap"">
                    <table>
                        <thead>
                            <tr>
                                <th>Carpeta</th>
                                <th class=""right mono"">Tokens</th>
                                <th class=""right mono"">Coste</th>
                                <th>Modelo</th>
                            </tr>
                        </thead>
                        <tbody data-ia-stats-by-module-body>
                            <tr><td colspan=""4"" class=""empty"">Cargando carpetas IA...</td></tr>
                        </tbody>
                    </table>
                </div>
            </section>

            <section class=""ai-consume-table-card ai-consume-module-ranking"">
                <div class=""ai-consume-table-head"">
                    <div>
                        <span>Rendimiento</span>
                        <strong>Pareto de usuarios</strong>
                    </div>
                </div>
                <div class=""table-wrap"">
                    <table>
                        <thead>
                            <tr>
                                <th>Carpeta</th>
                                <th class=""right mono"">Tokens</th>
                                <th class=""right mono"">Coste</th>
                                <th>Modelo</th>
                            </tr>
                        </thead>
                        <tbody data-ia-stats-by-module-body>
                            <tr><td colspan=""4"" class=""empty"">Cargando UsuariosIA...</td></tr>
                        </tbody>
                    </table>
                </div>
            </section>
        </div>
    </div>

    <div class=""ai-consume-panel"" data-ia-panel=""modelo"">
        <section class=""ai-model-catalog-panel"">
            <div class=""ai-consume-table-head"">
                <div>
                    <span>Catálogo multiproveedor</span>
                    <strong>Modelos configurables dentro del stack gratuito propio</strong>
                </div>
                <button type=""button"" class=""soft-btn"" data-ia-model-refresh>Actualizar oferta de modelos</button>
            </div>
            <div class=""ai-free-stack-note"">
                <strong>Stack configurable de bajo coste</strong>
                <p>Evaluamos cada modelo dentro de su inventario real (Groq + Gemini + fallback Mistral) como nosotros consideramos que se ajusta más a nuestro
                reparto interno para adaptabilidad. Hay modelos capaces de hacer el mismo trabajo con unos escasos recursos de consumo.
                (A continuación se establecen los de que hay más en un catálogo activo de pago).
                Buscamos la opcion para el presupuesto.</p>
            </div>
            <div class=""ai-model-catalog-table-wrap"">
                <table class=""ai-model-catalog-table"">
                    <thead>
                        <tr>
                            <th>Proveedor</th>
                            <th>Modelo</th>
                            <th class=""right"">Input $/MTok</th>
                            <th class=""right"">Output $/MTok</th>
                            <th style=""min-width: 90px;"">Estado</th>
                            <th>Última verificación</th>
                            <th>Notas</th>
                        </tr>
                    </thead>
                    <tbody data-ia-model-catalog-body>
                        <tr><td colspan=""7"" class=""empty"">Cargando modelos disponibles...</td></tr>
                    </tbody>
                </table>
            </div>
        </section>
    </div>

    <div class=""ai-consume-panel"" data-ia-panel=""recargas"">
        <section class=""ai-consume-workspace ai-consume-workspace-wide"">
            <section class=""ai-consume-form-panel ai-credit-purchase-panel"">
                <div class=""module-block-head compact"">
                    <div>
                        <span class=""ai-consume-kicker"">RECARGAR IA</span>
                        <h3>Recarga instantánea sin pasar por la tienda</h3>
                    </div>
                </div>
                <p class=""ai-recharge-copy"">Las recargas IA llevan asociadas el beneficio pequeño en la cola que genera la<b> venta automática</b>, para así poder
                adaptarse a las necesidades del negocio .</p>
                <p class=""ai-recharge-copy"">Selecciona la cuenta, elige la recarga y paga. Stripe prepara la forma de pago con Apple Pay,
                Google Pay, tarjeta o SEPA si están activos, y al confirmarse el cobro el crédito entra en la cola IA sin añadirlo al carrito. </p>
               
                <div class=""ai-balance-advice"">
                    <strong>Ideal para gastos informáticos imprevisibles.</strong> En caso de que el código genere problemas de memoria o bucles infinitos,
                    el consumo de tokens puede dispararse 🔥. Así todas tus recargas quedan previstas en caso de no poder atender ningún gasto de forma inmediata.
                </div>
                <div class=""ai-provider-wallet-info"">
                    <div>
                        <span>Proveedor activo</span>
                        <strong>Stripe</strong>
                        <small>Tarjeta, Apple Pay/Google Pay en navegador compatible, SEPA opcional.</small>
                    </div>
                    <div>
                        <span>Cuenta seleccionada</span>
                        <strong data-ia-buy-selected-player>Sin cuenta seleccionada</strong>
                        <input type=""hidden"" data-ia-buy-player value="""" />
                    </div>
                    <div>
                        <span>Crédito actual</span>
                        <strong data-bal-rechargeable>--</strong>
                        <small>Se actualiza tras cada compra IA.</small>
                    </div>
                </div>
                <div class=""ai-balance-advice warn"">
                    <strong>Resumen de compra</strong>
                    <span data-bal-total>0,00 €</span>
                    <span data-bal-saldo>Selecciona un importe</span>
                </div>
                <form class=""ai-order-form"" data-ia-checkout-form>
                    ");
            // AntiForgeryToken writes a hidden input carrying the request verification token.
            // Writing it here places it inside the checkout form that the literal above opened, so
            // any submission that reads the form's fields includes the token.
            Write(Html.AntiForgeryToken());
            // Writes the rest of the form and the history panel. The "people" radios carry the
            // amounts 2, 5, 10 and 20, with 2 checked by default. These values match the bounds in
            // the hidden error text: the smallest choice gives 2,00 € and the largest gives 20,00
            // €. The submit button starts disabled, and the card-fields block with the Stripe
            // payment and link containers starts hidden.
            WriteLiteral(@"
                    <fieldset class=""ai-order-choice"">
                        <legend>Importe</legend>
                        <label><input type =""radio"" name=""people"" value =""2"" checked /><span>2€ válido mientras el mes actual tiene activo el plan donde se adquiere. La caducidad del tráfico sobrante depende de la planificación.</span></label>
                        <label><input type=""radio"" name=""people"" value=""5"" /><span>5€ válido 2 semanas.</span></label>
                        <label><input type=""radio"" name=""people"" value=""10"" /><span>10€ válido 1 mes natural.</span></label>
                        <label><input type=""radio"" name=""people"" value=""20"" /><span>20€ válido 2 meses naturales.</span></label>
                    </fieldset>
                    <div class=""field-error"" data-th-total-error hidden>El total debe estar entre 2,00 € como mínimo y 20,00 € como máximo.</div>
                    <label class=""switch-row"">
                        <input type=""checkbox"" name=""guardarMetodo"" value=""true"" />
                        <span>
                            Guardar datos para próximos pagos mediante la plataforma de pago
                            <small>Stripe utilizará <b>payment_method.attach</b> para añadir el medio seleccionado al cliente, 
                                marcar la forma de pago predeterminada y, si la pasarela lo permite, guardar el método para la suscripción mensual<code>setup_future_usage=off_session</code>.
                                <i>Phonepe, PayPal</i>.</small>
                        </span>
                    </label>
                    <label class=""switch-row"">
                        <input type=""checkbox"" name=""escalabilidad"" value=""true"" />
                        <span>
                            Informa en la tienda de saldo suficiente para las próximas plataformas
                            <small>Mantiene previsible la capacidad de tu plan para crecer.</small>
                        </span>
                    </label>
                    <button type=""submit"" class=""primary-action"" data-ia-payment-submit disabled>Selecciona cuenta e importe</button>
                    <p class=""payment-method-status"" data-ia-checkout-status aria-live=""polite"">Selecciona una cuenta para preparar el pago IA.</p>
                    <p class=""payment-method-status"" data-ia-payment-form-status aria-live=""polite""></p>
                    <div class=""payment-card-fields"" data-th-card-fields hidden>
                        <div class=""stripe-preview-row"">
                            <span>Método disponible</span>
                            <strong data-ia-checkout-selected-method>Pendiente</strong>
                        </div>
                        <div class=""stripe-preview-row"">
                            <span>Total con IVA</span>
                            <strong data-ia-checkout-total>0,00 €</strong>
                        </div>
                        <div class=""stripe-payment-element"" data-ia-stripe-payment-element></div>
                        <div class=""stripe-link-element"" data-ia-stripe-link-element></div>
                        <label class=""switch-row"">
                            <input type=""checkbox"" name=""paymentVault"" value=""true"" />
                            <span>
                                Guardar el medio preparado si Stripe lo permite
                                <small>Se registra <b>setup_future_usage: off_session</b> en el PaymentIntent y la compra queda asociada al comprador Stripe canónico.</small>
                            </span>
                        </label>
                    </div>
                </form>
            </section>

            <aside class=""ai-consume-history-panel"">
                <div class=""ai-consume-table-head"">
                    <div>
                        <span>HISTORIAL RECARGAS AI</span>
                        <strong>Consumo IA realizado por día y cantidad</strong>
                    </div>
                </div>
                <div class=""ai-consume-chart"" data-ia-recharge-chart aria-label=""Recargas IA por gasto registrado""></div>
                <div class=""table-wrap ai-consume-table-wrap"">
                    <table>
                        <thead>
                            <tr>
                                <th>Fecha</th>
                                <th>Importe</th>
                                <th>Crédito</th>
                                <th>Estado</th>
                                <th>Stripe</th>
                            </tr>
                        </thead>
                        <tbody data-ia-recharge-history-body>
                            <tr><td colspan=""5"" class=""empty"">Cargando historial de recargas...</td></tr>
                        </tbody>
                    </table>
                </div>
            </aside>
        </section>
    </div>
</section>

");
            // Like the styles section, this delegate runs only when the layout renders "scripts",
            // so the script element appears after the layout's own markup at the place it chooses.
            DefineSection("scripts", async () => {
                WriteLiteral("\r\n");
                // StartTagAndEndTag mode writes a separate <script></script> pair, since a script
                // element cannot be self-closing; the child content is again empty.
                __tagHelperExecutionContext = __tagHelperScopeManager.Begin("script", global::Microsoft.AspNetCore.Razor.TagHelpers.TagMode.StartTagAndEndTag, "2e45a23b43a08b3e9ba26c0de2d1608edcb777292", async() => {
                }
                );
                // A fresh URL resolution instance is created for this element, replacing the one
                // from the styles section, so the "~/js/uso-ia.js" source is resolved the same way
                // as the stylesheet path.
                __Microsoft_AspNetCore_Mvc_Razor_TagHelpers_UrlResolutionTagHelper = CreateTagHelper<global::Microsoft.AspNetCore.Mvc.Razor.TagHelpers.UrlResolutionTagHelper>();
                __tagHelperExecutionContext.Add(__Microsoft_AspNetCore_Mvc_Razor_TagHelpers_UrlResolutionTagHelper);
                // ScriptNonceTagHelper is attached to the same element that receives the nonce
                // attribute assembled below, so it runs with that attribute already in the
                // context.
                __EnlaceComercialPro_TagHelpers_ScriptNonceTagHelper = CreateTagHelper<global::EnlaceComercialPro.TagHelpers.ScriptNonceTagHelper>();
                __tagHelperExecutionContext.Add(__EnlaceComercialPro_TagHelpers_ScriptNonceTagHelper);
                __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper = CreateTagHelper<global::Microsoft.AspNetCore.Mvc.TagHelpers.ScriptTagHelper>();
                __tagHelperExecutionContext.Add(__Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper);
                // Src is bound from the shared static attribute and also recorded in the context,
                // so the src attribute still appears in the rendered output.
                __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper.Src = (string)__tagHelperAttribute_2.Value;
                __tagHelperExecutionContext.AddTagHelperAttribute(__tagHelperAttribute_2);
                // As with the stylesheet, AppendVersion adds a content-based version value to the
                // script URL, so a changed file gets a new URL and browsers stop serving the
                // cached copy.
                __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper.AppendVersion = true;
                __tagHelperExecutionContext.AddTagHelperAttribute("asp-append-version", __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper.AppendVersion, global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
                // Starts building the "nonce" attribute from one value part. The attribute's value
                // is collected into the element's context rather than written directly to the
                // page.
                BeginAddHtmlAttributeValues(__tagHelperExecutionContext, "nonce", 1, global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
#nullable restore
#line 10 "EnlaceComercialPro/Plataforma/Views/UsoIa.cshtml"
// Adds the cspNonce read at the top of ExecuteAsync as the only value part, with an empty prefix;
// the false flag marks it as a value to HTML-encode rather than a literal.
AddHtmlAttributeValue("", 183, cspNonce, 183, 19, false);

#line default
#line hidden
#nullable disable
                // Closes the nonce attribute and adds it to the context. It must come before
                // RunAsync, or the helpers would run without the attribute present.
                EndAddHtmlAttributeValues(__tagHelperExecutionContext);
                // Runs the three helpers, fills empty content if none changed it, writes the
                // script element, and pops the context with End, as the styles section does.
                await __tagHelperRunner.RunAsync(__tagHelperExecutionContext);
                if (!__tagHelperExecutionContext.Output.IsContentModified)
                {
                    await __tagHelperExecutionContext.SetOutputContentAsync();
                }
                Write(__tagHelperExecutionContext.Output);
                __tagHelperExecutionContext = __tagHelperScopeManager.End();
                WriteLiteral("\r\n");
            }
            );
        }
        #pragma warning restore 1998
        /// <summary>
        /// The RazorInject properties are set by the view activator before ExecuteAsync runs. Html
        /// is the one this page uses, at the antiforgery token inside the checkout form.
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
        public global::Microsoft.AspNetCore.Mvc.Rendering.IHtmlHelper<dynamic> Html { get; private set; }
    }
}
#pragma warning restore 1591
