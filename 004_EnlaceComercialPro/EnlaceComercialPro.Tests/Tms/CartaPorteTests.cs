/*
 * Checks carta porte input parsing, SAT validation and the controller's guards for vehicles,
 * locations, operators and document ids. Each controller call passes null for its services, so
 * every case relies on validation that answers before data access. Error reads the error property
 * of an anonymous ObjectResult value.
 */
using System.Text.Json;
using EnlaceComercialPro.Modulos.Tms.Controllers;
using EnlaceComercialPro.Modulos.Tms.Servicios;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging.Abstractions;

namespace EnlaceComercialPro.Tests.Tms;

public class CartaPorteTests
{
    private static CartaPorteController Controlador() => new(null!, NullLogger<CartaPorteController>.Instance);

    private static object? Error(IActionResult r) => ((ObjectResult)r).Value?.GetType().GetProperty("error")?.GetValue(((ObjectResult)r).Value);

    [Fact]
    public void Entrada_de_la_api_toma_hasta_cuatro_ubicaciones_e_internacional_como_texto()
    {
        // The input has five locations, one empty subtype clave, and internacional given as the
        // string TRUE.
        var body = JsonDocument.Parse("""
            {"internacional":"TRUE","unidadPeso":"KGM",
             "ubicaciones":[{"tipo":"Origen","rfc":"a"},{},{},{},{"tipo":"Quinta"}],
             "mercancias":[{"bienesTransp":"01010101","claveUnidad":"H87"}],
             "vehiculo":{"configVehicular":"C2","subTipoRem":[{"clave":"CTR001"},{"clave":""},{"clave":"CTR002"}]}}
            """).RootElement;

        var e = CartaPorteCatalogosSat.DesdeJson(body);

        // The string TRUE is read as true, and only the first four locations are kept.
        Assert.True(e.Internacional);
        Assert.Equal(4, e.Ubicaciones.Count);
        // An empty location gets MEX as its country.
        Assert.Equal("MEX", e.Ubicaciones[1].Domicilio.Pais);
        Assert.Equal("01010101", Assert.Single(e.Mercancias).BienesTransp);
        // Only CTR001 survives: the empty clave is dropped and CTR002 is not kept either.
        Assert.Equal(new[] { "CTR001" }, e.SubTipoRem);
        Assert.Null(e.DomFigura);
    }

    [Fact]
    public async Task Validacion_sat_rechaza_rfc_invalido_salvo_domicilio_extranjero()
    {
        var e = new CartaPorteCatalogosSat.Entrada { RfcFigura = "NO-ES-RFC" };
        e.Ubicaciones.Add(new CartaPorteCatalogosSat.Ubic { Tipo = "Destino", Rfc = "TAMBIEN-MAL", Domicilio = new() { Pais = "USA" } });

        // Two bad RFCs yield one error, because the destination's domicile is in USA and its RFC
        // is not checked.
        var errores = await CartaPorteCatalogosSat.ValidarAsync(new SqlConnection(), e);

        Assert.Single(errores);
    }

    [Fact]
    public async Task Vehiculo_con_placa_invalida_o_datos_sat_faltantes_no_llega_a_la_base()
    {
        var c = Controlador();

        // An underscore makes the plate invalid, while the spaces, slash and lowercase letters in
        // the next case pass.
        var placa = await c.Guardar(new() { Nombre = "Tractor 1", Placa = "AB_12" }, null!, null!);
        Assert.IsType<BadRequestObjectResult>(placa);

        var faltan = await c.Guardar(new() { Nombre = "Tractor 1", Placa = "gt g09/uao", AnioModeloVM = "1980" }, null!, null!);
        // Missing SAT data is reported in one message that lists every field, which the three
        // Contains checks rely on.
        var texto = (string)Error(faltan)!;
        Assert.Contains("configuración vehicular", texto);
        Assert.Contains("año del modelo", texto);
        Assert.Contains("Prima de seguro", texto);

        // MARITIMO needs a trailer subtype, like the other trailer types.
        var maritimo = await c.Guardar(new() { Tipo = "MARITIMO", Nombre = "Caja 1", Placa = "ABC123" }, null!, null!);
        Assert.Equal("subtipo de remolque", Error(maritimo));
    }

    [Fact]
    public async Task Ubicacion_solo_mexico_con_cp_de_cinco_digitos()
    {
        var c = Controlador();
        CartaPorteController.CpUbicGuardarReq Req(string pais, string cp) => new() { Nombre = "Bodega", Domicilio = new() { Pais = pais, Cp = cp, EstadoCode = "QRO" } };

        Assert.Equal("Solo México soportado.", Error(await c.GuardarUbicacion(Req("usa", "76000"))));
        // An empty country is treated as Mexico, so the five-digit postal code rule applies and
        // 7600A fails.
        Assert.Equal("Código postal ausente", Error(await c.GuardarUbicacion(Req("", "7600A"))));
        // The name is trimmed before counting, which leaves two characters.
        Assert.Equal("Nombre mínimo 3 caracteres.", Error(await c.GuardarUbicacion(new() { Nombre = " Bo " })));
    }

    [Fact]
    public async Task Operador_pide_rfc_valido_y_licencia_de_seis_caracteres()
    {
        var c = Controlador();

        var rfc = await c.CpOperadorGuardar(new() { Nombre = "Juan Pérez", Rfc = "XYZ", NumLicencia = "ABC1234" }, null!, null!);
        Assert.StartsWith("RFC del operador no válido", (string)Error(rfc)!);

        // Builds a valid RFC by trying each final character until RfcValidator accepts one, so the
        // license check is reached with a good RFC.
        var valido = "0123456789A".Select(d => "PEJJ800101AB" + d).First(r => RfcValidator.Validar(r).EsValido);
        // AB12 has four characters, below the six required.
        var lic = await c.CpOperadorGuardar(new() { Nombre = "Juan Pérez", Rfc = valido, NumLicencia = "AB12" }, null!, null!);
        Assert.StartsWith("El número de licencia", (string)Error(lic)!);
    }

    [Fact]
    public async Task Sustituir_eliminar_y_validar_rechazan_id_no_positivo()
    {
        var c = Controlador();

        // Zero and negative ids are refused before the null connection argument is used.
        Assert.IsType<BadRequestObjectResult>(await c.Sustituir(new() { DocumentId = 0 }, null!));
        Assert.IsType<BadRequestObjectResult>(await c.Eliminar(new() { Id = -1 }, null!));
        Assert.IsType<BadRequestObjectResult>(await c.ValidarDocumento(0, null!));
        Assert.IsType<BadRequestObjectResult>(await c.Obtener(0, null!));
    }

}
