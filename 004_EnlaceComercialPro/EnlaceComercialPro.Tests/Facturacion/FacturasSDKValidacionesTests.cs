/*
 * Drives the input checks of FacturasSDKController actions with null dependencies and an empty
 * HttpContext, expecting 400 or 404 before any data access. It also covers the static helpers
 * EsListaJson and CalcularDescuentoLinea. Campo fails the test unless the result is 400 and
 * returns one named string property.
 */
using System.Text.Json;
using EnlaceComercialPro.Modulos.Facturacion.Controllers;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Logging.Abstractions;

namespace EnlaceComercialPro.Tests.Facturacion;

/// <summary>FacturasSDKController's stamping, update, grid columns, document validation, cancellation, folio search
/// and bulk SAT catalogue, up to the database and the bridge.</summary>
public class FacturasSDKValidacionesTests
{
    private static FacturasSDKController Controlador() => new(NullLogger<FacturasSDKController>.Instance, null!, null!, null!, null!, null!)
    {
        ControllerContext = new ControllerContext { HttpContext = new DefaultHttpContext() }
    };

    private static JsonElement Json(string texto) => JsonSerializer.Deserialize<JsonElement>(texto);

    private static string Campo(IActionResult r, string nombre)
        => JsonSerializer.SerializeToElement(Assert.IsType<BadRequestObjectResult>(r).Value).GetProperty(nombre).GetString()!;

    [Fact]
    public async Task Timbrar_pide_documentId()
    {
        // The key must be exactly "documentId". A body that carries "docId" is rejected.
        Assert.Equal("documentId requerido", Campo(await Controlador().Timbrar(Json("{\"docId\":12}")), "message"));
    }

    [Fact]
    public async Task Actualizar_pide_documento_positivo_y_campos()
    {
        // A documentId of 0 is rejected, and "campos" must be a JSON object, so an array fails.
        Assert.Equal("documentId inválido o faltante", Campo(await Controlador().Actualizar(Json("{\"documentId\":0,\"campos\":{}}")), "message"));
        Assert.Equal("campos inválido o faltante", Campo(await Controlador().Actualizar(Json("{\"documentId\":5,\"campos\":[]}")), "message"));
    }

    [Fact]
    public async Task Sin_configuracion_de_grid_se_usan_las_columnas_del_listado()
    {
        // With no grid configuration available, the action falls back to the 12 listing columns,
        // and index 9 is "EstadoTimbre".
        var ok = Assert.IsType<OkObjectResult>(await Controlador().GetGridColumns());
        var cols = JsonSerializer.SerializeToElement(ok.Value).GetProperty("cols");
        Assert.Equal(12, cols.GetArrayLength());
        Assert.Equal("EstadoTimbre", cols[9].GetString());
    }

    [Fact]
    public async Task Validar_documentos_sin_numeros_es_400()
    {
        // A list made only of separators (space, comma, semicolon and newline) yields no document
        // numbers.
        Assert.Equal("No hay documentos para validar", Campo(await Controlador().ValidarDocumentos(Json("{\"documentos\":\" ,;\\n\"}")), "message"));
    }

    [Fact]
    public async Task Ids_no_positivos_se_rechazan_antes_de_la_bd()
    {
        // Ids of zero and below are rejected before any lookup.
        Assert.Equal("Id inválido", Campo(await Controlador().RedirecionarPdfBloqueado(0), "mensaje"));
        Assert.IsType<BadRequestObjectResult>(await Controlador().GetImagenDocumento(-1));
    }

    /// <summary>
    /// The motivo must be one of 01 to 04, and a substitute UUID must have the 8-4-4-4-12 form.
    /// </summary>
    [Theory]
    [InlineData("{\"documentId\":7,\"motivo\":\"05\"}", "Motivo SAT inválido: '05'. Use 01, 02, 03 o 04.")]
    [InlineData("{\"documentId\":7,\"motivo\":\"02\",\"sustitucion\":\"no-es-uuid\"}", "UUID sustituto inválido: 'no-es-uuid'. Debe tener formato XXXXXXXX-XXXX-XXXX-XXXX-XXXXXXXXXXXX.")]
    public async Task Cancelar_valida_motivo_y_sustituto(string cuerpo, string mensaje)
    {
        Assert.Equal(mensaje, Campo(await Controlador().Cancelar(Json(cuerpo)), "message"));
    }

    [Fact]
    public async Task Cancelar_motivo_01_exige_la_factura_sustituta()
    {
        // Motivo 01 without a "sustitucion" is rejected. Only the start of the message is checked.
        var m = Campo(await Controlador().Cancelar(Json("{\"documentId\":7,\"motivo\":\"01\"}")), "message");
        Assert.StartsWith("El motivo '01 - Errores con relación' requiere el UUID", m);
    }

    [Fact]
    public async Task Buscar_folios_sin_folios_es_400()
    {
        // ";;" splits into no folios.
        Assert.Equal("No se proporcionaron folios", Campo(await Controlador().BuscarPorFolios(Json("{\"folios\":\";;\"}")), "error"));
    }

    [Fact]
    public async Task Catalogo_sat_masivo_solo_clave_prod_serv_y_clave_unidad()
    {
        // Only the ProdServ key and unit key catalogues are served, so "clave-moneda" gives 404.
        Assert.IsType<NotFoundObjectResult>(await Controlador().CatalogoSATMasivo("clave-moneda"));
    }

    [Fact]
    public void Folios_del_bridge_solo_si_son_lista_json()
    {
        // Only a JSON array counts: a JSON object or HTML text gives false.
        Assert.True(FacturasSDKController.EsListaJson("[{\"folio\":1}]"));
        Assert.False(FacturasSDKController.EsListaJson("{\"folio\":1}"));
        Assert.False(FacturasSDKController.EsListaJson("<html>"));
    }

    [Fact]
    public void Descuento_de_linea_porcentaje_mas_fijo_sin_pasar_del_importe()
    {
        // Quantity 2 at 50 makes 100. 10% of that is 10, plus 5 fixed, giving 15. With 100% plus
        // 30 the total would be 130, which is capped at the line amount of 100.
        Assert.Equal(15m, FacturasSDKController.CalcularDescuentoLinea(2, 50, 10, 5));
        Assert.Equal(100m, FacturasSDKController.CalcularDescuentoLinea(2, 50, 100, 30));
    }
}
