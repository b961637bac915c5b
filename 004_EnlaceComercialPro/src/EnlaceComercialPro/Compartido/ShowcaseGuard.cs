/*
 * The company a request works on. Written from its caller (FiscalContable.SinComercial): the id
 * comes from the request's ICompanyContext, empty when there is none.
 */
namespace EnlaceComercialPro.Services;

public static class ShowcaseGuard
{
    public static string IdEmpresaActual(HttpContext hc)
        => (hc.RequestServices.GetService(typeof(ICompanyContext)) as ICompanyContext)?.EmpresaActual ?? "";
}
