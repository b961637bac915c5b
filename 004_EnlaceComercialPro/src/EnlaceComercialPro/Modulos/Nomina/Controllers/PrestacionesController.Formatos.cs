/*
 * The hidden-name members the dispatchers Despacho.DispatchString (selector 208) and Despacho.TextoDeFechaNula (selector
 * 1) name on PrestacionesController, written from those calls: each is the controller's only
 * helper of its shape, Trunc (text) and FechaIso (nullable date).
 */
namespace EnlaceComercialPro.Modulos.Nomina.Controllers;

public partial class PrestacionesController
{
    internal static string TruncarTexto(string? s) => Trunc(s);

    internal static string FormatoFechaIso(DateTime? d) => FechaIso(d);
}
