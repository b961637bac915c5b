/*
 * Renews one accounting database's IMSS compliance opinion. Written from its caller
 * (OpinionImssAutoService): the renewal is ExpedienteFiscalServicio.ObtenerOpinionImssYGuardarAsync,
 * which fetches the opinion, files it in the vault under the tenant's folder and records the attempt.
 */
namespace EnlaceComercialPro.Modulos.Contabilidad.Servicios;

public static class OpinionImssRunner
{
    public static Task<(bool ok, string conclusion, string msg)> RenovarAsync(string connectionString, string rutaDocumentos,
        string carpeta, string usuario, ILogger logger, CancellationToken ct)
        => ExpedienteFiscalServicio.ObtenerOpinionImssYGuardarAsync(connectionString, rutaDocumentos, carpeta, usuario, logger, ct);
}
