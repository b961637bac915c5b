/*
 * Name of the cookie that holds the company issuing the request (the active company), as
 * PortalProveedorController reads it: the cookie EmpresaCookieMiddleware keeps. Written from its
 * caller; no controller of this name is in the source.
 */
namespace EnlaceComercialPro.Services;

public static class CuentasBancariasController
{
    public const string CookieEmisora = EnlaceComercialPro.Middleware.EmpresaCookieMiddleware.COOKIE_NAME;
}
