namespace EnlaceComercialPro.Tests.Core;

public class DespachadoresNsg8Tests
{
    [Fact]
    public void UnEstadoOAuthGuardadoSeEntregaUnaSolaVez()
    {
        var ahora = new DateTime(2026, 1, 5, 12, 0, 0, DateTimeKind.Utc);
        var nonce = nsg.djht("ana@empresa.mx", "ana", ahora, 0);

        var pendiente = nsg.djhu(nonce, ahora.AddMinutes(1), 0);

        Assert.NotNull(pendiente);
        Assert.Equal("ana", pendiente!.Usuario);
        Assert.Null(nsg.djhu(nonce, ahora.AddMinutes(1), 0));
    }

    [Fact]
    public void UnEstadoOAuthVencidoNoSeEntrega()
    {
        var ahora = new DateTime(2026, 1, 5, 12, 0, 0, DateTimeKind.Utc);
        var nonce = nsg.djht("ana@empresa.mx", "ana", ahora, 0);

        Assert.Null(nsg.djhu(nonce, ahora.AddMinutes(11), 0));
    }
}
