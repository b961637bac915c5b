/*
 * The e.firma checks the contract-signing service calls (ContratoFirmaService): the chain check is
 * ValidadorEFirmaSat.ValidarCadena (SAT roots supplied by the installation); the RFC is the
 * x500UniqueIdentifier attribute (2.5.4.45) of the subject, text before any slash. Written from
 * its callers.
 */
using System.Security.Cryptography.X509Certificates;

namespace EnlaceComercialPro.Services;

internal static class Sat
{
    public static ValidadorEFirmaSat.ResultadoCadena VerificarCadena(X509Certificate2 cert, DateTime momento, bool revocacionEnLinea)
        => ValidadorEFirmaSat.ValidarCadena(cert, momento, revocacionEnLinea);

    public static string RfcDelCertificado(X509Certificate2 cert)
    {
        foreach (var rdn in cert.SubjectName.EnumerateRelativeDistinguishedNames())
            if (!rdn.HasMultipleElements && rdn.GetSingleElementType().Value == "2.5.4.45")
                return (rdn.GetSingleElementValue() ?? "").Split('/')[0].Trim().ToUpperInvariant();
        return "";
    }
}
