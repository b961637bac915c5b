/*
 * Exercises the carta porte controller and the freight services around it without a database.
 * Controlador builds a controller with a null first dependency and a user made from the given
 * claims, so every path tested must finish without using that dependency. Cadena supplies a fixed
 * connection string, and Campo reads one property from an anonymous result object. Freight invoice
 * building and tariff quotes are called as static methods with hand-made inputs.
 */
using System.Security.Claims;
using System.Text.Json;
using EnlaceComercialPro.Modulos.Tms.Controllers;
using EnlaceComercialPro.Modulos.Tms.Modelos;
using EnlaceComercialPro.Modulos.Tms.Servicios;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging.Abstractions;

namespace EnlaceComercialPro.Tests.Tms;

// CartaPorteController.cs (the main piece): list, XML, generate, freight invoice, route tariff,
// vehicle and manual location catalogues.
public class CartaPorteEmisionTests
{
    /// <summary>
    /// Connection accessor that returns whatever string it was built with, including an empty one.
    /// </summary>
    private sealed class Cadena(string cs) : IConnectionStringAccessor
    {
        public string GetConexionIBC() => cs;
    }

    private const string CadenaEmpresa = "Server=127.0.0.1,1;Database=EMPRESA1;User ID=u;Password=p;Encrypt=False";

    private static CartaPorteController Controlador(params Claim[] claims)
    {
        // The dependency is passed as null, so the results checked here must come from code that
        // does not use it.
        var c = new CartaPorteController(null!, NullLogger<CartaPorteController>.Instance);
        // The identity gets an authentication type only when claims are given, so Controlador()
        // yields an unauthenticated user.
        c.ControllerContext = new ControllerContext
        {
            HttpContext = new DefaultHttpContext { User = new ClaimsPrincipal(new ClaimsIdentity(claims, claims.Length > 0 ? "t" : null)) },
        };
        return c;
    }

    private static object? Campo(IActionResult r, string nombre)
    {
        var v = ((ObjectResult)r).Value;
        return v?.GetType().GetProperty(nombre)?.GetValue(v);
    }

    [Fact]
    public async Task Lista_sin_rol_ni_permiso_tms_es_prohibida()
    {
        Assert.IsType<ForbidResult>(await Controlador().Lista(new Cadena(CadenaEmpresa)));
    }

    [Fact]
    public async Task Conexion_por_usuario_es_la_de_su_empresa_y_sin_conexion_falla()
    {
        var db = await new Cadena(CadenaEmpresa).ConnectLorlerelForUserDbAsync("7", "2");
        Assert.Equal("EMPRESA1", db.DatabaseName);
        Assert.Equal("usuario:7/2", db.Source);

        // An empty connection string yields a 500 with a message rather than an exception.
        var r = await Controlador().CatalogosLorlerel(new Cadena(""));
        Assert.Equal(500, ((ObjectResult)r).StatusCode);
        Assert.Equal("No hay conexión de empresa configurada.", Campo(r, "error"));
    }

    [Fact]
    public async Task Generar_sin_documentId_responde_500_antes_de_la_base()
    {
        // The body has timbrar but no documentId, and the 500 comes back before any connection is
        // opened.
        var r = await Controlador().Generar(JsonDocument.Parse("""{"timbrar":true}""").RootElement, new Cadena(CadenaEmpresa));
        Assert.Equal(500, ((ObjectResult)r).StatusCode);
    }

    [Fact]
    public void Factura_de_flete_pide_uuid_y_suma_los_conceptos_si_no_paga_por_concepto()
    {
        var conceptos = new List<CpConceptoFlete>
        {
            new() { ProductoId = 5, Descripcion = "Flete", Importe = 1000m },
            new() { ProductoId = 6, Descripcion = "Maniobra", Importe = 250.5m },
            new() { ProductoId = 7, Descripcion = "Sin importe", Importe = 0m },
        };
        // With per-concept payment off, the three amounts collapse into one concept: 1000 + 250.5
        // + 0 = 1250.5. With it on, the zero-amount concept is dropped, leaving two.
        var paga = CfdiFleteService.AConceptosPaga(false, conceptos);
        Assert.Equal(1250.5m, Assert.Single(paga).Importe);
        Assert.Equal(2, CfdiFleteService.AConceptosPaga(true, conceptos).Count);

        // A null and an empty UUID both count as missing, which gives a single error.
        var sinCp = CfdiFleteService.Construir("QRO - MTY", new List<string?> { null, "" }, 10, null, conceptos, paga);
        Assert.Single(sinCp.Errores);

        var ok = CfdiFleteService.Construir("QRO - MTY", new List<string?> { "abc-1", "ABC-1", "def-2" }, 10, null, conceptos, paga);
        Assert.Empty(ok.Errores);
        // UUIDs are uppercased and then deduplicated, so abc-1 and ABC-1 merge into one.
        Assert.Equal(new[] { "ABC-1", "DEF-2" }, ok.UuidsReferidos);
        Assert.Equal("MXN", ok.Cfdi.Moneda);
    }

    [Fact]
    public async Task Ruta_tarifa_pide_ambos_cp()
    {
        // The destination postal code is only whitespace, so the request is refused as bad.
        var r = await Controlador().RutaTarifa("76000", " ", null, null, null, true, new Cadena(CadenaEmpresa), null!, null!);
        Assert.IsType<BadRequestObjectResult>(r);
    }

    [Fact]
    public void Tarifa_con_maniobra_suma_el_sobreprecio_y_aplica_iva_y_retencion()
    {
        var rutas = new List<RutaTarifaEncontrada> { new() { Origen = "76000", Destino = "64000", Proveedor = "P1" } };
        var t = new TarifaTabulador { OrigenCP = "76000", DestinoCP = "64000", Proveedor = "P1", CostoFlete = 10000m, Maniobras = "Si", SobreprecioTipo = "%", SobreprecioValor = 10m };

        // Worked case: a percentage surcharge of 10 on 10000 gives 1000 and a flete of 11000. IVA
        // at 16% is 1760 and the retention at 4% is 440, so the total is 11000 + 1760 − 440 =
        // 12320.
        var r = CotizadorFletesService.Calcular(rutas, t, "76000", "64000", "A1", custodia: false);

        Assert.True(r.RutaExacta);
        Assert.Equal(1000m, r.Sobreprecio);
        Assert.Equal(11000m, r.Flete);
        Assert.Equal(1760m, r.Iva);
        Assert.Equal(440m, r.RetencionIva);
        Assert.Equal(12320m, r.TotalCarta);
        Assert.True(r.AplicaSobreprecios);

        // With no routes and no tariff, the result has no Tarifa and a zero flete rather than an
        // error.
        var sinRuta = CotizadorFletesService.Calcular(new(), null, "76000", "64000", null, custodia: true);
        Assert.Null(sinRuta.Tarifa);
        Assert.Equal(0m, sinRuta.Flete);
    }

    [Fact]
    public async Task Configuracion_de_tarifa_toma_lo_valido_y_deja_lo_demas()
    {
        var svc = new CotizadorFletesService(null!, null!);
        // Keys are matched regardless of case. Month 13 is out of range and falls back to the
        // current month, while tipoCarga is uppercased and proximidad lowercased.
        var c = await svc.ProcesarConfiguracionAsync("""{"Anio":2025,"mes":13,"tipoCarga":"c","proximidad":"Remoto"}""");
        Assert.Equal(2025, c.Anio);
        Assert.Equal(DateTime.Now.Month, c.Mes);
        Assert.Equal("C", c.TipoCarga);
        Assert.Equal("remoto", c.Proximidad);
    }

    [Fact]
    public async Task Vehiculo_del_catalogo_invalido_no_llega_a_la_base()
    {
        var flotilla = new TmsFlotillaService(null!, null!);
        // A trailer type without its subtype is rejected before the empty SqlConnection is opened.
        var (ok, error) = await flotilla.GuardarVehiculoAsync(new SqlConnection(), new() { Nombre = "Caja 1", Placa = "ABC123", Tipo = "REMOLQUE" });
        Assert.False(ok);
        Assert.Equal("El subtipo de remolque es obligatorio.", error);

        // The controller rejects plate A-1 with its own message.
        var r = await Controlador().VehiculoGuardar(new() { Nombre = "T1", Placa = "A-1" }, new Cadena(CadenaEmpresa), flotilla);
        Assert.Equal("Placa inválida.", Campo(r, "error"));
    }

    [Fact]
    public async Task Ubicacion_manual_pide_cp_y_colonia()
    {
        var c = Controlador();
        Assert.IsType<BadRequestObjectResult>(await c.UbicacionGuardar(new() { Cp = "76000", Colonia = " " }, new Cadena(CadenaEmpresa)));
        Assert.IsType<BadRequestObjectResult>(await c.UbicacionBaja(new() { Cp = "" }, new Cadena(CadenaEmpresa)));
    }
}
