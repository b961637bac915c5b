/*
 * Pairs an HTTP status with a body. Json builds a 200 flagged as JSON, while Error builds an
 * anonymous success/message object with ComoJson left false.
 */
namespace EnlaceComercialPro.Modulos.Facturacion.Modelos;

/// <summary>
/// Resultado HTTP neutral de un endpoint de autofactura: status y cuerpo de la respuesta. El
/// <i>cuerpo</i> es JSON cuando <see cref="ComoJson"/> es true, o un objeto <c>{ success, message }</c>
/// en los errores.
/// </summary>
public sealed record ResultadoAutofactura(int Estado, object Cuerpo, bool ComoJson = false)
{
    public static ResultadoAutofactura Json(object cuerpo) => new(200, cuerpo, ComoJson: true);
    public static ResultadoAutofactura Error(int estado, string mensaje) => new(estado, new { success = false, message = mensaje });
}
