/*
 * Provides admin-only endpoints that start Microsoft and Google calendar sign-in for mail bots,
 * plus the anonymous endpoints the providers send the browser back to. Each action builds the
 * public base URL from the current request and configuration and passes it, along with the query
 * values, to OAuthCorreoServicio. Responder then turns the returned RespuestaOAuth into an HTTP
 * result. Start actions also pass the signed-in user's name, and return actions pass the code,
 * state and error values unchanged.
 */
using EnlaceComercialPro.Modulos.Plataforma.Modelos;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Modulos.Plataforma.Controllers
{
    /// <summary>Conexión manual de Microsoft (Entra ID) y Google Calendar para bots del correo.</summary>
    [Route("api/oauth")]
    [ApiController]
    [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
    public class OAuthController : ControllerBase
    {
        private readonly IConfiguration _config;
        private readonly OAuthCorreoServicio _svc;

        public OAuthController(IConfiguration config, OAuthCorreoServicio svc)
        {
            _config = config;
            _svc = svc;
        }

        /// <summary>
        /// Computed on every call from the current request and configuration, so start and return
        /// actions build the base URL the same way.
        /// </summary>
        private string BaseUrl() => EnlaceComercialPro.Services.PublicUrlHelper.ResolveBaseUrl(Request, _config);

        /// <summary>
        /// Maps the service's answer to HTTP: Redirigir redirects to Valor, Mal gives 400 with
        /// Valor as the body, Html serves Valor as UTF-8 HTML, and any other kind returns Valor as
        /// plain content.
        /// </summary>
        private IActionResult Responder(RespuestaOAuth r)
            => r.Tipo switch
            {
                TipoRespuestaOAuth.Redirigir => Redirect(r.Valor),
                TipoRespuestaOAuth.Mal => BadRequest(r.Valor),
                TipoRespuestaOAuth.Html => Content(r.Valor, "text/html; charset=utf-8"),
                _ => Content(r.Valor),
            };

        /// <summary>Inicia la conexión con Microsoft. El regreso cae en /api/oauth/callback.</summary>
        [HttpGet("login/microsoft")]
        public IActionResult LoginMicrosoft([FromQuery] string? email)
            => Responder(_svc.InicioMicrosoft(BaseUrl(), email, User?.Identity?.Name));

        /// <summary>Regreso de Microsoft. No usa [Authorize].</summary>
        [HttpGet("callback")]
        [AllowAnonymous]
        public async Task<IActionResult> MicrosoftCallback([FromQuery] string? code, [FromQuery] string? state, [FromQuery] string? error)
        {
            var r = await _svc.RegresoMicrosoftAsync(BaseUrl(), code, state, error);
            return Responder(r);
        }

        /// <summary>Inicia la conexión con Google (Calendar). El regreso cae en /api/oauth/google/callback.</summary>
        [HttpGet("login/google")]
        public IActionResult LoginGoogle([FromQuery] string? email)
            => Responder(_svc.InicioGoogle(BaseUrl(), email, User?.Identity?.Name));

        /// <summary>Regreso de Google. No usa [Authorize].</summary>
        [HttpGet("google/callback")]
        [AllowAnonymous]
        public async Task<IActionResult> GoogleCallback([FromQuery] string? code, [FromQuery] string? state, [FromQuery] string? error)
        {
            var r = await _svc.RegresoGoogleAsync(BaseUrl(), code, state, error);
            return Responder(r);
        }

        /// <summary>Carried from the older copy (there anonymous; here under the class's admin roles).</summary>
        [HttpGet("debug")]
        public async Task<IActionResult> DebugDB()
        {
            using var db = new Microsoft.Data.SqlClient.SqlConnection(CifradoSecretos.Descifrar(_config.GetConnectionString(ConfigScope.PlanCompilacion.CadenaPrincipal) ?? ""));
            var data = await Dapper.SqlMapper.QueryAsync<dynamic>(db, "SELECT EmailAddress, OAuthProvider, CAST(CASE WHEN OAuthRefreshToken IS NULL THEN 0 ELSE 1 END AS BIT) as HasToken FROM ECP_EmailAccounts");
            return Ok(data);
        }
    }
}
