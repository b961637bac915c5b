/*
 * The hash stored for a portal password (PasswordHashingService), under the name
 * GestionUsuariosServicio calls.
 */
namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public static class SeguridadPassProServicio
{
    public static string HashCargaMasiva(string password) => PasswordHashingService.HashPassword(password);
}
