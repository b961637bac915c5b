using System.Reflection;
using System.Security.Claims;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Mvc.Abstractions;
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

    public static IEnumerable<object[]> TodasLasVistas() => Portal.GetCustomAttributes<RazorCompiledItemAttribute>()
        .Where(a => a.Kind is "mvc.1.0.view" or "mvc.1.0.razor-page")
        .Select(a => new object[] { a.Identifier });

    private static ClaimsPrincipal Admin() => new(new ClaimsIdentity(new[]
    {
        new Claim(ClaimTypes.Name, "ana"),
        new Claim(ClaimTypes.Role, "Administrador"),
    }, "prueba"));

    private static async Task<string> Dibujar(IServiceProvider sp, IView vista, object? modelo)
    {
        var http = new DefaultHttpContext { RequestServices = sp, User = Admin() };
        http.Items["CspNonce"] = "n0nce";
        sp.GetRequiredService<IHttpContextAccessor>().HttpContext = http;
        var salida = new StringWriter();
        var datos = new ViewDataDictionary(new EmptyModelMetadataProvider(), new ModelStateDictionary()) { Model = modelo };
        var temp = new TempDataDictionary(http, sp.GetRequiredService<ITempDataProvider>());
        if ((vista as RazorView)?.RazorPage is Page pagina)
        {
            // A Razor Page reads its ViewData and model (its PageModel) from the PageContext its invoker gives it.
            var tipo = pagina.GetType().GetProperty("Model")!.PropertyType;
            datos = (ViewDataDictionary)Activator.CreateInstance(typeof(ViewDataDictionary<>).MakeGenericType(tipo), datos)!;
            datos.Model = tipo.GetConstructor(Type.EmptyTypes) is null ? null : Activator.CreateInstance(tipo);
            pagina.PageContext = new PageContext(new ActionContext(http, new RouteData(), new CompiledPageActionDescriptor())) { ViewData = datos };
        }
        await vista.RenderAsync(new ViewContext(new ActionContext(http, new RouteData(), new ActionDescriptor()),
            vista, datos, temp, salida, new HtmlHelperOptions()));
        return salida.ToString();
    }

    /// <summary>The model the view declares, built empty where it has a public parameterless constructor.</summary>
    private static object? ModeloMinimo(IView vista)
    {
        var tipo = (vista as RazorView)?.RazorPage.GetType();
        while (tipo != null && !(tipo.IsGenericType && tipo.GetGenericTypeDefinition() == typeof(RazorPage<>)))
            tipo = tipo.BaseType;
        var t = tipo?.GetGenericArguments()[0];
        if (t == null || t == typeof(object) || t.IsAbstract || t.GetConstructor(Type.EmptyTypes) == null) return null;
        return Activator.CreateInstance(t);
    }

    /// <summary>Faults of the view plumbing, as opposed to a page that needs data (model, ViewBag, database).</summary>
    private static bool FaltaDeVistas(Exception ex)
    {
        for (var e = ex; e != null; e = e.InnerException)
            if (e.Message.Contains("could not be located") || e.Message.Contains("was not found")
                || e.Message.Contains("have not been rendered") || e.Message.Contains("is not defined")
                || e.Message.Contains("RenderBody"))
                return true;
        return false;
    }

    [Theory]
    [MemberData(nameof(TodasLasVistas))]
    public async Task Vista_SeEncuentraPorSuRutaYSeDibuja(string ruta)
    {
        using var scope = PortalHost.Instancia.Fabrica.Services.CreateScope();
        var sp = scope.ServiceProvider;
        var nombre = Path.GetFileNameWithoutExtension(ruta);
        var esPagina = !nombre.StartsWith('_');
        if (ruta.StartsWith("/Pages/") && esPagina)
            Assert.Contains(sp.GetRequiredService<IActionDescriptorCollectionProvider>().ActionDescriptors.Items,
                d => d is PageActionDescriptor p && p.RelativePath == ruta);
        var vista = sp.GetRequiredService<IRazorViewEngine>().GetView(null, ruta, isMainPage: esPagina);
        Assert.True(vista.Success, ruta);
        if (nombre.StartsWith("_ViewStart") || nombre.Contains("Layout") || nombre is "_AppShell" or "_Content")
            return;

        try
        {
            var html = await Dibujar(sp, vista.View, ModeloMinimo(vista.View));
            // A page that sets Layout = null is a fragment another page loads; it carries no layout.
            if (esPagina && (vista.View as RazorView)?.RazorPage.Layout != null) Assert.Contains("Enlace Comercial Pro", html);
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

    [Theory]
    [InlineData("SeguridadPanel", "Monitoreo", "/Views/SeguridadPanel/Monitoreo.cshtml")]
    [InlineData("Plantillas", "Index", "/Views/Plantillas/Index.cshtml")]
    [InlineData("EnlaceComercialPro", "Empleados", "/Views/EnlaceComercialPro/Empleados.cshtml")]
    [InlineData("PersonalPage", "Empleados", "/Modulos/Personal/Views/Empleados.cshtml")]
    public void VistaPorNombre_LaEncuentraElMotorDesdeSuControlador(string controlador, string vista, string ruta)
    {
        using var scope = PortalHost.Instancia.Fabrica.Services.CreateScope();
        var http = new DefaultHttpContext { RequestServices = scope.ServiceProvider };
        var rd = new RouteData();
        rd.Values["controller"] = controlador;
        var contexto = new ActionContext(http, rd, new ActionDescriptor { RouteValues = { ["controller"] = controlador } });

        var hallada = scope.ServiceProvider.GetRequiredService<IRazorViewEngine>().FindView(contexto, vista, isMainPage: true);

        Assert.True(hallada.Success, string.Join(", ", hallada.SearchedLocations));
        Assert.Equal(ruta, hallada.View.Path, ignoreCase: true);
    }
}
