/*
 * The portal's password rules (PasswordHashingService), under the name
 * GestionUsuariosServicio calls.
 */
namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public static class PoliticaContrasena
{
    public static bool Validar(string password, out string error) => PasswordHashingService.ValidatePassword(password, out error);
}
