/*
 * Verifies that the Soporte Razor views are compiled into the portal assembly and that the public
 * article view renders its content. The second test builds a minimal web host. The host loads that
 * assembly as an application part with the Soporte view location expander. It finds the view
 * through the Razor engine and renders it with a sanitized article as the model.
 */
using System.Reflection;
using EnlaceComercialPro.Modulos.Soporte.Modelos;
using EnlaceComercialPro.Modulos.Soporte.Servicios;
using EnlaceComercialPro.Modulos.Soporte.Servicios.Kb;
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Mvc.Abstractions;
using Microsoft.AspNetCore.Mvc.ModelBinding;
using Microsoft.AspNetCore.Mvc.Razor;
using Microsoft.AspNetCore.Mvc.Rendering;
using Microsoft.AspNetCore.Mvc.ViewFeatures;
using Microsoft.AspNetCore.Razor.Hosting;
using Microsoft.AspNetCore.Routing;
using Microsoft.Extensions.DependencyInjection;

namespace EnlaceComercialPro.Tests.Soporte;

public class VistasSoporteTests
{
    /// <summary>
    /// Assembly that holds KbService; both tests search its compiled Razor items.
    /// </summary>
    private static readonly Assembly Portal = typeof(KbService).Assembly;

    /// <summary>
    /// Each path must match a RazorCompiledItemAttribute identifier exactly, including the leading
    /// slash and the extension.
    /// </summary>
    [Theory]
    [InlineData("/Views/Crm/Kb/Index.cshtml")]
    [InlineData("/Views/KbPublico/Inicio.cshtml")]
    [InlineData("/Views/KbPublico/Articulo.cshtml")]
    [InlineData("/Views/SlaCalendario/Index.cshtml")]
    public void Cada_vista_que_piden_los_controladores_de_Soporte_esta_compilada(string ruta)
        => Assert.Contains(ruta, Portal.GetCustomAttributes<RazorCompiledItemAttribute>().Select(a => a.Identifier));

    [Fact]
    public async Task El_articulo_publico_se_dibuja_con_su_contenido_ya_saneado()
    {
        var b = WebApplication.CreateBuilder();
        b.Services.AddControllersWithViews().AddApplicationPart(Portal)
            .AddRazorOptions(o => o.ViewLocationExpanders.Add(new SoporteViewLocationExpander()));
        await using var app = b.Build();
        using var scope = app.Services.CreateScope();
        var http = new DefaultHttpContext { RequestServices = scope.ServiceProvider };
        var ruta = new RouteData();
        // The controller route value lets the view location expander search the KbPublico folders
        // for Articulo.
        ruta.Values["controller"] = "KbPublico";
        var accion = new ActionContext(http, ruta, new ActionDescriptor());
        var vista = scope.ServiceProvider.GetRequiredService<IRazorViewEngine>().FindView(accion, "Articulo", isMainPage: true);
        Assert.True(vista.Success);

        // Content goes through SanitizarHtml before rendering, and the asserts below expect the
        // paragraph to survive and the script body to be gone.
        var art = new KbArticuloDto { Titulo = "Reiniciar el puerto", Slug = "reiniciar-puerto", Contenido = KbService.SanitizarHtml("<p>Paso 1</p><script>alert(1)</script>") };
        var datos = new ViewDataDictionary(new EmptyModelMetadataProvider(), new ModelStateDictionary()) { Model = art };
        var salida = new StringWriter();
        await vista.View.RenderAsync(new ViewContext(accion, vista.View, datos,
            new TempDataDictionary(http, scope.ServiceProvider.GetRequiredService<ITempDataProvider>()), salida, new HtmlHelperOptions()));

        var html = salida.ToString();
        Assert.Contains("Reiniciar el puerto", html);
        // Finding the markup literally means the view writes Contenido without HTML-encoding it,
        // which is why it has to be sanitized beforehand.
        Assert.Contains("<p>Paso 1</p>", html);
        Assert.DoesNotContain("alert(1)", html);
        Assert.Contains("/kb/reiniciar-puerto/voto?positivo=true", html);
    }
}
