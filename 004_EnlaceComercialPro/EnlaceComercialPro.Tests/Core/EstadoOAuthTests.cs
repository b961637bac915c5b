/*
 * OAuth state is stored under a nonce and looked up with an explicit clock. A lookup one minute
 * later returns it once, and a second lookup returns nothing. A lookup eleven minutes later finds
 * nothing, so entries are single-use and expire within that window.
 */
namespace EnlaceComercialPro.Tests.Core;

public class EstadoOAuthTests
{
    [Fact]
    public void UnEstadoOAuthGuardadoSeEntregaUnaSolaVez()
    {
        var ahora = new DateTime(2026, 1, 5, 12, 0, 0, DateTimeKind.Utc);
        var nonce = Despacho.GuardarEstadoOAuth("ana@empresa.mx", "ana", ahora, 0);

        var pendiente = Despacho.BuscarEstadoOAuth(nonce, ahora.AddMinutes(1), 0);

        Assert.NotNull(pendiente);
        Assert.Equal("ana", pendiente!.Usuario);
        Assert.Null(Despacho.BuscarEstadoOAuth(nonce, ahora.AddMinutes(1), 0));
    }

    [Fact]
    public void UnEstadoOAuthVencidoNoSeEntrega()
    {
        var ahora = new DateTime(2026, 1, 5, 12, 0, 0, DateTimeKind.Utc);
        var nonce = Despacho.GuardarEstadoOAuth("ana@empresa.mx", "ana", ahora, 0);

        Assert.Null(Despacho.BuscarEstadoOAuth(nonce, ahora.AddMinutes(11), 0));
    }
}
