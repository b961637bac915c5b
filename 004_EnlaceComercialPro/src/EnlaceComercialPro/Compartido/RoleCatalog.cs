/*
 * Role names and checks the Carta Porte permission helpers read, written from their callers: the
 * administration roles of Roles plus the TMS roles Operador (management) and Consultor (read only)
 * named in CartaPorteController's remarks. Names compare without regard to case.
 */
namespace EnlaceComercialPro.Services;

public static class RoleCatalog
{
    public const string Operador = "Operador";
    public const string Consultor = "Consultor";

    public static bool Es(string? rol, string nombre) => string.Equals((rol ?? "").Trim(), nombre, StringComparison.OrdinalIgnoreCase);

    public static bool EsAdministracion(string? rol) => Es(rol, EnlaceComercialPro.Data.Roles.Administrador) || Es(rol, EnlaceComercialPro.Data.Roles.SuperAdministrador);
}
