/*
 * Covers device tokens, the device save, rest-day capture, and the payroll-close and
 * manual-capture settings of the attendance controller. Private static helpers are reached through
 * Privado, and the local Controlador lets the company code vary while keeping an unreachable
 * database with a 1-second timeout. Refusal text is read from the "error" or "mensaje" property of
 * the anonymous result.
 */
using System.Reflection;
using System.Text.RegularExpressions;
using EnlaceComercialPro.Modulos.Asistencia.Controllers;
using EnlaceComercialPro.Modulos.Asistencia.Servicios;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging.Abstractions;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;

namespace EnlaceComercialPro.Tests.Asistencia;

public class DispositivosYConfigChecadorTests
{
    private static AsistenciaController Controlador(string empresa = "DEMO") =>
        new(null!, null!, new PersonalFijo(empresa, "Demo", "Server=127.0.0.1,1;Database=demo;Connect Timeout=1"),
            new ConfigurationBuilder().Build(), NullLogger<AsistenciaController>.Instance)
        {
            ControllerContext = new ControllerContext { HttpContext = new DefaultHttpContext() },
        };

    /// <summary>
    /// The method is looked up by the runtime types of args, so Privado("Nuevo", 40) needs an
    /// overload taking Int32; with no match GetMethod returns null and Invoke throws
    /// NullReferenceException.
    /// </summary>
    private static T Privado<T>(string nombre, params object[] args) =>
        (T)typeof(AsistenciaController).GetMethod(nombre, BindingFlags.NonPublic | BindingFlags.Static, args.Select(a => a.GetType()).ToArray())!.Invoke(null, args)!;

    [Fact]
    public void Token_de_dispositivo_lo_acepta_el_kiosco_y_se_guarda_con_su_mismo_hash()
    {
        // Nuevo(40) gives exactly 40 characters from the URL-safe alphabet of letters, digits,
        // underscore and hyphen.
        var token = Privado<string>("Nuevo", 40);
        Assert.Matches(new Regex("^[A-Za-z0-9_-]{40}$"), token);
        // The hash stored for a device equals AsistenciaCalculo.Sha256Hex of the same token, which
        // the test name ties to the kiosk's check.
        Assert.Equal(AsistenciaCalculo.Sha256Hex(token), Privado<string>("HashToken", token));
    }

    [Fact]
    public async Task Dispositivos_no_se_dan_de_alta_en_la_empresa_matriz()
    {
        // Lower-case "matriz" is still treated as the parent company, and the error names it in
        // upper case.
        var r = Assert.IsType<BadRequestObjectResult>(await Controlador("matriz").GuardarDispositivo(new AsistenciaController.DispositivoDto { Nombre = "Entrada" }));
        Assert.Contains("MATRIZ", r.Value!.GetType().GetProperty("error")!.GetValue(r.Value) as string);
    }

    [Fact]
    public async Task Descanso_por_patron_pide_siete_digitos_y_los_dias_sueltos_se_rechazan()
    {
        var c = Controlador();
        // A six-digit pattern is refused because one digit per weekday, seven, is required;
        // "multiple" mode with no days is also refused.
        Assert.IsType<BadRequestObjectResult>(await c.CapturarDescanso(new AsistenciaController.DescansoDto { Modo = "patron", Patron = "000001" }, 5));
        Assert.IsType<BadRequestObjectResult>(await c.CapturarDescanso(new AsistenciaController.DescansoDto { Modo = "multiple" }, 5));
    }

    [Fact]
    public async Task Config_del_checador_pide_claves_de_horas_de_una_letra_antes_de_ir_a_la_nomina()
    {
        // A two-letter key is refused with a message about a letter.
        var r = Assert.IsType<BadRequestObjectResult>(await Controlador().GuardarConfigChecador(
            new AsistenciaController.CfgCierreDto { PrimaDomPct = 0, SalAntClave = "ab", ExcComClave = "" }));
        Assert.Contains("letra", r.Value!.GetType().GetProperty("mensaje")!.GetValue(r.Value) as string);
        // A single digit is refused too, so the key must be one letter, not merely one character.
        Assert.IsType<BadRequestObjectResult>(await Controlador().GuardarConfigChecador(
            new AsistenciaController.CfgCierreDto { PrimaDomPct = 0, SalAntClave = "1" }));
    }

    [Fact]
    public async Task Config_manual_rechaza_modos_desconocidos_y_dias_fuera_de_rango()
    {
        var c = Controlador();
        // An unknown authoriser mode is refused, and so is Dias 0 with a known mode.
        Assert.IsType<BadRequestObjectResult>(await c.GuardarConfigManual(new AsistenciaController.CfgManualDto { Autoriza = "Nadie", Quien = "R1", Dias = 5 }));
        Assert.IsType<BadRequestObjectResult>(await c.GuardarConfigManual(new AsistenciaController.CfgManualDto { Autoriza = "Central", Quien = "R1", Dias = 0 }));
    }

    [Fact]
    public async Task Estado_del_puente_de_turnos_sin_base_responde_500_con_su_mensaje()
    {
        // The 500 text mentions shifts.
        var r = Assert.IsType<ObjectResult>(await Controlador().EstadoTurnos());
        Assert.Equal(500, r.StatusCode);
        Assert.Contains("turnos", r.Value!.GetType().GetProperty("mensaje")!.GetValue(r.Value) as string);
    }
}
