/*
 * Tests ReglasTipoCliente.Validar, which reads intID, nombre and porcentaje from a JSON element.
 * It returns null and fills the out values, or it returns one of its message constants.
 */
using System.Text.Json;
using EnlaceComercialPro.Modulos.Inventarios.Servicios;

namespace EnlaceComercialPro.Tests.Inventarios;

public class TiposClienteTests
{
    private static string? Validar(string json, out long id, out string nombre, out double pct) =>
        ReglasTipoCliente.Validar(JsonDocument.Parse(json).RootElement, out id, out nombre, out pct);

    [Fact]
    public void UnTipoDeClienteValidoDejaSusValores()
    {
        // The name is trimmed and a negative percentage is accepted.
        Assert.Null(Validar("{\"intID\":4,\"nombre\":\"  Mayoreo \",\"porcentaje\":-12.5}", out var id, out var nombre, out var pct));
        Assert.Equal((4L, "Mayoreo", -12.5), (id, nombre, pct));
    }

    [Theory]
    [InlineData("{\"intID\":0,\"nombre\":\"A\",\"porcentaje\":1}", ReglasTipoCliente.MsgDatos)]
    [InlineData("{\"intID\":\"4\",\"nombre\":\"A\",\"porcentaje\":1}", ReglasTipoCliente.MsgDatos)]
    [InlineData("{\"intID\":4,\"nombre\":\"   \",\"porcentaje\":1}", ReglasTipoCliente.MsgNombre)]
    [InlineData("{\"intID\":4,\"nombre\":\"A\",\"porcentaje\":1000.5}", ReglasTipoCliente.MsgPorcentaje)]
    public void UnTipoDeClienteInvalidoSeRechaza(string json, string mensaje)
    {
        Assert.Equal(mensaje, Validar(json, out _, out _, out _));
    }
}
