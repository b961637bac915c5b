/*
 * Role names SincBritevexController accepts as administrators of the payroll sync, as its callers
 * name them: the portal's administrator role, payroll and the owner.
 */
using EnlaceComercialPro.Modulos.Plataforma.Servicios;

namespace EnlaceComercialPro.Modulos.Personal.Servicios;

public static class RolesLocales
{
    public const string Admin = RolController.RolAdmin;
    public const string Nomina = "Nomina";
    public const string Propietario = "Propietario";
}
