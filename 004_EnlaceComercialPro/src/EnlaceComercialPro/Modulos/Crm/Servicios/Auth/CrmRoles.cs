namespace EnlaceComercialPro.Modulos.Crm.Servicios.Auth;

/// <summary>Role names the CRM policies and owner filters check (written from their callers).</summary>
public static class CrmRoles
{
    public const string Admin = "Admin";
    public const string Manager = "Manager";
    public const string Desarrollador = "Desarrollador";
    public const string CrmAdmin = "CrmAdmin";
    public const string Gerente = "Gerente";
    public const string GerenteComercial = "GerenteComercial";
}
