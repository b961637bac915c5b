#pragma warning disable 1591
[assembly: global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemAttribute(typeof(AspNetCoreGeneratedDocument.Modulos_Finanzas_Views_TableroFinanciero), @"mvc.1.0.view", @"/Modulos/Finanzas/Views/TableroFinanciero.cshtml")]
namespace AspNetCoreGeneratedDocument
{
    using global::System;
    using global::System.Collections.Generic;
    using global::System.Linq;
    using global::System.Threading.Tasks;
    using global::Microsoft.AspNetCore.Mvc;
    using global::Microsoft.AspNetCore.Mvc.Rendering;
    using global::Microsoft.AspNetCore.Mvc.ViewFeatures;

    [global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemMetadata("Identifier", "/Modulos/Finanzas/Views/TableroFinanciero.cshtml")]
    [global::System.Runtime.CompilerServices.CreateNewOnMetadataUpdate]
    internal sealed partial class Modulos_Finanzas_Views_TableroFinanciero : global::Microsoft.AspNetCore.Mvc.Razor.RazorPage<dynamic>
    {
        private static readonly global::Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute __tagHelperAttribute_0 = new global::Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute(nsj.dltz(2492), new global::Microsoft.AspNetCore.Html.HtmlString(nsj.dltz(2493)), global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
        private static readonly global::Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute __tagHelperAttribute_1 = new global::Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute(nsj.dltz(2494), nsj.dltz(4825), global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
        private static readonly global::Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute __tagHelperAttribute_2 = new global::Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute(nsj.dltz(2484), nsj.dltz(4199), global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
        private static readonly global::Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute __tagHelperAttribute_3 = new global::Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute(nsj.dltz(2484), nsj.dltz(4826), global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
        private static readonly global::Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute __tagHelperAttribute_4 = new global::Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute(nsj.dltz(2484), nsj.dltz(4827), global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);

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
        private global::Microsoft.AspNetCore.Mvc.TagHelpers.LinkTagHelper __Microsoft_AspNetCore_Mvc_TagHelpers_LinkTagHelper;
        private global::EnlaceComercialPro.TagHelpers.ScriptNonceTagHelper __EnlaceComercialPro_TagHelpers_ScriptNonceTagHelper;
        private global::Microsoft.AspNetCore.Mvc.TagHelpers.ScriptTagHelper __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper;

        #pragma warning disable 1998
        public override async global::System.Threading.Tasks.Task ExecuteAsync()
        {
            Layout = "_AdminLayout";
            ViewData[nsj.dltz(2539)] = nsj.dltz(4835);
            ViewData[nsj.dltz(2540)] = nsj.dltz(4836);
            var d = ViewData[nsj.dltz(4837)] as EnlaceComercialPro.Models.DashboardMetrics ?? new EnlaceComercialPro.Models.DashboardMetrics();
            var chartData = ViewData[nsj.dltz(4838)] as IEnumerable<EnlaceComercialPro.Models.ChartDataPoint> ?? new List<EnlaceComercialPro.Models.ChartDataPoint>();
            int month = ViewBag.Month ?? DateTime.Now.Month;
            int year = ViewBag.Year ?? DateTime.Now.Year;
            var dashSec = ViewData[nsj.dltz(4839)] as Dictionary<string, bool>;
            bool HasSection(string name) => dashSec == null || (dashSec.TryGetValue(name, out var enabled) && enabled);
            bool hasVentas = HasSection("Ventas");
            bool hasCreditos = HasSection("Creditos");
            bool hasGastos = HasSection("Gastos");
            bool hasFlujoCajaGlobal = HasSection("Flujo_Caja_Global");

            var mx = new System.Globalization.CultureInfo("es-MX");
            var inv = System.Globalization.CultureInfo.InvariantCulture;
            string FormatMoney(decimal val) => val.ToString("C0", mx);
            // Crecimiento con signo: +12.5%
            string FormatGrowth(decimal? val)
            {
                if (!val.HasValue) return nsj.dltz(4828);
                var amt = val.Value;
                var sign = amt > 0 ? nsj.dltz(3691) : "";
                return sign + amt.ToString(nsj.dltz(4829), mx) + nsj.dltz(4830);
            }
            static string GrowthClass(decimal? val)
            {
                if (!val.HasValue) return "";
                var amt = val.Value;
                return amt > 0 ? nsj.dltz(3979) : nsj.dltz(3977);
            }

            decimal MetaPctVentas = d.MetaVentasMes > 0 ? (d.VentasMes * 100) / d.MetaVentasMes : 0;
            decimal MetaPctCobranza = d.MetaCobranzaMes > 0 ? (d.CobranzaMes * 100) / d.MetaCobranzaMes : 0;
            decimal? GrowthVentasMes = (d.VentasMes > 0 && d.VentasMesAnteriorAnio > 0)
                ? ((d.VentasMes - d.VentasMesAnteriorAnio) / d.VentasMesAnteriorAnio) * 100 : null;
            decimal? GrowthCobranzaMes = (d.CobranzaMes > 0 && d.CobranzaMesAnteriorAnio > 0)
                ? ((d.CobranzaMes - d.CobranzaMesAnteriorAnio) / d.CobranzaMesAnteriorAnio) * 100 : null;

            WriteLiteral("\r\n");
            DefineSection(nsj.dltz(2548), async() => {
                WriteLiteral("\r\n    ");
                __tagHelperExecutionContext = __tagHelperScopeManager.Begin(nsj.dltz(2661), global::Microsoft.AspNetCore.Razor.TagHelpers.TagMode.SelfClosing, nsj.dltz(4831), async() => {
                }
                );
                __Microsoft_AspNetCore_Mvc_Razor_TagHelpers_UrlResolutionTagHelper = CreateTagHelper<global::Microsoft.AspNetCore.Mvc.Razor.TagHelpers.UrlResolutionTagHelper>();
                __tagHelperExecutionContext.Add(__Microsoft_AspNetCore_Mvc_Razor_TagHelpers_UrlResolutionTagHelper);
                __Microsoft_AspNetCore_Mvc_TagHelpers_LinkTagHelper = CreateTagHelper<global::Microsoft.AspNetCore.Mvc.TagHelpers.LinkTagHelper>();
                __tagHelperExecutionContext.Add(__Microsoft_AspNetCore_Mvc_TagHelpers_LinkTagHelper);
                __tagHelperExecutionContext.AddHtmlAttribute(__tagHelperAttribute_0);
                __Microsoft_AspNetCore_Mvc_TagHelpers_LinkTagHelper.Href = (string)__tagHelperAttribute_1.Value;
                __tagHelperExecutionContext.AddTagHelperAttribute(__tagHelperAttribute_1);
                __Microsoft_AspNetCore_Mvc_TagHelpers_LinkTagHelper.AppendVersion = global::System.Convert.ToBoolean("true");
                __tagHelperExecutionContext.AddTagHelperAttribute(nsj.dltz(2649), __Microsoft_AspNetCore_Mvc_TagHelpers_LinkTagHelper.AppendVersion, global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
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
            WriteLiteral(nsj.dltz(4843));
            Write(year);
            WriteLiteral(nsj.dltz(4844));
            Write(month);
            WriteLiteral(nsj.dltz(4845));
            BeginWriteAttribute(nsj.dltz(2563), nsj.dltz(2564), (int)nsh.dltr(3144), nsj.dltz(2553), (int)nsh.dltr(3145), 1);
            WriteAttributeValue("", (int)nsh.dltr(3146), year + nsj.dltz(3247) + month.ToString(nsj.dltz(3248)), (int)nsh.dltr(3146), (int)nsh.dltr(366), false);
            EndWriteAttribute();
            WriteLiteral(nsj.dltz(4846));
            if (hasVentas && d.VentasCanceladasMesSiguiente > 0)
            {
                WriteLiteral(nsj.dltz(4847));
                Write(FormatMoney(d.VentasCanceladasMesSiguiente));
                WriteLiteral(nsj.dltz(4848));
            }
            WriteLiteral("\r\n");
            if (hasVentas || hasCreditos)
            {
                WriteLiteral(nsj.dltz(4849));
                if (hasVentas)
                {
                    WriteLiteral(nsj.dltz(4850));
                }
                WriteLiteral(nsj.dltz(4851));
                if (hasVentas)
                {
                    WriteLiteral(nsj.dltz(4852));
                    Write(d.VentasMes.ToString(inv));
                    WriteLiteral(nsj.dltz(4853));
                    Write(d.VentasNetasMes.ToString(inv));
                    WriteLiteral(nsj.dltz(4854));
                    Write(d.VentasAño.ToString(inv));
                    WriteLiteral(nsj.dltz(4855));
                    Write(d.VentasNetasAño.ToString(inv));
                    WriteLiteral(nsj.dltz(4856));
                    Write(d.MetaVentasMes.ToString(inv));
                    WriteLiteral(nsj.dltz(4857));
                    Write(FormatMoney(d.VentasMes));
                    WriteLiteral(nsj.dltz(4858));
                    Write(FormatMoney(d.VentasAño));
                    WriteLiteral(nsj.dltz(4859));
                    if (d.MetaVentasMes > 0)
                    {
                        WriteLiteral(nsj.dltz(4860));
                        Write(d.MetaVentasManual ? "(manual)" : "(auto)");
                        WriteLiteral(nsj.dltz(4863));
                        Write(FormatMoney(d.MetaVentasMes));
                        WriteLiteral(nsj.dltz(4864));
                        BeginWriteAttribute(nsj.dltz(2551), nsj.dltz(2552), (int)nsh.dltr(3147), nsj.dltz(2553), (int)nsh.dltr(3148), 3);
                        WriteAttributeValue("", (int)nsh.dltr(3149), nsj.dltz(3887), (int)nsh.dltr(3149), (int)nsh.dltr(18), true);
                        WriteAttributeValue(nsj.dltz(2555), (int)nsh.dltr(3150), nsj.dltz(4008), (int)nsh.dltr(3151), (int)nsh.dltr(30), true);
                        WriteAttributeValue("", (int)nsh.dltr(3152), MetaPctVentas >= 100 ? nsj.dltz(4655) : MetaPctVentas >= 70 ? nsj.dltz(4656) : nsj.dltz(4657), (int)nsh.dltr(3152), (int)nsh.dltr(1351), false);
                        EndWriteAttribute();
                        WriteLiteral(nsj.dltz(4865));
                        Write(MetaPctVentas.ToString(nsj.dltz(4829), mx));
                        WriteLiteral(nsj.dltz(4866));
                        BeginWriteAttribute(nsj.dltz(3678), nsj.dltz(3679), (int)nsh.dltr(3153), nsj.dltz(2553), (int)nsh.dltr(3154), 1);
                        WriteAttributeValue("", (int)nsh.dltr(3155), d.MetaVentasMes.ToString(inv), (int)nsh.dltr(3155), (int)nsh.dltr(365), false);
                        EndWriteAttribute();
                        BeginWriteAttribute(nsj.dltz(2563), nsj.dltz(2564), (int)nsh.dltr(3156), nsj.dltz(2553), (int)nsh.dltr(3157), 1);
                        WriteAttributeValue("", (int)nsh.dltr(3158), (d.VentasMes / d.MetaVentasMes).ToString(inv), (int)nsh.dltr(3158), (int)nsh.dltr(1358), false);
                        EndWriteAttribute();
                        WriteLiteral(nsj.dltz(4867));
                    }
                    WriteLiteral(nsj.dltz(4868));
                }
                if (hasCreditos)
                {
                    WriteLiteral(nsj.dltz(4869));
                    Write(FormatMoney(d.CobranzaMes));
                    WriteLiteral(nsj.dltz(4870));
                    Write(FormatMoney(d.CobranzaAño));
                    WriteLiteral(nsj.dltz(3506));
                    if (d.MetaCobranzaMes > 0)
                    {
                        WriteLiteral(nsj.dltz(4860));
                        Write(d.MetaCobranzaManual ? "(manual)" : "(auto)");
                        WriteLiteral(nsj.dltz(4863));
                        Write(FormatMoney(d.MetaCobranzaMes));
                        WriteLiteral(nsj.dltz(4864));
                        BeginWriteAttribute(nsj.dltz(2551), nsj.dltz(2552), (int)nsh.dltr(3159), nsj.dltz(2553), (int)nsh.dltr(3160), 3);
                        WriteAttributeValue("", (int)nsh.dltr(3161), nsj.dltz(3887), (int)nsh.dltr(3161), (int)nsh.dltr(18), true);
                        WriteAttributeValue(nsj.dltz(2555), (int)nsh.dltr(3162), nsj.dltz(4008), (int)nsh.dltr(3163), (int)nsh.dltr(30), true);
                        WriteAttributeValue("", (int)nsh.dltr(3164), MetaPctCobranza >= 100 ? nsj.dltz(4655) : MetaPctCobranza >= 70 ? nsj.dltz(4656) : nsj.dltz(4657), (int)nsh.dltr(3164), (int)nsh.dltr(1353), false);
                        EndWriteAttribute();
                        WriteLiteral(nsj.dltz(3320));
                        Write(MetaPctCobranza.ToString(nsj.dltz(4829), mx));
                        WriteLiteral(nsj.dltz(4871));
                        BeginWriteAttribute(nsj.dltz(3678), nsj.dltz(3679), (int)nsh.dltr(3165), nsj.dltz(2553), (int)nsh.dltr(3166), 1);
                        WriteAttributeValue("", (int)nsh.dltr(3167), d.MetaCobranzaMes.ToString(inv), (int)nsh.dltr(3167), (int)nsh.dltr(1292), false);
                        EndWriteAttribute();
                        BeginWriteAttribute(nsj.dltz(2563), nsj.dltz(2564), (int)nsh.dltr(3168), nsj.dltz(2553), (int)nsh.dltr(3169), 1);
                        WriteAttributeValue("", (int)nsh.dltr(3170), (d.CobranzaMes / d.MetaCobranzaMes).ToString(inv), (int)nsh.dltr(3170), (int)nsh.dltr(1362), false);
                        EndWriteAttribute();
                        WriteLiteral(nsj.dltz(4872));
                    }
                    WriteLiteral(nsj.dltz(4873));
                    BeginWriteAttribute(nsj.dltz(2551), nsj.dltz(2552), (int)nsh.dltr(3171), nsj.dltz(2553), (int)nsh.dltr(3172), 3);
                    WriteAttributeValue("", (int)nsh.dltr(3173), nsj.dltz(4017), (int)nsh.dltr(3173), (int)nsh.dltr(30), true);
                    WriteAttributeValue(nsj.dltz(2555), (int)nsh.dltr(3174), nsj.dltz(4018), (int)nsh.dltr(3175), (int)nsh.dltr(48), true);
                    WriteAttributeValue(nsj.dltz(2555), (int)nsh.dltr(3176), d.SaldoVencidoFacturas > 0 ? nsj.dltz(4491) : "", (int)nsh.dltr(3177), (int)nsh.dltr(1364), false);
                    EndWriteAttribute();
                    WriteLiteral(nsj.dltz(4874));
                    Write(FormatMoney(d.SaldoVencidoFacturas));
                    WriteLiteral(nsj.dltz(4875));
                }
                if (hasVentas)
                {
                    WriteLiteral(nsj.dltz(4876));
                    BeginWriteAttribute(nsj.dltz(2551), nsj.dltz(2552), (int)nsh.dltr(3178), nsj.dltz(2553), (int)nsh.dltr(3179), 3);
                    WriteAttributeValue("", (int)nsh.dltr(3180), nsj.dltz(4017), (int)nsh.dltr(3180), (int)nsh.dltr(30), true);
                    WriteAttributeValue(nsj.dltz(2555), (int)nsh.dltr(3181), nsj.dltz(4018), (int)nsh.dltr(3182), (int)nsh.dltr(48), true);
                    WriteAttributeValue(nsj.dltz(2555), (int)nsh.dltr(3183), d.CanceladasMes > 0 ? nsj.dltz(4491) : "", (int)nsh.dltr(3184), (int)nsh.dltr(1357), false);
                    EndWriteAttribute();
                    WriteLiteral(nsj.dltz(4877));
                    Write(FormatMoney(d.CanceladasMes));
                    WriteLiteral(nsj.dltz(4870));
                    Write(FormatMoney(d.CanceladasAño));
                    WriteLiteral(nsj.dltz(4878));
                    Write(FormatMoney(d.NotasCreditoMes));
                    WriteLiteral(nsj.dltz(4870));
                    Write(FormatMoney(d.NotasCreditoAño));
                    WriteLiteral(nsj.dltz(4879));
                }
                WriteLiteral(nsj.dltz(3505));
            }
            WriteLiteral("\r\n");
            if (hasCreditos)
            {
                WriteLiteral(nsj.dltz(4880));
                Write(FormatMoney(d.SaldoTotalCR));
                WriteLiteral(nsj.dltz(4881));
                Write(FormatMoney(d.SaldoVigenteCR));
                WriteLiteral(nsj.dltz(4882));
                BeginWriteAttribute(nsj.dltz(2551), nsj.dltz(2552), (int)nsh.dltr(3185), nsj.dltz(2553), (int)nsh.dltr(3186), 3);
                WriteAttributeValue("", (int)nsh.dltr(3187), nsj.dltz(4017), (int)nsh.dltr(3187), (int)nsh.dltr(30), true);
                WriteAttributeValue(nsj.dltz(2555), (int)nsh.dltr(3188), nsj.dltz(4018), (int)nsh.dltr(3189), (int)nsh.dltr(48), true);
                WriteAttributeValue(nsj.dltz(2555), (int)nsh.dltr(3190), d.SaldoVencidoCR > 0 ? nsj.dltz(4491) : "", (int)nsh.dltr(3191), (int)nsh.dltr(1358), false);
                EndWriteAttribute();
                WriteLiteral(nsj.dltz(4883));
                Write(FormatMoney(d.SaldoVencidoCR));
                WriteLiteral(nsj.dltz(4884));
            }
            WriteLiteral("\r\n");
            if (hasGastos || hasFlujoCajaGlobal)
            {
                WriteLiteral(nsj.dltz(4885));
                if (hasGastos)
                {
                    WriteLiteral(nsj.dltz(4886));
                    Write(FormatMoney(d.GastosMes));
                    WriteLiteral(nsj.dltz(4870));
                    Write(FormatMoney(d.GastosAño));
                    WriteLiteral(nsj.dltz(4887));
                    Write(FormatMoney(d.ComprasMes));
                    WriteLiteral(nsj.dltz(4870));
                    Write(FormatMoney(d.ComprasAño));
                    WriteLiteral(nsj.dltz(4888));
                    Write(FormatMoney(d.PagosMes));
                    WriteLiteral(nsj.dltz(4870));
                    Write(FormatMoney(d.PagosAño));
                    WriteLiteral(nsj.dltz(4879));
                }
                if (hasFlujoCajaGlobal)
                {
                    WriteLiteral(nsj.dltz(4889));
                    Write(FormatMoney(d.XmlIngresosMes));
                    WriteLiteral(nsj.dltz(4890));
                    Write(FormatMoney(d.XmlPagosMes));
                    WriteLiteral(nsj.dltz(4891));
                    Write(FormatMoney(d.XmlIngresosMes - d.XmlPagosMes));
                    WriteLiteral(nsj.dltz(4879));
                }
                WriteLiteral(nsj.dltz(3505));
            }
            WriteLiteral("\r\n");
            if (hasVentas || hasCreditos)
            {
                WriteLiteral(nsj.dltz(4892));
                if (chartData.Any())
                {
                    WriteLiteral(nsj.dltz(4893));
                    Write(System.Text.Json.JsonSerializer.Serialize(chartData));
                    WriteLiteral(nsj.dltz(4894));
                }
                else
                {
                    WriteLiteral(nsj.dltz(4895));
                }
                WriteLiteral(nsj.dltz(4896));
                WriteLiteral(nsj.dltz(4897));
                Write(year);
                WriteLiteral(nsj.dltz(4898));
                if (hasVentas)
                {
                    WriteLiteral(nsj.dltz(4899));
                    Write(FormatMoney(d.VentasAño));
                    WriteLiteral(nsj.dltz(4900));
                }
                if (hasCreditos)
                {
                    WriteLiteral(nsj.dltz(4901));
                    Write(FormatMoney(d.CobranzaAño));
                    WriteLiteral(nsj.dltz(4900));
                }
                WriteLiteral(nsj.dltz(4902));
                Write(year);
                WriteLiteral(nsj.dltz(4903));
                foreach (var mes in d.AcumuladoMensual)
                {
                    WriteLiteral(nsj.dltz(4904));
                    BeginWriteAttribute(nsj.dltz(2551), nsj.dltz(2552), (int)nsh.dltr(2615), nsj.dltz(2553), (int)nsh.dltr(3192), 2);
                    WriteAttributeValue("", (int)nsh.dltr(3193), nsj.dltz(4905), (int)nsh.dltr(3193), 7, true);
                    WriteAttributeValue(nsj.dltz(2555), (int)nsh.dltr(3194), mes.Mes == month ? nsj.dltz(4906) : "", (int)nsh.dltr(3195), (int)nsh.dltr(1346), false);
                    EndWriteAttribute();
                    WriteLiteral(nsj.dltz(3320));
                    Write(mes.NombreMes);
                    WriteLiteral(nsj.dltz(4907));
                }
                WriteLiteral(nsj.dltz(4908));
                if (hasVentas)
                {
                    WriteLiteral(nsj.dltz(4909));
                    foreach (var mes in d.AcumuladoMensual)
                    {
                        WriteLiteral(nsj.dltz(4910));
                        BeginWriteAttribute(nsj.dltz(2551), nsj.dltz(2552), (int)nsh.dltr(3196), nsj.dltz(2553), (int)nsh.dltr(3197), 2);
                        WriteAttributeValue("", (int)nsh.dltr(3198), nsj.dltz(4905), (int)nsh.dltr(3198), 7, true);
                        WriteAttributeValue(nsj.dltz(2555), (int)nsh.dltr(3199), mes.Mes == month ? nsj.dltz(4906) : "", (int)nsh.dltr(3200), (int)nsh.dltr(1346), false);
                        EndWriteAttribute();
                        WriteLiteral(nsj.dltz(3320));
                        Write(FormatMoney(mes.VentasCorte));
                        WriteLiteral(nsj.dltz(4911));
                    }
                    WriteLiteral(nsj.dltz(4912));
                    foreach (var mes in d.AcumuladoMensual)
                    {
                        WriteLiteral(nsj.dltz(4910));
                        BeginWriteAttribute(nsj.dltz(2551), nsj.dltz(2552), (int)nsh.dltr(3201), nsj.dltz(2553), (int)nsh.dltr(3202), 2);
                        WriteAttributeValue("", (int)nsh.dltr(3203), nsj.dltz(4905), (int)nsh.dltr(3203), 7, true);
                        WriteAttributeValue(nsj.dltz(2555), (int)nsh.dltr(3204), mes.Mes == month ? nsj.dltz(4906) : "", (int)nsh.dltr(3205), (int)nsh.dltr(1346), false);
                        EndWriteAttribute();
                        WriteLiteral(nsj.dltz(3320));
                        Write(FormatMoney(mes.Ventas));
                        WriteLiteral(nsj.dltz(2555));
                        if ((mes.VentasCorte - mes.Ventas) > 0)
                        {
                            WriteLiteral(nsj.dltz(4913));
                            Write(FormatMoney(mes.VentasCorte - mes.Ventas));
                            WriteLiteral(nsj.dltz(3874));
                        }
                        WriteLiteral(nsj.dltz(4911));
                    }
                    WriteLiteral(nsj.dltz(4914));
                }
                if (hasCreditos)
                {
                    WriteLiteral(nsj.dltz(4915));
                    foreach (var mes in d.AcumuladoMensual)
                    {
                        WriteLiteral(nsj.dltz(4910));
                        BeginWriteAttribute(nsj.dltz(2551), nsj.dltz(2552), (int)nsh.dltr(3206), nsj.dltz(2553), (int)nsh.dltr(3207), 2);
                        WriteAttributeValue("", (int)nsh.dltr(3208), nsj.dltz(4905), (int)nsh.dltr(3208), 7, true);
                        WriteAttributeValue(nsj.dltz(2555), (int)nsh.dltr(3209), mes.Mes == month ? nsj.dltz(4906) : "", (int)nsh.dltr(3210), (int)nsh.dltr(1346), false);
                        EndWriteAttribute();
                        WriteLiteral(nsj.dltz(3320));
                        Write(FormatMoney(mes.CobranzaCorte));
                        WriteLiteral(nsj.dltz(4911));
                    }
                    WriteLiteral(nsj.dltz(4916));
                    foreach (var mes in d.AcumuladoMensual)
                    {
                        WriteLiteral(nsj.dltz(4910));
                        BeginWriteAttribute(nsj.dltz(2551), nsj.dltz(2552), (int)nsh.dltr(3211), nsj.dltz(2553), (int)nsh.dltr(3212), 2);
                        WriteAttributeValue("", (int)nsh.dltr(3213), nsj.dltz(4905), (int)nsh.dltr(3213), 7, true);
                        WriteAttributeValue(nsj.dltz(2555), (int)nsh.dltr(2632), mes.Mes == month ? nsj.dltz(4906) : "", (int)nsh.dltr(3214), (int)nsh.dltr(1346), false);
                        EndWriteAttribute();
                        WriteLiteral(nsj.dltz(3320));
                        Write(FormatMoney(mes.Cobranza));
                        WriteLiteral(nsj.dltz(2555));
                        if ((mes.CobranzaCorte - mes.Cobranza) > 0)
                        {
                            WriteLiteral(nsj.dltz(4913));
                            Write(FormatMoney(mes.CobranzaCorte - mes.Cobranza));
                            WriteLiteral(nsj.dltz(3874));
                        }
                        WriteLiteral(nsj.dltz(4911));
                    }
                    WriteLiteral(nsj.dltz(4914));
                }
                if (hasVentas && hasCreditos)
                {
                    WriteLiteral(nsj.dltz(4917));
                    foreach (var mes in d.AcumuladoMensual)
                    {
                        WriteLiteral(nsj.dltz(4910));
                        BeginWriteAttribute(nsj.dltz(2551), nsj.dltz(2552), (int)nsh.dltr(3215), nsj.dltz(2553), (int)nsh.dltr(3216), 3);
                        WriteAttributeValue("", (int)nsh.dltr(3217), nsj.dltz(4905), (int)nsh.dltr(3217), 7, true);
                        WriteAttributeValue(nsj.dltz(2555), (int)nsh.dltr(3218), mes.Mes == month ? nsj.dltz(4906) : "", (int)nsh.dltr(3219), (int)nsh.dltr(1346), false);
                        WriteAttributeValue(nsj.dltz(2555), (int)nsh.dltr(3220), (mes.Ventas - mes.Cobranza) > 0 ? nsj.dltz(4918) : "", (int)nsh.dltr(3221), (int)nsh.dltr(1354), false);
                        EndWriteAttribute();
                        WriteLiteral(nsj.dltz(3320));
                        Write(FormatMoney(mes.Ventas - mes.Cobranza));
                        WriteLiteral(nsj.dltz(4911));
                    }
                    WriteLiteral(nsj.dltz(4914));
                }
                WriteLiteral(nsj.dltz(4919));
                WriteLiteral(nsj.dltz(4920));
                if (!d.TopClientesUnified.Any())
                {
                    WriteLiteral(nsj.dltz(4921));
                }
                else
                {
                    WriteLiteral(nsj.dltz(4922));
                    foreach (var t in d.TopClientesUnified)
                    {
                        WriteLiteral(nsj.dltz(4923));
                        Write(t.BusinessEntityID);
                        WriteLiteral(nsj.dltz(4924));
                        Write(t.Nombre);
                        WriteLiteral(nsj.dltz(4925));
                        Write(t.Nombre);
                        WriteLiteral(nsj.dltz(4926));
                        Write(FormatMoney(t.MontoFactura));
                        WriteLiteral(nsj.dltz(4927));
                        Write(FormatMoney(t.MontoCR));
                        WriteLiteral(nsj.dltz(4928));
                        BeginWriteAttribute(nsj.dltz(2563), nsj.dltz(2564), (int)nsh.dltr(3222), nsj.dltz(2553), (int)nsh.dltr(3223), 1);
                        WriteAttributeValue("", (int)nsh.dltr(3224), Math.Clamp(t.PorcentajeFactura, BitConverter.Int64BitsToDouble(nsh.dltr(3225)), BitConverter.Int64BitsToDouble(nsh.dltr(3226))).ToString(inv), (int)nsh.dltr(3224), (int)nsh.dltr(1359), false);
                        EndWriteAttribute();
                        BeginWriteAttribute(nsj.dltz(4144), nsj.dltz(4145), (int)nsh.dltr(3227), nsj.dltz(2553), (int)nsh.dltr(3228), 3);
                        WriteAttributeValue("", (int)nsh.dltr(3229), nsj.dltz(4929), (int)nsh.dltr(3229), (int)nsh.dltr(19), true);
                        WriteAttributeValue(nsj.dltz(2555), (int)nsh.dltr(3230), nsj.dltz(3061), (int)nsh.dltr(3231), 3, true);
                        WriteAttributeValue(nsj.dltz(2555), (int)nsh.dltr(3232), t.Nombre, (int)nsh.dltr(3037), (int)nsh.dltr(19), false);
                        EndWriteAttribute();
                        WriteLiteral(nsj.dltz(4930));
                        BeginWriteAttribute(nsj.dltz(2563), nsj.dltz(2564), (int)nsh.dltr(3233), nsj.dltz(2553), (int)nsh.dltr(3234), 1);
                        WriteAttributeValue("", (int)nsh.dltr(3235), Math.Clamp(t.PorcentajeCR, BitConverter.Int64BitsToDouble(nsh.dltr(3225)), BitConverter.Int64BitsToDouble(nsh.dltr(3226))).ToString(inv), (int)nsh.dltr(3235), (int)nsh.dltr(1354), false);
                        EndWriteAttribute();
                        BeginWriteAttribute(nsj.dltz(4144), nsj.dltz(4145), (int)nsh.dltr(3236), nsj.dltz(2553), (int)nsh.dltr(3237), 5);
                        WriteAttributeValue("", (int)nsh.dltr(3238), nsj.dltz(4931), (int)nsh.dltr(3238), 2, true);
                        WriteAttributeValue(nsj.dltz(2555), (int)nsh.dltr(3239), nsj.dltz(4932), (int)nsh.dltr(3240), 7, true);
                        WriteAttributeValue(nsj.dltz(2555), (int)nsh.dltr(3241), nsj.dltz(4933), (int)nsh.dltr(3242), 7, true);
                        WriteAttributeValue(nsj.dltz(2555), (int)nsh.dltr(3243), nsj.dltz(3061), (int)nsh.dltr(3244), 3, true);
                        WriteAttributeValue(nsj.dltz(2555), (int)nsh.dltr(3245), t.Nombre, (int)nsh.dltr(3246), (int)nsh.dltr(19), false);
                        EndWriteAttribute();
                        WriteLiteral(nsj.dltz(4934));
                    }
                    WriteLiteral(nsj.dltz(4935));
                }
                WriteLiteral(nsj.dltz(4936));
                if (hasVentas)
                {
                    WriteLiteral(nsj.dltz(4937));
                    BeginWriteAttribute(nsj.dltz(2551), nsj.dltz(2552), (int)nsh.dltr(3247), nsj.dltz(2553), (int)nsh.dltr(3248), 3);
                    WriteAttributeValue("", (int)nsh.dltr(3249), nsj.dltz(4938), (int)nsh.dltr(3249), (int)nsh.dltr(31), true);
                    WriteAttributeValue(nsj.dltz(2555), (int)nsh.dltr(3250), nsj.dltz(4939), (int)nsh.dltr(3251), (int)nsh.dltr(34), true);
                    WriteAttributeValue("", (int)nsh.dltr(3252), GrowthClass(GrowthVentasMes), (int)nsh.dltr(3252), (int)nsh.dltr(32), false);
                    EndWriteAttribute();
                    WriteLiteral(nsj.dltz(4940));
                    Write(d.EsComparativoMTD ? nsj.dltz(4941) : "");
                    WriteLiteral(nsj.dltz(4942));
                    Write(FormatGrowth(GrowthVentasMes));
                    WriteLiteral(nsj.dltz(4943));
                }
                if (hasCreditos)
                {
                    WriteLiteral(nsj.dltz(4937));
                    BeginWriteAttribute(nsj.dltz(2551), nsj.dltz(2552), (int)nsh.dltr(3253), nsj.dltz(2553), (int)nsh.dltr(3254), 3);
                    WriteAttributeValue("", (int)nsh.dltr(3255), nsj.dltz(4938), (int)nsh.dltr(3255), (int)nsh.dltr(31), true);
                    WriteAttributeValue(nsj.dltz(2555), (int)nsh.dltr(3256), nsj.dltz(4939), (int)nsh.dltr(3257), (int)nsh.dltr(34), true);
                    WriteAttributeValue("", (int)nsh.dltr(3258), GrowthClass(GrowthCobranzaMes), (int)nsh.dltr(3258), (int)nsh.dltr(34), false);
                    EndWriteAttribute();
                    WriteLiteral(nsj.dltz(4944));
                    Write(d.EsComparativoMTD ? nsj.dltz(4941) : "");
                    WriteLiteral(nsj.dltz(4942));
                    Write(FormatGrowth(GrowthCobranzaMes));
                    WriteLiteral(nsj.dltz(4943));
                }
                WriteLiteral(nsj.dltz(4945));
                foreach (var rec in EnlaceComercialPro.Modulos.Finanzas.Servicios.TableroFinancieroAnalisis.Recomendaciones(d, hasVentas, hasCreditos))
                {
                    WriteLiteral(nsj.dltz(4946));
                    BeginWriteAttribute(nsj.dltz(2551), nsj.dltz(2552), (int)nsh.dltr(3259), nsj.dltz(2553), (int)nsh.dltr(3260), 3);
                    WriteAttributeValue("", (int)nsh.dltr(3261), nsj.dltz(3887), (int)nsh.dltr(3261), (int)nsh.dltr(18), true);
                    WriteAttributeValue(nsj.dltz(2555), (int)nsh.dltr(3262), nsj.dltz(4008), (int)nsh.dltr(3263), (int)nsh.dltr(30), true);
                    WriteAttributeValue("", (int)nsh.dltr(3264), rec.Tono, (int)nsh.dltr(3264), 7, false);
                    EndWriteAttribute();
                    WriteLiteral(nsj.dltz(3896));
                    BeginWriteAttribute(nsj.dltz(2551), nsj.dltz(2552), (int)nsh.dltr(3265), nsj.dltz(2553), (int)nsh.dltr(3266), 3);
                    WriteAttributeValue("", (int)nsh.dltr(3267), nsj.dltz(2554), (int)nsh.dltr(3267), 2, true);
                    WriteAttributeValue(nsj.dltz(2555), (int)nsh.dltr(3268), rec.Icono, (int)nsh.dltr(3269), 8, false);
                    WriteAttributeValue(nsj.dltz(2555), (int)nsh.dltr(3270), nsj.dltz(3496), (int)nsh.dltr(3271), 5, true);
                    EndWriteAttribute();
                    WriteLiteral(nsj.dltz(4947));
                    Write(rec.Titulo);
                    WriteLiteral(nsj.dltz(4948));
                    Write(rec.Texto);
                    WriteLiteral(nsj.dltz(4949));
                }
                WriteLiteral(nsj.dltz(4950));
            }
            WriteLiteral(nsj.dltz(4951));
            WriteLiteral(nsj.dltz(4952));
            DefineSection("Scripts", async() => {
                WriteLiteral("\r\n    ");
                __tagHelperExecutionContext = __tagHelperScopeManager.Begin(nsj.dltz(2647), global::Microsoft.AspNetCore.Razor.TagHelpers.TagMode.StartTagAndEndTag, nsj.dltz(4832), async() => {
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
                __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper.AppendVersion = global::System.Convert.ToBoolean("true");
                __tagHelperExecutionContext.AddTagHelperAttribute(nsj.dltz(2649), __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper.AppendVersion, global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
                await __tagHelperRunner.RunAsync(__tagHelperExecutionContext);
                if (!__tagHelperExecutionContext.Output.IsContentModified)
                {
                    await __tagHelperExecutionContext.SetOutputContentAsync();
                }
                Write(__tagHelperExecutionContext.Output);
                __tagHelperExecutionContext = __tagHelperScopeManager.End();
                WriteLiteral("\r\n    ");
                __tagHelperExecutionContext = __tagHelperScopeManager.Begin(nsj.dltz(2647), global::Microsoft.AspNetCore.Razor.TagHelpers.TagMode.StartTagAndEndTag, nsj.dltz(4833), async() => {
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
                __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper.AppendVersion = global::System.Convert.ToBoolean("true");
                __tagHelperExecutionContext.AddTagHelperAttribute(nsj.dltz(2649), __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper.AppendVersion, global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
                await __tagHelperRunner.RunAsync(__tagHelperExecutionContext);
                if (!__tagHelperExecutionContext.Output.IsContentModified)
                {
                    await __tagHelperExecutionContext.SetOutputContentAsync();
                }
                Write(__tagHelperExecutionContext.Output);
                __tagHelperExecutionContext = __tagHelperScopeManager.End();
                WriteLiteral("\r\n    ");
                __tagHelperExecutionContext = __tagHelperScopeManager.Begin(nsj.dltz(2647), global::Microsoft.AspNetCore.Razor.TagHelpers.TagMode.StartTagAndEndTag, nsj.dltz(4834), async() => {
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
                __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper.AppendVersion = global::System.Convert.ToBoolean("true");
                __tagHelperExecutionContext.AddTagHelperAttribute(nsj.dltz(2649), __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper.AppendVersion, global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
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

        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInject]
        public global::Microsoft.AspNetCore.Mvc.ViewFeatures.IModelExpressionProvider ModelExpressionProvider { get; private set; } = default!;
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInject]
        public global::Microsoft.AspNetCore.Mvc.IUrlHelper Url { get; private set; } = default!;
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInject]
        public global::Microsoft.AspNetCore.Mvc.IViewComponentHelper Component { get; private set; } = default!;
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInject]
        public global::Microsoft.AspNetCore.Mvc.Rendering.IJsonHelper Json { get; private set; } = default!;
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInject]
        public global::Microsoft.AspNetCore.Mvc.Rendering.IHtmlHelper<dynamic> Html { get; private set; } = default!;
    }
}
#pragma warning restore 1591
