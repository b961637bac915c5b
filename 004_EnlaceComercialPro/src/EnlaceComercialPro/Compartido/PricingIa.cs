/*
 * The price lookup EmbeddingService calls: the price table of IaModelos.Tarifa under the name the
 * caller uses.
 */
namespace EnlaceComercialPro.Services;

public static class PricingIa
{
    public static (double, double)? Buscar(string proveedor, string? modelo) => IaModelos.Tarifa(proveedor, modelo);
}
