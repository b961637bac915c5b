/*
 * Written from its caller OAuthCorreoServicio: saves a mailbox's encrypted OAuth refresh token.
 * Proveedor 3 is Microsoft (ECP_EmailAccounts), 2 is Google (SmtpEmailAccounts); the statements
 * are those of the older Controllers/OAuthController.
 */
using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Plataforma;

public static class Dao
{
    public static class Usuarios
    {
        public const int ProveedorGoogle = 2;
        public const int ProveedorMicrosoft = 3;

        /// <summary>
        /// Picks the table by provider, adds any missing OAuth columns, then updates the row whose
        /// EmailAddress matches or inserts a new one. For example, proveedor 3 writes to
        /// ECP_EmailAccounts and proveedor 2 writes to dbo.SmtpEmailAccounts.
        /// </summary>
        public static async Task guardarTokenOAuth(SqlConnection cn, string email, string tokenCifrado, int proveedor)
        {
            if (proveedor == ProveedorMicrosoft)
            {
                // Runs on every call and is idempotent. The ELSE belongs only to the second IF, so
                // an existing OAuthRefreshToken column is re-declared as varchar(MAX) NULL each
                // time, while OAuthProvider is only added when absent.
                await cn.ExecuteAsync(@"
                IF NOT EXISTS(SELECT 1 FROM sys.columns WHERE Name = N'OAuthProvider' AND Object_ID = Object_ID(N'dbo.ECP_EmailAccounts'))
                    ALTER TABLE ECP_EmailAccounts ADD OAuthProvider varchar(50) NULL;
                IF NOT EXISTS(SELECT 1 FROM sys.columns WHERE Name = N'OAuthRefreshToken' AND Object_ID = Object_ID(N'dbo.ECP_EmailAccounts'))
                    ALTER TABLE ECP_EmailAccounts ADD OAuthRefreshToken varchar(MAX) NULL;
                ELSE
                    ALTER TABLE ECP_EmailAccounts ALTER COLUMN OAuthRefreshToken varchar(MAX) NULL;");
                // A count above zero means an account with this address exists and is updated in
                // place. Zero leads to the INSERT branch.
                var existe = await cn.ExecuteScalarAsync<int>("SELECT COUNT(1) FROM ECP_EmailAccounts WHERE EmailAddress = @email", new { email });
                // The update also overwrites the account's IMAP and SMTP host, port and SSL
                // settings with the Office 365 values and sets IsActive back to 1.
                if (existe > 0)
                    await cn.ExecuteAsync(@"
                    UPDATE ECP_EmailAccounts 
                    SET OAuthProvider = 'Microsoft', 
                        OAuthRefreshToken = @rt,
                        ImapServer = 'outlook.office365.com',
                        ImapPort = 993,
                        ImapUseSsl = 1,
                        SmtpServer = 'smtp.office365.com',
                        SmtpPort = 587,
                        SmtpUseSsl = 1,
                        IsActive = 1
                    WHERE EmailAddress = @email", new { rt = tokenCifrado, email });
                else
                    await cn.ExecuteAsync(@"
                    INSERT INTO ECP_EmailAccounts 
                    (EmailAddress, DisplayName, ImapServer, ImapPort, ImapUseSsl, SmtpServer, SmtpPort, SmtpUseSsl, EncryptedPassword, OAuthProvider, OAuthRefreshToken, IsActive)
                    VALUES 
                    (@email, @email, 'outlook.office365.com', 993, 1, 'smtp.office365.com', 587, 1, '', 'Microsoft', @rt, 1)", new { email, rt = tokenCifrado });
                // Ends the Microsoft path here so it never reaches the provider check or the
                // Google statements below.
                return;
            }
            // Any provider other than 2 or 3 throws before anything is written to the Google
            // table. For example, proveedor 1 raises ArgumentOutOfRangeException.
            if (proveedor != ProveedorGoogle) throw new ArgumentOutOfRangeException(nameof(proveedor));
            // Columns are added only when dbo.SmtpEmailAccounts exists. Unlike the Microsoft
            // table, an existing OAuthRefreshToken column is left as it is.
            await cn.ExecuteAsync(@"
                IF OBJECT_ID('dbo.SmtpEmailAccounts','U') IS NOT NULL
                BEGIN
                    IF NOT EXISTS (SELECT 1 FROM sys.columns WHERE Name=N'OAuthProvider' AND Object_ID=Object_ID(N'dbo.SmtpEmailAccounts'))
                        ALTER TABLE dbo.SmtpEmailAccounts ADD OAuthProvider NVARCHAR(50) NULL;
                    IF NOT EXISTS (SELECT 1 FROM sys.columns WHERE Name=N'OAuthRefreshToken' AND Object_ID=Object_ID(N'dbo.SmtpEmailAccounts'))
                        ALTER TABLE dbo.SmtpEmailAccounts ADD OAuthRefreshToken NVARCHAR(MAX) NULL;
                END");
            // Same update-or-insert choice as the Microsoft path, keyed on EmailAddress in the
            // Google table.
            var existeG = await cn.ExecuteScalarAsync<int>("SELECT COUNT(1) FROM dbo.SmtpEmailAccounts WHERE EmailAddress = @email", new { email });
            // Besides the token, the update resets the Gmail hosts and ports, the single UseSSL
            // flag and IsActive, and stamps UpdatedAt with the UTC time. The insert below leaves
            // EncryptedPassword as ''.
            if (existeG > 0)
                await cn.ExecuteAsync(@"
                    UPDATE dbo.SmtpEmailAccounts SET
                        OAuthProvider = 'Google',
                        OAuthRefreshToken = @rt,
                        ImapServer = 'imap.gmail.com',
                        ImapPort = 993,
                        SmtpServer = 'smtp.gmail.com',
                        SmtpPort = 587,
                        UseSSL = 1,
                        IsActive = 1,
                        UpdatedAt = SYSUTCDATETIME()
                    WHERE EmailAddress = @email", new { rt = tokenCifrado, email });
            else
                await cn.ExecuteAsync(@"
                    INSERT INTO dbo.SmtpEmailAccounts
                        (EmailAddress, DisplayName, ImapServer, ImapPort, SmtpServer, SmtpPort, EncryptedPassword, UseSSL, IsActive, OAuthProvider, OAuthRefreshToken)
                    VALUES
                        (@email, @email, 'imap.gmail.com', 993, 'smtp.gmail.com', 587, '', 1, 1, 'Google', @rt)", new { email, rt = tokenCifrado });
        }
    }
}
