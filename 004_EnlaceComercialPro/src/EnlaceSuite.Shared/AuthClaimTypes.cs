namespace EnlaceSuite.Shared;

/// <summary>Tipos de claim de la suite que lee el contexto de empresa.</summary>
public static class AuthClaimTypes
{
    public const string TenantId = "tenant_id";
    public const string AllowedEmpresaIds = "allowed_empresa_ids";
}
