/*
 * Member of Despacho missing from every Despacho file, written from its callers (ProductosSDKController.PrecioGeneral.cs):
 * logs an exception an action caught, with its area and action, through RegistroErrores.
 */
internal static partial class Despacho
{
    internal static void RegistrarErrorAccion(Microsoft.AspNetCore.Http.HttpContext a, System.Exception b, string c, string d, int e)
        => EnlaceComercialPro.RegistroErrores.RegistrarError(a, b, c, d);
}
