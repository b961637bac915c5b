/*
 * The password rules of the portal's users: PasswordHashingService.ValidatePassword (src/).
 * Written from its caller (PortalProveedorController).
 */
namespace EnlaceComercialPro.Services;

public static class PasswordPolicy
{
    public static bool EsValida(string password, out string error) => PasswordHashingService.ValidatePassword(password, out error);
}
