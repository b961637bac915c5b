namespace EnlaceComercialPro.Modulos.Crm.Servicios.Auth;

/// <summary>HttpContext.Items keys the CRM reads.</summary>
public static class CrmRequestItems
{
    public const string EmpresaActivaKey = "CrmEmpresaActiva";
}
