/*
 * Checks who may act on contracts. Saving a contract type needs the commercial-manager role and
 * trims the name, and viewing a contract is refused when the user has no active company, even for
 * a manager. Controlador returns the contracts service's recorder, so each test can confirm a
 * refusal never reaches the service.
 */
using System.Security.Claims;
using EnlaceComercialPro.Modulos.Crm.Controllers;
using EnlaceComercialPro.Modulos.Crm.Modelos;
using EnlaceComercialPro.Modulos.Crm.Servicios.Auth;
using EnlaceComercialPro.Modulos.Crm.Servicios.Contratos;
using EnlaceComercialPro.Modulos.Crm.Servicios.Empresas;
using EnlaceComercialPro.Tests.Soporte;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Tests.Crm;

/// <summary>Contracts — who may change the catalogues and see a contract.</summary>
public class ContratosControllerTests
{
    private static (ContratosController Ctl, Grabadora Svc) Controlador(params Claim[] claims)
    {
        var (svc, g) = Grabadora.Crear<IContratosService>();
        var ctl = new ContratosController(svc, Grabadora.Crear<IEmpresasRepository>().Falso, Grabadora.Crear<IContratoPdfService>().Falso, Grabadora.Crear<IContratoFirmaService>().Falso)
        {
            ControllerContext = new ControllerContext { HttpContext = new DefaultHttpContext { User = new ClaimsPrincipal(new ClaimsIdentity(claims, "prueba")) } }
        };
        return (ctl, g);
    }

    [Fact]
    public async Task GuardarTipo_SoloElGestor_YConElNombreRecortado()
    {
        var (agente, gAgente) = Controlador(new Claim(ClaimTypes.Name, "ana"));
        var (gestor, gGestor) = Controlador(new Claim(ClaimTypes.Name, "eva"), new Claim(ClaimTypes.Role, CrmRoles.GerenteComercial));

        Assert.IsType<ForbidResult>(await agente.GuardarTipo(new ContratoTipoDto { Nombre = "Servicio" }));
        Assert.IsType<JsonResult>(await gestor.GuardarTipo(new ContratoTipoDto { Nombre = "  Servicio " }));
        Assert.Empty(gAgente.Llamadas);
        // The name "  Servicio " reaches the service as "Servicio".
        Assert.Equal("Servicio", ((ContratoTipoDto)gGestor.Llamadas.Single().Args[0]!).Nombre);
    }

    [Fact]
    public async Task VerContrato_SinEmpresaActiva_SeNiegaAunAlGestor()
    {
        // The principal carries only a name and the CrmRoles.Gerente role, so nothing in it names
        // a company.
        var (gestor, svc) = Controlador(new Claim(ClaimTypes.Name, "eva"), new Claim(ClaimTypes.Role, CrmRoles.Gerente));

        Assert.IsType<ForbidResult>(await gestor.Get(5));
        // The refusal comes before the detail lookup.
        Assert.DoesNotContain(svc.Llamadas, l => l.Metodo == "GetDetalleAsync");
    }
}
