/*
 * A supplier reply: status code, untyped body and optional JSON text.
 */
namespace EnlaceComercialPro.Modulos.Compras.Modelos
{
    public sealed record RespuestaProveedorSdk(
        int Estado,
        object? Cuerpo,
        string? Json = null);
}
