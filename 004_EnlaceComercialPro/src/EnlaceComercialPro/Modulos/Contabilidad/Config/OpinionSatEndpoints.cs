/*
 * The SAT compliance-opinion sync of one company database. Written from its caller
 * (OpinionSatAutoService): the sync is ExpedienteFiscalServicio.ObtenerOpinionSatYGuardarAsync, which
 * asks the download bridge for the opinion, files it in the vault under the company's folder and
 * records the attempt; what it needs from the settings is the documents root the vault lives in.
 */
using EnlaceComercialPro.Modulos.Contabilidad.Servicios;
using Microsoft.Extensions.Configuration;

namespace EnlaceComercialPro.Modulos.Contabilidad.Config;

public static class OpinionSatEndpoints
{
    public static string ResolverCredenciales(IConfiguration cfg) => FiscalRutas.Raiz(cfg);

    public static Task<(bool ok, string conclusion, string msg)> SyncOpinionSatAnyDbAsync(string connectionString,
        string rutaDocumentos, string slug, HttpClient bridge, string usuario, ILogger logger, string? contabDb)
        => ExpedienteFiscalServicio.ObtenerOpinionSatYGuardarAsync(connectionString, rutaDocumentos, slug, bridge, usuario, logger, contabDb);
}
