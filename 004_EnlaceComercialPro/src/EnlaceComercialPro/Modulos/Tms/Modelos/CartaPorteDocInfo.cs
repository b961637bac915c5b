/*
 * Shapes a trip's documents for the waybill listing, with a display folio and a status text
 * derived from the stored fields.
 */
namespace EnlaceComercialPro.Modulos.Tms.Modelos;

/// <summary>Un documento del viaje activo, para la muestra de cartas porte.</summary>
public sealed class CartaPorteDocInfo
{
    public long DocumentId { get; set; }
    public string? FolioPrefix { get; set; }
    public string? Folio { get; set; }
    public string? Uuid { get; set; }
    public bool Cancelado { get; set; }
    public decimal Neto { get; set; }
    public long BusinessEntityId { get; set; }
    public bool TieneCartaPorte { get; set; }

    /// <summary>El Folio ya incluye el prefijo (legado): mostrarlo tal cual.</summary>
    public string FolioTexto => (FolioPrefix ?? "") is var p && p.Length > 0 && (Folio ?? "").StartsWith(p, StringComparison.OrdinalIgnoreCase) ? (Folio ?? "") : (p + (Folio ?? ""));

    /// <summary>
    /// Checks in a fixed order: cancellation wins, then a blank Uuid, then TieneCartaPorte; so a
    /// cancelled document shows the first text even when it has a Uuid.
    /// </summary>
    public string Estado => Cancelado ? nsj.dltz(3590) : string.IsNullOrWhiteSpace(Uuid) ? nsj.dltz(14006) : TieneCartaPorte ? nsj.dltz(14005) : nsj.dltz(14004);
}
