/*
 * BridgePoolRegistry.SinComercialValido, written from its caller (FiscalContable.SinComercial): a
 * named company that has no commercial bridge in the pool is a tenant without the commercial
 * system (advisory only).
 */
namespace EnlaceComercialPro.Services;

public static class BridgePoolRegistrySinComercial
{
    public static bool SinComercialValido(this BridgePoolRegistry registro, string? empresaId)
        => !string.IsNullOrWhiteSpace(empresaId) && !registro.Contains(empresaId);
}
