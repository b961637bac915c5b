namespace EnlaceComercialPro.Services.Security;

/// <summary>
/// Hardcoded, enum-keyed ownership map — no SQL resource-name argument ever crosses the wire,
/// so this layer cannot be used to construct a SQL injection.
/// </summary>
public static class ResourceRegistry
{
    /// <summary>Owner-SQL + scope per resource type.</summary>
    public static readonly IReadOnlyDictionary<ResourceType, OwnershipDef> Map = new Dictionary<ResourceType, OwnershipDef>
    {
        // business.Factura.ClienteID
        [ResourceType.Factura] = new("SELECT ClienteID FROM business.Factura WHERE FacturaID = @Id", OwnershipScope.Cliente),

        // newapp.Payment.ClientID
        [ResourceType.Pago] = new("SELECT ClientID FROM newapp.Payment WHERE PaymentID = @Id", OwnershipScope.Cliente),
    };
}
