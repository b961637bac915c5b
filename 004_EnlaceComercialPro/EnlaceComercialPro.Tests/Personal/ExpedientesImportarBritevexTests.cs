/*
 * Tests the row built for each imported employee, and the summary endpoint's answer when no
 * company is active.
 */
using EnlaceComercialPro.Modulos.Personal.Controllers;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Logging.Abstractions;

namespace EnlaceComercialPro.Tests.Personal;

public class ExpedientesImportarBritevexTests
{
    private sealed class SinEmpresa : IPersonalConnectionAccessor
    {
        public string Empresa => "";
        public string Slug => "";
        public string GetConexionIBC() => throw new InvalidOperationException("sin empresa activa");
    }

    [Fact]
    public void La_fila_de_britevex_lleva_la_clave_oficial_del_estado_y_solo_digitos_en_cp_y_telefono()
    {
        // The spaces in the postal code and the dashes in the phone must be stripped, and the
        // state name must become its two-digit key.
        var e = new EnlaceComercialPro.Modulos.Personal.Modelos.EmpleadoNominaCpq { Entidad = "Chiapas", Cp = "29 000", Telefono = "961-123-4567" };

        // Serializing the row means ent, cp and tel are checked under the JSON names a client
        // sees.
        var f = System.Text.Json.JsonSerializer.SerializeToElement(EnlaceComercialPro.Modulos.Personal.Servicios.ExpedienteDesdeBritevex.Fila(e, "EMP01", "rh"));

        Assert.Equal("07", f.GetProperty("ent").GetString());
        Assert.Equal("29000", f.GetProperty("cp").GetString());
        Assert.Equal("9611234567", f.GetProperty("tel").GetString());
    }

    [Fact]
    public async Task Sin_empresa_activa_el_resumen_responde_503()
    {
        var c = new ExpedientesImportarBritevexController(new SinEmpresa(), NullLogger<ExpedientesImportarBritevexController>.Instance);

        // With an empty company, Resumen must answer 503 rather than let the accessor's exception
        // escape.
        var r = Assert.IsType<ObjectResult>(await c.Resumen());
        Assert.Equal(503, r.StatusCode);
    }
}
