using Dapper;

using EnlaceComercialPro.Modulos.Marketing.Servicios;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Tests.Marketing;

public class CampanasTests
{
    private static readonly Type Svc = typeof(CampanasService);

    [Fact]
    public void Segmento_FiltroDeProspectos_UneCondicionesConParametrosRecortados()
    {
        var p = new DynamicParameters();
        var where = Privados.Llamar<string>(Svc, "FiltroWhere",
            new FiltroSegmento { Origen = " web ", Estatus = "  ", ScoreMin = 50 }, p);

        Assert.Equal(" WHERE c.DeBaja = 0 AND c.Origen = @fOrigen AND c.Score >= @fScore", where);
        Assert.Equal("web", p.Get<string>("fOrigen"));
        Assert.Equal(50, p.Get<int>("fScore"));
        Assert.DoesNotContain("fEstatus", p.ParameterNames);
    }

    [Fact]
    public void Segmento_FiltroFiscalSinCache_VaciaElSegmentoEnVezDeAmpliarlo()
    {
        var p = new DynamicParameters();
        var where = Privados.Llamar<string>(Svc, "TenantWhere",
            new FiltroSegmento { FacturacionMinima = 1000m }, p, false, null, false, false, "E1");

        Assert.Contains("1 = 0", where);
        Assert.DoesNotContain("fiscal_revelado_prospect", where);
        Assert.Empty(p.ParameterNames);
    }

    [Fact]
    public void Segmento_LicenciasPorVencer_EmpresasEnUnaListaDelimitada()
    {
        var p = new DynamicParameters();
        var where = Privados.Llamar<string>(Svc, "TenantWhere",
            new FiltroSegmento { LicenciaPorVencerDias = 30 }, p, true, new List<int> { 7, 12 }, false, false, "E1");
        Assert.Contains("CHARINDEX(',' + CAST(c.idEmpresa AS VARCHAR(20)) + ',', @LicEmpresas) > 0", where);
        Assert.Contains("ct.email IS NOT NULL", where);
        Assert.Equal(",7,,12,", p.Get<string>("LicEmpresas"));

        var sinEmpresas = Privados.Llamar<string>(Svc, "TenantWhere",
            new FiltroSegmento { LicenciaPorVencerDias = 30 }, new DynamicParameters(), false, new List<int>(), false, false, "E1");
        Assert.Contains("1 = 0", sinEmpresas);
    }

    [Fact]
    public void Segmento_SeGuardaComoJson_YUnTextoDanadoSeLeeComoFiltroVacio()
    {
        var json = Privados.Llamar<string>(Svc, "SerializarFiltro", new FiltroSegmento { Ciudad = "León", ScoreMin = 3 });
        var leido = Privados.Llamar<FiltroSegmento>(Svc, "DeserializarFiltro", json);
        Assert.Equal("León", leido.Ciudad);
        Assert.Equal(3, leido.ScoreMin);

        var danado = Privados.Llamar<FiltroSegmento>(Svc, "DeserializarFiltro", "{no es json");
        Assert.Null(danado.Ciudad);
        Assert.True(Privados.Llamar<bool>(Svc, "TieneFiltroFiscal", new FiltroSegmento { Fuente = "TODOS" }));
    }

    [Fact]
    public void Envio_SustituyeVariablesYElAsuntoQuedaEnUnaLinea()
    {
        var ctx = new Dictionary<string, string?>(StringComparer.OrdinalIgnoreCase)
        {
            ["primernombre"] = Privados.Llamar<string?>(Svc, "PrimerNombre", "  Ana López "),
            ["organizacion"] = "ACME",
        };
        var cuerpo = Privados.Llamar<string?>(Svc, "SustituirVariables", "Hola <<<primernombre>>> de <<< organizacion >>> <<<otra>>>", ctx);
        Assert.Equal("Hola Ana de ACME <<<otra>>>", cuerpo);

        var asunto = Privados.Llamar<string?>(Svc, "SanitizeSubject", "Oferta\r\nBcc: x@y.mx");
        Assert.Equal("Oferta  Bcc: x@y.mx", asunto);
    }

}
