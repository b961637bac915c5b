/*
 * Compile-only stand-in for the code's table of user messages looked up by key
 * (Transversal.Mensajes.MensajeTransversal._g("MOVIMIENTOSIMSS-G3-B01") and the like), written from its
 * caller MovimientosImssController.Guardar.cs. The texts behind the keys are not in the source: every key
 * answers "", so those responses carry an empty message here.
 */
namespace Transversal.Mensajes;

internal static class MensajeTransversal
{
    internal static string _g(string clave) => "";
}
