/*
 * Checks that the template editor tests the permission claim before touching the template service.
 * The recorder's call log shows whether the service was reached.
 */
using System.Security.Claims;
using EnlaceComercialPro.Modulos.Crm.Controllers;
using EnlaceComercialPro.Modulos.Crm.Servicios.Cotizaciones;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Tests.Soporte;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Tests.Crm;

/// <summary>Document templates — editing them needs the templates permission.</summary>
public class PlantillasDocTests
{
    private static (PlantillasDocController Ctl, Grabadora Svc) Controlador(params Claim[] claims)
    {
        var (svc, g) = Grabadora.Crear<IPlantillaDocService>();
        var ctl = new PlantillasDocController(svc, Grabadora.Crear<ICotizacionPdfService>().Falso, Grabadora.Crear<IContraReciboTemplateService>().Falso)
        {
            ControllerContext = new ControllerContext { HttpContext = new DefaultHttpContext { User = new ClaimsPrincipal(new ClaimsIdentity(claims, "prueba")) } }
        };
        return (ctl, g);
    }

    [Fact]
    public async Task HtmlEditable_SinPermisoDePlantillas_SeNiega_ConElPermisoSeBuscaLaPlantilla()
    {
        // Permissions arrive as one comma-separated permisos claim, and only the second list
        // includes CrmConfiguracion.Plantillas.
        var (sinPermiso, gSin) = Controlador(new Claim(ClaimTypes.Name, "ana"), new Claim("permisos", "CRM.Cotizaciones"));
        var (conPermiso, gCon) = Controlador(new Claim(ClaimTypes.Name, "ana"), new Claim("permisos", "CRM.Cotizaciones,CrmConfiguracion.Plantillas"));

        Assert.IsType<ForbidResult>(await sinPermiso.HtmlEditable(3));
        Assert.Empty(gSin.Llamadas);
        // With the permission, the controller calls GetAsync once. The fake has no template
        // preset, so the result is NotFoundObjectResult.
        Assert.IsType<NotFoundObjectResult>(await conPermiso.HtmlEditable(3));
        Assert.Equal("GetAsync", gCon.Llamadas.Single().Metodo);
    }
}
