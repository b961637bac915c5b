/*
 * Checks that the validity read from certificate bytes is the certificate's end instant, converted
 * to local time, using a self-signed certificate ending at a fixed moment. Empty bytes give null
 * instead of throwing.
 */
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;

namespace EnlaceComercialPro.Tests.Core;

public class VigenciaCertificadoTests
{
    [Fact]
    public void VigenciaCertificado_es_el_fin_del_certificado()
    {
        using var rsa = RSA.Create(2048);
        var req = new CertificateRequest("CN=AAA010101AAA", rsa, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1);
        var fin = new DateTimeOffset(2030, 6, 30, 12, 0, 0, TimeSpan.Zero);
        using var cert = req.CreateSelfSigned(fin.AddYears(-4), fin);

        Assert.Equal(fin.LocalDateTime, AccesoModulos.VigenciaCertificado(cert.Export(X509ContentType.Cert), 0));
        Assert.Null(AccesoModulos.VigenciaCertificado([], 0));
    }
}
