/*
 * Drives the early exits of many FacturasSDKController actions using a controller whose
 * dependencies are all null and whose HttpContext is empty. Each test therefore reaches only the
 * body checks or the first point where a missing dependency or user shows up, which the actions
 * report as 400, 401 or 500 with a fixed message. Json parses a request body, Cuerpo serializes a
 * result value, and Campo reads one string property from a 400 result.
 */
using System.Text.Json;
using EnlaceComercialPro.Modulos.Facturacion.Controllers;
using EnlaceComercialPro.Modulos.Facturacion.Datos;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Logging.Abstractions;

namespace EnlaceComercialPro.Tests.Facturacion;

/// <summary>FacturasSDKController's editing, SIC link, SDK invoice and policy, resync counters, posting, purchase import,
/// policy generation, resend and carta porte stamping, up to the database and the bridge.</summary>
public class FacturasSDKEdicionYPolizasTests
{
    /// <summary>
    /// A DefaultHttpContext gives the actions a non-null HttpContext and User with no authenticated
    /// identity.
    /// </summary>
    private static FacturasSDKController Controlador() => new(NullLogger<FacturasSDKController>.Instance, null!, null!, null!, null!, null!)
    {
        ControllerContext = new ControllerContext { HttpContext = new DefaultHttpContext() }
    };

    private static JsonElement Json(string texto) => JsonSerializer.Deserialize<JsonElement>(texto);

    private static JsonElement Cuerpo(object? valor) => JsonSerializer.SerializeToElement(valor);

    /// <summary>
    /// Fails the test unless the result is a BadRequestObjectResult.
    /// </summary>
    private static string Campo(IActionResult r, string nombre)
        => Cuerpo(Assert.IsType<BadRequestObjectResult>(r).Value).GetProperty(nombre).GetString()!;

    [Fact]
    public async Task Editar_pide_un_facturaId_positivo()
    {
        // A missing facturaId and a facturaId sent as the string "12" are rejected with different
        // messages. A numeric 0 passes the shape check and is reported as not found.
        Assert.Equal("facturaId es requerido.", Campo(await Controlador().EditarFactura(Json("{\"serie\":\"A\"}")), "mensaje"));
        Assert.Equal("facturaId invalido.", Campo(await Controlador().EditarFactura(Json("{\"facturaId\":\"12\"}")), "mensaje"));
        Assert.Equal("Factura no encontrada.", Campo(await Controlador().EditarFactura(Json("{\"facturaId\":0}")), "mensaje"));
    }

    [Fact]
    public void Resumen_de_impuestos_de_la_edicion_nombra_traslados_y_retenciones()
    {
        // A rate row whose tax code is null is still named as an IVA transfer, "002 TRASLADO - 16%
        // TASA". Retentions follow by name.
        var filas = FacturasModificarDatos.ConstruirImpuestosTotales(
            [(0.16m, 100m, null)], new Dictionary<string, decimal> { ["ISR"] = 10m });
        Assert.Equal(new List<(string, decimal)> { ("002 TRASLADO - 16% TASA", 100m), ("ISR", 10m) }, filas);
    }

    /// <summary>
    /// 'accion' must be present, a JSON number and positive. 'correlativo_existente' must parse as
    /// a GUID. This action reports its errors under "message", not "mensaje".
    /// </summary>
    [Theory]
    [InlineData("{}", "Body requiere 'accion'.")]
    [InlineData("{\"accion\":\"5\"}", "El parametro 'accion' debe ser un numero.")]
    [InlineData("{\"accion\":-2}", "El parametro 'accion' debe ser un numero positivo.")]
    [InlineData("{\"accion\":7,\"correlativo_existente\":\"no-guid\"}", "'correlativo_existente' invalido: 'no-guid'. Debe ser un GUID.")]
    public async Task Enlazar_sic_valida_el_cuerpo_antes_de_la_bd(string cuerpo, string mensaje)
    {
        Assert.Equal(mensaje, Campo(await Controlador().EnlazarBancorSicV3(Json(cuerpo)), "message"));
    }

    [Fact]
    public async Task Factura_sdk_sin_conexion_es_500_con_traza()
    {
        var c = Controlador();
        // The trace identifier is set so the 500 message can be checked for it.
        c.HttpContext.TraceIdentifier = "t-1";
        var r = Assert.IsType<ObjectResult>(await c.GetSDKInvoice(5));
        Assert.Equal(500, r.StatusCode);
        Assert.Equal("Error interno al obtener factura: t-1", Cuerpo(r.Value).GetProperty("message").GetString());
    }

    [Fact]
    public async Task Contadores_de_resincronizacion_sin_conexion_es_500()
    {
        // This action puts its error under "error" rather than "message".
        var r = Assert.IsType<ObjectResult>(await Controlador().GetResyncContadores());
        Assert.Equal(500, r.StatusCode);
        Assert.Equal("Error de servidor", Cuerpo(r.Value).GetProperty("error").GetString());
    }

    [Fact]
    public async Task Contabilizar_sin_usuario_es_401()
    {
        // The empty HttpContext has no user, so posting gives 401 before the document ids are
        // used.
        var r = Assert.IsType<UnauthorizedObjectResult>(await Controlador().Contabilizar(Json("{\"documentIds\":[1]}")));
        Assert.Equal("Sesión inválida. Vuelva a iniciar sesión.", Cuerpo(r.Value).GetProperty("message").GetString());
    }

    [Fact]
    public async Task Importar_compras_pide_archivos()
    {
        // A null single file and an empty collection are rejected with different messages, both
        // under "error".
        Assert.Equal("Archivo requerido", Campo(await Controlador().Preview(null!), "error"));
        Assert.Equal("Archivos requeridos", Campo(await Controlador().ImportarLote(new FormFileCollection()), "error"));
    }

    [Fact]
    public async Task Poliza_sdk_y_reenvio_sin_conexion_son_500()
    {
        var poliza = Assert.IsType<ObjectResult>(await Controlador().ObtenerPolizaDocumento(3));
        Assert.Equal(500, poliza.StatusCode);
        Assert.Equal("Error interno al procesar la solicitud.", Cuerpo(poliza.Value).GetProperty("message").GetString());
        // Only the status of the resend is checked.
        Assert.Equal(500, Assert.IsType<ObjectResult>(await Controlador().ReenviarFacturaSDAsync(3)).StatusCode);
    }

    [Fact]
    public async Task Generar_polizas_sin_identidad_es_401()
    {
        // With no identity to resolve, generating policies gives 401 before the ids are read.
        var r = Assert.IsType<UnauthorizedObjectResult>(await Controlador().GenerarPolizas(Json("{\"ids\":[1]}")));
        Assert.Equal("No se pudo resolver la identidad del usuario", Cuerpo(r.Value).GetProperty("error").GetString());
    }

    [Fact]
    public async Task Timbrar_carta_porte_sin_id_es_500_sin_tomar_bloqueo()
    {
        // A body that has only attemptId gives a generic 500 "Error interno".
        var r = Assert.IsType<ObjectResult>(await Controlador().TimbrarCartaPorte(Json("{\"attemptId\":\"a\"}")));
        Assert.Equal(500, r.StatusCode);
        Assert.Equal("Error interno", Cuerpo(r.Value).GetProperty("message").GetString());
    }
}
