/*
 * Asks the app's composite view engine to find a view by name for a controller and action, the way
 * a controller's View call would. The view must resolve under /Views/Crm/{controller}.
 */
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Mvc.Controllers;
using Microsoft.AspNetCore.Mvc.ViewEngines;
using Microsoft.AspNetCore.Routing;
using Microsoft.Extensions.DependencyInjection;

namespace EnlaceComercialPro.Tests.Crm;

/// <summary>The program finds the pages the CRM controllers ask for by name, in the CRM view folders.</summary>
public class VistasModuloCrmTests
{
    [Theory]
    [InlineData("Booking", "Index")]
    [InlineData("Pipeline", "Leads")]
    [InlineData("Empresas", "Vista360")]
    [InlineData("Webhooks", "Index")]
    [InlineData("PlantillasDoc", "Visual")]
    public void VistaPorNombre_LaEncuentraElPrograma(string controlador, string vista)
    {
        using var scope = PortalHost.Instancia.Fabrica.Services.CreateScope();
        var http = new DefaultHttpContext { RequestServices = scope.ServiceProvider };
        // The engine chooses its search folders from the controller and action route values and
        // the descriptor's names, so both are filled.
        var ruta = new RouteData(new RouteValueDictionary { ["controller"] = controlador, ["action"] = vista });
        var contexto = new ActionContext(http, ruta, new ControllerActionDescriptor { ControllerName = controlador, ActionName = vista });

        var r = scope.ServiceProvider.GetRequiredService<ICompositeViewEngine>().FindView(contexto, vista, isMainPage: true);

        // On failure the message lists every location searched. Finding a view is not enough,
        // since the resolved path must be the one under the Crm folder.
        Assert.True(r.Success, string.Join(", ", r.SearchedLocations));
        Assert.Equal($"/Views/Crm/{controlador}/{vista}.cshtml", r.View.Path);
    }
}
