/*
 * Renders each listed CRM page with the real Razor engine. The page must first appear among the
 * portal assembly's compiled Razor items. A bare web application, with controllers and views over
 * that assembly, then finds the page by path and renders it to a string. That string must carry
 * the layout's brand text plus a marker that only this page emits.
 */
using System.Reflection;
using EnlaceComercialPro.Modulos.Crm.Controllers;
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

namespace EnlaceComercialPro.Tests.Crm;

/// <summary>The pages of the CRM controllers in the build are found and drawn with the layout.</summary>
public class VistasCrmTests
{
    /// <summary>
    /// Any type from the portal assembly serves to reach it, and the first assertion requires the
    /// views to be compiled into that same assembly.
    /// </summary>
    private static readonly Assembly Portal = typeof(ContactosController).Assembly;

    [Theory]
    [InlineData("/Views/Crm/Contactos/Index.cshtml", "/Crm/Contactos", "modalContacto")]
    [InlineData("/Modulos/Crm/Views/Calendario/Index.cshtml", "/Crm/Calendario", "/Crm/Calendario/api/eventos")]
    [InlineData("/Modulos/Crm/Views/Cadencias/Index.cshtml", "/Crm/Cadencias", "/Crm/Cadencias/api/cadencias")]
    [InlineData("/Views/ApiKeys/Index.cshtml", "/Crm/ApiKeys", "/Crm/ApiKeys/api/list")]
    [InlineData("/Views/Automatizaciones/Automatizaciones.cshtml", "/Crm/Automatizaciones", "/Crm/Automatizaciones/api/listar")]
    [InlineData("/Views/DashboardCrm/Index.cshtml", "/Crm/Dashboard", "/Crm/Dashboard/api/data")]
    [InlineData("/Views/Actividades/Index.cshtml", "/Crm/Actividades", "/Crm/Actividades/api/listar")]
    [InlineData("/Views/Crm/Webhooks/Index.cshtml", "/Crm/Webhooks", "/Crm/Webhooks/api/list")]
    [InlineData("/Modulos/Crm/Vistas/Contratos/Index.cshtml", "/Crm/Contratos", "/Crm/Contratos/api/listar")]
    [InlineData("/Views/Crm/Pipeline/Index.cshtml", "/Crm/Pipeline", "/Crm/Pipeline/api/listar")]
    public async Task VistaDelControlador_SeEncuentraYSeDibuja(string ruta, string pagina, string contiene)
    {
        Assert.Contains(ruta, Portal.GetCustomAttributes<RazorCompiledItemAttribute>().Select(a => a.Identifier));

        // A fresh builder is used instead of the shared portal host, so only MVC and the portal's
        // application part are registered.
        var b = WebApplication.CreateBuilder();
        b.Services.AddControllersWithViews().AddApplicationPart(Portal);
        await using var app = b.Build();
        using var scope = app.Services.CreateScope();
        var http = new DefaultHttpContext { RequestServices = scope.ServiceProvider };
        http.Request.Path = pagina;
        // The page renders outside the middleware pipeline, so the request path and the CspNonce
        // item are set by hand.
        http.Items["CspNonce"] = "n0nce";
        var vista = scope.ServiceProvider.GetRequiredService<IRazorViewEngine>().GetView(null, ruta, isMainPage: true);
        Assert.True(vista.Success, ruta);

        var salida = new StringWriter();
        var datos = new ViewDataDictionary(new EmptyModelMetadataProvider(), new ModelStateDictionary());
        var temp = new TempDataDictionary(http, scope.ServiceProvider.GetRequiredService<ITempDataProvider>());
        // The view renders with empty view data and a bare action context, so a page that needs a
        // model or route values fails here.
        await vista.View.RenderAsync(new ViewContext(new ActionContext(http, new RouteData(), new ActionDescriptor()), vista.View, datos, temp, salida, new HtmlHelperOptions()));

        var html = salida.ToString();
        Assert.Contains("Enlace Comercial Pro", html);
        Assert.Contains(contiene, html);
    }
}
