/*
 * Tests the SUA validator and the IDSE tasks. A DETALLE file is checked by content, not by name,
 * and lot downloads are limited to known formats. Downloaded emissions are written inside the
 * company folder even when the name carries a path. The automatic download runs only when enabled
 * and a day has passed.
 */
using EnlaceComercialPro.Modulos.Personal.Controllers;
using EnlaceComercialPro.Modulos.Personal.Servicios;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging.Abstractions;

namespace EnlaceComercialPro.Tests.Personal;

public class IdseTests
{
    /// <summary>
    /// Both services are null, so each tested path must answer before using them.
    /// </summary>
    private static ValidadorSuaController Controlador() =>
        new(null!, null!, new ConfigurationBuilder().Build(), NullLogger<ValidadorSuaController>.Instance);

    private static IFormFile Archivo(string nombre, params byte[] bytes) =>
        new FormFile(new MemoryStream(bytes), 0, bytes.Length, "archivos", nombre);

    [Fact]
    public async Task Validar_rechaza_un_detalle_sua_que_no_es_zip()
    {
        // The detail file ends in .zip but its bytes aren't a ZIP; the answer is 200 with the
        // error in the body, not a 400.
        var r = await Controlador().Validar(new List<IFormFile>
        {
            Archivo("emision.xlsx", 0x50, 0x4B, 3, 4),
            Archivo("detalle.zip", 0x25, 0x50, 0x44, 0x46),
        });

        var v = Assert.IsType<ValidacionSuaResultado>(Assert.IsType<OkObjectResult>(r).Value);
        Assert.Equal("Uno de los archivos DETALLE SUA no es un ZIP válido.", v.Error);
    }

    [Fact]
    public async Task ArchivoLote_de_otro_formato_no_se_busca()
    {
        Assert.IsType<NotFoundResult>(await Controlador().ArchivoLote(1, "exe"));
    }

    [Fact]
    public async Task Emision_descargada_se_guarda_dentro_de_la_carpeta_de_la_empresa()
    {
        var raiz = Path.Combine(Path.GetTempPath(), "idse-" + Guid.NewGuid().ToString("N"));
        // The file name tries to climb two folders; only its last segment must be kept.
        var e = new EmisionIdseResultado { RegistroPatronal = "Y5412345106", Anio = 2026, Mes = 3, NombreArchivo = "../../fuera.xls", Xls = new byte[] { 1 } };
        try
        {
            // The connection targets a local port 1 with a one-second timeout, so the database
            // step fails and fills Error, yet the file must already be on disk.
            await IdseTareas.GuardarEmisionesIdseAsync("Server=127.0.0.1,1;Connect Timeout=1", raiz, "EMP01",
                new List<EmisionIdseResultado> { e }, "ana", "prueba", NullLogger.Instance);

            Assert.True(File.Exists(Path.Combine(raiz, "Personal", "IMSS_Emision", "EMP01", "fuera.xls")));
            Assert.NotNull(e.Error);
        }
        finally { if (Directory.Exists(raiz)) Directory.Delete(raiz, true); }
    }

    [Fact]
    public void Descarga_automatica_solo_con_auto_y_un_dia_desde_el_ultimo_intento()
    {
        // '0' is off whatever the dates. With '1', an attempt two hours earlier is too recent,
        // while one a day and a minute earlier is enough.
        var ahora = new DateTime(2026, 3, 10, 9, 0, 0);
        Assert.False(IdseEmisionAutoService.Toca("0", null, ahora));
        Assert.False(IdseEmisionAutoService.Toca("1", "2026-03-10 07:00", ahora));
        Assert.True(IdseEmisionAutoService.Toca("1", "2026-03-09 08:59", ahora));
    }
}
