namespace EnlaceComercialPro.Modulos.Crm.Servicios.Auth;

/// <summary>HttpContext.Items keys the CRM reads: the active company is the tenant EmpresaCookieMiddleware leaves in the request.</summary>
public static class CrmRequestItems
{
    public const string EmpresaActivaKey = EnlaceComercialPro.Middleware.EmpresaCookieMiddleware.CONTEXT_KEY;
}
