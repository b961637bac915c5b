/*
 * Piece of Despacho written from its callers (ClasificadorOpinionFiscal), found in no Despacho file: the date
 * read from a text, with the selectors of Intermediarios.ExtraerFecha (1 the issue date of a tax
 * opinion, any other the birth date of a CURP).
 */
internal static partial class Despacho
{
    internal static System.DateTime? FechaDeTexto(string texto, int selector) => selector switch
    {
        1 => EnlaceComercialPro.Modulos.Contabilidad.Servicios.ClasificadorOpinionFiscal.ExtraerFechaEmision(texto),
        _ => SynoBex.Modulos.Personal.Servicios.CurpReglas.FechaNacimiento(texto),
    };
}
