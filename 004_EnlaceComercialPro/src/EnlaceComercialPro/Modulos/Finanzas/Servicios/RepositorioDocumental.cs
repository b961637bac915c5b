/*
 * The folder of a counter-receipt's documents: the company's folder under the documents root,
 * then CR and the counter-receipt's number.
 */
using EnlaceComercialPro.Services;

namespace EnlaceComercialPro.Modulos.Finanzas.Servicios;

internal static class RepositorioDocumental
{
    internal static string CarpetaDestinoDocumento(string empresa, int id)
        => Path.Combine(RutasDocumentos.RutaPredeterminada, Path.GetFileName(empresa ?? ""), "CR", id.ToString());
}
