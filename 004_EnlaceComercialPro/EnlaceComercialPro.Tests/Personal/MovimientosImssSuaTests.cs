/*
 * Checks the permission gate and the no-database path of the movimientos-imss endpoints. Every
 * controller comes from the shared Controlador helper, whose connection accessor throws whenever a
 * connection is requested. A 403 or 400 result therefore shows the request stopped before asking
 * for a connection. A 500 shows the request got past validation and permissions and then failed at
 * the connection. The two classes read refusals differently: the SUA package, cross-check and tray
 * endpoints answer a non-admin with an ObjectResult carrying 403, while the DISPMAG, IDSE and
 * settings endpoints answer with ForbidResult.
 */
using EnlaceComercialPro.Modulos.Personal.Controllers;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using static EnlaceComercialPro.Tests.Personal.MovimientosImssTests;

namespace EnlaceComercialPro.Tests.Personal;

/// <summary>The SUA package, the SUA cross-check and the movements tray of api/movimientos-imss (its PaqueteSua, ArchivosSua and Pendientes pieces).</summary>
public class MovimientosImssSuaTests
{
    /// <summary>
    /// Fails the test unless the result is an ObjectResult or a subclass of it, so it can't read a
    /// ForbidResult; otherwise it returns the status code, which may be null.
    /// </summary>
    private static int? Estado(IActionResult r) => Assert.IsAssignableFrom<ObjectResult>(r).StatusCode;

    [Fact]
    public async Task Paquete_SUA_generar_y_enviar_piden_administrar_y_sin_base_responden_500()
    {
        Assert.Equal(403, Estado(await Controlador("Ventas").Generar2()));
        Assert.Equal(403, Estado(await Controlador("Ventas").EnviarSua()));
        // The administrator gets past the permission check that stopped Ventas, and then fails on
        // the connection with 500.
        Assert.Equal(500, Estado(await Controlador("ADMINISTRADOR").Generar2()));
    }

    [Fact]
    public async Task Cruce_SUA_pide_administrar_y_el_conteo_sin_base_responde_500()
    {
        // Ventas is refused the draft and the detail download; ValidarSua run by an administrator
        // reaches the count query and ends in 500.
        Assert.Equal(403, Estado(await Controlador("Ventas").BorradorCruceSua()));
        Assert.Equal(403, Estado(await Controlador("Ventas").DescargarDetalleCruceSua(1)));
        Assert.Equal(500, Estado(await Controlador("ADMINISTRADOR").ValidarSua()));
    }

    [Fact]
    public async Task Bandeja_lista_sin_base_500_y_acciones_piden_administrar()
    {
        // Listing the tray is not gated by role: even Ventas reaches the connection and gets 500,
        // unlike the per-item actions below, which answer 403.
        Assert.Equal(500, Estado(await Controlador("Ventas").Tabla(null)));
        Assert.Equal(403, Estado(await Controlador("Ventas").Accion(1)));
        Assert.Equal(403, Estado(await Controlador("Ventas").Desvincular(1)));
        Assert.Equal(403, Estado(await Controlador("Ventas").VistaPreviaSua(1)));
    }
}

/// <summary>The main file of api/movimientos-imss: DISPMAG archive, IDSE, e.firma and SUA settings, SUA cross-check.</summary>
public class MovimientosImssDispmagTests
{
    /// <summary>
    /// Builds a 3-byte in-memory upload where only the file name varies, so the e-firma tests
    /// change only which files are sent and what they are called.
    /// </summary>
    private static IFormFile Archivo(string nombre) => new FormFile(new MemoryStream(new byte[] { 1, 2, 3 }), 0, 3, "f", nombre);

    [Fact]
    public async Task Dispmag_solo_acepta_bloques_DIA_SEM_QNA_u_OPERACION_y_sin_base_responde_500()
    {
        Assert.IsType<ForbidResult>(await Controlador("Ventas").GenerarDispmag("DIA"));
        // MES is outside the four accepted blocks and gets 400 before the connection is touched.
        Assert.IsType<BadRequestObjectResult>(await Controlador("ADMINISTRADOR").GenerarDispmag("MES"));
        // Lower case with surrounding spaces still passes the block check and reaches the
        // connection, so the block is matched after trimming and regardless of case.
        Assert.Equal(500, Assert.IsType<ObjectResult>(await Controlador("ADMINISTRADOR").GenerarDispmag(" sem ")).StatusCode);
    }

    [Fact]
    public async Task Ensayo_y_presentacion_IDSE_piden_administrar_y_sin_base_responden_500()
    {
        Assert.IsType<ForbidResult>(await Controlador("Ventas").EnsayoIdse(1));
        Assert.IsType<ForbidResult>(await Controlador("Ventas").PresentarEnIdse(1, true));
        // Fetching a receipt as administrator passes the checks and fails on the connection.
        Assert.Equal(500, Assert.IsType<ObjectResult>(await Controlador("ADMINISTRADOR").TraerAcuse(1)).StatusCode);
    }

    [Fact]
    public async Task Efirma_del_SUA_pide_cer_key_y_contrasena_y_rechaza_el_DSA()
    {
        // A missing key file is refused even when a certificate and a password are given.
        Assert.IsType<BadRequestObjectResult>(await Controlador("ADMINISTRADOR").SetFiel(Archivo("a.cer"), null, "x"));
        // A key file with a .DSA extension, named with a full Windows path, is refused with 400.
        Assert.IsType<BadRequestObjectResult>(await Controlador("ADMINISTRADOR").SetFiel(Archivo("a.cer"), Archivo("C:\\firma\\llave.DSA"), "x"));
    }

    [Fact]
    public async Task Ajustes_del_SUA_validan_RP_guia_UMF_y_ruta_del_archivo()
    {
        var c = Controlador("ADMINISTRADOR");
        // Each call changes one value: register "0", guide "4", UMF "099"; each is refused before
        // saving.
        Assert.IsType<BadRequestObjectResult>(await c.SetConfig("0", "1", "100"));
        Assert.IsType<BadRequestObjectResult>(await c.SetConfig("12345678", "4", "100"));
        Assert.IsType<BadRequestObjectResult>(await c.SetConfig("12345678", "1", "099"));
        // A folder path ending in a slash and a bare file name with no folder are both refused.
        Assert.IsType<BadRequestObjectResult>(await c.SetSua("/sua/datos/"));
        Assert.IsType<BadRequestObjectResult>(await c.SetSua("datos.sua"));
    }

    [Fact]
    public async Task Cruce_SUA_sin_base_responde_500()
    {
        Assert.IsType<ForbidResult>(await Controlador("Ventas").CruceSua());
        Assert.Equal(500, Assert.IsType<ObjectResult>(await Controlador("ADMINISTRADOR").CruceSua()).StatusCode);
    }
}
