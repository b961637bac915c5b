/*
 * Describes the acting user; name comparisons ignore case, so a user named "admin" can grant
 * Admin.
 */
namespace EnlaceComercialPro.Modulos.Plataforma.Modelos;

/// <summary>
/// Quién ejecuta la gestión de usuarios.
/// </summary>
public sealed record ActorUsuarios(string Nombre, bool EsSuperAdmin, string Ip)
{
    /// <summary>Solo el superadmin (o el propio Admin) puede otorgar el rol Admin.</summary>
    public bool PuedeOtorgarAdmin =>
        EsSuperAdmin || string.Equals(Nombre, "Admin", StringComparison.OrdinalIgnoreCase);

    /// <summary>
    /// Matches a user name to the actor ignoring case; "ADMIN" equals "Admin".
    /// </summary>
    public bool Es(string usuario) =>
        string.Equals(usuario, Nombre, StringComparison.OrdinalIgnoreCase);
}
