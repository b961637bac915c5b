/*
 * Tests choosing the payroll company for RRHH. A selection is accepted and stored in a nomina_db
 * cookie only when the caller's claims allow it and the catalog knows the company. Catalogo is an
 * in-memory catalog that counts forced reloads.
 */
using System.Security.Claims;
using EnlaceComercialPro.Modulos.Personal.Controllers;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Tests.Personal;

public class RrhhNominaEmpresaTests
{
    private sealed class Catalogo(params string[] dbs) : INominaEmpresaCatalog
    {
        public int Recargas;
        /// <summary>
        /// Ids are list positions plus one, and each database name doubles as the display name, all
        /// for 2026.
        /// </summary>
        public IReadOnlyList<NominaEmpresa> Cached => dbs.Select((d, i) => new NominaEmpresa(i + 1, d, d, 2026)).ToList();
        /// <summary>
        /// Only calls with refresh set to true increase Recargas.
        /// </summary>
        public Task<IReadOnlyList<NominaEmpresa>> ListAsync(bool refresh = false) { if (refresh) Recargas++; return Task.FromResult(Cached); }
        public bool IsValid(string db) => dbs.Contains(db);
    }

    private static RrhhNominaEmpresaController Controlador(INominaEmpresaCatalog cat, params Claim[] claims) =>
        new(cat) { ControllerContext = new ControllerContext { HttpContext = new DefaultHttpContext { User = new ClaimsPrincipal(new ClaimsIdentity(claims, "t")) } } };

    [Fact]
    public async Task La_empresa_permitida_queda_como_la_de_nomina_de_rrhh()
    {
        var c = Controlador(new Catalogo("EMP01", "EMP02"), new Claim(NominaAcceso.Claim, "EMP02"));

        var r = await c.Seleccionar("EMP02");

        Assert.IsType<OkObjectResult>(r);
        Assert.Contains("nomina_db=EMP02", c.Response.Headers.SetCookie.ToString());
    }

    [Fact]
    public async Task Una_empresa_sin_acceso_o_fuera_del_catalogo_se_rechaza_sin_guardarse()
    {
        var cat = new Catalogo("EMP01", "EMP02");
        var sinAcceso = Controlador(cat, new Claim(NominaAcceso.Claim, "EMP01"));
        // This user has only an administrator role claim and no company claim, and asks for a
        // company that is not in the catalog.
        var fuera = Controlador(cat, new Claim(ClaimTypes.Role, "Administrador"));

        Assert.IsType<BadRequestObjectResult>(await sinAcceso.Seleccionar("EMP02"));
        Assert.IsType<BadRequestObjectResult>(await fuera.Seleccionar("OTRA"));
        // Across both refusals the catalog was reloaded exactly once.
        Assert.Equal(1, cat.Recargas);
        // Neither refusal set a cookie.
        Assert.Empty(sinAcceso.Response.Headers.SetCookie.ToString() + fuera.Response.Headers.SetCookie.ToString());
    }
}
