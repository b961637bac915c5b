/*
 * Members of IdseEmisionService that the dispatcher Despacho.DispatchString (selector 181) and
 * Intermediarios name, written from those calls. The IDSE portal's HTML, the layout of an IDSE
 * file and the e.firma connection rule are not in the source, so they are compile-only: empty text,
 * and an empty reading of a file.
 */
namespace EnlaceComercialPro.Modulos.Personal.Servicios;

public static partial class IdseEmisionService
{
    public static string LimpiarHtmlIdse(string a) => "";

    public static (string, DateTime?, int[], int?, int?) InterpretarArchivo(string texto) => ("", null, [], null, null);

    public static string ConexionFiel(string a) => "";
}
