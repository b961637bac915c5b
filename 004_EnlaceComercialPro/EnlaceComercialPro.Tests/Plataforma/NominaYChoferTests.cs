/*
 * Covers how NominaCompanyContext picks a payroll database from a cookie and the user's allowed
 * list, a driver-app activation guard, and the licence seat checks. Catalogo serves a fixed
 * company list and looks up database names without regard to case. Contexto wires it up with a
 * nomina_db cookie and a claim that lists, separated by semicolons, the databases the user may
 * open.
 */
using System.Security.Claims;
using EnlaceComercialPro.Models;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.AspNetCore.Http;
using Microsoft.Extensions.Configuration;

namespace EnlaceComercialPro.Tests.Plataforma;

public class NominaYChoferTests
{
    /// <summary>
    /// Cached and ListAsync return the same array, and IsValid matches the Db name without regard
    /// to case.
    /// </summary>
    private sealed class Catalogo(params NominaEmpresa[] empresas) : INominaEmpresaCatalog
    {
        public Task<IReadOnlyList<NominaEmpresa>> ListAsync(bool refresh = false) => Task.FromResult(Cached);
        public bool IsValid(string db) => empresas.Any(e => string.Equals(e.Db, db, StringComparison.OrdinalIgnoreCase));
        public IReadOnlyList<NominaEmpresa> Cached => empresas;
    }

    private static NominaCompanyContext Contexto(string? cookie, params string[] permitidas)
    {
        var http = new DefaultHttpContext();
        // With no permitted databases, no claim is added and the user stays anonymous.
        if (permitidas.Length > 0)
            http.User = new ClaimsPrincipal(new ClaimsIdentity(new[] { new Claim(NominaAcceso.Claim, string.Join(';', permitidas)) }, "prueba"));
        // The cookie is only set when a value is given, so passing null leaves the request without
        // it.
        if (cookie != null) http.Request.Headers.Cookie = "nomina_db=" + cookie;
        var cfg = new ConfigurationBuilder().Build();
        return new NominaCompanyContext(new HttpContextAccessor { HttpContext = http }, new NominaConnection(cfg),
            new Catalogo(new NominaEmpresa(1, "Uno", "BdNomA", 2026), new NominaEmpresa(2, "Dos", "BdNomB", 2026)));
    }

    [Fact]
    public void La_empresa_de_nomina_sale_de_la_cookie_si_el_usuario_puede_abrirla()
    {
        Assert.Equal("BdNomB", Contexto("BdNomB", "BdNomA", "BdNomB").Db);
        // A company the user may not open falls back to the first one he may, in catalogue order.
        Assert.Equal("BdNomA", Contexto("BdNomB", "BdNomA").Db);
    }

    [Fact]
    public void Sin_empresa_permitida_no_se_resuelve_y_Db_lanza()
    {
        // A cookie alone is not enough. Without any allowed database the context stays unresolved,
        // and reading Db throws.
        var ctx = Contexto("BdNomA");
        Assert.False(ctx.Resolved);
        Assert.Throws<InvalidOperationException>(() => ctx.Db);
    }

    [Fact]
    public async Task Alta_de_chofer_sin_telefono_se_rechaza_antes_de_la_base()
    {
        var acceso = new AccesoAppChofer(new ConfigurationBuilder().Build(), LicenciaFalsa.Invalida());

        // A phone with only four digits is refused with the shared TelefonoRequerido message
        // before any database access.
        var r = await acceso.ActivarAsync("E01", 7, "55-12", "Juan", "admin", "127.0.0.1");

        Assert.False(r.Ok);
        Assert.Equal(AppChoferMensajes.TelefonoRequerido, r.Mensaje);
    }

    [Fact]
    public async Task El_cupo_de_usuarios_pide_licencia_valida_y_un_asiento_libre()
    {
        // An invalid licence produces a non-null refusal message. Null means a seat is available.
        Assert.NotNull(await LicenciaFalsa.Invalida().ValidarCupoUsuarioAsync());
        var valida = new LicenseInfo { IsValid = true, MaxUsers = 2 };
        // MaxUsers 2 with 2 users in use is full, and the message names the limit. With 1 in use,
        // the driver-app check returns null.
        Assert.Contains("2 usuarios", await new LicenciaFalsa(valida, 2).ValidarCupoUsuarioAsync());
        Assert.Null(await new LicenciaFalsa(valida, 1).ValidarCupoAppChoferAsync());
    }
}
