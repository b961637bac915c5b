/*
 * Piece of nsg written from its callers (HelpDeskController's summary mail, Asistencia), found in no nsg
 * file: a check on the signed-in user whose rule is not in the source, so it answers the empty value.
 */
internal static partial class nsg
{
    internal static bool dhzb(System.Security.Claims.ClaimsPrincipal a, int b) => false;
}
