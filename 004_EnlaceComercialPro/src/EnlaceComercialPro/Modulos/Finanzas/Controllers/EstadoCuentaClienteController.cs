/*
 * Returns the signed-in customer's own account statement. The client id always comes from the
 * user's claims, never from the query, so the caller cannot name another customer. The dates and
 * optional type are passed as raw strings to EstadoCuentaSql, which queries the current company's
 * database. Every failure is answered with a plain-text body built by Texto.
 */
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Finanzas.Servicios;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Modulos.Finanzas.Controllers
{
    [Authorize]
    [EnlaceComercialPro.Filters.RequiresModule("MOD_CONTRARECIBOS", "MOD_FINANCIERO")]
    public class EstadoCuentaClienteController : Controller
    {
        private readonly ICompanyContext _empresa;
        private readonly ILogger<EstadoCuentaClienteController> _log;

        public EstadoCuentaClienteController(ICompanyContext empresa, ILogger<EstadoCuentaClienteController> log)
        {
            _empresa = empresa;
            _log = log;
        }

        [HttpGet("/api/EnlaceComercialPro/mi-estado-cuenta")]
        public async Task<IActionResult> MiEstadoCuenta([FromQuery] string inicio,
            [FromQuery] string fin, [FromQuery] string? tipo)
        {
            // If no integer client id can be read from the claims, the request is rejected with
            // 401 before any database work.
            int? clienteId = User.GetClienteIdEntero();
            if (clienteId == null)
                return Texto(401, "Cliente no identificado");

            try
            {
                var documento = await EstadoCuentaSql.ConsultarAsync(
                    _empresa.ConnectionString, clienteId.Value, inicio, fin, tipo, null);
                // A null document is treated as the account not being enabled for statements and
                // answered with 403 rather than as an error.
                if (documento == null)
                    return Texto(403, "Tu cuenta no está configurada para ver estado de cuenta");

                return EstadoCuentaSql.ResultadoJson(this, documento);
            }
            catch (Exception ex)
            {
                // The client id is logged as a structured property so the failing account can be
                // traced.
                _log.LogError(ex, "Error consultando estado de cuenta del cliente {ClienteId}", clienteId);
                return Texto(500, "Error al consultar el estado de cuenta");
            }
        }

        /// <summary>
        /// Sets an explicit status and a UTF-8 charset so the accented Spanish messages arrive
        /// intact.
        /// </summary>
        private static ContentResult Texto(int estado, string mensaje) =>
            new ContentResult { StatusCode = estado, Content = mensaje, ContentType = "text/plain; charset=utf-8" };
    }
}
