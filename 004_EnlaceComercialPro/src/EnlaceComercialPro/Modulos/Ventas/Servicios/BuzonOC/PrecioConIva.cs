/*
 * The setting the PO inbox's invoicing reads as EnlaceSuite.Shared.Domain.Enums.BuzonOC.PrecioConIva,
 * in the namespace its caller names: the PO's unit prices come before VAT (the AI prompt reads
 * subtotal, iva and total apart), so false.
 */
namespace EnlaceSuite.Shared.Domain.Enums;

public static class BuzonOC
{
    public const bool PrecioConIva = false;
}
