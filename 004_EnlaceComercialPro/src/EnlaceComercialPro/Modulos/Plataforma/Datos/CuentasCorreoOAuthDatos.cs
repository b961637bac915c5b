/*
 * Stores connected OAuth mail accounts in dbo.CuentasCorreo on a connection the caller supplies.
 * The two column methods run guarded DDL, where each ALTER runs only if COL_LENGTH reports the
 * column missing, so repeating them changes nothing. They also add DNAU_USUARIO_HISTORIA to
 * dbo.OAUTH and to the provider's own table. The save methods write AUTENTICACION, SMTP_USUARIO
 * and IMAP_USUARIO, which the DDL adds when missing, so on a database without those columns the
 * DDL must run first or the save fails. Each save calls ExisteAsync and then runs a separate
 * UPDATE or INSERT.
 */
using System.Threading.Tasks;
using Dapper;
using Microsoft.Data.SqlClient;
namespace EnlaceComercialPro.Modulos.Plataforma.Datos;

/// <summary>
/// Acceso a <c>dbo.CuentasCorreo</c> para los tokens OAuth (Google y Microsoft) y el bootstrap de
/// sus columnas. El DDL (<c>IF COL_LENGTH(...) IS NULL ALTER ADD ...</c>) se ejecuta tal cual.
/// </summary>
public static class CuentasCorreoOAuthDatos
{
    /// <summary>
    /// El DDL del costado Microsoft de <c>dbo.CuentasCorreo</c>: añade las columnas que aún no
    /// existan. Si ya existen todas, no hace nada.
    /// </summary>
    public static Task AsegurarColumnasMicrosoftAsync(SqlConnection db) => db.ExecuteAsync("""
        IF COL_LENGTH('OAUTH','DNAU_USUARIO_HISTORIA') IS NULL
            ALTER TABLE dbo.OAUTH ADD DNAU_USUARIO_HISTORIA UNIQUEIDENTIFIER NULL;

        IF COL_LENGTH('MICROSOFT','DNAU_USUARIO_HISTORIA') IS NULL
            ALTER TABLE dbo.MICROSOFT ADD DNAU_USUARIO_HISTORIA UNIQUEIDENTIFIER NULL;

        IF COL_LENGTH('CuentasCorreo','AUTENTICACION') IS NULL
            ALTER TABLE dbo.CuentasCorreo ADD AUTENTICACION VARCHAR(20) NULL;
        IF COL_LENGTH('CuentasCorreo','SMTP_USUARIO') IS NULL
            ALTER TABLE dbo.CuentasCorreo ADD SMTP_USUARIO VARCHAR(300) NULL;
        IF COL_LENGTH('CuentasCorreo','SMTP_OAUTH_REFRESH_ENC') IS NULL
            ALTER TABLE dbo.CuentasCorreo ADD SMTP_OAUTH_REFRESH_ENC VARCHAR(4000) NULL;
        IF COL_LENGTH('CuentasCorreo','IMAP_SERVIDOR') IS NULL
            ALTER TABLE dbo.CuentasCorreo ADD IMAP_SERVIDOR VARCHAR(255) NULL;
        IF COL_LENGTH('CuentasCorreo','IMAP_PUERTO') IS NULL
            ALTER TABLE dbo.CuentasCorreo ADD IMAP_PUERTO INT NULL;
        IF COL_LENGTH('CuentasCorreo','IMAP_USUARIO') IS NULL
            ALTER TABLE dbo.CuentasCorreo ADD IMAP_USUARIO VARCHAR(300) NULL;
        IF COL_LENGTH('CuentasCorreo','IMAP_OAUTH_REFRESH_ENC') IS NULL
            ALTER TABLE dbo.CuentasCorreo ADD IMAP_OAUTH_REFRESH_ENC VARCHAR(4000) NULL;
        IF COL_LENGTH('CuentasCorreo','IMAP_CARPETA_ENTRANTES') IS NULL
            ALTER TABLE dbo.CuentasCorreo ADD IMAP_CARPETA_ENTRANTES VARCHAR(255) NULL;
        IF COL_LENGTH('CuentasCorreo','IMAP_CARPETA_ENVIADOS') IS NULL
            ALTER TABLE dbo.CuentasCorreo ADD IMAP_CARPETA_ENVIADOS VARCHAR(255) NULL;
        IF COL_LENGTH('CuentasCorreo','IMAP_CARPETA_ELIMINADOS') IS NULL
            ALTER TABLE dbo.CuentasCorreo ADD IMAP_CARPETA_ELIMINADOS VARCHAR(255) NULL;
        IF COL_LENGTH('CuentasCorreo','IMAP_CARPETA_BORRADORES') IS NULL
            ALTER TABLE dbo.CuentasCorreo ADD IMAP_CARPETA_BORRADORES VARCHAR(255) NULL;
        """);

    /// <summary>
    /// El DDL del costado Google de <c>dbo.CuentasCorreo</c>, espejo del de Microsoft.
    /// </summary>
    public static Task AsegurarColumnasGoogleAsync(SqlConnection db) => db.ExecuteAsync("""
        IF COL_LENGTH('OAUTH','DNAU_USUARIO_HISTORIA') IS NULL
            ALTER TABLE dbo.OAUTH ADD DNAU_USUARIO_HISTORIA UNIQUEIDENTIFIER NULL;

        IF COL_LENGTH('GOOGLE','DNAU_USUARIO_HISTORIA') IS NULL
            ALTER TABLE dbo.GOOGLE ADD DNAU_USUARIO_HISTORIA UNIQUEIDENTIFIER NULL;

        IF COL_LENGTH('CuentasCorreo','AUTENTICACION') IS NULL
            ALTER TABLE dbo.CuentasCorreo ADD AUTENTICACION VARCHAR(20) NULL;
        IF COL_LENGTH('CuentasCorreo','SMTP_USUARIO') IS NULL
            ALTER TABLE dbo.CuentasCorreo ADD SMTP_USUARIO VARCHAR(300) NULL;
        IF COL_LENGTH('CuentasCorreo','SMTP_OAUTH_REFRESH_ENC') IS NULL
            ALTER TABLE dbo.CuentasCorreo ADD SMTP_OAUTH_REFRESH_ENC VARCHAR(4000) NULL;
        IF COL_LENGTH('CuentasCorreo','IMAP_SERVIDOR') IS NULL
            ALTER TABLE dbo.CuentasCorreo ADD IMAP_SERVIDOR VARCHAR(255) NULL;
        IF COL_LENGTH('CuentasCorreo','IMAP_PUERTO') IS NULL
            ALTER TABLE dbo.CuentasCorreo ADD IMAP_PUERTO INT NULL;
        IF COL_LENGTH('CuentasCorreo','IMAP_USUARIO') IS NULL
            ALTER TABLE dbo.CuentasCorreo ADD IMAP_USUARIO VARCHAR(300) NULL;
        IF COL_LENGTH('CuentasCorreo','IMAP_OAUTH_REFRESH_ENC') IS NULL
            ALTER TABLE dbo.CuentasCorreo ADD IMAP_OAUTH_REFRESH_ENC VARCHAR(4000) NULL;
        IF COL_LENGTH('CuentasCorreo','IMAP_CARPETA_ENTRANTES') IS NULL
            ALTER TABLE dbo.CuentasCorreo ADD IMAP_CARPETA_ENTRANTES VARCHAR(255) NULL;
        IF COL_LENGTH('CuentasCorreo','IMAP_CARPETA_ENVIADOS') IS NULL
            ALTER TABLE dbo.CuentasCorreo ADD IMAP_CARPETA_ENVIADOS VARCHAR(255) NULL;
        IF COL_LENGTH('CuentasCorreo','IMAP_CARPETA_ELIMINADOS') IS NULL
            ALTER TABLE dbo.CuentasCorreo ADD IMAP_CARPETA_ELIMINADOS VARCHAR(255) NULL;
        IF COL_LENGTH('CuentasCorreo','IMAP_CARPETA_BORRADORES') IS NULL
            ALTER TABLE dbo.CuentasCorreo ADD IMAP_CARPETA_BORRADORES VARCHAR(255) NULL;
        """);

    /// <summary> <c>true</c> si ya hay una cuenta de correo configurada con ese correo. Usa el
    /// parámetro <c>@email</c>. </summary>
    public static async Task<bool> ExisteAsync(SqlConnection db, string email)
    {
        // Counts rows where the address matches either E_MAIL or OAUTH_EMAIL. Rows whose E_MAIL is
        // 'Empresa' never count, even if their OAUTH_EMAIL matches. Rows with a NULL E_MAIL never
        // count either, because NULL <> 'Empresa' is not true in SQL. This filter matches the
        // UPDATE filters in both save methods, so the count predicts which rows those UPDATEs will
        // touch.
        int n = await db.ExecuteScalarAsync<int>("""
            SELECT COUNT(1) FROM dbo.CuentasCorreo
            WHERE (E_MAIL = @email OR OAUTH_EMAIL = @email) AND E_MAIL <> 'Empresa';
            """, new { email });
        // Any count above zero means the account exists. For example, one row matching by E_MAIL
        // and another by OAUTH_EMAIL gives 2, which still returns true.
        return n > 0;
    }

    /// <summary> Persiste el refresh token OAuth de Microsoft ya cifrado y marca la cuenta como
    /// conectada: UPDATE si la cuenta ya existe, INSERT si no. Usa el parámetro <c>@rt</c>. </summary>
    public static async Task GuardarMicrosoftAsync(SqlConnection db, string email, string refreshCifrado)
    {
        // The UPDATE changes every row the filter matches, so in the two-row example both rows are
        // rewritten. It clears OAUTH_NECESITA_RECONEXION, sets the state to 'conectado' and
        // AUTENTICACION to 0, and points SMTP_USUARIO and IMAP_USUARIO at the address. The INSERT
        // writes the same OAuth values plus NULL DNAU_USUARIO_HISTORIA, USUARIO 1, an empty
        // SECRETO and the address as EMAIL_MARCA_PRINCIPAL. refreshCifrado is stored exactly as
        // passed; this method does no encryption.
        if (await ExisteAsync(db, email))
            await db.ExecuteAsync("""
                UPDATE dbo.CuentasCorreo
                SET OAUTH_PROVEEDOR='microsoft', OAUTH_EMAIL=@email,
                    OAUTH_REFRESH_ENC=@rt, OAUTH_NECESITA_RECONEXION=0,
                    OAUTH_ESTADO='conectado', AUTENTICACION=0, SMTP_USUARIO=@email,
                    IMAP_USUARIO=@email
                WHERE (E_MAIL = @email OR OAUTH_EMAIL = @email) AND E_MAIL <> 'Empresa'
                """, new { rt = refreshCifrado, email });
        else
            await db.ExecuteAsync("""
                INSERT INTO dbo.CuentasCorreo
                    (DNAU_USUARIO_HISTORIA, E_MAIL, USUARIO, SECRETO, EMAIL_MARCA_PRINCIPAL,
                     OAUTH_PROVEEDOR, OAUTH_EMAIL, OAUTH_REFRESH_ENC, OAUTH_NECESITA_RECONEXION, OAUTH_ESTADO,
                     AUTENTICACION, SMTP_USUARIO, IMAP_USUARIO)
                VALUES (NULL, @email, 1, '', @email,
                        'microsoft', @email, @rt, 0, 'conectado',
                        0, @email, @email)
                """, new { email, rt = refreshCifrado });
    }

    /// <summary> El análogo de Google — misma estructura: UPDATE si la cuenta ya existe, INSERT
    /// si no. </summary>
    public static async Task GuardarGoogleAsync(SqlConnection db, string email, string refreshCifrado)
    {
        // The UPDATE and INSERT differ from the Microsoft save in several ways. The UPDATE sets
        // AUTENTICACION to 1. It leaves SMTP_USUARIO and IMAP_USUARIO as they were, so an existing
        // row keeps its earlier values, while a newly inserted row gets the address in both. The
        // INSERT stores an empty USUARIO instead of 1.
        if (await ExisteAsync(db, email))
            await db.ExecuteAsync("""
                UPDATE dbo.CuentasCorreo
                SET OAUTH_PROVEEDOR='google', OAUTH_EMAIL=@email,
                    OAUTH_REFRESH_ENC=@rt, OAUTH_NECESITA_RECONEXION=0,
                    OAUTH_ESTADO='conectado',
                    AUTENTICACION=1                              -- 1 = OAuth2 (no 0 = clave/app-password)
                WHERE (E_MAIL = @email OR OAUTH_EMAIL = @email) AND E_MAIL <> 'Empresa'
                """, new { rt = refreshCifrado, email });
        else
            await db.ExecuteAsync("""
                INSERT INTO dbo.CuentasCorreo
                    (DNAU_USUARIO_HISTORIA, E_MAIL, USUARIO, SECRETO, EMAIL_MARCA_PRINCIPAL,
                     OAUTH_PROVEEDOR, OAUTH_EMAIL, OAUTH_REFRESH_ENC, OAUTH_NECESITA_RECONEXION, OAUTH_ESTADO,
                     AUTENTICACION, SMTP_USUARIO, IMAP_USUARIO)
                VALUES (NULL, @email, '', '', @email,
                        'google', @email, @rt, 0, 'conectado',
                        1, @email, @email)
                """, new { email, rt = refreshCifrado });
    }
}
