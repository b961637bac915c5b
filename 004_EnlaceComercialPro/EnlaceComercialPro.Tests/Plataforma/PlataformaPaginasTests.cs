using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Mvc.Controllers;
using Microsoft.AspNetCore.Mvc.ViewEngines;
using Microsoft.AspNetCore.Routing;
using Microsoft.Extensions.DependencyInjection;

namespace EnlaceComercialPro.Tests.Plataforma;

/// <summary>The admin pages of PlataformaPageController find the views they ask for by name.</summary>
public class PlataformaPaginasTests
{
    [Theory]
    [InlineData("ConfiguracionComercial", "/Modulos/Plataforma/Views/ConfiguracionComercial.cshtml")]
    [InlineData("Integraciones", "/Modulos/Plataforma/Views/Integraciones.cshtml")]
    [InlineData("Respaldos", "/Views/EnlaceComercialPro/Respaldos.cshtml")]
    [InlineData("salud", "/Views/EnlaceComercialPro/salud.cshtml")]
    [InlineData("PremiumRequired", "/Views/Shared/PremiumRequired.cshtml")]
    public void La_pagina_encuentra_su_vista(string vista, string ruta)
    {
        using var scope = PortalHost.Instancia.Fabrica.Services.CreateScope();
        var http = new DefaultHttpContext { RequestServices = scope.ServiceProvider };
        var datos = new RouteData(new RouteValueDictionary { ["controller"] = "PlataformaPage", ["action"] = vista });
        var contexto = new ActionContext(http, datos, new ControllerActionDescriptor { ControllerName = "PlataformaPage", ActionName = vista });

        var r = scope.ServiceProvider.GetRequiredService<ICompositeViewEngine>().FindView(contexto, vista, isMainPage: true);

        Assert.True(r.Success, string.Join(", ", r.SearchedLocations));
        Assert.Equal(ruta, r.View.Path);
    }
}
