/*
 * Password hash of the portal's users: the BCrypt hash of PasswordHashingService (src/).
 * Written from its callers (AccesoAppChofer, PortalProveedorController).
 */
namespace EnlaceComercialPro.Services;

public static class PasswordHasher
{
    public static string Hash(string password) => PasswordHashingService.HashPassword(password);
}
