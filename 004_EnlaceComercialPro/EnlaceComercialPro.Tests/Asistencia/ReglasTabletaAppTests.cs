/*
 * Exercises ReglasTabletaApp's static helpers: the six-digit exit code tied to a time window, the
 * token shape check, and the round trip of the agent string.
 */
using EnlaceComercialPro.Modulos.Asistencia.Servicios;

namespace EnlaceComercialPro.Tests.Asistencia;

public class ReglasTabletaAppTests
{
    [Fact]
    public void Codigo_de_salida_vale_en_su_ventana_y_las_vecinas_y_no_mas()
    {
        // The hash of the secret, not the secret itself, is what codes are derived from.
        var hash = ReglasTabletaApp.HashSecreto("secreto");
        // A fixed instant keeps the window number the same on every run.
        var ahora = DateTimeOffset.FromUnixTimeSeconds(1_000_000);
        var ventana = ReglasTabletaApp.Ventana(ahora);
        var codigo = ReglasTabletaApp.CodigoSalida(hash, ventana);

        Assert.Matches("^[0-9]{6}$", codigo);
        // Spaces around the code are trimmed before comparing.
        Assert.True(ReglasTabletaApp.CodigoValido(hash, " " + codigo + " ", ahora));
        // The code for the next window is accepted, the one two windows ahead is not, so the
        // allowance is one neighbouring window.
        Assert.True(ReglasTabletaApp.CodigoValido(hash, ReglasTabletaApp.CodigoSalida(hash, ventana + 1), ahora));
        Assert.False(ReglasTabletaApp.CodigoValido(hash, ReglasTabletaApp.CodigoSalida(hash, ventana + 2), ahora));
        // Three windows later the original code no longer matches.
        Assert.False(ReglasTabletaApp.CodigoValido(hash, codigo, ahora.AddSeconds(3 * ReglasTabletaApp.SegundosVentana)));
        Assert.False(ReglasTabletaApp.CodigoValido(hash, "12a456", ahora));
    }

    [Fact]
    public void Token_bien_formado_es_valido_y_el_agente_conserva_su_bloqueo()
    {
        // Shape only: 43 letters, a dot, then 64 hex digits.
        var token = new string('a', 43) + "." + new string('0', 64);

        Assert.True(ReglasTabletaApp.TokenValido(token));
        // LeerAgente parses what Agente builds and returns the same block level.
        Assert.Equal(ReglasTabletaApp.BloqueoTotal,
            ReglasTabletaApp.LeerAgente(ReglasTabletaApp.Agente("2026.121600.1", "TOTAL"))?.bloqueo);
    }
}
