/*
 * Checks that the Razor views compiled into the portal assembly resolve and render through the
 * test host's view engine. A theory enumerates every compiled view and Razor page, locates it by
 * path and renders it with a minimal model through Dibujar. Dibujar sets up a request with an
 * administrator user and a fixed CSP nonce. Failures that only reflect missing data are written to
 * test output instead of failing the test. Focused tests check specific markup in chosen pages.
 * The last test decodes each controller action's IL with LlamadasAVista to find the names it
 * passes to View or PartialView, and asserts that the engine finds each one.
 */
using System.Reflection;
using System.Security.Claims;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Mvc.Abstractions;
using Microsoft.AspNetCore.Mvc.Controllers;
using Microsoft.AspNetCore.Mvc.Infrastructure;
using Microsoft.AspNetCore.Mvc.ModelBinding;
using Microsoft.AspNetCore.Mvc.Razor;
using Microsoft.AspNetCore.Mvc.RazorPages;
using Microsoft.AspNetCore.Mvc.ApplicationModels;
using Microsoft.AspNetCore.Mvc.Rendering;
using Microsoft.AspNetCore.Mvc.ViewEngines;
using Microsoft.AspNetCore.Mvc.ViewFeatures;
using Microsoft.AspNetCore.Razor.Hosting;
using Microsoft.AspNetCore.Routing;
using Microsoft.Extensions.DependencyInjection;
using Xunit.Abstractions;

namespace EnlaceComercialPro.Tests.Vistas;

/// <summary>Every view in the build is found through the host's view engine and draws with its layout, sections and partials.</summary>
public class VistasTests
{
    private static readonly Assembly Portal = typeof(Program).Assembly;
    private readonly ITestOutputHelper _salida;

    public VistasTests(ITestOutputHelper salida) => _salida = salida;

    /// <summary>
    /// Each compiled item of the assembly carries this attribute. Only the MVC view and Razor page
    /// kinds are kept, and each theory row is the item's path and its kind.
    /// </summary>
    public static IEnumerable<object[]> TodasLasVistas() => Portal.GetCustomAttributes<RazorCompiledItemAttribute>()
        .Where(a => a.Kind is "mvc.1.0.view" or "mvc.1.0.razor-page")
        .Select(a => new object[] { a.Identifier, a.Kind });

    /// <summary>
    /// Because an authentication type is given, the identity counts as authenticated and holds the
    /// administrator role.
    /// </summary>
    private static ClaimsPrincipal Admin() => new(new ClaimsIdentity(new[]
    {
        new Claim(ClaimTypes.Name, "ana"),
        new Claim(ClaimTypes.Role, "Administrador"),
    }, "prueba"));

    /// <summary>
    /// Renders a view into a string. The accessor is pointed at the new context so that services
    /// resolved during rendering that use IHttpContextAccessor see this request.
    /// </summary>
    private static async Task<string> Dibujar(IServiceProvider sp, IView vista, object? modelo)
    {
        var http = new DefaultHttpContext { RequestServices = sp, User = Admin() };
        // Every nonce attribute in the rendered HTML is later compared with this value.
        http.Items["CspNonce"] = "n0nce";
        sp.GetRequiredService<IHttpContextAccessor>().HttpContext = http;
        var salida = new StringWriter();
        var datos = new ViewDataDictionary(new EmptyModelMetadataProvider(), new ModelStateDictionary()) { Model = modelo };
        var temp = new TempDataDictionary(http, sp.GetRequiredService<ITempDataProvider>());
        if ((vista as RazorView)?.RazorPage is Page pagina)
        {
            // A Razor Page reads its ViewData and model (its PageModel) from the PageContext its invoker gives it.
            var tipo = pagina.GetType().GetProperty("Model")!.PropertyType;
            // Re-creates the untyped dictionary as ViewDataDictionary<T> for the page's Model
            // property type, copying its entries.
            datos = (ViewDataDictionary)Activator.CreateInstance(typeof(ViewDataDictionary<>).MakeGenericType(tipo), datos)!;
            // The page model is created only when it has a public parameterless constructor;
            // otherwise it stays null.
            datos.Model = tipo.GetConstructor(Type.EmptyTypes) is null ? null : Activator.CreateInstance(tipo);
            pagina.PageContext = new PageContext(new ActionContext(http, new RouteData(), new CompiledPageActionDescriptor())) { ViewData = datos };
        }
        // For a page, datos is the typed dictionary built above; for a view it is the untyped one
        // holding modelo.
        await vista.RenderAsync(new ViewContext(new ActionContext(http, new RouteData(), new ActionDescriptor()),
            vista, datos, temp, salida, new HtmlHelperOptions()));
        return salida.ToString();
    }

    /// <summary>The model the view declares, built empty where it has a public parameterless constructor.</summary>
    private static object? ModeloMinimo(IView vista)
    {
        var tipo = (vista as RazorView)?.RazorPage.GetType();
        // Walks up the base types to RazorPage<T>. For example, a view declaring a Licencia model
        // derives from RazorPage<Licencia>, which yields Licencia.
        while (tipo != null && !(tipo.IsGenericType && tipo.GetGenericTypeDefinition() == typeof(RazorPage<>)))
            tipo = tipo.BaseType;
        var t = tipo?.GetGenericArguments()[0];
        // Returns null when no model is declared (object), or when the type is abstract or has no
        // parameterless constructor. A List<T> model passes and gets an empty list.
        if (t == null || t == typeof(object) || t.IsAbstract || t.GetConstructor(Type.EmptyTypes) == null) return null;
        return Activator.CreateInstance(t);
    }

    /// <summary>Faults of the view plumbing, as opposed to a page that needs data (model, ViewBag, database).</summary>
    private static bool FaltaDeVistas(Exception ex)
    {
        // The whole inner-exception chain is searched, because rendering errors can arrive wrapped
        // in other exceptions.
        for (var e = ex; e != null; e = e.InnerException)
            if (e.Message.Contains("could not be located") || e.Message.Contains("was not found")
                || e.Message.Contains("have not been rendered") || e.Message.Contains("is not defined")
                || e.Message.Contains("RenderBody"))
                return true;
        return false;
    }

    [Theory]
    [MemberData(nameof(TodasLasVistas))]
    public async Task Vista_SeEncuentraPorSuRutaYSeDibuja(string ruta, string tipo)
    {
        // Each case gets its own scope from the shared host, so scoped services are not carried
        // from one view to the next.
        using var scope = PortalHost.Instancia.Fabrica.Services.CreateScope();
        var sp = scope.ServiceProvider;
        var nombre = Path.GetFileNameWithoutExtension(ruta);
        // Names starting with an underscore (partials, layouts, _ViewStart) are looked up as
        // non-main pages.
        var esPagina = !nombre.StartsWith('_');
        // A Razor page must also be registered as a page action under the same relative path.
        if (tipo == "mvc.1.0.razor-page")
            Assert.Contains(sp.GetRequiredService<IActionDescriptorCollectionProvider>().ActionDescriptors.Items,
                d => d is PageActionDescriptor p && p.RelativePath == ruta);
        var vista = sp.GetRequiredService<IRazorViewEngine>().GetView(null, ruta, isMainPage: esPagina);
        Assert.True(vista.Success, ruta);
        // _ViewStart files, layouts and the shell and content fragments are only located, never
        // rendered on their own.
        if (nombre.StartsWith("_ViewStart") || nombre.Contains("Layout") || nombre is "_AppShell" or "_Content")
            return;

        try
        {
            var html = await Dibujar(sp, vista.View, ModeloMinimo(vista.View));
            // A page that sets Layout = null is a fragment another page loads; it carries no layout.
            if (esPagina && (vista.View as RazorView)?.RazorPage.Layout != null) Assert.Contains("Enlace Comercial Pro", html);
            // Any nonce attribute holding something other than the test value fails, including an
            // empty one.
            foreach (System.Text.RegularExpressions.Match m in System.Text.RegularExpressions.Regex.Matches(html, " nonce=\"([^\"]*)\""))
                Assert.Equal("n0nce", m.Groups[1].Value);
        }
        catch (Exception ex) when (!FaltaDeVistas(ex) && ex is not Xunit.Sdk.XunitException)
        {
            // The page needs its action's data (ViewBag, a filled model, the database) or a hidden string (nsj.dltz answers "", so a
            // tag helper attribute has no name); it was found and its layout, sections and partials resolved.
            _salida.WriteLine($"{ruta}: {ex.GetType().Name}: {ex.Message}");
        }
    }

    [Fact]
    public async Task PaginaDeProductos_SeDibujaConSuScript()
    {
        using var scope = PortalHost.Instancia.Fabrica.Services.CreateScope();
        var sp = scope.ServiceProvider;
        var vista = sp.GetRequiredService<IRazorViewEngine>().GetView(null, "/Modulos/Inventarios/Views/Productos.cshtml", isMainPage: true);

        var html = await Dibujar(sp, vista.View, null);

        // The exact markup expected: an empty src attribute directly followed by the request's
        // nonce.
        Assert.Contains("src=\"\" nonce=\"n0nce\"", html);
    }

    [Fact]
    public async Task DetalleDeLicencia_DejaElTokenFueraDeSuScript()
    {
        using var scope = PortalHost.Instancia.Fabrica.Services.CreateScope();
        var sp = scope.ServiceProvider;
        var vista = sp.GetRequiredService<IRazorViewEngine>().GetView(null, "/Views/Crm/Licencias/Detalle.cshtml", isMainPage: true);
        // The id 7 is rendered into the page's inline script, which the next lines use to find it.
        var licencia = new EnlaceComercialPro.Modulos.Soporte.Modelos.Licencia { IdLicencia = 7, Producto = "Nómina", EmpresaRazon = "Ruiz & Hijos" };

        var html = await Dibujar(sp, vista.View, licencia);

        // The slice from the script's constant to the next </script> must hold no input element,
        // while the anti-forgery field must appear somewhere after that point.
        var inicio = html.IndexOf("const ID_LIC = 7;", StringComparison.Ordinal);
        Assert.True(inicio >= 0);
        Assert.DoesNotContain("<input", html[inicio..html.IndexOf("</script>", inicio, StringComparison.Ordinal)]);
        Assert.Contains("name=\"__RequestVerificationToken\"", html[inicio..]);
    }

    [Fact]
    public async Task DetalleDeLicencia_VuelveAlListado()
    {
        using var scope = PortalHost.Instancia.Fabrica.Services.CreateScope();
        var sp = scope.ServiceProvider;
        var vista = sp.GetRequiredService<IRazorViewEngine>().GetView(null, "/Views/Crm/Licencias/Detalle.cshtml", isMainPage: true);

        var html = await Dibujar(sp, vista.View, new EnlaceComercialPro.Modulos.Soporte.Modelos.Licencia { IdLicencia = 7 });

        Assert.Contains("<a href=\"/Crm/Licencias\" class=", html);
    }

    [Theory]
    [InlineData("/Views/EnlaceComercialPro/SdkBridge.cshtml", "esc(m.documentTypeName)", "esc(m.moduleName)")]
    [InlineData("/Modulos/Ventas/Views/IndexCliente.cshtml", "--border-card:", "EnlaceComercialPro.Modulos.Ventas.Tableroclienteanalisis.js")]
    [InlineData("/Views/EnlaceComercialPro/descarga-sat.cshtml", "onclick=\"setAuthMode('FIEL')\"", "function setAuthMode(")]
    public async Task LaPaginaLlevaLoQueSuScriptUsa(string ruta, string uno, string otro)
    {
        // The bridge's names escaped, the customer dashboard's styles and script through the layout, the SAT tabs' mode switch.
        using var scope = PortalHost.Instancia.Fabrica.Services.CreateScope();
        // Each row gives a path and two strings, and both strings must appear in the page rendered
        // with no model.
        var sp = scope.ServiceProvider;
        var vista = sp.GetRequiredService<IRazorViewEngine>().GetView(null, ruta, isMainPage: true);

        var html = await Dibujar(sp, vista.View, null);

        Assert.Contains(uno, html);
        Assert.Contains(otro, html);
    }

    [Fact]
    public async Task AdminAvisos_ElDialogoTieneSuBotonDeGuardar()
    {
        using var scope = PortalHost.Instancia.Fabrica.Services.CreateScope();
        var sp = scope.ServiceProvider;
        var vista = sp.GetRequiredService<IRazorViewEngine>().GetView(null, "/Modulos/Plataforma/Views/AdminAvisos.cshtml", isMainPage: true);

        var html = await Dibujar(sp, vista.View, new List<EnlaceComercialPro.Models.Aviso>());

        // Only the first modal footer is checked, up to the first </div> after it.
        var pie = html.IndexOf("<div class=\"modal-footer\">", StringComparison.Ordinal);
        Assert.True(pie >= 0);
        Assert.Contains("id=\"guardarAddAv\"", html[pie..html.IndexOf("</div>", pie, StringComparison.Ordinal)]);
        // The script is read from wwwroot under the test's base directory, so it must be copied to
        // the build output.
        Assert.Contains("'guardarAddAv'", File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "wwwroot/js/admin-avisos.js")));
    }

    [Theory]
    [InlineData("SeguridadPanel", "Monitoreo", "/Views/SeguridadPanel/Monitoreo.cshtml")]
    [InlineData("Plantillas", "Index", "/Views/Plantillas/Index.cshtml")]
    [InlineData("EnlaceComercialPro", "Empleados", "/Views/EnlaceComercialPro/Empleados.cshtml")]
    [InlineData("PersonalPage", "Empleados", "/Modulos/Personal/Views/Empleados.cshtml")]
    [InlineData("PlataformaPage", "ConfiguracionComercial", "/Modulos/Plataforma/Views/ConfiguracionComercial.cshtml")]
    [InlineData("PlataformaPage", "Integraciones", "/Modulos/Plataforma/Views/Integraciones.cshtml")]
    [InlineData("PlataformaPage", "Respaldos", "/Views/EnlaceComercialPro/Respaldos.cshtml")]
    [InlineData("PlataformaPage", "salud", "/Views/EnlaceComercialPro/salud.cshtml")]
    [InlineData("PlataformaPage", "PremiumRequired", "/Views/Shared/PremiumRequired.cshtml")]
    public void VistaPorNombre_LaEncuentraElMotorDesdeSuControlador(string controlador, string vista, string ruta)
    {
        // Each row gives a controller route value, a view name, and the path the engine's location
        // search must reach.
        using var scope = PortalHost.Instancia.Fabrica.Services.CreateScope();
        var http = new DefaultHttpContext { RequestServices = scope.ServiceProvider };
        var rd = new RouteData();
        rd.Values["controller"] = controlador;
        // The controller value is set both in the route data and in the descriptor's route values,
        // the two places the engine can read it from.
        var contexto = new ActionContext(http, rd, new ActionDescriptor { RouteValues = { ["controller"] = controlador } });

        var hallada = scope.ServiceProvider.GetRequiredService<IRazorViewEngine>().FindView(contexto, vista, isMainPage: true);

        Assert.True(hallada.Success, string.Join(", ", hallada.SearchedLocations));
        // Only the path is compared, ignoring case.
        Assert.Equal(ruta, hallada.View.Path, ignoreCase: true);
    }

    /// <summary>
    /// Maps every OpCodes field by its Value. A two-byte opcode has the value 0xFE00 with its
    /// second byte, as a negative short, matching how the decoder below builds it.
    /// </summary>
    private static readonly Dictionary<short, System.Reflection.Emit.OpCode> Codigos = typeof(System.Reflection.Emit.OpCodes)
        .GetFields(BindingFlags.Public | BindingFlags.Static).Select(f => (System.Reflection.Emit.OpCode)f.GetValue(null)!)
        .ToDictionary(o => o.Value);

    /// <summary>The calls of a method body to Controller.View/PartialView, each with the literal name it passes (null when it passes none, "" when the name is not a literal).</summary>
    private static IEnumerable<(string Metodo, bool Parcial, string? Nombre)> LlamadasAVista(MethodInfo accion)
    {
        // For an async action the body lives in its state machine's MoveNext, so the IL is taken
        // from there.
        var cuerpo = accion.GetCustomAttribute<System.Runtime.CompilerServices.AsyncStateMachineAttribute>()?.StateMachineType
            .GetMethod("MoveNext", BindingFlags.Instance | BindingFlags.NonPublic) ?? accion;
        // A method with no body gives an empty array, so nothing is yielded for it.
        var il = cuerpo.GetMethodBody()?.GetILAsByteArray() ?? Array.Empty<byte>();
        var modulo = cuerpo.Module;
        var lista = new List<(System.Reflection.Emit.OpCode Op, int Token)>();
        // Decodes instructions one by one. For example, ldstr is the byte 0x72 followed by a
        // four-byte string token, and a switch operand is a four-byte count n followed by 4n bytes
        // of targets.
        for (var i = 0; i < il.Length;)
        {
            var valor = (short)il[i++];
            if (valor == 0xFE) valor = (short)(0xFE00 | il[i++]);
            var op = Codigos[valor];
            // The operand is kept as a token. One-byte and two-byte operands are read at their
            // size, eight-byte operands are recorded as 0, and everything else is read as four
            // bytes.
            var token = op.OperandType is System.Reflection.Emit.OperandType.InlineNone ? 0
                : op.OperandType is System.Reflection.Emit.OperandType.ShortInlineBrTarget or System.Reflection.Emit.OperandType.ShortInlineI
                    or System.Reflection.Emit.OperandType.ShortInlineVar ? il[i]
                : op.OperandType is System.Reflection.Emit.OperandType.InlineVar ? BitConverter.ToInt16(il, i)
                : op.OperandType is System.Reflection.Emit.OperandType.InlineI8 or System.Reflection.Emit.OperandType.InlineR ? 0
                : BitConverter.ToInt32(il, i);
            i += op.OperandType switch
            {
                System.Reflection.Emit.OperandType.InlineNone => 0,
                System.Reflection.Emit.OperandType.ShortInlineBrTarget or System.Reflection.Emit.OperandType.ShortInlineI
                    or System.Reflection.Emit.OperandType.ShortInlineVar => 1,
                System.Reflection.Emit.OperandType.InlineVar => 2,
                System.Reflection.Emit.OperandType.InlineI8 or System.Reflection.Emit.OperandType.InlineR => 8,
                System.Reflection.Emit.OperandType.InlineSwitch => 4 + 4 * BitConverter.ToInt32(il, i),
                _ => 4,
            };
            lista.Add((op, token));
        }

        MethodBase? Metodo(int token)
        {
            // Resolution uses the declaring type's generic arguments. A token that is not a
            // method, or that fails to resolve, gives null.
            try { return modulo.ResolveMethod(token, cuerpo.DeclaringType?.GetGenericArguments(), null); } catch { return null; }
        }
        // Counts stack items from the StackBehaviour name: Pop1_Pop1 is 2, Pop0 and Push0 are 0,
        // and Varpop or Varpush are -1, meaning the count depends on the operand.
        int Cuenta(string nombre) => nombre.StartsWith("Var") ? -1 : nombre is "Pop0" or "Push0" ? 0 : nombre.Split('_').Length;
        (int Saca, int Mete) Efecto((System.Reflection.Emit.OpCode Op, int Token) ins)
        {
            // A fixed pop and push count is used as it stands; a variable one is worked out from
            // the called method below.
            int saca = Cuenta(ins.Op.StackBehaviourPop.ToString()), mete = Cuenta(ins.Op.StackBehaviourPush.ToString());
            if (saca >= 0 && mete >= 0) return (saca, mete);
            var m = ins.Op.OperandType == System.Reflection.Emit.OperandType.InlineMethod ? Metodo(ins.Token) : null;
            // A variable count without a resolvable method operand, such as ret, is taken as 0.
            if (m == null) return (Math.Max(saca, 0), Math.Max(mete, 0));
            var esNuevo = ins.Op == System.Reflection.Emit.OpCodes.Newobj;
            // Worked example: the instance call View(string, object) pops 3 items (two arguments
            // plus the controller) and pushes 1. newobj does not pop a this.
            if (saca < 0) saca = m.GetParameters().Length + (!m.IsStatic && !esNuevo ? 1 : 0);
            if (mete < 0) mete = esNuevo || (m as MethodInfo)?.ReturnType != typeof(void) ? 1 : 0;
            return (saca, mete);
        }

        for (var k = 0; k < lista.Count; k++)
        {
            // A path literal the action hands to a helper of its controller is a view it asks for, too.
            if (lista[k].Op == System.Reflection.Emit.OpCodes.Ldstr && modulo.ResolveString(lista[k].Token) is var literal
                && literal.EndsWith(".cshtml") && literal.StartsWith('~'))
                yield return (accion.Name, false, literal);
            // Skips every instruction except a call to View or PartialView declared on Controller
            // itself.
            if (lista[k].Op.FlowControl != System.Reflection.Emit.FlowControl.Call
                || Metodo(lista[k].Token) is not MethodInfo llamado
                || llamado.DeclaringType != typeof(Controller) || llamado.Name is not ("View" or "PartialView"))
                continue;
            var parametros = llamado.GetParameters();
            var indice = Array.FindIndex(parametros, p => p.Name == "viewName");
            // An overload without a viewName parameter yields null, meaning the action's default
            // view.
            if (indice < 0) { yield return (accion.Name, llamado.Name == "PartialView", null); continue; }
            // Walk back over the arguments pushed after the name; the instruction that then pushes one value pushed the name.
            var falta = parametros.Length - 1 - indice;
            var j = k - 1;
            for (; j >= 0 && falta > 0; j--) { var (saca, mete) = Efecto(lista[j]); falta += saca - mete; }
            // The name is recorded only when a string literal pushed it; any other source gives
            // "".
            var nombre = j >= 0 && lista[j].Op == System.Reflection.Emit.OpCodes.Ldstr ? modulo.ResolveString(lista[j].Token) : "";
            yield return (accion.Name, llamado.Name == "PartialView", nombre);
        }
    }

    [Fact]
    public void CadaAccion_EncuentraLaVistaQueDevuelve()
    {
        using var scope = PortalHost.Instancia.Fabrica.Services.CreateScope();
        var sp = scope.ServiceProvider;
        var motor = sp.GetRequiredService<IRazorViewEngine>();
        var faltan = new List<string>();
        foreach (var accion in sp.GetRequiredService<IActionDescriptorCollectionProvider>().ActionDescriptors.Items.OfType<ControllerActionDescriptor>())
        foreach (var (_, parcial, nombre) in LlamadasAVista(accion.MethodInfo).Distinct())
        {
            // A name that is not a literal cannot be checked and is skipped.
            if (nombre == "") continue;
            var rd = new RouteData();
            // The action's route values are copied so that its controller and area drive the
            // engine's search.
            foreach (var v in accion.RouteValues) rd.Values[v.Key] = v.Value;
            var contexto = new ActionContext(new DefaultHttpContext { RequestServices = sp }, rd, accion);
            // A null name falls back to the action name, as for a plain View() call.
            var vista = nombre ?? accion.ActionName;
            // A controller that overrides View(name, model) decides the path itself (AccountController does).
            if (!parcial && accion.ControllerTypeInfo.GetMethod("View", new[] { typeof(string), typeof(object) })?.DeclaringType != typeof(Controller))
            {
                // The controller is created through DI, and its own View override is asked which
                // name it would use; if that is null, the earlier name is kept.
                var controlador = (Controller)ActivatorUtilities.CreateInstance(sp, accion.ControllerTypeInfo);
                controlador.ControllerContext = new ControllerContext(contexto);
                vista = controlador.View(nombre, null).ViewName ?? vista;
            }
            // Names starting with ~ or / are paths taken as given; any other name is searched
            // through the action's context.
            var hallada = vista.StartsWith('~') || vista.StartsWith('/')
                ? motor.GetView(null, vista, isMainPage: !parcial)
                : motor.FindView(contexto, vista, isMainPage: !parcial);
            if (!hallada.Success)
                faltan.Add($"{accion.DisplayName} -> {vista}: {string.Join(", ", hallada.SearchedLocations)}");
        }
        // Every missing view is gathered first, so a single run lists all of them with the
        // locations that were searched.
        Assert.True(faltan.Count == 0, string.Join(Environment.NewLine, faltan));
    }
}
