/*
 * Piece of nsg written from its callers (ClasificadorOpinionFiscal), found in no nsg file: the date
 * read from a text, with the selectors of Intermediarios.ExtraerFecha (1 the issue date of a tax
 * opinion, any other the birth date of a CURP).
 */
internal static partial class nsg
{
    internal static System.DateTime? djrj(string texto, int selector) => selector switch
    {
        1 => EnlaceComercialPro.Modulos.Contabilidad.Servicios.ClasificadorOpinionFiscal.ExtraerFechaEmision(texto),
        _ => SynoBex.Modulos.Personal.Servicios.CurpReglas.FechaNacimiento(texto),
    };
}
