/*
 * The active-company cookie's name and lifetime as the module SystemController reads them from
 * AccessController. Written from that caller; no controller of this name is in the source. The
 * cookie is the one EmpresaCookieMiddleware reads back into the request's tenant, with the same
 * eight hours it gives the cookie when it rewrites it.
 */
namespace EnlaceComercialPro.Services;

public static class AccessController
{
    public const string NOMBRE_COOKIE_EMPRESA = EnlaceComercialPro.Middleware.EmpresaCookieMiddleware.COOKIE_NAME;
    public const int HORAS_COOKIE_EMPRESA = 8;
}
