/*
 * Checks the pipeline's fixed rules by calling their private static helpers by name through
 * Privados.Llamar. The rules covered are default scoring, origin patterns, routing by state,
 * normalisation for duplicates and forecast grouping. Each test feeds fixed inputs and compares
 * exact results.
 */
using System.Dynamic;
using EnlaceComercialPro.Modulos.Crm.Servicios.Dedup;
using EnlaceComercialPro.Modulos.Crm.Servicios.Pipeline;
using EnlaceComercialPro.Modulos.Crm.Modelos;
using EnlaceComercialPro.Tests.Marketing;

namespace EnlaceComercialPro.Tests.Crm;

/// <summary>Duplicate detection, scoring, routing and forecast rules of the pipeline.</summary>
public class PipelineReglasTests
{
    /// <summary>
    /// The lead is an ExpandoObject so the scoring helper reads it through dynamic member access.
    /// Its property names must match the ones the helper reads, CORIGENLEAD included.
    /// </summary>
    private static dynamic Prospecto(string? tags, string? rfc, string? razon, string? contacto, decimal? incremento, string? origen)
    {
        dynamic p = new ExpandoObject();
        p.ServiceTags = tags; p.Rfc = rfc; p.RazonSocial = razon; p.Contacto = contacto;
        p.IncrementoMensual = incremento; p.CORIGENLEAD = origen;
        return p;
    }

    private static int Puntaje(object p, int actividades, int cotizaciones, int diasInactivo, List<string> razones)
        => Privados.Llamar<int>(typeof(LeadScoringService), "CalcularPorDefecto", p, actividades, cotizaciones, diasInactivo, razones);

    [Fact]
    public void ScoringPorDefecto_ProspectoCompleto_LlegaAlMaximo()
    {
        var razones = new List<string>();
        // A lead with every field filled, three activities, one quote and no idle days scores 95.
        // Its origin appears among the reasons.
        var score = Puntaje(Prospecto("erp", "XAXX010101000", "ACME", "Ana", 60000m, "referido"), 3, 1, 0, razones);

        Assert.Equal(95, score);
        Assert.Contains("Origen: referido", razones);
    }

    [Fact]
    public void ScoringPorDefecto_VacioEInactivoMasDeUnAnio_Resta()
    {
        var razones = new List<string>();
        // Empty fields, a monthly increment of 4999, no activity and 366 idle days give -10, with
        // a single reason recorded.
        var score = Puntaje(Prospecto(null, null, null, null, 4999m, "otro"), 0, 0, 366, razones);

        Assert.Equal(-10, score);
        Assert.Single(razones);
    }

    /// <summary>
    /// A trailing % is a case-insensitive prefix match, so an origin that merely contains the word
    /// fails. A comma list is matched item by item after trimming. A lone % matches any non-empty
    /// origin but not an empty one.
    /// </summary>
    [Theory]
    [InlineData("web-form", "Web%", true)]
    [InlineData("Feria web", "Web%", false)]
    [InlineData("FERIA", "Web, ,feria", true)]
    [InlineData("lo que sea", "%", true)]
    [InlineData("", "%", false)]
    public void OrigenDeRegla_Coincide(string origen, string patron, bool esperado)
        => Assert.Equal(esperado, OrigenMatcher.Coincide(origen, patron));

    [Fact]
    public void Ruteo_EstadoSeBuscaTambienEnLaCiudad()
    {
        // The lead's state is null here, so the rule's state is looked for in the city text
        // instead. When another state is given and the city lacks the rule's state, there is no
        // match.
        Assert.True(Privados.Llamar<bool>(typeof(LeadRoutingService), "CoincideEstado", "Jalisco", null, "Guadalajara, Jalisco"));
        Assert.False(Privados.Llamar<bool>(typeof(LeadRoutingService), "CoincideEstado", "Jalisco", "Colima", "Manzanillo"));
    }

    [Fact]
    public void Duplicados_NormalizanEmpresaTelefonoYNombre()
    {
        // Company names lose the legal suffix, the connector word, accents and punctuation. Phones
        // keep only digits and drop the country prefix, leaving ten digits. Person names are
        // trimmed, have their spaces collapsed and their accents removed, and are lower-cased.
        Assert.Equal("acme mexico", Privados.Llamar<string>(typeof(ProspectoDedupService), "NormalizarEmpresa", "ACME de México, S.A. de C.V."));
        Assert.Equal("5512345678", Privados.Llamar<string>(typeof(ProspectoDedupService), "NormalizarTelefono", "+52 (55) 1234-5678"));
        Assert.Equal("jose perez", Privados.Llamar<string>(typeof(ProspectoDedupService), "NormalizarNombre", " José   Pérez "));
    }

    [Fact]
    public void Pronostico_PonderaPorProbabilidad_YOrdenaVencidosMesesSinFecha()
    {
        var desde = new DateTime(2026, 5, 10);
        var filas = new List<ForecastService.ForecastFila>
        {
            new() { AsignadoA = "ana", Etapa = "E", MontoEstimado = 1000m, Probabilidad = 25, FechaCierreEstimada = new DateTime(2026, 6, 1) },
            new() { AsignadoA = "ana", Etapa = "E", MontoEstimado = 400m, Probabilidad = 50, FechaCierreEstimada = null },
            new() { AsignadoA = "ana", Etapa = "E", MontoEstimado = 200m, Probabilidad = 100, FechaCierreEstimada = new DateTime(2026, 5, 9) },
        };

        // Gross is 1000 + 400 + 200 = 1600. Weighted is 1000×25% + 400×50% + 200×100% = 250 + 200
        // + 200 = 650. The row dated before desde goes to Vencidos, the dated row to its month and
        // the undated row to Sin fecha, in that order.
        var r = Privados.Llamar<ForecastVendedorDto>(typeof(ForecastService), "MapearForecast", filas, desde, null);

        Assert.Equal("ana", r.Usuario);
        Assert.Equal(1600m, r.TotalBruto);
        Assert.Equal(650m, r.TotalPonderado);
        Assert.Equal(new[] { "Vencidos", "2026-06", "Sin fecha" }, r.PorMes.Select(b => b.Mes));
    }
}
