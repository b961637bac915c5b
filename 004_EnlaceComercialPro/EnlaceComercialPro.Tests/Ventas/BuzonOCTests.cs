/*
 * Checks the purchase order mailbox service and controllers on paths that end before any database
 * or mail server work. These paths are linking an invoice, closing a balance, invoicing with a bad
 * CFDI breakdown, a mobile upload that is neither PDF nor XML, a mail server test, and the
 * follow-up summary. ConContexto gives each controller an empty HttpContext, and Json serializes a
 * result's value so it can be searched as text.
 */
using System.Text.Json;
using EnlaceComercialPro.Modulos.Ventas.Controllers;
using EnlaceComercialPro.Modulos.Ventas.Modelos;
using EnlaceComercialPro.Modulos.Ventas.Servicios.BuzonOC;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging.Abstractions;

namespace EnlaceComercialPro.Tests.Ventas;

public class BuzonOCTests
{
    // No SQL Server here: every case below is refused before a connection is opened.
    private static BuzonOCService Servicio() =>
        new(new ConexionFijaAccessor("Server=127.0.0.1,1;Database=nada;Connect Timeout=1"),
            NullLogger<BuzonOCService>.Instance, null!, new ConfigurationBuilder().Build());

    private static T ConContexto<T>(T c) where T : ControllerBase
    {
        c.ControllerContext = new ControllerContext { HttpContext = new DefaultHttpContext() };
        return c;
    }

    /// <summary>
    /// Property names keep their declared case when serialized, which the ok:false check depends
    /// on.
    /// </summary>
    private static string Json(IActionResult r) => JsonSerializer.Serialize(((ObjectResult)r).Value);

    [Fact]
    public async Task LigarUnaFacturaSinDocumentoSeRechazaSinTocarLaBase()
    {
        // Document id 0 is refused, and the at-limit flag stays false.
        var (ok, mensaje, alTope, _) = await Servicio().LigarFacturaAsync(7, 0, "ana");

        Assert.False(ok);
        Assert.False(alTope);
        Assert.Contains("No se indicó un documento", mensaje);
    }

    [Fact]
    public async Task CerrarElSaldoSinMotivoEsSolicitudInvalida()
    {
        var c = ConContexto(new BuzonOCController(Servicio(), NullLogger<BuzonOCController>.Instance));

        // A motivo made only of spaces counts as empty.
        var r = await c.CerrarSaldo(7, new BuzonOCController.CerrarSaldoReq { Motivo = "   " });

        Assert.IsType<BadRequestObjectResult>(r);
    }

    [Fact]
    public async Task FacturarConUnDesgloseCfdiFueraDelCatalogoSatEsSolicitudInvalida()
    {
        var c = ConContexto(new BuzonOCController(Servicio(), NullLogger<BuzonOCController>.Instance));
        // PPD with forma de pago 03 is the refused combination, and the error text names PPD.
        var req = new BuzonOCController.GenerarFacturaReq
        {
            Lineas = new() { new BuzonOCController.LineaProductoReq { Linea = 1, ProductId = 5 } },
            MetodoPago = "PPD", FormaPago = "03", UsoCfdi = "G03"
        };

        var r = await c.GenerarFactura(7, req);

        Assert.IsType<BadRequestObjectResult>(r);
        Assert.Contains("PPD", Json(r));
    }

    [Fact]
    public async Task DesdeElMovilUnArchivoQueNoEsPdfNiXmlNoLlegaAlBuzon()
    {
        var c = ConContexto(new MovilBuzonController(Servicio(), NullLogger<MovilBuzonController>.Instance));
        var bytes = "hola, no soy un PDF"u8.ToArray();
        // The file is named oc.pdf but its bytes are plain text, so the check looks at content
        // rather than extension.
        var archivo = new FormFile(new MemoryStream(bytes), 0, bytes.Length, "archivo", "oc.pdf");

        var r = await c.Subir(archivo);

        // The refusal comes back as a 200 with ok false in the body, not as a bad request.
        Assert.IsType<OkObjectResult>(r);
        Assert.Contains("\"ok\":false", Json(r));
        Assert.Contains("No es un archivo v", Json(r));
    }

    [Fact]
    public async Task ProbarElBuzonDeCorreoContraUnServidorQueNoRespondeDiceQueNoConecto()
    {
        // Port 1 on loopback is expected not to answer, which gives a connection message that
        // starts with the host.
        var cfg = new BuzonCorreoConfig { Host = "127.0.0.1", Puerto = 1, Ssl = false, Usuario = "oc@ejemplo.mx", Carpeta = "INBOX" };

        var (ok, detalle) = await BuzonOCCorreoMonitor.ProbarAsync(cfg, "x", CancellationToken.None);

        Assert.False(ok);
        Assert.StartsWith("No se pudo conectar al servidor 127.0.0.1", detalle);
    }

    [Fact]
    public void ElSeguimientoDeUnaOcCuentaSoloFacturasVivasYElSaldoDeLasTimbradas()
    {
        // Trace: the cancelled invoice is left out, so there are 2 invoices and 100 + 50 = 150
        // billed. Only the first invoice is stamped and live, so the balance is its 40, and the
        // second's 50 is not counted.
        var r = BuzonOCService.Resumir(new[]
        {
            new BuzonFacturaSeguimiento { Total = 100m, Saldo = 40m, Timbrada = true },
            new BuzonFacturaSeguimiento { Total = 50m, Saldo = 50m },
            new BuzonFacturaSeguimiento { Total = 70m, Saldo = 70m, Timbrada = true, Cancelada = true }
        });

        Assert.Equal(2, r.Facturas);
        Assert.Equal(1, r.Timbradas);
        Assert.Equal(1, r.Canceladas);
        Assert.Equal(150m, r.TotalFacturado);
        Assert.Equal(40m, r.Saldo);
    }
}
