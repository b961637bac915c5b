/*
 * Written from PestanasFijasController: Pool tells whether a connection string can't be used for a
 * connection of the caller's own (none is configured), so the caller answers without the database.
 */
namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

internal static class SqlCs
{
    internal static bool Pool(string? cs) => string.IsNullOrWhiteSpace(cs);
}
