/*
 * PersonalPoliza.TienePoliza, called by SincBritevexController for users outside the named roles.
 * The rule of that policy is not in the source: this stand-in refuses, so only RolesLocales'
 * roles administer the sync.
 */
using System.Security.Claims;

namespace EnlaceComercialPro.Modulos.Personal.Servicios;

public static class PersonalPoliza
{
    public static bool TienePoliza(ClaimsPrincipal usuario) => false;
}
