/*
 * The e.firma of the company for the IMSS mailbox (written from ImssBuzonService): the same reader
 * IcsoeService uses (IcsoeService.LeerCredencialAsync: FielDatos and Windows DPAPI).
 */
using EnlaceComercialPro.Modulos.Personal.Servicios;
using Microsoft.Extensions.Logging;

namespace SynoBex.Modulos.Personal.Servicios;

internal static class ImssBuzonCrud
{
    internal static async Task<(bool Ok, string? Error, string Rfc, byte[] CerDer, byte[] KeyDer, string Password)> ObtenerEfirmaAsync(
        string connectionString, ILogger log)
    {
        var (ok, mensaje, rfc, certificado, llave, password) = await IcsoeService.LeerCredencialAsync(connectionString, log);
        return (ok, mensaje, rfc ?? "", certificado, llave, password ?? "");
    }
}
