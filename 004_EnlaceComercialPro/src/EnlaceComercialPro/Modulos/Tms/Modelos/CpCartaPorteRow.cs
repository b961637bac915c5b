/*
 * A row of dbo.CP_CARTAPORTE as CartaPorteController.XmlComplemento reads it (SELECT *): the
 * columns the source's own SQL names. Written from its callers.
 */
namespace EnlaceComercialPro.Modulos.Tms.Modelos;

public sealed class CpCartaPorteRow
{
    public long CP_CARTAPORTE_ID { get; set; }
    public long? DOCUMENTOORIGENID { get; set; }
    public string? FOLIOFISCAL { get; set; }
}
