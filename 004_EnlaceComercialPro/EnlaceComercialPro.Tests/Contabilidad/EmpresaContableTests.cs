/*
 * Checks the guards around accounting companies: the identifier shape is checked before any query,
 * the database name before connecting, and ContabAcceso reads the allowed databases and the admin
 * role from the principal's claims.
 */
using System.Security.Claims;
using EnlaceComercialPro.Modulos.Contabilidad.Controllers;
using EnlaceComercialPro.Modulos.Contabilidad.Servicios;
using EnlaceComercialPro.Services.Contabilidad;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Tests.Contabilidad;

public class EmpresaContableTests
{
    [Fact]
    public async Task Seleccionar_IdentificadorConFormaInvalida_SeRechazaSinConsultar()
    {
        // The dependency is null, so the test passes only if the malformed identifier is refused
        // first.
        var c = new ContabilidadEmpresaController(null!) { ControllerContext = new() { HttpContext = new DefaultHttpContext() } };

        var r = await c.Seleccionar("BD]; DROP TABLE x");

        Assert.IsType<BadRequestObjectResult>(r);
    }

    [Fact]
    public async Task VerificarContabDb_NombreInvalido_DaLaRazonSinConectar()
    {
        // A name containing ";" is refused with this message, without any connection.
        var error = await EmpresaEnlazadaApi.VerificarContabDbAsync(new DefaultHttpContext(), "x;y");

        Assert.Equal("Nombre de BD de contabilidad inválido.", error);
    }

    [Fact]
    public void ContabilidadAsignada_SoloLasDelClaim_YNombresDeBdEstrictos()
    {
        // The claim is pipe-separated, with padding, mixed case and a trailing empty entry. Both
        // databases still match in any case, and a database that is not listed does not.
        var u = new ClaimsPrincipal(new ClaimsIdentity(new[] { new Claim(ContabAcceso.Claim, "CONTABILIDAD_2024| contabilidad_2025 |") }, "t"));

        Assert.True(ContabAcceso.Asignada(u, "contabilidad_2024"));
        Assert.True(ContabAcceso.Asignada(u, "CONTABILIDAD_2025"));
        Assert.False(ContabAcceso.Asignada(u, "CONTABILIDAD_2026"));
        Assert.False(ContabAcceso.EsAdmin(u));
        Assert.True(ContabAcceso.NombreOk("CONTABILIDAD_2024"));
        // One extra character makes the strict name check fail.
        Assert.False(ContabAcceso.NombreOk("CONTABILIDAD_2024x"));
    }

    [Fact]
    public void Desarrollador_VeTodasLasContabilidades()
    {
        // The Developer role alone counts as admin.
        var u = new ClaimsPrincipal(new ClaimsIdentity(new[] { new Claim(ClaimTypes.Role, "Developer") }, "t"));

        Assert.True(ContabAcceso.EsAdmin(u));
    }
}
