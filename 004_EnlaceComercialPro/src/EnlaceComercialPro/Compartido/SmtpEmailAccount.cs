/*
 * One row of the SmtpEmailAccounts table as SmtpEmailService reads it (Dapper maps columns by
 * name). Written from its callers: only the columns they use.
 */
namespace EnlaceComercialPro.Models;

public class SmtpEmailAccount
{
    public int AccountId { get; set; }
    public int? UsuarioId { get; set; }
    public bool IsActive { get; set; }
    public string EmailAddress { get; set; } = "";
    public string? DisplayName { get; set; }
    public string? EncryptedPassword { get; set; }
    public string SmtpServer { get; set; } = "";
    public int SmtpPort { get; set; }
    public bool SmtpUseSsl { get; set; }
    public string? ImapServer { get; set; }
    public int ImapPort { get; set; }
    public bool ImapUseSsl { get; set; }
    public string? OAuthProvider { get; set; }
    public string? OAuthRefreshToken { get; set; }
}
