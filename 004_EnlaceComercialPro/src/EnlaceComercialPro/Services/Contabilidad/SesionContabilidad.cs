/*
 * Who stands outside the accounting module's per-company assignment (ContabAcceso.EsAdmin): the
 * Developer and Creador roles, which see and switch between every accounting company. Written
 * from its caller.
 */
using System.Security.Claims;

namespace EnlaceComercialPro.Services.Contabilidad;

public static class SesionContabilidad
{
    public static bool EstaEnContabilidad(ClaimsPrincipal? u)
        => u?.Identity?.IsAuthenticated == true && (u.IsInRole("Developer") || u.IsInRole("Creador"));
}
