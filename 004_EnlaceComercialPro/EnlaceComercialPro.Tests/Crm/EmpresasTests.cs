/*
 * Checks company access. The hierarchy view is refused when the repository grants no access and
 * shown to an Administrador, reparenting a company to itself is rejected before the database, and
 * a website address keeps its scheme, www and path. Controlador hands back the recorders of the
 * repository and the 360° service.
 */
using System.Security.Claims;
using EnlaceComercialPro.Modulos.Crm.Controllers;
using EnlaceComercialPro.Modulos.Crm.Servicios.Empresas;
using EnlaceComercialPro.Modulos.Soporte.Servicios;
using EnlaceComercialPro.Services.Crm;
using EnlaceComercialPro.Tests.Soporte;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Tests.Crm;

/// <summary>Companies and their 360° view — who reaches a company's hierarchy, and the loop guard.</summary>
public class EmpresasTests
{
    private static (EmpresasController Ctl, Grabadora Repo, Grabadora V360) Controlador(params Claim[] claims)
    {
        var (repo, gRepo) = Grabadora.Crear<IEmpresasRepository>();
        var (v360, gV360) = Grabadora.Crear<IEmpresas360Service>();
        var ctl = new EmpresasController(repo, v360)
        {
            ControllerContext = new ControllerContext { HttpContext = new DefaultHttpContext { User = new ClaimsPrincipal(new ClaimsIdentity(claims, "prueba")) } }
        };
        return (ctl, gRepo, gV360);
    }

    [Fact]
    public async Task Jerarquia_SinAccesoSeNiega_ElAdministradorLaVe()
    {
        var (ajeno, repo, v360Ajeno) = Controlador(new Claim(ClaimTypes.Name, "ana"));
        var (admin, _, v360Admin) = Controlador(new Claim(ClaimTypes.Name, "eva"), new Claim(ClaimTypes.Role, "Administrador"));

        Assert.IsType<ForbidResult>(await ajeno.GetJerarquia(4));
        // The access check receives the user's name as its second argument. It grants nothing
        // here, so the 360° service is never asked.
        Assert.Equal("ana", repo.Llamadas.Single(l => l.Metodo == "TieneAccesoAsync").Args[1]);
        Assert.Empty(v360Ajeno.Llamadas);
        Assert.IsType<JsonResult>(await admin.GetJerarquia(4));
        Assert.Equal("GetJerarquiaCompletaAsync", v360Admin.Llamadas.Single().Metodo);
    }

    [Fact]
    public async Task CambiarPadre_ASiMisma_SeRechazaSinTocarLaBase()
    {
        var (db, gDb) = Grabadora.Crear<ICrmDbContext>();
        var svc = new Empresas360Service(db, Grabadora.Crear<ISoporteConsultasService>().Falso);

        // Setting company 7 as its own parent throws ArgumentException with no call on the
        // context.
        await Assert.ThrowsAsync<ArgumentException>(() => svc.CambiarPadreAsync(7, 7));
        Assert.Empty(gDb.Llamadas);
    }

    [Fact]
    public void SitioWeb_ConEsquemaWwwYRuta_SeConserva()
    {
        // Surrounding spaces are trimmed while the URL itself is kept.
        Assert.Equal("https://www.ejemplo.com.mx/contacto", SitioWebSaneo.Limpiar(" https://www.ejemplo.com.mx/contacto "));
    }
}
