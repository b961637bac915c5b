/*
 * Checks that the account service and controller refuse bad input before any database work. Cuenta
 * builds a CuentaServicio from an empty configuration, a licence that reads as invalid, and null
 * for its two other dependencies, so each test that expects a refusal must return before those
 * dependencies are reached. The last test reads the Razor-compiled item attributes of the
 * controller's assembly to prove that each account page has a compiled view.
 */
using System.Reflection;
using EnlaceComercialPro.Modulos.Plataforma.Controllers;
using EnlaceComercialPro.Modulos.Plataforma.Modelos;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Razor.Hosting;
using Microsoft.Extensions.Configuration;

namespace EnlaceComercialPro.Tests.Plataforma;

public class CuentaTests
{
    /// <summary>
    /// Every call in this class must return before using the two null arguments. If a check moved
    /// after them, the dereference would throw instead of producing the asserted refusal.
    /// </summary>
    private static CuentaServicio Cuenta() =>
        new(new ConfigurationBuilder().Build(), LicenciaFalsa.Invalida(), null!, null!);

    [Fact]
    public async Task Login_sin_cadena_de_conexion_se_rechaza_sin_abrir_base()
    {
        // With no connection string configured, IniciarAsync must answer with PasoLogin.Error
        // rather than throw.
        var r = await Cuenta().IniciarAsync("ana", "Secreta#2026", "/Welcome", "127.0.0.1", new DefaultHttpContext().Request);

        Assert.Equal(PasoLogin.Error, r.Paso);
    }

    [Fact]
    public async Task Cambio_forzado_aplica_las_reglas_de_contrasena_y_la_confirmacion_antes_de_la_base()
    {
        // Four characters is under the eight-character minimum, so both the state and the exact
        // message are pinned as one tuple.
        var corta = await Cuenta().CambiarClaveForzadaAsync(1, "ana", "Ab1!", "Ab1!", "127.0.0.1");
        Assert.Equal((EstadoClave.Rechazada, "La contrase\u00f1a debe tener al menos 8 caracteres."), corta);

        var comun = await Cuenta().CambiarClaveForzadaAsync(1, "ana", "Password123!", "Password123!", "127.0.0.1");
        Assert.Equal(EstadoClave.Rechazada, comun.Estado);
        Assert.Contains("com\u00fan", comun.Mensaje);

        // Both values pass the strength rules but differ, so this rejection can only come from the
        // confirmation check.
        var distinta = await Cuenta().CambiarClaveForzadaAsync(1, "ana", "Segura#2026x", "Segura#2026y", "127.0.0.1");
        Assert.Equal(EstadoClave.Rechazada, distinta.Estado);
    }

    [Fact]
    public void Las_paginas_de_cuenta_tienen_su_vista_compilada()
    {
        // Identifier holds each view path as the Razor compiler recorded it. Comparing without
        // regard to case keeps a difference in folder casing from failing the test.
        var compiladas = typeof(AccountController).Assembly.GetCustomAttributes<RazorCompiledItemAttribute>()
            .Select(a => a.Identifier).ToHashSet(StringComparer.OrdinalIgnoreCase);

        foreach (var v in new[] { "Login", "AccessDenied", "ChangePassword", "ForgotPassword", "ResetPassword" })
            Assert.Contains($"/Modulos/Plataforma/Views/Account/{v}.cshtml", compiladas);
    }
}
