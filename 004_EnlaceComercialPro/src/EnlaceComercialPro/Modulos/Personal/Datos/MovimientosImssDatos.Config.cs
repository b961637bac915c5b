/*
 * Members the IMSS movements controller's validation piece (MovimientosImssController.Config.cs)
 * calls, written from that caller: the application lock around file generation, the stamping of
 * the movements sent in a file (the ArchivoImss row of RegistrarArchivoAsync), and joins to where
 * the module's settings and the company's e.firma are already read (INT_CONFIG through
 * MovimientosImssService, the certificate through FielDatos).
 */
using System.Data;
using Dapper;
using EnlaceComercialPro.Modulos.Personal.Servicios;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Personal.Datos
{
    public static partial class MovimientosImssDatos
    {
        /// <summary>sp_getapplock on the caller's transaction; a negative answer means the lock was not granted.</summary>
        public static Task<int> BloqueoAplicacionAsync(IDbConnection db, IDbTransaction tx, string recurso, int esperaMs) =>
            db.ExecuteScalarAsync<int>(@"DECLARE @r INT;
               EXEC @r = sp_getapplock @Resource = @recurso, @LockMode = 'Exclusive', @LockOwner = 'Transaction', @LockTimeout = @espera;
               SELECT @r;", new { recurso, espera = esperaMs }, tx);

        public static Task<int> MarcarEnviadosAsync(IDbConnection db, IDbTransaction tx, string tipo, string registroPatronal,
            string nombre, string ruta, int[] ids, string usuario) =>
            RegistrarArchivoAsync(db, tx, tipo, registroPatronal, nombre, ruta, ids, usuario);

        public static Task<(string Rp, string Guia, string Umf)> ObtenerConfigAsync(SqlConnection db) =>
            MovimientosImssService.ConfigAsync(db);

        public static Task<string?> RegistroPatronalSugeridoAsync(SqlConnection db) =>
            MovimientosImssService.SugerirRegistroPatronalAsync(db);

        public static Task<string> RutaCruceAsync(SqlConnection db) => MovimientosImssService.RutaSuaAsync(db);

        public static Task<string?> LeerParametroAsync(IDbConnection db, string clave) =>
            db.ExecuteScalarAsync<string?>("SELECT cfg_value FROM dbo.INT_CONFIG WHERE cfg_key = @c", new { c = clave });

        /// <summary>The company's own certificate: RFC, name, certificate bytes and when it was loaded.</summary>
        public static Task<(string? Rfc, string? Nombre, byte[]? Certificado, DateTime? Carga)> ObtenerCertificadoAsync(IDbConnection db) =>
            FielDatos.PropiaAsync(db);

        /// <summary>The e.firma stored for an RFC (in another company's database): RFC, certificate number; the certificate itself is not kept there.</summary>
        public static async Task<(string? Rfc, string? Numero, byte[]? Certificado)> CertificadoPorRfcAsync(IDbConnection db, string rfc)
        {
            if (string.IsNullOrWhiteSpace(rfc)) return default;
            var r = await FielDatos.PorRfcAsync(db, rfc);
            return r.NumeroCert is null ? default : (rfc, r.NumeroCert, null);
        }

        /// <summary>Expiry date of a certificate (DER bytes); null when there is none or it can't be read.</summary>
        public static DateTime? VencimientoCertificado(byte[]? certificado)
        {
            if (certificado is null || certificado.Length == 0) return null;
            try
            {
                using var cert = System.Security.Cryptography.X509Certificates.X509CertificateLoader.LoadCertificate(certificado);
                return cert.NotAfter;
            }
            catch { return null; }
        }
    }
}
