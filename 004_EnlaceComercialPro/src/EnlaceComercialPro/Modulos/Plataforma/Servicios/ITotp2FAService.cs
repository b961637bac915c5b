/*
 * TOTP two-factor contract: setup returns a Base32 secret, OTP URL and backup codes, a code
 * confirms it, and codes or backup codes validate later; an unconfirmed setup can be re-read, or
 * null.
 */
namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public interface ITotp2FAService
{
    Task<(string secretoBase32, string otpUrl, string[] backupCodes)> IniciarSetupAsync(string usuario, string emisor = "EnlaceComercialPro");
    Task<bool> ConfirmarSetupAsync(string usuario, string codigo);
    Task<bool> ValidarCodigoAsync(string usuario, string codigo);
    Task<bool> ValidarBackupAsync(string usuario, string codigoBackup);
    Task DesactivarAsync(string usuario);
    Task<bool> EstaHabilitadoAsync(string usuario);
    Task<(string secretoBase32, string otpUrl)?> ObtenerSetupPendienteAsync(string usuario, string emisor = "EnlaceComercialPro");
}
