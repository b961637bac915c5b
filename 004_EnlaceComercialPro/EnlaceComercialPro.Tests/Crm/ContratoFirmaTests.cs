/*
 * Checks the input checks ContratoFirmaService runs before signing with an e.firma certificate,
 * and how it prints a certificate serial number. The service is built with null! dependencies, so
 * each rejection shown here must happen before any of them is used.
 */
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using EnlaceComercialPro.Modulos.Crm.Servicios.Contratos;
using EnlaceComercialPro.Tests.Marketing;

namespace EnlaceComercialPro.Tests.Crm;

/// <summary>The checks in front of an e.firma signature and the certificate serial shown.</summary>
public class ContratoFirmaTests
{
    private static readonly ContratoFirmaService Servicio = new(null!, null!, null!, null!, null!);

    [Fact]
    public async Task Firmar_ParteDesconocida_SeRechazaAntesDeLeerElContrato()
    {
        var r = await Servicio.FirmarAsync(1, "XX", new byte[] { 1 }, new byte[] { 1 }, "p", "ana");

        Assert.False(r.Ok);
        Assert.Equal("Parte inválida.", r.Error);
    }

    /// <summary>
    /// Each case breaks one rule while the others hold. The party is passed padded as " fc " and
    /// still gets past the party check to these file and password checks.
    /// </summary>
    [Theory]
    [InlineData(0, 10, "pwd", "El certificado es obligatorio.")]
    [InlineData(10, 0, "pwd", "La llave del certificado es obligatoria.")]
    [InlineData(ContratoFirmaService.MaxBytesArchivo + 1, 10, "pwd", "El certificado y la llave no deben exceder 64 KB cada uno.")]
    [InlineData(10, 10, "", "La contraseña del certificado es obligatoria.")]
    public async Task Firmar_ArchivosOContrasenaInvalidos_SeRechazan(int cer, int key, string pwd, string error)
    {
        var r = await Servicio.FirmarAsync(1, " fc ", new byte[cer], new byte[key], pwd, "ana");

        Assert.False(r.Ok);
        Assert.Equal(error, r.Error);
    }

    [Fact]
    public void SerieDelCertificado_SeMuestraComoTextoCuandoEsAscii()
    {
        // Self-signed certificates are issued with chosen serial bytes. One has printable ASCII
        // digits and is shown as that text; the other has bytes 0x01 0xFF and is shown as
        // uppercase hex "01FF".
        using var rsa = RSA.Create(2048);
        var req = new CertificateRequest("CN=Prueba", rsa, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1);
        var ahora = DateTimeOffset.UtcNow;
        using var ascii = req.Create(req.SubjectName, X509SignatureGenerator.CreateForRSA(rsa, RSASignaturePadding.Pkcs1),
            ahora.AddDays(-1), ahora.AddDays(1), Encoding.ASCII.GetBytes("00001000000500000001"));
        using var binaria = req.Create(req.SubjectName, X509SignatureGenerator.CreateForRSA(rsa, RSASignaturePadding.Pkcs1),
            ahora.AddDays(-1), ahora.AddDays(1), new byte[] { 0x01, 0xFF });

        Assert.Equal("00001000000500000001", Privados.Llamar<string>(typeof(ContratoFirmaService), "FormatearSerie", ascii));
        Assert.Equal("01FF", Privados.Llamar<string>(typeof(ContratoFirmaService), "FormatearSerie", binaria));
    }
}
