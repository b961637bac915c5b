#pragma warning disable 1591

[assembly: global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemAttribute(typeof(AspNetCoreGeneratedDocument.Modulos_Plataforma_Views_ConfiguracionComercial), @"mvc.1.0.view", @"/Modulos/Plataforma/Views/ConfiguracionComercial.cshtml")]
namespace AspNetCoreGeneratedDocument
{
    using global::Microsoft.AspNetCore.Mvc;
    using global::Microsoft.AspNetCore.Mvc.Rendering;
    using global::Microsoft.AspNetCore.Mvc.ViewFeatures;
    using global::System.Linq;
    using global::System.Threading.Tasks;
    using global::Microsoft.AspNetCore.Razor.TagHelpers;
    #line hidden
    [global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemMetadataAttribute("Identifier", "/Modulos/Plataforma/Views/ConfiguracionComercial.cshtml")]
    [global::System.Runtime.CompilerServices.CreateNewOnMetadataUpdateAttribute]
    #nullable restore
    internal sealed class Modulos_Plataforma_Views_ConfiguracionComercial : global::Microsoft.AspNetCore.Mvc.Razor.RazorPage<dynamic>
    #nullable disable
    {
        private static readonly global::Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute __tagHelperAttribute_0 = new global::Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute("rel", new global::Microsoft.AspNetCore.Html.HtmlString("stylesheet"), global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
        private static readonly global::Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute __tagHelperAttribute_1 = new global::Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute("href", "~/css/ba-cfg-comercial.css", global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
        private static readonly global::Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute __tagHelperAttribute_2 = new global::Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute("src", "~/js/ba-config.js", global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
        private static readonly global::Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute __tagHelperAttribute_3 = new global::Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute("src", "~/js/ba-tour-reinduccion.js", global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
        private static readonly global::Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute __tagHelperAttribute_4 = new global::Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute("src", "~/js/ba-lightbox.js", global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
        #pragma warning disable 0649
        private global::Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperExecutionContext __tagHelperExecutionContext;
        #pragma warning restore 0649
        private global::Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperRunner __tagHelperRunner = new global::Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperRunner();
        #pragma warning disable 0169
        private string __tagHelperStringValueBuffer;
        #pragma warning restore 0169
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
        private global::Microsoft.AspNetCore.Mvc.TagHelpers.LinkTagHelper __Microsoft_AspNetCore_Mvc_TagHelpers_LinkTagHelper;
        private global::EnlaceComercialPro.TagHelpers.ScriptNonceTagHelper __EnlaceComercialPro_TagHelpers_ScriptNonceTagHelper;
        private global::Microsoft.AspNetCore.Mvc.TagHelpers.ScriptTagHelper __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper;
        #pragma warning disable 1998
        public async override global::System.Threading.Tasks.Task ExecuteAsync()
        {
    Layout = "_LayoutBase";
    ViewData["Title"] = "Configuración comercial";
    ViewData["PaginaInicioApp"] = "pos";
    bool hayPuentes = true;
    try
    {
        var registroPuentes = Context.RequestServices.GetService(typeof(global::EnlaceComercialPro.Services.BridgePoolRegistry)) as global::EnlaceComercialPro.Services.BridgePoolRegistry;
        hayPuentes = registroPuentes == null || registroPuentes.GetAll().Any();
    }
    catch
    {
    }
            WriteLiteral("\r\n");
            DefineSection("Styles", async() => {
                WriteLiteral("\r\n    ");
                __tagHelperExecutionContext = __tagHelperScopeManager.Begin("link", global::Microsoft.AspNetCore.Razor.TagHelpers.TagMode.StartTagOnly, "ba-cfg-comercial-link-estilos", async() => {
                }
                );
                __Microsoft_AspNetCore_Mvc_Razor_TagHelpers_UrlResolutionTagHelper = CreateTagHelper<global::Microsoft.AspNetCore.Mvc.Razor.TagHelpers.UrlResolutionTagHelper>();
                __tagHelperExecutionContext.Add(__Microsoft_AspNetCore_Mvc_Razor_TagHelpers_UrlResolutionTagHelper);
                __Microsoft_AspNetCore_Mvc_TagHelpers_LinkTagHelper = CreateTagHelper<global::Microsoft.AspNetCore.Mvc.TagHelpers.LinkTagHelper>();
                __tagHelperExecutionContext.Add(__Microsoft_AspNetCore_Mvc_TagHelpers_LinkTagHelper);
                __tagHelperExecutionContext.AddHtmlAttribute(__tagHelperAttribute_0);
                __Microsoft_AspNetCore_Mvc_TagHelpers_LinkTagHelper.Href = (string)__tagHelperAttribute_1.Value;
                __tagHelperExecutionContext.AddTagHelperAttribute(__tagHelperAttribute_1);
                __Microsoft_AspNetCore_Mvc_TagHelpers_LinkTagHelper.AppendVersion = true;
                __tagHelperExecutionContext.AddTagHelperAttribute("asp-append-version", __Microsoft_AspNetCore_Mvc_TagHelpers_LinkTagHelper.AppendVersion, global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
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
            WriteLiteral("Regionalización y facturación electrónica — Moneda, unidades internacionales y comparativo de documentos" + @"</h1>
            <p class=""ba-page-desc"">Ajusta moneda y referencia internacional, y opcionalmente un comparativo automático de documentos comerciales, según tu país y tu público. La plataforma te guía con valores recomendados por país y por sector químico.</p>
            <div class=""ba-cfg-onthisPage mb-1"">En esta página</div>
            <p class=""mb-3"">
                <a class=""btn btn-outline-secondary btn-sm"" href=""#ba-cfg-regional-fe"">Moneda Y Unidad </a>
                <a class=""btn btn-outline-secondary btn-sm"" href=""#ba-cfg-fe-teoria"">Comparativo Documento</a>
            </p>

            <div class=""ba-help"">" + "\r\n                <div class=\"ba-help-title\">¿Qué se configura aquí por empresa?" + @"</div>
                <div class=""ba-help-body ba-cfg-guia"">
                    <ul class=""ba-cfg-guia-list"">
                        <li><strong>Moneda local y unidades de referencia:</strong> los montos del sistema se expresan en tu moneda local. Puedes <strong>comparar con referentes internacionales</strong> (dólar USA, yuan chino u otra) mediante un factor frente al local. Si no necesitas comparar con ninguna divisa fuerte en particular, puedes dejarlo en modo neutral (1 a 1).</li>
                        <li><strong>Documentos electrónicos:</strong> activa la opción solo si tu relación comercial o normativa de tu país lo exige (factura, nota de crédito u otros documentos que se integran con proveedores o receptores homologados).</li>
                    </ul>
                    <p class=""small mb-0 text-muted"">El comparativo es <strong>opcional</strong>; el ejemplo de cálculo solo ilustra la fórmula, no es asesoría financiera ni fiscal.</p>
                </div>
            </div>

" + "            <div class=\"ba-cfg-status mb-3\" role=\"status\">\r\n                <span class=\"text-muted small\">Por ahora puedes <strong>guardar una copia</strong> de tu configuración comercial en este navegador (se queda en tu equipo: no se comparte con el servidor ni con otras personas). Las cuentas con seguimiento en metas podrán usar el servidor en el futuro.</span>\r\n");
                 if (hayPuentes)
                {
            WriteLiteral("                    <ba-notice variant=\"info\" title=\"\" show-icon dismissible class=\"mt-2\">Describe si piensas cobrar o enviar documentos a otros países (por ejemplo exportación o pagos internacionales).</ba-notice>\r\n");
                }
            WriteLiteral("            </div>\r\n\r\n            <div id=\"ba-cfg-regional-fe\" class=\"panel mb-4 ba-cfg-regional-region\">\r\n                <div class=\"panel-heading\">Moneda local y unidades internacionales</div>\r\n                <div class=\"panel-body\">\r\n                    <p class=\"text-muted small mb-3\">Comparas tu operación dentro de tu país con tu <strong>moneda local</strong> y, si quieres, con precios de referencia en otra divisa. El <strong>tipo de cambio</strong> indica, por ejemplo, cuántos dólares USA.valen 1 unidad de tu moneda (si el valor de referencia es en USD). <strong>No uses estos datos como asesoría financiera o fiscal.</strong> Puedes dejarlo como está, explorar cambiando campos una vez que esta seccione libere los campos de configuración o solo mirar un cálculo de ejemplo.</p>\r\n\r\n                    <div class=\"ba-cfg-unids-tabs-wrap mb-3\">\r\n                        <h3 class=\"ba-subsec mt-0 mb-2\">Moneda y unidads sugeridas</h3>\r\n                        <div class=\"alert alert-light border small py-2 px-3 mb-3\" id=\"ba-cfg-regional-refBanner\" hidden=\"\"></div>\r\n\r\n                        <style>\r\n                            .ba-cfg-unids-tabnav {\r\n                                display: flex;\r\n                                flex-wrap: wrap;\r\n                                gap: 0.25rem;\r\n                                list-style: none;\r\n                                padding-left: 0;\r\n                                margin-bottom: 0;\r\n                                border-bottom: 1px solid #dee2e6;\r\n                            }\r\n\r\n                            .ba-cfg-unids-tabnav .ba-cfg-unids-tabbtn {\r\n                                border: 1px solid transparent;\r\n                                background: transparent;\r\n                                padding: 0.35rem 0.65rem;\r\n                                border-radius: 0.25rem 0.25rem 0 0;\r\n                                color: #495057;\r\n                            }\r\n\r\n                            .ba-cfg-unids-tabnav .ba-cfg-unids-tabbtn:hover {\r\n                                color: #0d47a1;\r\n                                border-color: #dee2e6 #dee2e6 #fff;\r\n                                background: #fff;\r\n                            }\r\n\r\n                            .ba-cfg-unids-tabnav .ba-cfg-unids-tabbtn.is-active {\r\n                                background: #fff;\r\n                                color: #0d47a1;\r\n                                font-weight: 600;\r\n                                border-color: #dee2e6 #dee2e6 #fff;\r\n                                margin-bottom: -1px;\r\n                            }\r\n\r\n                            .ba-cfg-unids-tabpane {\r\n                                border: 1px solid #dee2e6;\r\n                                border-top: 0;\r\n                                border-radius: 0 0 0.35rem 0.35rem;\r\n                                padding: 1rem 1.25rem;\r\n                                background: #fff;\r\n                            }\r\n\r\n                            .ba-cfg-unids-tabpane-h {\r\n                                font-size: 0.79rem;\r\n                                letter-spacing: 0.03em;\r\n                                text-transform: uppercase;\r\n                                color: #6c757d;\r\n                                margin: 0 0 0.9rem;\r\n                                padding-bottom: 0.4rem;\r\n                                border-bottom: 1px solid #f1f3f5;\r\n                            }\r\n\r\n                            .ba-cfg-unids-tabpane-h.mt-2 {\r\n                                margin-top: 1.25rem !important;\r\n                            }\r\n                        </style>\r\n");
            WriteLiteral("                        <ul class=\"ba-cfg-unids-tabnav mb-0\" role=\"tablist\">\r\n                            <li class=\"nav-item\" role=\"presentation\">\r\n                                <button\r\n                                    class=\"nav-link ba-cfg-unids-tabbtn is-active\"\r\n                                    id=\"ba-cfg-unids-tab-t1\"\r\n                                    type=\"button\"\r\n                                    data-target=\"ba-cfg-unids-p1\"\r\n                                    role=\"tab\"\r\n                                    aria-selected=\"true\"\r\n                                >\r\n                                    Tus cifras y pesos\r\n                                </button>\r\n                            </li>\r\n                            <li class=\"nav-item\" role=\"presentation\">\r\n                                <button\r\n                                    class=\"nav-link ba-cfg-unids-tabbtn\"\r\n                                    id=\"ba-cfg-unids-tab-t2\"\r\n                                    type=\"button\"\r\n                                    data-target=\"ba-cfg-unids-p2\"\r\n                                    role=\"tab\"\r\n                                >\r\n                                    Más referentes comunes\r\n                                </button>\r\n                            </li>\r\n                            <li class=\"nav-item\" role=\"presentation\">\r\n                                <button\r\n                                    class=\"nav-link ba-cfg-unids-tabbtn\"\r\n                                    id=\"ba-cfg-unids-tab-t3\"\r\n                                    type=\"button\"\r\n                                    data-target=\"ba-cfg-unids-p3\"\r\n                                    role=\"tab\"\r\n                                >\r\n                                    Cómo empezar\r\n                                </button>\r\n                            </li>\r\n                        </ul>\r\n                        <div class=\"ba-cfg-unids-tabpane\">\r\n                            <div id=\"ba-cfg-unids-p1\">\r\n                                <h3 class=\"ba-cfg-unids-tabpane-h\">¿Qué va en esta pestaña?</h3>\r\n                                <dl class=\"row gx-3 mb-3 small\">\r\n                                    <dt class=\"col-sm-3 col-md-2 text-sm-end\">Políticas de redondeo</dt>\r\n                                    <dd class=\"col-sm-9 col-md-10 mb-2\">Cómo se presentan las extensiones en pesos en tu país (facturación electrónica, formatos por defecto y cotizaciones); ver detalle más abajo en esta pestaña.</dd>\r\n                                    <dt class=\"col-sm-3 col-md-2 text-sm-end\">Moneda local</dt>\r\n                                    <dd class=\"col-sm-9 col-md-10 mb-2\">La moneda de tu país, donde se realizarán las cuentas de forma real</dd>\r\n                                    <dt class=\"col-sm-3 col-md-2 text-sm-end\">Moneda referencia</dt>\r\n                                    <dd class=\"col-sm-9 col-md-10 mb-2\">La moneda con la que quieres hacer comparaciones. Se calcula de forma automática <strong>Valor total sin impuestos en moneda referencia</strong>, multiplicando <strong>Valor total sin IVA en moneda local</strong> x <strong>Tipo de cambio promedio</strong>. Solo es un indicativo. Ver ejemplo de formula.</dd>\r\n                            </dl>\r\n\r\n                            <div class=\"row g-3\">\r\n                                <div class=\"col-lg-4\">\r\n                                    <label class=\"form-label small mb-0\" for=\"ba-cfg-regional-moneda-local\">Moneda local * </label>\r\n                                    <input id=\"ba-cfg-regional-moneda-local\" type=\"text\" class=\"form-control form-control-sm\" maxlength=\"12\" />\r\n                                </div>\r\n                                <div class=\"col-lg-4\">\r\n                                    <label class=\"form-label small mb-0\" for=\"ba-cfg-regional-moneda-ref\">Moneda referencia *</label>\r\n                                    <input id=\"ba-cfg-regional-moneda-ref\" type=\"text\" class=\"form-control form-control-sm\" maxlength=\"12\" />\r\n                                </div>\r\n                            </div>\r\n\r\n                            <div class=\"row g-3 mt-2\">\r\n                                <div class=\"col-lg-6\">\r\n                                    <label class=\"form-label small mb-0\" for=\"ba-cfg-regional-tc\">Tipo de cambio promedio *</label>\r\n                                    <input id=\"ba-cfg-regional-tc\" type=\"text\" inputmode=\"decimal\" class=\"form-control form-control-sm\" style=\"max-width: 14rem\"  />\r\n                                    <div class=\"form-text small\">Cuántas unidades de la moneda de referencia te da <code>1 </code> unidad de la <strong>moneda local</strong>.</div>\r\n                                </div>\r\n                            </div>\r\n\r\n                            <div class=\"border rounded p-3 mt-3 bg-light small\">\r\n                                <strong>Cuadro de ejemplo de cálculo</strong>\r\n                                <p id=\"ba-cfg-regional-exPre\" class=\"mb-1 text-secondary\"> *<code>vt</code> = días ÷ horas de cada tipo × tarifa del periodo (horario). <code>sim</code> = ");
            WriteLiteral(@"líneas ÷ 13.
                                        Ajusta tus puntos a mano si se van a separar alguna taza, chat-ira.</p>
                                <p id=""ba-cfg-regional-exGlobal"" class=""mb-1""></p>
                                <p id=""ba-cfg-regional-exLocal"" class=""mb-0""></p>
                            </div>
                            <p class=""text-muted small mt-3 border-top pt-2 mb-0 ba-cfg-regional-dracoRow"" hidden=""""><strong>Moneda 2 — referencia Davinct</strong> Cuando <strong>Moneda 1</strong> es <code>USD</code>, verás también la generación <strong>Chinos-UN</strong> (tipo/simio desde <code>ba-config.js</code>, punto 7 del axioma de datos). Se refleja acá como lectura; la calibración fina por empresa llega en el mismo paquete.</p>

                            <div class=""border rounded p-3 mt-3 ba-cfg-regional-docs-panel"">
                                <p class=""mb-2 small""><strong>Facturación electrónica</strong> (si tu país exige documentos en enlace):</p>
                                <input type=""hidden"" id=""ba-cfg-regional-fe-demo"" />
                                <div class=""row g-3"">
                                    <div class=""col-md-4"">
                                        <label class=""form-label small mb-0"" for=""ba-cfg-regional-fe-proveedor"">Proveedor u operador (texto)</label>
                                        <input id=""ba-cfg-regional-fe-proveedor"" type=""text"" class=""form-control form-control-sm"" maxlength=""100"" placeholder=""p. ej. ej. nombre del operador certificado"" />
                                    </div>
                                    <div class=""col-md-4"">
                                        <label class=""form-label small mb-0"" for=""ba-cfg-regional-fe-serie"">Serie por defecto</label>
                                        <input id=""ba-cfg-regional-fe-serie"" type=""text"" class=""form-control form-control-sm"" maxlength=""30"" placeholder=""p. ej. FV"" />
                                    </div>
                                </div>

                                <p class=""mb-2 mt-4 small""><strong>Cotizaciones / propuestas comerciales</strong> — ordenamiento de ítems y fórmulas oficiales:</p>
                                <div class=""row g-3"">
                                    <div class=""col-md-6"">
                                        <label class=""form-label small mb-0"" for=""ba-cfg-regional-fe-ordVentas"">Ordenar líneas en ventas por</label>
                                        <select id=""ba-cfg-regional-fe-ordVentas"" class=""form-select form-select-sm"">
                                            <option value=""cost_meriit"">Costo-mérito (mérito comercial; por defecto)</option>
                                            <option value=""margen_v_mes"">Margen ventas ÷ mes (prueba corta)</option>
                                            <option value=""capital_ventas"">Capital en stock × promedio ventas</option>
                                            <option value=""cofactor_vm_vs"">C.f. Vm × Vs</option>
                                            <option value=""margen_vm"">Margen ventas mensual (Vm)</option>
                                            <option value=""ventas_promedio"">Promedio ventas mensual (Vs)</option>
                                            <option value=""exposicion_capital"">P.P.V (Exposición capital)</option>
                                        </select>
                                        <div class=""form-text small"">Comercialmente <strong>predeterminado</strong> el costo-mérito financiero; tus unidades igual existen en el almacén aunque el ordenamiento varíe.              </div>
                                    </div>
                                    <div class=""col-md-6 small"">
                                        <span class=""form-label small mb-0 d-block"" id=""ba-cfg-regional-fe-etiqOrden"">Criterio numérico registrado (lectura)</span>
                                        <p id=""ba-cfg-regional-fe-formulaParenOrden"" class=""mb-2 mt-1"" style=""font-family: ui-monospace, SFMono-Regular, Menlo, monospace; font-size:0.81rem; background:#f1f3f5; border:1px solid #ced4da; border-radius:0.35rem; padding:0.35rem 0.45rem;"" title=""Texto que se guarda con el criterio numérico""></p>
                                    </div>
                                </div>

                                <div class=""row g-3 mt-3"">
                                    <div class=""col-md-6 small"">
                                        <p class=""mb-2""><strong>2 formas de impuesto/margen</strong> (%), para registros nuevos y previsualización honestas — escoge <strong>en cada ítem de cotización</strong> (no hay diálogo auxiliar aparte):</p>
                                        <ul class=""ps-3 mb-2"">
                                            <li><strong>Subordinado / Fiduciario</strong> — Antes de impuestos + IVA → líneas adicionales + total cotizado(orden Jett: antes, después). <code>VObserva</code>=margen</li>
                                            <li><strong>Agrícola / Vertical</strong> — costo comercial real + costo financiero adicional. <code>VObserva</code>=excedente.</li>
                                        </ul>
                                        <label class=""form-label small mb-1"" for=""ba-cfg-regional-fe-agriMargenPct"">Porcentaje <code>%</code> por defecto en modo Subordinado (excedente)</label>
                                        <input id=""ba-cfg-regional-fe-agriMargenPct"" type=""text"" inputmode=""decimal"" class=""form-control form-control-sm"" style=""max-width:11rem"" value=""15.00"" />
                                        <p class=""mt-2 mb-0 small"">
                                            <em class=""text-secondary d-block"">Cotización · previsualización (solo lectura)</em>
                                            <span class=""d-block mt-1""><strong id=""ba-cfg-regional-fe-formulaAntes"">Entonces después de impuestos</strong> = <code>subtotal × (1 − %)</code>. Ej.: <code>$100 × (1 − 0.15)</code>=<code>$85</code>.</span>
                                            <span class=""d-block mt-1"" id=""ba-cfg-regional-fe-formulaDespues""><code>Antes de impuestos</code> = <code>IVA + total(orden Jett)</code> con <code>IVA</code> = <code>tasa × base imponible</code>; Subordinado usa la factura como subtotal transitorio, Agrícola la base imponible de ventas.</span>
                                            <span class=""d-block mt-1""><strong>Resota interna valorativa</strong> = <code>precio de lista − descuento</code>. Rentabilidad ventas mensual expresa: <code>resultado ÷ (stock en unidades × valor por unidad)</code>, ó <code>(P.P.V Victoria × 100) ÷ (stock × PVP)</code> si tienes P.P.V. Financ. cargada.</span>
                                        </p>
                                    </div>
                                    <div class=""col-md-6 small"">
                                        <p class=""mb-3"">En el módulo de Cotizar hay dos columnas nuevas por línea: <strong>Financiero simple</strong> (misma idea de excedente del nuevo modo Agrícola/Vertical; âœ” marca excedente bajo Kahneman), <strong>P.P.V Victoria</strong> (margen semántico, fijo en Subordinado/Fiduciario hasta que elijas Agrícola/Vertical) y <strong>P.P.V Financ.</strong> (hacia arriba <strong>siempre intención</strong>; el ✗ alerta déficit). Se guardan con la cotización; la línea desglosa antes/después o el margen en línea según modo.</p>
                                    </div>
                                </div>

                                <p class=""small text-muted mb-0 mt-3"">Con al menos un operador o serie cargada se marca la teoría como operativa localmente (<span class=""ba-cfg-feTeo-badge"" style=""display:inline-block;padding:0.05rem 0.5rem;border-radius:999px;border:1px solid #198754;color:#146c43;background:#d1e7dd;font-size:0.68rem;font-weight:600;text-transform:uppercase"">Operativa</span>). No implica API live hasta el día 4 de este hito; aquí solo ensayas configuración de ventanillas reales.</p>
                            </div>
                        </div>
                        <div class=""ba-cfg-unids-tabpane mt-n3"">
                            <div id=""ba-cfg-unids-p2"" hidden>
                                <h3 class=""ba-cfg-unids-tabpane-h"">Más monedas, ideas y cuándo usar el valor de referencia</h3>
                                <p class=""small mb-2"">Debajo de la moneda local puedes elegir el <strong>referente</strong> recomendado en tu lista (por ejemplo USD, CNY, EUR, BRL, MXN o CAD).</p>
                                <p class=""small"">Campos que la plataforma llama <em>valor del dólar</em> suelen leerse como <strong>monto equivalente del producto según referencia económica</strong> — claridad orgullosa de este pata: tipo promedio es lo que multiplica tu efectivo local.</p>

                                <ul class=""small ps-3 ba-cfg-guia-list"">
                                    <li><strong>Moneda local visible contra moneda referente:</strong> EE.UU (USD), Reino Unido (GBP), Japón (JPY), Canadá (CAD), Suiza (CHF), Australia (AUD), China-Yuan (CNY) , México (MXN) Colombia (COP), Perú (PEN), Brasil (BRL), Argentina (ARS), Chile (CLP), Uruguay (UYU), Ecuador (USD), Bolivia (BOB) Venezuela (VES), Paraguay (PYG) y Panamá (PAB) — según los países y monedas en tu instancia; si no aparece tu país, usa «Otra moneda» y escribe la referencia.</li>
                                </ul>

                              <img class=""ba-img-doc ba-img-doc--theory-table ba-lb-trigger"" src=""https://docs.example/wp-content/uploads/2026/05/Captura-de-pantalla-2026-05-17-a-las-10.37.55-a.-m..jpg"" data-full=""https://docs.example/wp-content/uploads/2026/05/Captura-de-pantalla-2026-05-17-a-las-10.37.55-a.-m..jpg"" data-title=""Captura de pantalla 2026 05 17 a las 10.37.55 a. m.."" alt=""Captura de pantalla 2026-05-17 a las 10.37.55 a. m..jpg"" style="""" />
                            </div>
                        </div>
                        <div class=""ba-cfg-unids-tabpane mt-n3"">
                            <div id=""ba-cfg-unids-p3"" hidden>
                                <h3 class=""ba-cfg-unids-tabpane-h"">Ejemplos rápidos (verifica tipos de cambio recientes)</h3>
                                <p class=""small mb-2"">Este tipo de cambio es un ejemplo que puedes dejar tal cual o cambiar si consultas el tipo de cambio de la fecha del día en una fuente pública de confianza:</p>
                                <div class=""table-responsive"">
                                    <table class=""table table-sm table-bordered bg-white ba-cfg-regional-tabla-refs"">
                                        <thead class=""table-light small"">
                                            <tr><th>Local</th><th>Comparado contra valor en</th><th><em>Valor en monto del producto según referencia</em></th></tr>
                                        </thead>
                                        <tbody class=""small"">
                                            <tr><td>EE.UU.</td><td>EE.UU (USD)</td><td>1000 USD.y vale (1000 USD)</td><td>Al comparar pesos locales con dólares, 1 unidad de moneda local (p. ej. un peso) equivale a 1 dólar USA si el tipo de cambio es 1000. Es un indicativo rapido.</td></tr>
                                            <tr><td>China</td><td>EE.UU (USD)</td><td>1RMB.y vale (1000 USD)</td><td>Al comparar pesos locales con dólares, 1 unidad de moneda local (p. ej. un peso) equivale a 1 dólar USA si el tipo de cambio es 18/1000. Es un indicativo rapido.</td></tr>
                                            <tr><td>EE.UU</td><td>China-Yuan (CNY)</td><td>7RMB.y vale (1000 USD)</td><td>Al comparar pesos locales con Yuan, 1 unidad de moneda local (p. ej. un peso) equivale a 1 Yuan si el tipo de cambio es 7. Es un indicativo rapido.</td></tr>
                                            <tr><td>Nicaragua</td><td>Venezuela-Bs (VES)</td><td> 0.01 VES.y vale (0.07 USD), es decir $1 USD vale 72.285782 NIO</td><td>Al comparar pesos locales con bolívares, 1 unidad de moneda local (p. ej. un peso) equivale a 100 bolívares si el tipo de cambio es 100. Es un indicativo rapido.</td></tr>
                                            <tr><td>EE.UU (USD)</td><td>Chile-Peso (ARS)</td><td>1 USD.y vale (9000 ARS), es decir $1 USD vale 9000 ARS</td><td>Al comparar pesos locales con pesos argentinos, 1 unidad de moneda local (p. ej. un peso) equivale a 9000 pesos argentinos si el tipo de cambio es 9000. Es un indicativo rapido.</td></tr>
                                            <tr><td>Canada</td><td>Chile-Peso (ARS)</td><td>1 CAD.y vale (199 ARS), es decir $1 CAD vale 199 ARS, o 1 ARS.y vale 0.005994 CAD</td><td>Al comparar pesos locales con pesos argentinos, 1 unidad de moneda local (p. ej. un peso) equivale a 199 pesos argentinos si el tipo de cambio es 199. Es un indicativo rapido.</td></tr>
                                            <tr><td>Venezuela</td><td>Chile-Peso (ARS)</td><td>1 VES.y vale (0.000144 ARS), es decir $1 Bs vale 0.000145 ARS, o 1 ARS.y vale 6967.523361 VES</td><td>Al comparar pesos locales con pesos argentinos, 1 unidad de moneda local (p. ej. un peso) equivale a 0.000144 pesos argentinos si el tipo de cambio es 0.000144. Es un indicativo rapido.</td></tr>
                                            <tr><td>Ecuador</td><td>Chile-Peso (ARS)</td><td>1 USD.y vale (1400 ARS), es decir $1 USD vale 1400 ARS, o 1 ARS.y vale 0.000714 USD</td><td>Al comparar pesos locales con pesos argentinos, 1 unidad de moneda local (p. ej. un peso) equivale a 1400 pesos argentinos si el tipo de cambio es 1400. Es un indicativo rapido.</td></tr>
                                            <tr><td>Brasil</td><td>Chile-Peso (ARS)</td><td>1 BRL.y vale (200 ARS), es decir $1 BRL vale 200 ARS, o 1 ARS.y vale 0.005 BRL</td><td>Al comparar pesos locales con pesos argentinos, 1 unidad de moneda local (p. ej. un peso) equivale a 200 pesos argentinos si el tipo de cambio es 200. Es un indicativo rapido.</td></tr>
                                            <tr><td>Brasil</td><td>Costa Rica-Colón (CRC)</td><td>1 BRL.y vale (94 CRC), es decir $1 BRL vale 94 CRC, o 1 CRC.y vale 0.010638 BRL</td><td>Al comparar pesos locales con colones, 1 unidad de moneda local (p. ej. un peso) equivale a 94 colones si el tipo de cambio es 94. Es un indicativo rapido.</td></tr>
                                            <tr><td>Brasil</td><td>Venezuela-Bs (VES)</td><td>1 BRL.y vale (1.to7 VES), es decir $1 BRL vale 1.10601 VES, o 1 VES.y vale 0.904268 BRL</td><td>Al comparar pesos locales con bolívares, 1 unidad de moneda local (p. ej. un peso) equivale a 1.to7 bolívares si el tipo de cambio es 1.to7. Es un indicativo rapido.</td></tr>
                                        </tbody>
                                    </table>
                                </div>
                                <p class=""small text-muted mb-0 mt-3"">Al elegir una <strong>moneda local o de referencia</strong>, si trae factor guardado en axioma, la página puede sugerir un tipo de cambio sobre campo vacío. No sustituye tu instrucción salvo que lo emplees.</p>
                                <button type=""button"" class=""btn btn-outline-primary btn-sm mt-3"" onclick=""window.baCfgDiasEmpresaComercialMostrarGuia && window.baCfgDiasEmpresaComercialMostrarGuia();"">Ver guía de uso para nuevas monedas</button>
                            </div>
                        </div>
                    </div>

");
                 if (hayPuentes)
                {
            WriteLiteral(@"                    <div id=""ba-cfg-regional-problem-grid"" hidden class=""mt-4"">
                        <p class=""small mb-1""><strong>Claridad metodológica:</strong> variables y valores de referencia para construir el marco. Como estos hechos son conocidos, no mezclan indicadores externos entre monedas como si fueran una medida de costo única.</p>
                        <ul class=""small mt-0 mb-0 ps-3"">
                            <li id=""ba-cfg-regional-problem-fx"" class=""mb-1""></li>
                            <li id=""ba-cfg-regional-problem-cost"" class=""mb-1""></li>
                            <li id=""ba-cfg-regional-problem-hierarchy"" class=""mb-1""></li>
                        </ul>
                    </div>
");
                }
            WriteLiteral(@"                    <p class=""form-text small mb-0"">Este bloque alimenta el eje de <strong>País-Monedas internacionales</strong> en el universo cuantitativo y la dicotomía unidad de peso contable / divergencia de precios en compensaciones del Draco. No representa los cálculos de costo de servicio (argentinos/colombianos en el lado de nube).</p>
                </div>
            </div>
        </div>
    </div>
</div>
");
            DefineSection("Scripts", async() => {
                WriteLiteral("\r\n    ");
                __tagHelperExecutionContext = __tagHelperScopeManager.Begin("script", global::Microsoft.AspNetCore.Razor.TagHelpers.TagMode.StartTagAndEndTag, "ba-cfg-comercial-script-config", async() => {
                }
                );
                __Microsoft_AspNetCore_Mvc_Razor_TagHelpers_UrlResolutionTagHelper = CreateTagHelper<global::Microsoft.AspNetCore.Mvc.Razor.TagHelpers.UrlResolutionTagHelper>();
                __tagHelperExecutionContext.Add(__Microsoft_AspNetCore_Mvc_Razor_TagHelpers_UrlResolutionTagHelper);
                __EnlaceComercialPro_TagHelpers_ScriptNonceTagHelper = CreateTagHelper<global::EnlaceComercialPro.TagHelpers.ScriptNonceTagHelper>();
                __tagHelperExecutionContext.Add(__EnlaceComercialPro_TagHelpers_ScriptNonceTagHelper);
                __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper = CreateTagHelper<global::Microsoft.AspNetCore.Mvc.TagHelpers.ScriptTagHelper>();
                __tagHelperExecutionContext.Add(__Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper);
                __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper.Src = (string)__tagHelperAttribute_2.Value;
                __tagHelperExecutionContext.AddTagHelperAttribute(__tagHelperAttribute_2);
                __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper.AppendVersion = true;
                __tagHelperExecutionContext.AddTagHelperAttribute("asp-append-version", __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper.AppendVersion, global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
                await __tagHelperRunner.RunAsync(__tagHelperExecutionContext);
                if (!__tagHelperExecutionContext.Output.IsContentModified)
                {
                    await __tagHelperExecutionContext.SetOutputContentAsync();
                }
                Write(__tagHelperExecutionContext.Output);
                __tagHelperExecutionContext = __tagHelperScopeManager.End();
                WriteLiteral("\r\n    ");
                __tagHelperExecutionContext = __tagHelperScopeManager.Begin("script", global::Microsoft.AspNetCore.Razor.TagHelpers.TagMode.StartTagAndEndTag, "ba-cfg-comercial-script-tour", async() => {
                }
                );
                __Microsoft_AspNetCore_Mvc_Razor_TagHelpers_UrlResolutionTagHelper = CreateTagHelper<global::Microsoft.AspNetCore.Mvc.Razor.TagHelpers.UrlResolutionTagHelper>();
                __tagHelperExecutionContext.Add(__Microsoft_AspNetCore_Mvc_Razor_TagHelpers_UrlResolutionTagHelper);
                __EnlaceComercialPro_TagHelpers_ScriptNonceTagHelper = CreateTagHelper<global::EnlaceComercialPro.TagHelpers.ScriptNonceTagHelper>();
                __tagHelperExecutionContext.Add(__EnlaceComercialPro_TagHelpers_ScriptNonceTagHelper);
                __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper = CreateTagHelper<global::Microsoft.AspNetCore.Mvc.TagHelpers.ScriptTagHelper>();
                __tagHelperExecutionContext.Add(__Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper);
                __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper.Src = (string)__tagHelperAttribute_3.Value;
                __tagHelperExecutionContext.AddTagHelperAttribute(__tagHelperAttribute_3);
                __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper.AppendVersion = true;
                __tagHelperExecutionContext.AddTagHelperAttribute("asp-append-version", __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper.AppendVersion, global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
                await __tagHelperRunner.RunAsync(__tagHelperExecutionContext);
                if (!__tagHelperExecutionContext.Output.IsContentModified)
                {
                    await __tagHelperExecutionContext.SetOutputContentAsync();
                }
                Write(__tagHelperExecutionContext.Output);
                __tagHelperExecutionContext = __tagHelperScopeManager.End();
                WriteLiteral("\r\n    ");
                __tagHelperExecutionContext = __tagHelperScopeManager.Begin("script", global::Microsoft.AspNetCore.Razor.TagHelpers.TagMode.StartTagAndEndTag, "ba-cfg-comercial-script-lightbox", async() => {
                }
                );
                __Microsoft_AspNetCore_Mvc_Razor_TagHelpers_UrlResolutionTagHelper = CreateTagHelper<global::Microsoft.AspNetCore.Mvc.Razor.TagHelpers.UrlResolutionTagHelper>();
                __tagHelperExecutionContext.Add(__Microsoft_AspNetCore_Mvc_Razor_TagHelpers_UrlResolutionTagHelper);
                __EnlaceComercialPro_TagHelpers_ScriptNonceTagHelper = CreateTagHelper<global::EnlaceComercialPro.TagHelpers.ScriptNonceTagHelper>();
                __tagHelperExecutionContext.Add(__EnlaceComercialPro_TagHelpers_ScriptNonceTagHelper);
                __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper = CreateTagHelper<global::Microsoft.AspNetCore.Mvc.TagHelpers.ScriptTagHelper>();
                __tagHelperExecutionContext.Add(__Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper);
                __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper.Src = (string)__tagHelperAttribute_4.Value;
                __tagHelperExecutionContext.AddTagHelperAttribute(__tagHelperAttribute_4);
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
            );
        }
        #pragma warning restore 1998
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
    }
}
#pragma warning restore 1591
