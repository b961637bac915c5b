/*
 * The e.firma reader IcsoeService (and ImssBuzonCrud) calls, written from its calls: the tenant's own certificate
 * row (FielDatos) with the key and password that FielPatron.Cifrar protected. The protection is
 * Windows DPAPI, so off Windows the reader answers that the e.firma cannot be opened here.
 */
using System.Security.Cryptography;
using System.Text;
using EnlaceComercialPro.Modulos.Personal.Datos;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Personal.Servicios
{
    public static partial class IcsoeService
    {
        internal static async Task<(bool Ok, string? Mensaje, string? Rfc, byte[] Certificado, byte[] Llave, string? Password)>
            LeerCredencialAsync(string connectionString, ILogger? log)
        {
            await using var db = new SqlConnection(connectionString);
            var (rfc, _, certificado, _) = await FielDatos.PropiaAsync(db);
            if (string.IsNullOrWhiteSpace(rfc) || certificado is not { Length: > 0 })
                return (false, "No hay e.firma del patrón cargada.", null, [], [], null);
            var (_, _, llaveCifrada) = await FielDatos.PorRfcAsync(db, rfc);
            var claveCifrada = await FielDatos.ClaveCifradaAsync(db, rfc);
            if (llaveCifrada is not { Length: > 0 } || claveCifrada is not { Length: > 0 })
                return (false, "La e.firma del patrón está incompleta: vuelve a cargar la llave y la contraseña.", null, [], [], null);
            if (!OperatingSystem.IsWindows())
                return (false, "La e.firma está cifrada con la protección de datos de Windows y no se puede abrir en este servidor.", null, [], [], null);
            try
            {
                var llave = ProtectedData.Unprotect(llaveCifrada, null, DataProtectionScope.LocalMachine);
                var password = Encoding.UTF8.GetString(ProtectedData.Unprotect(claveCifrada, null, DataProtectionScope.LocalMachine));
                return (true, null, rfc.Trim().ToUpperInvariant(), certificado, llave, password);
            }
            catch (CryptographicException ex)
            {
                log?.LogWarning(ex, "No se pudo descifrar la e.firma del patrón.");
                return (false, "No se pudo descifrar la e.firma del patrón en este servidor.", null, [], [], null);
            }
        }
    }
}
