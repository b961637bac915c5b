/*
 * Compile-only stand-in for the constants of the volume-tier preview (ProductosSDKController.EscalasVolumen.cs).
 * Their values are not in the source: each member answers the empty value of its type, so the
 * preview refuses any non-empty tier list here.
 */
namespace EnlaceComercialPro.Modulos.Inventarios.Servicios;

public static class ProductosSdkConstantes
{
    public const int MaximoEscalasPorProducto = 0;
    public const string AccionEscalasPreview = "";
    public const string CampoEscalasPrecios = "";
}
