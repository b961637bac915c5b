/*
 * Light projections for panel lists: customers with id, name and code, drivers with phone, units
 * with plate, and an issued CFDI's net amount, folio prefix and number, and entity id.
 */
namespace EnlaceComercialPro.Modulos.Tms.Modelos;

public sealed class TmsClienteLite
{
    public long BusinessEntityID { get; set; }
    public string? Nombre { get; set; }
    public string? Codigo { get; set; }
}

public sealed partial class TmsOperadorTel
{
    public int Id { get; set; }
    public string? Nombre { get; set; }
    public string? Telefono { get; set; }
}

public sealed class TmsUnidadPlaca
{
    public int Id { get; set; }
    public string? PlacaVM { get; set; }
}

public sealed class TmsCfdiEmitido
{
    public decimal Neto { get; set; }
    public string? FolioPrefix { get; set; }
    public string? Folio { get; set; }
    public long BusinessEntityId { get; set; }
}
