/*
 * CodigoPostalValido is the name the dispatcher Despacho.ReglaTexto (selector 17) gives the controller's one yes/no rule
 * on a single string: it forwards to EsCodigoPostal.
 */
namespace EnlaceComercialPro.Modulos.Tms.Controllers;

public partial class CartaPorteController
{
    internal static bool CodigoPostalValido(string? c) => EsCodigoPostal(c);
}
