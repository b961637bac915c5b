/*
 * Piece of Despacho written from its callers (HelpDeskController's summary mail, Asistencia), found in no Despacho
 * file: a check on the signed-in user whose rule is not in the source, so it answers the empty value.
 */
internal static partial class Despacho
{
    internal static bool ReglaDeUsuario(System.Security.Claims.ClaimsPrincipal a, int b) => false;
}
