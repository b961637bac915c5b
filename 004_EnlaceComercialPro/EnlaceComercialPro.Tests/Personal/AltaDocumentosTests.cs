/*
 * Tests employee document intake, where images and PDFs pass through AltaDocumentosController or
 * AltaDocumentosServicio to a fake vision AI. The checks under test decide whether a file ever
 * reaches the AI. The fake records the MIME type it received, so a null Mime proves the AI was
 * never called. PDFs are built in memory with PdfPig, and split results are reopened with PdfPig
 * to count their pages.
 */
using System.Security.Claims;
using System.Text.Json;
using EnlaceComercialPro.Modulos.Personal.Controllers;
using EnlaceComercialPro.Modulos.Personal.Servicios;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging.Abstractions;
using UglyToad.PdfPig;
using UglyToad.PdfPig.Content;
using UglyToad.PdfPig.Writer;

namespace EnlaceComercialPro.Tests.Personal;

public class AltaDocumentosTests
{
    /// <summary>
    /// Only the vision call is implemented; the text and structured calls throw, so any use of them
    /// fails the test.
    /// </summary>
    private sealed class IaVision(string respuesta) : IAIService
    {
        public string? Mime;
        public Task<string> GetCompletionAsync(string prompt, string? systemPrompt = null) => throw new NotSupportedException();
        public Task<T> GetStructuredCompletionAsync<T>(string prompt, string? systemPrompt = null) => throw new NotSupportedException();
        public Task<string> GetVisionCompletionAsync(string prompt, byte[] imageBytes, string mimeType, string? systemPrompt = null)
        { Mime = mimeType; return Task.FromResult(respuesta); }
    }

    /// <summary>
    /// AI:Enabled and AI:HasModel are set so that the service does not refuse for lack of a model.
    /// </summary>
    private static AltaDocumentosServicio Servicio(IAIService ia) =>
        new(new ConfigurationBuilder().AddInMemoryCollection(new Dictionary<string, string?> { ["AI:Enabled"] = "true", ["AI:HasModel"] = "true" }).Build(),
            ia, NullLogger<AltaDocumentosServicio>.Instance);

    /// <summary>
    /// Gives the request an authenticated user with no roles or claims.
    /// </summary>
    private static AltaDocumentosController Controlador(IAIService ia) =>
        new(Servicio(ia), NullLogger<AltaDocumentosController>.Instance)
        { ControllerContext = new ControllerContext { HttpContext = new DefaultHttpContext { User = new ClaimsPrincipal(new ClaimsIdentity("t")) } } };

    private static IFormFile Archivo(byte[] datos, string tipo, string nombre) =>
        new FormFile(new MemoryStream(datos), 0, datos.Length, "documento", nombre) { Headers = new HeaderDictionary(), ContentType = tipo };

    private static byte[] Pdf(int paginas)
    {
        var b = new PdfDocumentBuilder();
        for (int i = 0; i < paginas; i++) b.AddPage(PageSize.Letter);
        return b.Build();
    }

    /// <summary>
    /// Serializes the result's value to JSON so its properties can be read by name.
    /// </summary>
    private static JsonElement Cuerpo(IActionResult r) =>
        JsonSerializer.SerializeToElement(((ObjectResult)r).Value);

    [Fact]
    public async Task Una_imagen_se_lee_con_la_ia_con_su_tipo_real()
    {
        var ia = new IaVision("{\"documentos\":[{\"tipoDoc\":\"CSF\",\"nombre\":\"JUAN PEREZ\",\"rfc\":\"pelj800101ab1\"}]}");
        // The controller must accept these ten bytes as an image by their content, and the
        // declared image/png type must reach the AI unchanged.
        var png = new byte[] { 0x89, 0x50, 0x4E, 0x47, 0x0D, 0x0A, 0x1A, 0x0A, 0, 0 };

        var r = await Controlador(ia).ExtraerDocumentoEmpleado(Archivo(png, "image/png", "csf.png"));

        Assert.Equal(200, ((ObjectResult)r).StatusCode);
        Assert.Equal("image/png", ia.Mime);
        // The lowercase RFC in the AI answer must come back uppercased.
        Assert.Equal("PELJ800101AB1", Cuerpo(r).GetProperty("datos").GetProperty("rfc").GetString());
    }

    [Fact]
    public async Task Bytes_que_no_son_imagen_se_rechazan_sin_llamar_a_la_ia()
    {
        var ia = new IaVision("{}");

        // The file is declared as JPEG but holds four arbitrary bytes, so rejection goes by
        // content, not by the declared type.
        var r = await Controlador(ia).ExtraerDocumentoEmpleado(Archivo(new byte[] { 1, 2, 3, 4 }, "image/jpeg", "x.jpg"));

        Assert.IsType<BadRequestObjectResult>(r);
        Assert.Null(ia.Mime);
    }

    [Fact]
    public async Task Un_pdf_de_mas_paginas_que_el_limite_no_va_a_la_ia()
    {
        var ia = new IaVision("{}");

        // A PDF one page over MaxPaginas returns 400 before the AI is called.
        var (status, _) = await Servicio(ia).ExtraerAsync(Pdf(LectorDocumentosPersonal.MaxPaginas + 1), true, null);

        Assert.Equal(400, status);
        Assert.Null(ia.Mime);
    }

    [Fact]
    public async Task Separar_corta_el_pdf_en_los_lotes_pedidos()
    {
        // Batches are separated by ';' and pages by ','. On a three-page PDF, "1,2; 3" gives a
        // two-page part and a one-page part, each as base64, and the space after the semicolon is
        // tolerated.
        var r = await Controlador(new IaVision("{}")).SepararPdfEmpleado(Archivo(Pdf(3), "application/pdf", "alta.pdf"), "1,2; 3");

        Assert.Equal(200, ((ObjectResult)r).StatusCode);
        var partes = Cuerpo(r).GetProperty("partes").EnumerateArray()
            .Select(p => PdfDocument.Open(Convert.FromBase64String(p.GetString()!)).NumberOfPages).ToArray();
        Assert.Equal(new[] { 2, 1 }, partes);
    }
}
