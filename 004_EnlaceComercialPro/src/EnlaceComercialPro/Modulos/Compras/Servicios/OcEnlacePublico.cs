/*
 * Handles the database side of the public purchase order links, all in one table reached through a
 * new connection opened on each call. CrearAsync makes a random token, stores only its SHA-256
 * hash and returns the plain token once. Every later lookup, answer or revocation by token hashes
 * the incoming value with Hash and compares it to the stored column. Revocation is left to the
 * caller, who must call RevocarPendientesAsync before CrearAsync, or RevocarAnterioresAsync after
 * it with the new token, to keep a single pending link per order.
 */
using System.Security.Cryptography;
using System.Text;
using Microsoft.Data.SqlClient;
using Dapper;

namespace EnlaceComercialPro.Modulos.Compras.Servicios;

/// <summary>
/// Logica de datos del enlace publico de las OC: crear, buscar vigente, revocar,
/// registrar vista y responder. El token en claro solo existe en la respuesta de
/// CrearAsync; en BD se guarda su hash (Hash).
/// </summary>
public static class OcEnlacePublico
{
    /// <summary>Vigencia, en dias, de un enlace publico.</summary>
    public const int DiasVigencia = 30;

    /// <summary>
    /// SHA-256 en hex (minusculas) de un token en claro; asi se guarda y se busca.
    /// </summary>
    public static string Hash(string token) =>
        Convert.ToHexString(SHA256.HashData(Encoding.UTF8.GetBytes(token ?? ""))).ToLowerInvariant();

    /// <summary>
    /// Un token de este sistema es exactamente 64 caracteres base64url: si llega en
    /// claro con otra forma no tiene caso ni consultar la BD.
    /// </summary>
    public static bool TokenBienFormado(string? t) =>
        t is not null && t.Length == 64
        && t.All(c => char.IsAsciiLetterOrDigit(c) || c == '-' || c == '_');

    /// <summary>
    /// Crea el enlace de una OC y devuelve el token en CLARO (es el unico momento
    /// en que existe fuera de quien lo recibe). No revoca los pendientes previos:
    /// el llamador lo decide con RevocarPendientesAsync.
    /// </summary>
    public static async Task<string> CrearAsync(
        string conexionCentral, string empresaId, long ocId,
        string? folio, string? rfc, string? destinatario, string usuario)
    {
        // 48 random bytes encode to exactly 64 base64 characters with no padding (48 is a multiple
        // of 3, and 48 / 3 × 4 = 64), so TrimEnd removes nothing. The two replacements make the
        // result base64url, which is the shape TokenBienFormado accepts.
        var token = Convert.ToBase64String(RandomNumberGenerator.GetBytes(48))
            .TrimEnd('=').Replace('+', '-').Replace('/', '_');

        // Dapper opens the closed connection for the command and closes it again, and the await
        // using disposes it.
        await using var cn = new SqlConnection(conexionCentral);
        // The expiry comes from the database's own UTC clock plus DiasVigencia (30 days), the same
        // clock the lookups compare against. Text values are cut to their column widths with
        // Cadena, for example rfc to 13 characters.
        await cn.ExecuteAsync(@"
            INSERT INTO dbo.OC_EnlacePublico
                (EmpresaId, OcId, Folio, Token, Rfc, Destinatario, Estatus,
                 FechaExpira, UsuarioGenero)
            VALUES (@e, @oc, @f, @h, @rfc, @d, 'Activo',
                    DATEADD(day, @dias, SYSUTCDATETIME()), @u)",
            new
            {
                h = Hash(token), e = empresaId, oc = ocId,
                f = Cadena(folio, 64), rfc = Cadena(rfc, 13),
                d = Cadena(destinatario, 254), u = Cadena(usuario, 50),
                dias = DiasVigencia
            });

        // Only the hash was saved, so this return value is the only way the link can be rebuilt.
        return token;
    }

    /// <summary>
    /// El enlace que da acceso a una OC por este token, si existe y sigue vigente
    /// (Activo y no caduco al instante exacto de la consulta). Null si no.
    /// </summary>
    public static async Task<OcEnlace?> BuscarVigenteAsync(string conexionCentral, string token)
    {
        // A null, short or non-base64url value returns null without opening a connection.
        if (!TokenBienFormado(token)) return null;

        await using var cn = new SqlConnection(conexionCentral);
        // The row is matched by the hash of the given token, and only if its expiry is still later
        // than the database's current UTC time. If several rows share that hash, TOP (1) with
        // ORDER BY Id DESC returns the newest one.
        return await cn.QueryFirstOrDefaultAsync<OcEnlace>(@"
            SELECT TOP (1)
                   Id, EmpresaId, OcId, Folio, Token, Rfc, Destinatario, Submarca,
                   Estatus, FechaGeneracion, FechaExpira, FechaPrimeraVisita,
                   FechaUltimaVisita, NumeroVisitas, FechaResolucion, RespuestaProveedor,
                   NombreProveedorResolvio, MotivoOtro, IpUltimaVisita, UsuarioUltimaVisita,
                   UsuarioResolvio, UsuarioGenero, UsuarioRevoco, MotivoRevocacion, UsuarioGenera
            FROM dbo.OC_EnlacePublico
            WHERE Token = @h AND Estatus = 'Activo' AND FechaExpira > SYSUTCDATETIME()
            ORDER BY Id DESC",
            new { h = Hash(token) });
    }

    /// <summary>
    /// Registra que el proveedor abrio la OC: la primera visita fija la fecha de
    /// primera visita y el primer paso del estatus (Activo -> Visto); siempre
    /// actualiza la ultima visita. Un fallo al registrarla se ignora.
    /// </summary>
    public static async Task RegistrarVistaAsync(string conexionCentral, long id)
    {
        // Any exception, including a failure to connect, is swallowed, so counting a visit never
        // makes the caller's page fail.
        try
        {
            await using var cn = new SqlConnection(conexionCentral);
            // COALESCE keeps the first visit date once it is set, and the CASE moves only Activo
            // to Visto while leaving answered or revoked rows as they are. After three visits,
            // NumeroVisitas has grown by 3 and FechaPrimeraVisita still holds the time of the
            // first one.
            await cn.ExecuteAsync(@"
                UPDATE dbo.OC_EnlacePublico
                SET FechaPrimeraVisita = COALESCE(FechaPrimeraVisita, SYSUTCDATETIME()),
                    Estatus            = CASE WHEN Estatus = 'Activo' THEN 'Visto' ELSE Estatus END,
                    FechaUltimaVisita  = SYSUTCDATETIME(),
                    NumeroVisitas      = NumeroVisitas + 1
                WHERE Id = @id",
                new { id });
        }
        catch
        {
        }
    }

    /// <summary>
    /// Registra la decision del proveedor y deja inaccesible el enlace: el
    /// UPDATE solo actua si sigue vigente (Activo o Visto y no caduco), asi no
    /// se puede responder un enlace ya resuelto o revocado aunque la pagina este
    /// abierta. true si la respuesta quedo registrada, false si no quedaba
    /// pendiente.
    /// </summary>
    public static async Task<bool> ResponderAsync(
        string conexionCentral, long id,
        string respuesta, string? nombre, string? motivo, string ip, string ua)
    {
        await using var cn = new SqlConnection(conexionCentral);
        // The check for a pending, unexpired row sits inside the UPDATE itself. If two answers
        // arrive together, only the first one changes a row and the second gets 0. The answer is
        // written both as the new Estatus and as RespuestaProveedor. A null motivo keeps any
        // MotivoOtro already stored.
        var filas = await cn.ExecuteAsync(@"
            UPDATE dbo.OC_EnlacePublico
            SET Estatus                  = @r,
                FechaResolucion          = SYSUTCDATETIME(),
                RespuestaProveedor       = @r,
                NombreProveedorResolvio  = @n,
                MotivoOtro               = COALESCE(@m, MotivoOtro),
                IpUltimaVisita           = @ip,
                UsuarioUltimaVisita      = @ua,
                UsuarioResolvio          = 'Proveedor'
            WHERE Id = @id AND Estatus IN ('Activo','Visto') AND FechaExpira > SYSUTCDATETIME()",
            new { id, r = respuesta, n = Cadena(nombre, 150), m = Cadena(motivo, 500), ip = Cadena(ip, 45), ua = Cadena(ua, 50) });
        // 0 rows means the link was already answered, revoked, expired or unknown; the method does
        // not say which.
        return filas > 0;
    }

    /// <summary>
    /// El enlace mas reciente de una OC, sea cual sea su estatus (vigente,
    /// visto, resuelto, revocado o expirado). Null si la OC nunca tuvo uno o si
    /// la consulta falla.
    /// </summary>
    public static async Task<OcEnlace?> UltimoAsync(
        string conexionCentral, string empresaId, long ocId)
    {
        // A failed query and an order that never had a link both give null, so callers cannot tell
        // them apart.
        try
        {
            await using var cn = new SqlConnection(conexionCentral);
            // There is no status or expiry filter, so this may return a revoked or expired row,
            // which BuscarVigenteAsync would reject.
            return await cn.QueryFirstOrDefaultAsync<OcEnlace>(@"
                SELECT TOP (1)
                       Id, EmpresaId, OcId, Folio, Token, Rfc, Destinatario, Submarca,
                       Estatus, FechaGeneracion, FechaExpira, FechaPrimeraVisita,
                       FechaUltimaVisita, NumeroVisitas, FechaResolucion, RespuestaProveedor,
                       NombreProveedorResolvio, MotivoOtro, IpUltimaVisita, UsuarioUltimaVisita,
                       UsuarioResolvio, UsuarioGenero, UsuarioRevoco, MotivoRevocacion, UsuarioGenera
                FROM dbo.OC_EnlacePublico
                WHERE EmpresaId = @e AND OcId = @oc
                ORDER BY Id DESC", new { e = empresaId, oc = ocId });
        }
        catch
        {
            return null;
        }
    }

    /// <summary>
    /// Revoca cualquier enlace pendiente (Activo/Visto) de la OC.
    /// </summary>
    public static async Task RevocarPendientesAsync(string conexionCentral, string empresaId, long ocId)
    {
        // Expiry is not checked, so pending rows that have already expired are also marked
        // Revocado. Errors are not caught and reach the caller.
        await using var cn = new SqlConnection(conexionCentral);
        await cn.ExecuteAsync(
            @"UPDATE dbo.OC_EnlacePublico
              SET Estatus = 'Revocado', UsuarioRevoco = 'Sistema'
              WHERE EmpresaId = @e AND OcId = @oc AND Estatus IN ('Activo','Visto')",
            new { e = empresaId, oc = ocId });
    }

    /// <summary>
    /// Revoca los pendientes de la OC distintos al del token vigente indicado.
    /// </summary>
    public static async Task RevocarAnterioresAsync(string conexionCentral, string empresaId, long ocId, string tokenVigente)
    {
        // The row whose stored hash matches tokenVigente stays pending. Every other Activo or
        // Visto row of the same company and order is revoked.
        await using var cn = new SqlConnection(conexionCentral);
        await cn.ExecuteAsync(
            @"UPDATE dbo.OC_EnlacePublico
              SET Estatus = 'Revocado', UsuarioRevoco = 'Sistema'
              WHERE EmpresaId = @e AND OcId = @oc AND Token <> @h
                AND Estatus IN ('Activo','Visto')",
            new { e = empresaId, oc = ocId, h = Hash(tokenVigente) });
    }

    /// <summary>
    /// Revoca el enlace de este token concreto.
    /// </summary>
    public static async Task RevocarTokenAsync(string conexionCentral, string token)
    {
        await using var cn = new SqlConnection(conexionCentral);
        // Any row with this hash gets MotivoRevocacion set, even one that is already answered.
        // Estatus changes only while the link is still pending. No format check is made: a
        // malformed token hashes to a value that no row holds.
        await cn.ExecuteAsync(
            @"UPDATE dbo.OC_EnlacePublico
              SET Estatus = CASE WHEN Estatus IN ('Activo','Visto') THEN 'Revocado' ELSE Estatus END,
                  MotivoRevocacion = 'Revocado'
              WHERE Token = @h",
            new { h = Hash(token) });
    }

    /// <summary>Recorta un texto de entrada a la longitud de la columna.</summary>
    private static string? Cadena(string? s, int n) =>
        s is null ? null : s.Length > n ? s[..n] : s;
}
