/*
 * The company a request works on, as NominaLiga asks for it: the tenant the pipeline resolved for
 * the request (TenantHttpContextExtensions.GetEmpresaId). Written from its caller.
 */
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Http;

namespace EnlaceComercialPro.Shield;

public static class Conexiones
{
    public static string? EmpresaDe(HttpContext http) => http.GetEmpresaId();
}
