/*
 * Checks that EnviarEmailFactura with document id 0 answers 400 "DocumentoId requerido" while its
 * other three arguments and every controller dependency are null. The id check therefore runs
 * before any of them is used.
 */
using System.Text.Json;
using EnlaceComercialPro.Modulos.Facturacion.Controllers;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Logging.Abstractions;

namespace EnlaceComercialPro.Tests.Facturacion;

/// <summary>enviar-email/{docId}: the one e-mail action (the module's EnviarEmailFactura piece) that serves the route of the older copy.</summary>
public class FacturasSDKEnviarEmailTests
{
    [Fact]
    public async Task EnviarEmail_sin_documento_es_400_antes_de_la_base()
    {
        var c = new FacturasSDKController(NullLogger<FacturasSDKController>.Instance, null!, null!, null!, null!, null!)
        {
            ControllerContext = new ControllerContext { HttpContext = new DefaultHttpContext() }
        };
        var r = Assert.IsType<BadRequestObjectResult>(await c.EnviarEmailFactura(0, null!, null!, null!));
        Assert.Equal("DocumentoId requerido", JsonSerializer.SerializeToElement(r.Value).GetProperty("message").GetString());
    }
}
