/*
 * ReglasContrasena.EsValida, written from its callers (CuentaServicio): the password rules of
 * PasswordHashingService (src/), with the first rule broken as the reason.
 */
internal static class ReglasContrasena
{
    internal static bool EsValida(string password, out string motivo) => PasswordHashingService.ValidatePassword(password, out motivo);

    // Despacho.DispatchString selector 9: nothing shows what aoqb makes of the text; compile-only, it answers "".
    internal static string aoqb(string a) => "";
}
