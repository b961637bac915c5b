/*
 * Stamping level of a customer (CartaPorteController.Generar): level 1 issues with the Carta Porte
 * complement; Acuse and Borrador do not. Written from its caller; the codes of the two blocking
 * levels are not in the source (2 and 3 here).
 */
namespace EnlaceComercialPro.Modulos.Tms.Modelos;

public enum NivelTimbrado
{
    ConFactura = 1,
    Acuse = 2,
    Borrador = 3,
}

public static class NivelTimbradoExt
{
    /// <summary>Nivel del código guardado; un código desconocido es el nivel 1.</summary>
    public static NivelTimbrado FromCode(int code)
        => Enum.IsDefined(typeof(NivelTimbrado), code) ? (NivelTimbrado)code : NivelTimbrado.ConFactura;
}
