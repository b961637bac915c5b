/*
 * Checks the signed tokens for email open and click tracking and for unsubscribe links, each built
 * and parsed with a shared secret. A token parses back to the same values only under the same
 * secret and with its signature untouched.
 */
using EnlaceComercialPro.Modulos.Crm.Servicios.Outbox;

namespace EnlaceComercialPro.Tests.Crm;

/// <summary>The signed tokens of the open/click pixel and of the unsubscribe link.</summary>
public class CorreoTokensTests
{
    private const string Secreto = "secreto-de-prueba";

    [Fact]
    public void TokenDeSeguimiento_IdaYVuelta_ConservaLaUrlConBarras()
    {
        // The URL holds a "|" and still round-trips whole.
        var token = EmailTrackToken.Build(42, "EMP01", "https://x.mx/a?b=1|2", Secreto);

        Assert.True(EmailTrackToken.TryParse(token, Secreto, out var id, out var empresa, out var url));
        Assert.Equal(42, id);
        Assert.Equal("EMP01", empresa);
        Assert.Equal("https://x.mx/a?b=1|2", url);
    }

    [Fact]
    public void TokenDeSeguimiento_OtroSecretoOFirmaAlterada_SeRechaza()
    {
        var token = EmailTrackToken.Build(7, "EMP01", "https://x.mx", Secreto);
        // Swaps the second-to-last character for a different letter, so the token no longer
        // matches its signature.
        var alterado = token[..^2] + (token[^2] == 'A' ? "B" : "A") + token[^1];

        Assert.False(EmailTrackToken.TryParse(token, "otro", out _, out _, out _));
        Assert.False(EmailTrackToken.TryParse(alterado, Secreto, out _, out _, out _));
        Assert.False(EmailTrackToken.TryParse("sin-separador", Secreto, out _, out _, out _));
    }

    [Fact]
    public void TokenDeBaja_NormalizaElCorreo_YLlevaProspectoYEmpresa()
    {
        // The address is trimmed and lower-cased when the token is built, so parsing gives the
        // normalized form.
        var token = EmailUnsubscribeToken.Build("  Ana@Correo.MX ", 15, "EMP02", Secreto);

        Assert.True(EmailUnsubscribeToken.TryParse(token, Secreto, out var email, out var idProspecto, out var empresa));
        Assert.Equal("ana@correo.mx", email);
        Assert.Equal(15, idProspecto);
        Assert.Equal("EMP02", empresa);
    }

    [Fact]
    public void TokenDeBaja_SinCorreo_NoEsValido()
    {
        // An empty address builds a token that TryParse then refuses.
        var token = EmailUnsubscribeToken.Build("", null, "EMP02", Secreto);

        Assert.False(EmailUnsubscribeToken.TryParse(token, Secreto, out _, out _, out _));
    }
}
