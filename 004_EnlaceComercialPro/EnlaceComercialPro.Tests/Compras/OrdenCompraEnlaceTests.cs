/*
 * Pins down OcEnlacePublico's token handling and two naming mappings. Tokens must be well formed
 * before any database lookup, and only their SHA-256 is kept. OrdenCompraDocumento turns the folio
 * into a file name, and OcEnlace exposes its values under the names the public page reads.
 */
using System.Security.Cryptography;
using System.Text;
using EnlaceComercialPro.Modulos.Compras.Servicios;

namespace EnlaceComercialPro.Tests.Compras;

public class OrdenCompraEnlaceTests
{
    [Fact]
    public void ElEnlacePublico_GuardaSoloElSha256DelToken()
    {
        // 60 letters plus -_9Z give a 64-character token drawn only from the URL-safe base64
        // alphabet.
        var token = new string('a', 60) + "-_9Z";
        // The expected hash is the SHA-256 of the token's UTF-8 bytes, written as lowercase hex.
        var esperado = Convert.ToHexString(SHA256.HashData(Encoding.UTF8.GetBytes(token))).ToLowerInvariant();

        Assert.True(OcEnlacePublico.TokenBienFormado(token));
        Assert.Equal(esperado, OcEnlacePublico.Hash(token));
    }

    /// <summary>
    /// Null, a short word, and a token using the + and / of standard base64 are all malformed.
    /// </summary>
    [Theory]
    [InlineData(null)]
    [InlineData("corto")]
    [InlineData("aaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaa+/")]
    public async Task UnTokenMalFormado_NoSeBuscaEnLaBase(string? token)
    {
        Assert.False(OcEnlacePublico.TokenBienFormado(token));
        // The connection string is unusable: a lookup that reached the database would throw.
        Assert.Null(await OcEnlacePublico.BuscarVigenteAsync("Server=nadie;Connect Timeout=1", token!));
    }

    [Fact]
    public void ElPdfDeLaOC_SeNombraConElFolioSinCaracteresRaros()
    {
        var doc = new OrdenCompraDocumento { Folio = "OC-12/3 A" };
        // The slash and the space become underscores, and the name gets an OC_ prefix and a .pdf
        // suffix.
        Assert.Equal("OC_OC-12_3_A.pdf", doc.NombreArchivo);
    }

    [Fact]
    public void ElEnlaceDeLaBase_SeLeeConLosNombresQueUsaLaPaginaPublica()
    {
        var e = new OcEnlace { OcId = 5, RespuestaProveedor = "Aceptada", NombreProveedorResolvio = "Ana",
            FechaExpira = new DateTime(2030, 1, 1) };
        // OcId, RespuestaProveedor, NombreProveedorResolvio and FechaExpira read back as
        // OcDocumentId, Respuesta, RespuestaNombre and Expira.
        Assert.Equal((5L, "Aceptada", "Ana", new DateTime(2030, 1, 1)), (e.OcDocumentId, e.Respuesta, e.RespuestaNombre, e.Expira));
    }
}
