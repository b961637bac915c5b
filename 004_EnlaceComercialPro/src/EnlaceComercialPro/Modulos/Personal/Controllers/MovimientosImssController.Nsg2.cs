/*
 * The member of MovimientosImssController that AccesoModulos names, written from that call: the
 * validity of an e.firma certificate is the end date of the X.509 certificate it is given (none for
 * no certificate).
 */
using System.Security.Cryptography.X509Certificates;

namespace EnlaceComercialPro.Modulos.Personal.Controllers;

public partial class MovimientosImssController
{
    internal static DateTime? VigenciaCertificado(byte[] certificado)
        => certificado is { Length: > 0 } ? X509CertificateLoader.LoadCertificate(certificado).NotAfter : null;
}
