/*
 * Checks the validation in ProveedoresSdkServicio.GuardarAsync when saving a supplier. A missing
 * RFC, a badly formed RFC, a missing name and a short postal code each come back as status 400
 * with a specific message. Guardar passes a null first dependency and a company context whose
 * server cannot be reached. Mensaje pulls the "message" text out of the response body.
 */
using System.Text.Json;
using EnlaceComercialPro.Modulos.Compras.Servicios;
using EnlaceComercialPro.Services;
using Microsoft.Extensions.Logging.Abstractions;

namespace EnlaceComercialPro.Tests.Compras;

public class ProveedoresSdkServicioTests
{
    private sealed class Empresa : ICompanyContext
    {
        /// <summary>
        /// The one-second connect timeout keeps a connection attempt that should not happen from
        /// stalling the run.
        /// </summary>
        public string ConnectionString => "Server=nadie;Connect Timeout=1";
        public string EmpresaActual => "E1";
        public string GetConnectionStringFor(string empresaId) => ConnectionString;
    }

    // The checks below all answer before the database or the bridge is reached.
    private static Task<EnlaceComercialPro.Modulos.Compras.Modelos.RespuestaProveedorSdk> Guardar(string json)
        => new ProveedoresSdkServicio(null!, new Empresa(), NullLogger<ProveedoresSdkServicio>.Instance)
            .GuardarAsync(JsonDocument.Parse(json).RootElement);

    /// <summary>
    /// The body is serialized to a JSON element so that anonymous objects can be read. It throws if
    /// "message" is absent, which also fails the test.
    /// </summary>
    private static string Mensaje(object? cuerpo) => JsonSerializer.SerializeToElement(cuerpo).GetProperty("message").GetString()!;

    [Fact]
    public async Task UnProveedorSinRfc_SeRechazaConElMensajeDelAlta()
    {
        var r = await Guardar("""{"razonSocial":"Granos SA","codigoPostal":"01234"}""");
        Assert.Equal(400, r.Estado);
        Assert.Equal(ReglasProveedorSdk.MsgFaltaRfc, Mensaje(r.Cuerpo));
    }

    [Fact]
    public async Task UnRfcMalFormado_SeRechazaConElDetalleDelValidador()
    {
        // The RFC arrives under the "supplierFiscalData/rfc" key, and "ABC12" is far too short.
        // Only the start of the message is fixed; the validator's detail follows it.
        var r = await Guardar("""{"supplierFiscalData/rfc":"ABC12","razonSocial":"Granos SA","codigoPostal":"01234"}""");
        Assert.Equal(400, r.Estado);
        Assert.StartsWith("El RFC es inválido:", Mensaje(r.Cuerpo));
    }

    [Theory]
    [InlineData("""{"supplierFiscalData/rfc":"XAXX010101000","codigoPostal":"01234"}""", ReglasProveedorSdk.MsgFaltaNombre)]
    [InlineData("""{"supplierFiscalData/rfc":"XAXX010101000","razonSocial":"Granos SA","codigoPostal":"123"}""", ReglasProveedorSdk.MsgCp)]
    public async Task FaltanDatosObligatorios_SeRechazaAntesDeTocarLaBase(string json, string mensaje)
    {
        var r = await Guardar(json);
        Assert.Equal(400, r.Estado);
        Assert.Equal(mensaje, Mensaje(r.Cuerpo));
    }
}
