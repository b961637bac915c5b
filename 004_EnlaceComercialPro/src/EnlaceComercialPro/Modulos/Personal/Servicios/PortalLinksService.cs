using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Personal.Servicios;

/// <summary>
/// The employee link portal, as RostroSolicitud asks it (written from its callers). Compile-only: what
/// makes face enrollment available on the links is not in the source, so it answers false.
/// </summary>
public static class PortalLinksService
{
    public static Task<bool> RostroDisponibleAsync(SqlConnection? db) => Task.FromResult(false);
}
