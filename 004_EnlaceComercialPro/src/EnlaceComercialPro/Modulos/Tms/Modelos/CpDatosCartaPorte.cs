/*
 * Data of a Carta Porte built from its source document (CpDatosService) and overridden by the
 * request body in CartaPorteController.Generar before CpRepositorio saves it. Written from its
 * callers.
 */
namespace EnlaceComercialPro.Modulos.Tms.Modelos;

public sealed class CpDatosCartaPorte
{
    public long DocumentoId { get; set; }
    public long ClienteBeid { get; set; }
    public string? Folio { get; set; }
    public double PesoBrutoTotal { get; set; }
    public string? CodigoTransporte { get; set; }
    public string? NumeroGuiaIdentificacion { get; set; }
    public string? NombreIdentificacion { get; set; }
    public bool Facturar { get; set; }
    public string? NotasFactura { get; set; }
    public string? Poblacion { get; set; }
    public List<CpDocOrigenEntry>? DocumentoOrigen { get; set; }
    /// <summary>Domicilios de origen y destino; CpSatCatalogosService completa sus claves SAT.</summary>
    public List<CpDomRow> Domicilios { get; set; } = new();
}

public sealed class CpDocOrigenEntry
{
    public int Orden { get; set; }
    public long DocumentoId { get; set; }
    public string? Documento { get; set; }
}
