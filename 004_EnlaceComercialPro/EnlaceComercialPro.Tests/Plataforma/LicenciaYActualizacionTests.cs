/*
 * Pins two rules. The first is which LicenseInfo states block the portal. The second is that
 * ManifiestoActualizacion accepts an update notice only when an ECDSA P-256 signature over its
 * version, URL and hash verifies. The verifier is passed in as a delegate, so the test signs with
 * a newly generated key and verifies with that same key.
 */
using System.Security.Cryptography;
using EnlaceComercialPro.Models;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;

namespace EnlaceComercialPro.Tests.Plataforma;

public class LicenciaYActualizacionTests
{
    [Fact]
    public void Una_prueba_sin_registrar_o_una_licencia_invalida_bloquean_el_portal()
    {
        // The blocked cases are an invalid licence, an unregistered trial and a valid licence that
        // requires registration. A registered trial is the one open case.
        Assert.True(new LicenseInfo { IsValid = false }.BloqueaPortal);
        var pruebaSinRegistro = new LicenseInfo { IsValid = true, IsTrial = true, Registrado = false };
        Assert.True(pruebaSinRegistro.NecesitaRegistro);
        Assert.True(pruebaSinRegistro.BloqueaPortal);
        Assert.False(new LicenseInfo { IsValid = true, IsTrial = true, Registrado = true }.BloqueaPortal);
        Assert.True(new LicenseInfo { IsValid = true, RequiereRegistro = true }.BloqueaPortal);
    }

    [Fact]
    public void El_aviso_de_actualizacion_solo_vale_con_la_firma_de_sus_datos()
    {
        using var llave = ECDsa.Create(ECCurve.NamedCurves.nistP256);
        // Verificar reaches the key only through this delegate, which takes the message bytes and
        // the signature bytes.
        Func<byte[], byte[], bool> verificar = (m, f) => llave.VerifyData(m, f, HashAlgorithmName.SHA256);
        var firma = Convert.ToBase64String(llave.SignData(ManifiestoActualizacion.Mensaje("2.4.0", "https://u/x.msi", "ABCD"), HashAlgorithmName.SHA256));

        // Spaces and the case of the hash do not change the signed message.
        Assert.Equal(ManifiestoActualizacion.Resultado.Valida, ManifiestoActualizacion.Verificar(" 2.4.0 ", "https://u/x.msi", "abcd", firma, verificar));
        // A different version changes the signed message, so the same signature no longer
        // verifies.
        Assert.Equal(ManifiestoActualizacion.Resultado.Invalida, ManifiestoActualizacion.Verificar("2.4.1", "https://u/x.msi", "abcd", firma, verificar));
        // Signature text that is not Base64 is reported as Invalida rather than throwing.
        Assert.Equal(ManifiestoActualizacion.Resultado.Invalida, ManifiestoActualizacion.Verificar("2.4.0", "https://u/x.msi", "abcd", "no-es-base64!", verificar));
        // Blank signature text counts as no signature, a different result from a signature that
        // fails.
        Assert.Equal(ManifiestoActualizacion.Resultado.SinFirma, ManifiestoActualizacion.Verificar("2.4.0", "https://u/x.msi", "abcd", " ", verificar));
    }
}
