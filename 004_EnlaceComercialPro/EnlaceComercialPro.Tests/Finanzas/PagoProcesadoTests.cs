/*
 * Checks that ContraReciboController.ActualizarPagoProcesado answers a blank reception folio with
 * a 400 and a fixed message. The controller gets an empty configuration, a null second dependency
 * and a company context whose members are all empty strings. The check therefore has to return
 * before any of them is used.
 */
using EnlaceComercialPro.Controllers;
using EnlaceComercialPro.Modulos.Finanzas.Modelos;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging.Abstractions;

namespace EnlaceComercialPro.Tests.Finanzas;

/// <summary>Updating a processed payment (Controllers/ContraReciboController), before the database.</summary>
public class PagoProcesadoTests
{
    private sealed class SinEmpresa : ICompanyContext
    {
        public string ConnectionString => "";
        public string EmpresaActual => "";
        public string GetConnectionStringFor(string empresaId) => "";
    }

    [Fact]
    public async Task Un_pago_sin_folio_de_recepcion_no_se_actualiza()
    {
        var c = new ContraReciboController(new ConfigurationBuilder().Build(), null!, NullLogger<ContraReciboController>.Instance, new SinEmpresa());

        // The amount is positive, so the empty folio is the only reason the request can be
        // rejected.
        var r = await c.ActualizarPagoProcesado(new ActualizarPagoRequest { FolioRecepcion = "", NuevoMonto = 10m });

        Assert.Equal("Folio de recepción no proporcionado.", Assert.IsType<BadRequestObjectResult>(r).Value);
    }
}
