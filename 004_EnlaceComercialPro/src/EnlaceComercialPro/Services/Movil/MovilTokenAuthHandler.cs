/*
 * Authenticates a mobile bearer token by checking its shape, hashing it, and then either reusing a
 * cached success or looking the token row up in the central database. A disabled, expired or
 * stamp-mismatched token fails, and the handler stores a reason code in Context.Items.
 * HandleChallengeAsync later writes that code as the message of a JSON 401. A valid token loads
 * the user's data and permissions, may record when it was last used, builds session claims, caches
 * them under the hash and returns a ticket for this scheme.
 */
using System.Security.Claims;
using System.Text.Encodings.Web;
using Dapper;
using Microsoft.AspNetCore.Authentication;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Options;

namespace EnlaceComercialPro.Services.Movil;

public sealed class MovilTokenAuthHandler : AuthenticationHandler<AuthenticationSchemeOptions>
{
    private readonly IConfiguration _cfg;
    private readonly BridgePoolRegistry _registry;

    public MovilTokenAuthHandler(
        IOptionsMonitor<AuthenticationSchemeOptions> options,
        ILoggerFactory logger, UrlEncoder encoder,
        IConfiguration cfg, BridgePoolRegistry registry)
        : base(options, logger, encoder)
    {
        _cfg = cfg; _registry = registry;
    }

    protected override async Task<AuthenticateResult> HandleAuthenticateAsync()
    {
        var auth = Request.Headers.Authorization.ToString();
        // A missing or non-Bearer header gives NoResult rather than Fail, so other schemes or
        // anonymous endpoints can still handle the request, and the challenge reports
        // MISSING_TOKEN.
        if (!auth.StartsWith("Bearer ", StringComparison.OrdinalIgnoreCase))
            return AuthenticateResult.NoResult();

        // 7 is the length of "Bearer ", so "Bearer eb1_xyz " yields "eb1_xyz".
        var token = auth[7..].Trim();
        // These cheap shape checks run before any hashing or database work, and the accepted
        // length is 14 to 4096 characters inclusive.
        if (!token.StartsWith("eb1_", StringComparison.Ordinal)
            || token.Length < 14 || token.Length > 4096)
            return AuthenticateResult.Fail("Token inválido");

        // The raw token is never used again; from here on only its hash serves as the key for both
        // the cache and the lookup.
        string tokenHash = MovilAuthDefaults.Hash(token);

        // Cache de éxito del handler (dato en vuelo)
        if (MovilAuthCache.TryGet(tokenHash, out var cached))
            return Success(cached);

        string? connStr = MovilAuthDefaults.ConexionCentral(_cfg);
        // A missing or blank connection string fails before a connection is opened.
        if (string.IsNullOrWhiteSpace(connStr)) return AuthenticateResult.Fail("BD no configurada");

        try
        {
            using var cn = new SqlConnection(connStr);
            await cn.OpenAsync();

            // Conseguir la fila del token por su hash
            var row = await cn.QueryFirstOrDefaultAsync(
                "EXEC dbo.SP_MOVIL_BUSCA_TOKEN @h -- el hash se calcula dentro del SP (HMAC-SEK)",
                new { h = tokenHash, dias = 365 });

            if (row == null) return AuthenticateResult.Fail("Token inválido");

            // Disabled takes priority for the reason: a revoked token passes its disabled_reason
            // with false, while an expired-only token passes null with true.
            if (Convert.ToInt32(row.disabled) == 1 || Convert.ToInt32(row.expired) == 1)
            {
                bool revocado = Convert.ToInt32(row.disabled) == 1;
                Context.Items["MovilAuthFailReason"] = MovilAuthDefaults.MensajeSesion(revocado ? (string)row.disabled_reason : null, !revocado);
                return AuthenticateResult.Fail("Token revocado");
            }

            int tokenId = Convert.ToInt32(row.id);
            int userId = Convert.ToInt32(row.issuer_user_id);

            // Carga usuario + ACLs y arma cache/sesión
            var info = await MovilUsuarios.CargarAsync(cn, userId, _registry, _cfg);
            // Fails when the user cannot be loaded or is not allowed to use the app.
            if (info == null || !info.PuedeUsarApp) return AuthenticateResult.Fail("Usuario no permitido");

            // Revocación por sello de seguridad: si no coincide con el del usuario → disabled
            if (!string.Equals((string)(row.sec_stamp ?? ""), info.SecStamp, StringComparison.Ordinal))
            {
                // Marks the token disabled so that later database lookups fail at the disabled
                // check above.
                await cn.ExecuteAsync("UPDATE dbo.eb__movil_api_tokens SET disabled = 1 WHERE id = @id", new { id = tokenId });
                Context.Items["MovilAuthFailReason"] = MovilAuthDefaults.MensajeSesion("version_token_revocado", false);
                return AuthenticateResult.Fail("Token revocado");
            }

            // Registra uso del token
            if (MovilAuthCache.ShouldUpdateLastUse(tokenId))
                await cn.ExecuteAsync("UPDATE dbo.eb__movil_api_tokens SET last_used = GETDATE() WHERE id = @id", new { id = tokenId, ip = ClientIp.Resolve(Context) });

            // Caching these claims under the hash lets the next request with the same token return
            // at the cache check without touching the database.
            var claims = MovilUsuarios.Claims(info, tokenId);
            MovilAuthCache.Set(tokenHash, tokenId, userId, claims);
            return Success(claims);
        }
        catch (Exception ex)
        {
            // Any exception, including connection failures, becomes a generic failure with no
            // reason code, so the challenge reports MISSING_TOKEN.
            Logger.LogError(ex, "MovilAuth: fallo validando token");
            return AuthenticateResult.Fail("Error interno");
        }
    }

    private AuthenticateResult Success(List<Claim> claims)
    {
        // Passing the scheme name as the authentication type makes the identity count as
        // authenticated.
        var id = new ClaimsIdentity(claims, Scheme.Name);
        var principal = new ClaimsPrincipal(id);
        return AuthenticateResult.Success(new AuthenticationTicket(principal, Scheme.Name));
    }

    protected override Task HandleChallengeAsync(AuthenticationProperties properties)
    {
        Response.StatusCode = StatusCodes.Status401Unauthorized;
        Response.ContentType = "application/json";
        // Falls back to MISSING_TOKEN when no non-empty string was stored, as after a shape check
        // failure.
        var reason = Context.Items.TryGetValue("MovilAuthFailReason", out var r) && r is string s && s.Length > 0 ? s : "MISSING_TOKEN";
        return Response.WriteAsync(System.Text.Json.JsonSerializer.Serialize(new { ok = false, error = "No autorizado", mensaje = reason }));
    }

    protected override Task HandleForbiddenAsync(AuthenticationProperties properties)
    {
        Response.StatusCode = StatusCodes.Status403Forbidden;
        Response.ContentType = "application/json";
        // This body uses the keys success and code, unlike the 401 body, which uses ok and
        // mensaje.
        return Response.WriteAsync("""{"success":false,"error":"Acceso denegado","code":"FORBIDDEN"}""");
    }
}
