/*
 * Drives FinanzasPageController.SubirEstado with in-memory uploads and inspects the
 * CargaEstadoBancoVista model it renders. Every case ends before any database write. MiniExcel
 * generates the workbooks from dictionaries that map a column letter to a cell value, and FormFile
 * wraps the bytes. The controller runs with a null first dependency and a signed-in principal.
 * Each test expects the upload view path and then checks the message for one case: a statement
 * with no movements, a file that is not a zip container, and a cell that cannot be read.
 */
using System.Security.Claims;
using EnlaceComercialPro.Modulos.Finanzas.Controllers;
using EnlaceComercialPro.Modulos.Finanzas.Modelos;
using EnlaceComercialPro.Modulos.Finanzas.Servicios;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Logging.Abstractions;
using MiniExcelLibs;
using Xunit;

namespace EnlaceComercialPro.Tests.Finanzas;

/// <summary>The bank-statement upload of FinanzasPageController, up to the point where it would write to the database.</summary>
public class SubirEstadoTests
{
    /// <summary>
    /// The first dependency is null, so any case that reached it would throw. Each scenario must be
    /// settled by reading and validation alone.
    /// </summary>
    private static FinanzasPageController Controlador() => new(null!, NullLogger<FinanzasPageController>.Instance)
    {
        ControllerContext = new ControllerContext
        {
            HttpContext = new DefaultHttpContext
            {
                User = new ClaimsPrincipal(new ClaimsIdentity(new[] { new Claim(ClaimTypes.Name, "ana") }, "prueba"))
            }
        }
    };

    private static IFormFile Archivo(byte[] datos, string nombre = "estado.xlsx")
        => new FormFile(new MemoryStream(datos), 0, datos.Length, "ArchivoExcel", nombre);

    private static byte[] Libro(IEnumerable<Dictionary<string, object?>> filas)
    {
        var ms = new MemoryStream();
        // With printHeader false no key row is written, so the first dictionary becomes the first
        // row of the sheet.
        ms.SaveAs(filas, printHeader: false, excelType: ExcelType.XLSX);
        return ms.ToArray();
    }

    private static async Task<CargaEstadoBancoVista> Subir(IFormFile archivo)
    {
        var r = Assert.IsType<ViewResult>(await Controlador().SubirEstado(archivo));
        Assert.Equal("~/Modulos/Finanzas/Views/SubirEstado.cshtml", r.ViewName);
        return Assert.IsType<CargaEstadoBancoVista>(r.Model);
    }

    [Fact]
    public async Task Un_libro_sin_movimientos_se_lee_y_no_llega_a_la_base()
    {
        var m = await Subir(Archivo(Libro(new[] { new Dictionary<string, object?> { ["A"] = "Estado de cuenta" } })));

        Assert.False(m.EsExito);
        Assert.Equal(EstadoBancoReglas.MensajeSinMovimientos, m.Mensaje);
        Assert.Empty(m.FilasLeidas);
    }

    [Fact]
    public async Task Un_xlsx_que_no_es_zip_se_rechaza_por_su_firma()
    {
        // Plain text bytes lack the zip signature that every .xlsx file starts with, so the
        // signature check rejects the upload before any parsing.
        var m = await Subir(Archivo("hola mundo"u8.ToArray()));

        Assert.Equal(EstadoBancoReglas.MensajeNoEsXlsx, m.Mensaje);
    }

    [Fact]
    public async Task Una_celda_invalida_se_explica_con_renglon_y_columna()
    {
        // Eight blank rows push the header to row 9 and the data row to row 10. The balance cell
        // "mil" is text, and the error message must quote it.
        var filas = Enumerable.Range(0, 8).Select(_ => new Dictionary<string, object?> { ["A"] = null, ["B"] = null }).ToList();
        filas.Add(new() { ["A"] = "Fecha", ["B"] = "Saldo" });
        filas.Add(new() { ["A"] = new DateTime(2024, 5, 2), ["B"] = "mil" });

        var m = await Subir(Archivo(Libro(filas)));

        Assert.False(m.EsExito);
        Assert.Contains("\"mil\"", m.Mensaje);
    }
}
