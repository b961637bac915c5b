/*
 * fnn.aoqa, written from its callers (CuentaServicio): the password rules of
 * PasswordHashingService (src/), with the first rule broken as the reason.
 */
internal static class fnn
{
    internal static bool aoqa(string password, out string motivo) => PasswordHashingService.ValidatePassword(password, out motivo);
}
