/*
 * Tests for the e.firma certificate validator, using certificate chains built in memory. A static
 * constructor writes a self-signed test CA into the validator's root folder and asserts that the
 * validator sees it, so every test depends on roots being loaded before the first check. Each test
 * then issues a leaf from that CA, or from a foreign one, with a chosen subject, key usage and
 * expiry. It then checks the verdict and error text from the chain, purpose, RFC and CURP helpers.
 * Every chain check passes false as its last argument, and the first test shows that revocation is
 * then reported as not verified.
 */
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using EnlaceComercialPro.Services;

namespace EnlaceComercialPro.Tests.Contabilidad;

/// <summary>
/// The SAT roots are data the installation supplies: the tests make their own CA and put it
/// where the validator reads roots from.
/// </summary>
public class ValidadorEFirmaSatTests
{
    /// <summary>
    /// Static field initializers run before the static constructor body, so Raiz already exists
    /// when it is exported below.
    /// </summary>
    private static readonly X509Certificate2 Raiz = CrearRaiz("CN=AC Prueba SAT");

    static ValidadorEFirmaSatTests()
    {
        // Off Windows the fixed root folder is a relative name: it is made, read once into the
        // validator's cache and removed again.
        Directory.CreateDirectory(ValidadorEFirmaSat.RutaCertificadosRaiz);
        // Only the public certificate is exported (X509ContentType.Cert), so no private key is
        // written to disk.
        File.WriteAllBytes(Path.Combine(ValidadorEFirmaSat.RutaCertificadosRaiz, "raiz-prueba.cer"), Raiz.Export(X509ContentType.Cert));
        // If this assertion fails, the finally block still removes the folder off Windows. The
        // exception from the static constructor then fails every test in the class.
        try { Assert.True(ValidadorEFirmaSat.HayRaicesConfiguradas()); }
        finally { if (!OperatingSystem.IsWindows()) Directory.Delete(ValidadorEFirmaSat.RutaCertificadosRaiz, true); }
    }

    /// <summary>
    /// Builds a self-signed CA. Basic constraints mark it as an authority with no path-length
    /// limit, and key usage allows signing certificates and CRLs, both as critical extensions.
    /// Validity runs from a year ago to five years ahead, so the current time is well inside it.
    /// </summary>
    private static X509Certificate2 CrearRaiz(string nombre)
    {
        using var rsa = RSA.Create(2048);
        var req = new CertificateRequest(nombre, rsa, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1);
        req.CertificateExtensions.Add(new X509BasicConstraintsExtension(true, false, 0, true));
        req.CertificateExtensions.Add(new X509KeyUsageExtension(X509KeyUsageFlags.KeyCertSign | X509KeyUsageFlags.CrlSign, true));
        return req.CreateSelfSigned(DateTimeOffset.UtcNow.AddYears(-1), DateTimeOffset.UtcNow.AddYears(5));
    }

    /// <summary>
    /// Issues a non-CA leaf signed by emisor, with the given key usage and a non-critical enhanced
    /// key usage. It is valid from 30 days ago until hasta, or one year ahead when hasta is null.
    /// Eight random serial bytes keep leaves from the same issuer distinct.
    /// </summary>
    private static X509Certificate2 CrearFirma(X509Certificate2 emisor, string sujeto, X509KeyUsageFlags uso, DateTimeOffset? hasta = null)
    {
        using var rsa = RSA.Create(2048);
        var req = new CertificateRequest(sujeto, rsa, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1);
        req.CertificateExtensions.Add(new X509BasicConstraintsExtension(false, false, 0, true));
        req.CertificateExtensions.Add(new X509KeyUsageExtension(uso, true));
        req.CertificateExtensions.Add(new X509EnhancedKeyUsageExtension(new OidCollection { new Oid("1.3.6.1.5.5.7.3.2") }, false));
        var serie = new byte[8];
        RandomNumberGenerator.Fill(serie);
        return req.Create(emisor, DateTimeOffset.UtcNow.AddDays(-30), hasta ?? DateTimeOffset.UtcNow.AddYears(1), serie);
    }

    /// <summary>
    /// The subject attribute pairs an RFC and a CURP separated by a slash. The RFC helper is
    /// expected to return the first part.
    /// </summary>
    private const string Sujeto = "CN=JUAN PEREZ, OID.2.5.4.45=PEJX800101AB1 / PEJX800101HDFRRN09, C=MX";

    [Fact]
    public void EFirmaEmitidaPorLaRaiz_EsValida_YDaSuRfc()
    {
        var firma = CrearFirma(Raiz, Sujeto, X509KeyUsageFlags.DigitalSignature | X509KeyUsageFlags.NonRepudiation);

        var r = Sat.VerificarCadena(firma, DateTime.Now, false);

        Assert.True(r.Ok, r.Error);
        Assert.False(r.RevocacionVerificada);
        Assert.Equal("PEJX800101AB1", Sat.RfcDelCertificado(firma));
    }

    /// <summary>
    /// This subject has no identifier attribute, so the CURP must be cut out of the labelled text
    /// in the common name, with the label dropped.
    /// </summary>
    [Fact]
    public void SinIdentificador_LaCurpRotuladaDelSujetoSaleSinElRotulo()
        => Assert.Equal("PEJX800101HDFRRN09", ValidadorEFirmaSat.ObtenerCurp(CrearRaiz("CN=JUAN PEREZ CURP: PEJX800101HDFRRN09, C=MX")));

    [Fact]
    public void EFirmaDeOtraAutoridad_SeRechaza()
    {
        var otra = CrearRaiz("CN=AC Ajena");
        // The subject and usage are the same as for a valid e.firma; only the issuer differs. The
        // rejection therefore comes from the chain not reaching a configured root.
        var firma = CrearFirma(otra, Sujeto, X509KeyUsageFlags.DigitalSignature);

        var r = ValidadorEFirmaSat.ValidarCadena(firma, DateTime.Now, false);

        Assert.False(r.Ok);
        Assert.Equal("La e.firma no corresponde a una Autoridad Certificadora del SAT.", r.Error);
    }

    [Fact]
    public void EFirmaVencida_SeRechaza()
    {
        // The leaf was issued 30 days ago and expired yesterday, so it was valid once and the
        // expiry message is the one expected.
        var firma = CrearFirma(Raiz, Sujeto, X509KeyUsageFlags.DigitalSignature, DateTimeOffset.UtcNow.AddDays(-1));

        var r = ValidadorEFirmaSat.ValidarCadena(firma, DateTime.Now, false);

        Assert.False(r.Ok);
        Assert.Equal("La e.firma está vencida.", r.Error);
    }

    [Fact]
    public void SelloConUnidadOrganizacional_NoEsEFirma()
    {
        // A subject with an organisational unit is refused by both the purpose check and the full
        // chain check, even though its CA is configured.
        var sello = CrearFirma(Raiz, "CN=EMPRESA SA, OU=Sucursal 1, C=MX", X509KeyUsageFlags.DigitalSignature);

        Assert.NotNull(ValidadorEFirmaSat.ValidarProposito(sello));
        Assert.False(ValidadorEFirmaSat.ValidarCadena(sello, DateTime.Now, false).Ok);
    }

    [Fact]
    public void SinFirmaDigital_ElPropositoSeRechaza()
    {
        // Key encipherment alone lacks the digital signature usage that the purpose check
        // requires, so the specific usage message is returned.
        var firma = CrearFirma(Raiz, Sujeto, X509KeyUsageFlags.KeyEncipherment);

        Assert.Equal("El certificado no autoriza el uso de clave digital requerido por el SAT para e.firma.",
            ValidadorEFirmaSat.ValidarProposito(firma));
    }
}
