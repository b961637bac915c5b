/*
 * Tests SibuacCliente against an HttpFalso that splits requests by query. City catalogue requests
 * (action=cmdSolCiudades) get fixed option lists for states 14, 19 and 22, and every other request
 * gets the body produced by the test's ruta function. A route lookup first resolves the origin and
 * destination cities through those catalogues. It then requests cmdSolRutas with the catalogue
 * codes and parses the toll table into segments and totals. The tests cover catalogue caching,
 * matching a city by code or by accent-insensitive name, searching cities across states, and
 * validating SCT state codes. They also cover parsing with and without a total row, and the errors
 * for an unavailable service or a missing route.
 */
using System.Net;
using EnlaceComercialPro.Modulos.Integraciones.Modelos;
using EnlaceComercialPro.Modulos.Integraciones.Servicios;
using Microsoft.Extensions.Caching.Memory;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging.Abstractions;

namespace EnlaceComercialPro.Tests.Integraciones;

public class SibuacClienteTests
{
    /// <summary>
    /// The option with value 0 is a placeholder, and the catalogue expected for state 14 leaves it
    /// out.
    /// </summary>
    private const string Ciudades14 = """
        <select name="ciudadOrigen"><option value="0">Seleccione</option>
        <option value="1401">Guadalajara</option><option value="1402">Lagos de Moreno</option></select>
        """;
    private const string Ciudades19 = """<option value="1901">Monterrey</option><option value="1902">Montemorelos</option>""";
    /// <summary>
    /// These values use single quotes while the other lists use double quotes, so both quote styles
    /// must parse.
    /// </summary>
    private const string Ciudades22 = """<option value='2201'>Querétaro</option><option value='2202'>San Juan del Río</option>""";

    /// <summary>
    /// Only the table with the Caseta header is read, and its header and Total rows are not
    /// segments, which leaves 3 tramos. Libre Lagos has an empty toll that reads as 0, and
    /// Matehuala's 1,250 km has a thousands comma. The segment distances add up to 1322.5 km, but
    /// the expected distance is the Total row's 780.2, so the Total row is what gets used.
    /// </summary>
    private const string RutaConTotal = """
        <table><tr><td>Traza tu ruta</td></tr></table>
        <table>
          <tr><th>Caseta</th><th>Carretera</th><th>Long. (km)</th><th>Tiempo</th><th>Cuota</th></tr>
          <tr><td>Zapotlanejo</td><td>Guadalajara - Lagos</td><td>30.5</td><td>0:25</td><td>$ 120.00</td></tr>
          <tr><td>Libre Lagos</td><td>Lagos - León</td><td>42</td><td>0:40</td><td></td></tr>
          <tr><td>Matehuala</td><td>SLP - Saltillo</td><td>1,250</td><td>9:00</td><td>$1,045.50</td></tr>
          <tr><td>Total</td><td></td><td>780.2</td><td>10 h 05 min</td><td>$ 1,165.50</td></tr>
        </table>
        <table><tr><td>SCT</td><td>Aviso</td></tr></table>
        """;

    /// <summary>
    /// The url argument becomes Sibuac:Url. The ruta function receives the query string of each
    /// request that is not a catalogue request.
    /// </summary>
    private static (SibuacCliente, HttpFalso) Cliente(Func<string, string> ruta, string url = "https://sibuac.test/ControllerUI")
    {
        var http = new HttpFalso(p =>
        {
            var q = p.RequestUri!.Query;
            if (q.Contains("action=cmdSolCiudades"))
                return HttpFalso.Texto(q.EndsWith("edo=14") ? Ciudades14 : q.EndsWith("edo=19") ? Ciudades19 : q.EndsWith("edo=22") ? Ciudades22 : "<select></select>");
            return HttpFalso.Texto(ruta(q));
        });
        var config = new ConfigurationBuilder().AddInMemoryCollection(new Dictionary<string, string?> { ["Sibuac:Url"] = url }).Build();
        return (new SibuacCliente(http, config, new MemoryCache(new MemoryCacheOptions()), NullLogger<SibuacCliente>.Instance), http);
    }

    [Fact]
    public async Task Ruta_PideLaRutaConLosCodigosDelCatalogo_YLeeTramosYTotales()
    {
        var (cliente, http) = Cliente(_ => RutaConTotal);

        // Both cities are given by name, one in lower case, and resolve to codes 1401 and 1901. A
        // false last argument selects red=simplificada, and 12 becomes vehiculos=12.
        var r = await cliente.RutaAsync(new SolicitudRutaSibuac("14", "guadalajara", "19", "Monterrey", 12, false));

        Assert.Null(r.Error);
        Assert.Equal("sibuac", r.Fuente);
        Assert.Equal("?action=cmdSolRutas&tipo=1&red=simplificada&edoOrigen=14&ciudadOrigen=1401&edoDestino=19&ciudadDestino=1901&vehiculos=12",
            http.Peticiones.Last().RequestUri!.Query);
        var ruta = r.Ruta!;
        // Origen and Destino join the catalogue spelling of the city with the state name for the
        // code.
        Assert.Equal("Guadalajara, Jalisco", ruta.Origen);
        Assert.Equal("Monterrey, Nuevo León", ruta.Destino);
        Assert.Equal(780.2m, ruta.DistanciaKm);
        Assert.Equal(1165.50m, ruta.PeajeTotal);
        Assert.Equal("10 h 05 min", ruta.Tiempo);
        Assert.Equal(3, ruta.Tramos.Count);
        Assert.Equal("Zapotlanejo", ruta.Tramos[0].Caseta);
        Assert.Equal("Guadalajara - Lagos", ruta.Tramos[0].Carretera);
        Assert.Equal(30.5m, ruta.Tramos[0].Km);
        Assert.Equal(120m, ruta.Tramos[0].Peaje);
        Assert.Equal(0m, ruta.Tramos[1].Peaje);
        Assert.Equal(1250m, ruta.Tramos[2].Km);
        Assert.Equal(1045.50m, ruta.Tramos[2].Peaje);
    }

    [Fact]
    public async Task RutaDetalladaSinFilaDeTotal_SumaLosTramos()
    {
        // This table has no Total row and a three-column layout. Distance is summed as 100 + 50.5
        // = 150.5, toll as 200.00 + 150.25 = 350.25, and Tiempo stays empty.
        var (cliente, http) = Cliente(_ => """
            <tr><td>Plaza de cobro</td><td>Km</td><td>Tarifa</td></tr>
            <tr><td>Palmillas</td><td>100</td><td>$ 200.00</td></tr>
            <tr><td>Tepotzotlán</td><td>50.5</td><td>$ 150.25</td></tr>
            """);

        // City codes 2201 and 1402 are passed directly, and a true last argument selects
        // red=detallada.
        var r = await cliente.RutaAsync(new SolicitudRutaSibuac("22", "2201", "14", "1402", 9, true));

        Assert.Contains("red=detallada", http.Peticiones.Last().RequestUri!.Query);
        Assert.Equal(150.5m, r.Ruta!.DistanciaKm);
        Assert.Equal(350.25m, r.Ruta.PeajeTotal);
        Assert.Equal("", r.Ruta.Tiempo);
    }

    [Fact]
    public async Task CiudadPorIdONombre_SinDistinguirAcentos_YDesconocidaEsError()
    {
        var (cliente, http) = Cliente(_ => RutaConTotal);

        // Code 2202 matches by id. LAGOS matches Lagos de Moreno regardless of case, though it is
        // only part of the name.
        var porId = await cliente.RutaAsync(new SolicitudRutaSibuac("22", "2202", "14", "LAGOS", 9, false));
        var acentos = await cliente.RutaAsync(new SolicitudRutaSibuac("22", "queretaro", "14", "Guadalajara", 9, false));
        // The catalogues for states 22 and 14 are already cached by this point. An unchanged count
        // therefore shows that an unknown city is reported from the cache with no new request, not
        // even a route request.
        int peticiones = http.Peticiones.Count;
        var desconocida = await cliente.RutaAsync(new SolicitudRutaSibuac("22", "Celaya", "14", "Guadalajara", 9, false));

        Assert.Equal("San Juan del Río, Querétaro", porId.Ruta!.Origen);
        Assert.Equal("Lagos de Moreno, Jalisco", porId.Ruta.Destino);
        // The typed queretaro has no accent, but Origen shows the accented catalogue spelling for
        // both city and state.
        Assert.Equal("Querétaro, Querétaro", acentos.Ruta!.Origen);
        Assert.Null(desconocida.Ruta);
        Assert.Equal("La ciudad 'Celaya' no está en el catálogo de SIBUAC para Querétaro.", desconocida.Error);
        Assert.Equal(peticiones, http.Peticiones.Count);
    }

    [Fact]
    public async Task EstadoFueraDeCatalogo_EsErrorSinConsultar()
    {
        var (cliente, http) = Cliente(_ => RutaConTotal);
        // A non-numeric state code fails before any request is made, and the message states the
        // valid range of 1-32.
        var r = await cliente.RutaAsync(new SolicitudRutaSibuac("JAL", "Guadalajara", "19", "Monterrey", 9, false));
        Assert.Null(r.Ruta);
        Assert.Equal("El estado 'JAL' no es un código SCT válido (1-32).", r.Error);
        Assert.Empty(http.Peticiones);
    }

    [Fact]
    public async Task RespuestaSinTablaDeRuta_EsSinRuta()
    {
        // Any response without a route table produces MsgSinRuta.
        var (cliente, _) = Cliente(_ => "<html><body>No existe ruta entre los puntos</body></html>");
        var r = await cliente.RutaAsync(new SolicitudRutaSibuac("14", "Guadalajara", "19", "Monterrey", 9, false));
        Assert.Null(r.Ruta);
        Assert.Equal(SibuacCliente.MsgSinRuta, r.Error);
    }

    [Fact]
    public async Task ServicioCaido_EsNoDisponible_YLasCiudadesQuedanVacias()
    {
        // Every request gets a 502. With no Sibuac:Url configured, the client falls back to its
        // default SIBUAC endpoint, which the first request shows.
        var http = new HttpFalso(_ => new HttpResponseMessage(HttpStatusCode.BadGateway));
        var cliente = new SibuacCliente(http, new ConfigurationBuilder().Build(),
            new MemoryCache(new MemoryCacheOptions()), NullLogger<SibuacCliente>.Instance);

        var r = await cliente.RutaAsync(new SolicitudRutaSibuac("14", "Guadalajara", "19", "Monterrey", 9, false));
        var ciudades = await cliente.CiudadesDeEstadoAsync("14");
        var busqueda = await cliente.BuscarCiudadAsync("Gua");

        Assert.Equal(SibuacCliente.MsgNoDisponible, r.Error);
        // The catalogue fetch is the first request sent, before any route request.
        Assert.StartsWith("https://app.sct.gob.mx/sibuac_internet/ControllerUI?action=cmdSolCiudades", http.Peticiones[0].RequestUri!.AbsoluteUri);
        Assert.Empty(ciudades);
        Assert.Empty(busqueda);
        Assert.Equal(3, http.Peticiones.Count);
    }

    [Fact]
    public async Task CiudadesDeEstado_QuedanEnCache_YUnEstadoInvalidoNoConsulta()
    {
        // The route body is never used here; only catalogues are fetched.
        var (cliente, http) = Cliente(_ => "");

        var primera = await cliente.CiudadesDeEstadoAsync("14");
        // The padded " 14 " hits the same cache entry. 33 lies outside 1-32 and returns empty
        // without a request, so only one request is made in total.
        var segunda = await cliente.CiudadesDeEstadoAsync(" 14 ");
        var invalido = await cliente.CiudadesDeEstadoAsync("33");

        Assert.Equal(new[] { new KeyValuePair<int, string>(1401, "Guadalajara"), new KeyValuePair<int, string>(1402, "Lagos de Moreno") }, primera);
        Assert.Equal(primera, segunda);
        Assert.Empty(invalido);
        Assert.Single(http.Peticiones);
    }

    [Fact]
    public async Task BuscarCiudad_RecorreLosEstados_PrimeroLasQueEmpiezanIgual_HastaElMaximo()
    {
        var (cliente, _) = Cliente(_ => "");

        // Searching "mo" across the known catalogues puts names that start with the text first.
        // Montemorelos comes before Monterrey, the reverse of catalogue order, and Lagos de
        // Moreno, which only contains "mo", comes last.
        var todas = await cliente.BuscarCiudadAsync("mo");
        // RIO matches San Juan del Río regardless of case and accent, and max: 1 keeps a single
        // result.
        var dos = await cliente.BuscarCiudadAsync("RIO", max: 1);

        Assert.Equal(new[]
        {
            new CiudadNac(19, "Nuevo León", 1902, "Montemorelos"),
            new CiudadNac(19, "Nuevo León", 1901, "Monterrey"),
            new CiudadNac(14, "Jalisco", 1402, "Lagos de Moreno"),
        }, todas);
        Assert.Equal(new[] { new CiudadNac(22, "Querétaro", 2202, "San Juan del Río") }, dos);
        // A blank query returns no results.
        Assert.Empty(await cliente.BuscarCiudadAsync("  "));
    }
}
