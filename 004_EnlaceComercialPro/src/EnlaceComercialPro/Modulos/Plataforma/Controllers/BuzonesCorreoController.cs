/*
 * Lists, adds and removes the mailboxes used for mail, storing them through SmtpEmailService and
 * scoping writes to a tenant key read from configuration. A listing returns only each account's
 * id, display name and address, so no other account fields are sent to the client. When a write
 * fails, the exception is logged on the server, and the client gets only a generic 500 message,
 * never the exception text.
 */
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Modulos.Plataforma.Modelos;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;
using EnlaceSuite.Shared;

namespace EnlaceComercialPro.Modulos.Plataforma.Controllers
{
    [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
    [ApiController]
    [Route("api/email")]
    public class BuzonesCorreoController : ControllerBase
    {
        private readonly SmtpEmailService _email;
        private readonly IConfiguration _config;
        private readonly ILogger<BuzonesCorreoController> _logger;

        public BuzonesCorreoController(SmtpEmailService email, IConfiguration config, ILogger<BuzonesCorreoController> logger)
        {
            _email  = email;
            _config = config;
            _logger = logger;
        }

        [HttpGet("accounts")]
        public async Task<IActionResult> GetAccounts()
        {
            var cuentas = await _email.GetAccountsAsync();
            return Ok(cuentas.Select(a => (object)new { a.AccountId, a.DisplayName, a.EmailAddress }).ToList());
        }

        [HttpPost("accounts")]
        public async Task<IActionResult> AddAccount([FromBody] AltaBuzonRequest req)
        {
            // Email and password are the only required fields, and a blank or whitespace-only
            // value returns 400 with no body before the service is called; the server names are
            // passed on unchecked.
            if (string.IsNullOrWhiteSpace(req.Email) || string.IsNullOrWhiteSpace(req.Password))
                return BadRequest();
            try
            {
                // The tenant key is read from configuration on each call, and the password is passed
                // to the service as given, since it is needed to sign in to the mail servers.
                await _email.AddAccountAsync(_config.TenantKey(), req.Email, req.ImapServer, req.SmtpServer, req.Password);
                return Ok(new { success = true });
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "[EMAIL-ERROR] AddAccount {Email}.", req?.Email);
                return StatusCode(500, new { message = "No se pudo procesar la cuenta de correo." });
            }
        }

        [HttpDelete("accounts/{id}")]
        public async Task<IActionResult> DeleteAccount(int id)
        {
            try
            {
                // An account is removed by its numeric id within the current tenant, with null as
                // the third argument.
                await _email.RemoveAccountAsync(_config.TenantKey(), id, null);
                return Ok(new { success = true });
            }
            catch (Exception ex)
            {
                // Unlike AddAccount, this path reports the failure through
                // HttpContext.LogSqlInsert with the EMAIL_BUZONES tag, not through the injected
                // logger.
                HttpContext.LogSqlInsert(ex, "EMAIL_BUZONES", "Error eliminando cuenta de correo.");
                return StatusCode(500, new { message = "No se pudo procesar la cuenta de correo." });
            }
        }
    }
}
