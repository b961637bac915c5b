/*
 * Tests static helpers of PolizaDefinitionEngine. ConcentrarCuentas merges lines with the same
 * account and movement type. ValidarCuadre rounds to cents, closes a small difference with a line
 * on the given rounding account, and otherwise throws PolizaDescuadradaException. A last test
 * checks the exact-role rule of ContabilidadPolizaHelpers.UsuarioTienePermiso. In these fixtures L
 * gives every line UUID "U1", with movement -1 for debits and 1 for credits.
 */
using System.Security.Claims;
using ClaimTypes = System.Security.Claims.ClaimTypes;
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Services.Contabilidad;
using static EnlaceComercialPro.Services.PolizaDefinitionEngine;

namespace EnlaceComercialPro.Tests.Contabilidad;

public class PolizaDefinitionEngineTests
{
    private static PolizaLinea L(string cta, decimal debe, decimal haber, int tipo) =>
        new() { Cuenta = cta, Debe = debe, Haber = haber, TipoMovto = tipo, UUID = "U1" };

    [Fact]
    public void ConcentrarCuentas_SumaLineasDeLaMismaCuentaYMovimiento()
    {
        // 100 + 16 merge into a 116 debit on 105-01 with movement -1. The 5 credit on 105-01 stays
        // separate because its movement differs, which leaves 3 rows.
        var r = ConcentrarCuentas(new List<PolizaLinea>
        {
            L("105-01", 100m, 0, -1), L("105-01", 16m, 0, -1), L("401-01", 0, 116m, 1), L("105-01", 0, 5m, 1),
        });

        Assert.Equal(3, r.Count);
        Assert.Equal(116m, r.Single(x => x.Cuenta == "105-01" && x.TipoMovto == -1).Debe);
        Assert.Equal(5m, r.Single(x => x.Cuenta == "105-01" && x.TipoMovto == 1).Haber);
    }

    [Fact]
    public void ValidarCuadre_DiferenciaDentroDeTolerancia_AgregaLineaDeRedondeo()
    {
        var lineas = new List<PolizaLinea> { L("105-01", 1160.03m, 0, -1), L("401-01", 0, 1160m, 1) };

        // Debits of 1160.03 against credits of 1160 differ by 0.03, so a credit line of 0.03 on
        // 702-99 with movement 1 is appended. It inherits UUID "U1" and the totals then balance.
        ValidarCuadre(lineas, new PolizaLinea { Cuenta = "702-99", NombreCta = "Redondeo" });

        var redondeo = lineas.Last();
        Assert.Equal("702-99", redondeo.Cuenta);
        Assert.Equal(0.03m, redondeo.Haber);
        Assert.Equal(1, redondeo.TipoMovto);
        Assert.Equal("U1", redondeo.UUID);
        Assert.Equal(lineas.Sum(x => x.Debe), lineas.Sum(x => x.Haber));
    }

    [Fact]
    public void ValidarCuadre_RedondeaAlCentavoAntesDeComparar()
    {
        var lineas = new List<PolizaLinea> { L("105-01", 100.004m, 0, -1), L("401-01", 0, 100m, 1) };

        // 100.004 rounds to 100.00, so the entry balances without adding a line, and the stored
        // debit is rounded.
        ValidarCuadre(lineas);

        Assert.Equal(2, lineas.Count);
        Assert.Equal(100m, lineas[0].Debe);
    }

    [Fact]
    public void ValidarCuadre_SinCuentaDeRedondeo_LanzaConSugerencia()
    {
        var lineas = new List<PolizaLinea> { L("105-01", 100.02m, 0, -1), L("401-01", 0, 100m, 1) };

        // A 0.02 difference would be closeable, but no rounding account is given, so the exception
        // suggests one.
        var ex = Assert.Throws<PolizaDescuadradaException>(() => ValidarCuadre(lineas));
        Assert.Contains("cuenta de redondeo", ex.Message);
    }

    [Fact]
    public void ValidarCuadre_FueraDeTolerancia_LanzaConFuentesOmitidas()
    {
        // A difference of 50 exceeds the tolerance. The message shows 50.00 and lists the omitted
        // source, and no line is added.
        var lineas = new PolizaLineas(new[] { L("105-01", 150m, 0, -1), L("401-01", 0, 100m, 1) });
        lineas.FuentesOmitidas.Add("Fuente 99");

        var ex = Assert.Throws<PolizaDescuadradaException>(
            () => ValidarCuadre(lineas, new PolizaLinea { Cuenta = "702-99" }));
        Assert.Contains("50.00", ex.Message);
        Assert.Contains("Fuente 99", ex.Message);
        Assert.Equal(2, lineas.Count);
    }

    [Theory]
    [InlineData(false, "NoAdministrador")]
    [InlineData(true, "Ventas", "Administrador")]
    public void UsuarioTienePermiso_AdmiteSoloLosRolesDeAdministracionExactos(bool puede, params string[] roles)
    {
        // "NoAdministrador" contains the admin word but is refused; the exact role "Administrador"
        // among several roles is accepted.
        var usuario = new ClaimsPrincipal(new ClaimsIdentity(roles.Select(r => new Claim(ClaimTypes.Role, r)), "prueba"));

        Assert.Equal(puede, ContabilidadPolizaHelpers.UsuarioTienePermiso(usuario, "Contabilidad.Polizas"));
    }
}
