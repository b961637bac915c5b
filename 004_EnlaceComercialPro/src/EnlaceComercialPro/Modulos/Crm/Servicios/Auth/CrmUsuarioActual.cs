// Written from its callers (ActividadesController): User.Crm().EsAdministrador() tells whether the
// signed-in user sees every CRM record, which CrmIdentityExtensions.EsGerenteCrm decides.
using System.Security.Claims;
using EnlaceComercialPro.Modulos.Crm.Servicios.Auth;

namespace EnlaceComercialPro.Modulos.Crm;

public readonly struct CrmUsuarioActual
{
    private readonly ClaimsPrincipal _u;
    public CrmUsuarioActual(ClaimsPrincipal u) { _u = u; }
    public bool EsAdministrador() => _u.EsGerenteCrm();
}

public static class CrmUsuarioActualExtensions
{
    public static CrmUsuarioActual Crm(this ClaimsPrincipal u) => new(u);
}
