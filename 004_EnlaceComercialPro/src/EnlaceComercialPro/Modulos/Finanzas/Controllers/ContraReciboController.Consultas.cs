/*
 * Serves read-only JSON endpoints for counter-receipts: a client's invoices for one month, a
 * report over a date range, a client picker, the merged payments of one receipt, and the fiscal
 * detail of an invoice by folio. Before any data is read, each action limits a non-internal caller
 * to their own client, by rewriting the id, by comparing the receipt's owner with the claim, or by
 * passing a scope into the query. Each request opens its own SqlConnection for the query helpers,
 * and rows are cast to IDictionary<string, object> so they serialize with column names as keys.
 */
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using EnlaceComercialPro.Models;
using EnlaceComercialPro.Services;

namespace EnlaceComercialPro.Modulos.Finanzas.Controllers;

public partial class ContraReciboController : Controller
{
    [NonAction] // no route template in the source
    [HttpGet]
    public async Task<IActionResult> ObtenerContraRecibo(int idCliente, int mes, int anio)
    {
        try
        {
            // IDOR: un cliente (portal) solo puede ver sus propias facturas.
            // El escope fuerza el cliente ligado; un id ajeno cae al suyo.
            idCliente = ScopeClienteId(idCliente);
            // Only the client id is rewritten; mes and anio reach the repository as given.
            var datos = await _dashboardRepository.ObtenerFacturasClienteAsync(idCliente, mes, anio);

            return Json(datos);
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "ContraRecibo: Error per. ID {ErrorId}", idCliente);
            // The client gets a generic message, and the exception detail goes only to the log.
            return StatusCode(500, new { error = "Error al obtener recibos. Por favor, intente mas tarde." });
        }
    }

    [NonAction] // no route template in the source
    [HttpGet]
    public async Task<IActionResult> ObtenerReporteContraRecibos(string? inicio, string? fin, int clienteId = 0)
    {
        // IDOR: un cliente (portal) solo puede ver el reporte de sus propios
        // contra-recibos. El escope fuerza el cliente ligado; un clienteId
        // ajeno cae al suyo.
        clienteId = ScopeClienteId(clienteId);
        using var connection = new SqlConnection(_connectionString);
        // inicio and fin are passed on as unparsed strings. This action has no try/catch, so a
        // query failure propagates to the framework instead of returning the JSON error body.
        var rawData = await connection.ObtenerReporteContraRecibosAsync(clienteId, inicio, fin);

        return Ok(rawData.Select(x => (IDictionary<string, object>)x).ToList());
    }

    [NonAction] // no route template in the source
    [HttpGet]
    public async Task<IActionResult> ObtenerSelectorClientes()
    {
        using var connection = new SqlConnection(_connectionString);

        // SEGURIDAD: un cliente (portal) solo ve su propio cliente; un interno
        // ve la lista completa.
        var claimIdCliente = User.Claims.FirstOrDefault(c => c.Type == ClientesScopeClaims.TipoIdCliente)?.Value;
        var claimTipoUsuario = User.Claims.FirstOrDefault(c => c.Type == "")?.Value;
        // esCliente depends only on EsInterno, so the client-id claim is checked afterwards and
        // not used to decide the role.
        var esCliente = !EsInterno();
        if (esCliente)
        {
            // A portal caller needs a numeric client-id claim. A claim such as "abc" fails
            // TryParse and yields 403, which also means the int.Parse below cannot throw.
            if (string.IsNullOrEmpty(claimIdCliente) || claimIdCliente == "" || !int.TryParse(claimIdCliente, out _))
                return Forbid();
        }

        if (claimTipoUsuario == "" && !User.IsInRole(""))
            return Forbid();

        // Internal callers pass null and portal callers pass their parsed claim id, so the query
        // helper decides the list's extent from that argument.
        var clientes = await connection.ObtenerSelectorClientesAsync(esCliente ? int.Parse(claimIdCliente!) : null);

        var lista = System.Linq.Enumerable.ToList(System.Linq.Enumerable.Select(clientes, x => (System.Collections.Generic.IDictionary<string, object?>)x));
        return Ok(SinCamposInternos(lista));
    }

    // -----------------------------------------------------------------------
    // Pagos de un contra-recibo: junta los pagos de BriteVex y los manuales.
    // Si una fuente falla se informa su error; si fallan ambas, 500.
    // -----------------------------------------------------------------------
    [NonAction] // no route template in the source
    [HttpGet]
    public async Task<IActionResult> ObtenerPagosContraRecibo(int id)
    {
        using var connection = new SqlConnection(_connectionString);

        // IDOR: un cliente (portal) solo ve los pagos de sus propios contra-recibos.
        if (!EsInterno())
        {
            var idClienteToken = ClientesScopeClaims.IdClienteDesdeClaims(User);
            // The ownership lookup runs before any payment query, so no payment rows are read for
            // a receipt the caller does not own.
            var idClienteRecibo = await connection.ObtenerIdClientePorContraReciboAsync(id);
            // A receipt with no owner becomes 0 and is forbidden. For example, token id 42 against
            // receipt owner 17 also yields 403.
            if (!idClienteToken.HasValue || idClienteRecibo.GetValueOrDefault() != idClienteToken.Value)
                return Forbid();
        }

        // Both sources append to one list, BriteVex rows first and then manual rows.
        var pagos = new List<IDictionary<string, object>>();
        string? errBritevex = null;
        string? errManual = null;

        // Each source has its own try, so a failure in one keeps the other's rows and records a
        // message that is returned to the caller.
        try
        {
            var pagosBritevex = await connection.ObtenerPagosBritevexAsync(id);
            pagos.AddRange(pagosBritevex.Select(x => (IDictionary<string, object>)x));
        }
        catch (Exception ex)
        {
            errBritevex = "No fue posible consultar los pagos de BriteVex.";
            _logger.LogError(ex, "ContraRecibo: Error al obtener pagos de BriteVex");
        }

        try
        {
            var pagosManuales = await connection.ObtenerPagosManualesAsync(id);
            pagos.AddRange(pagosManuales.Select(x => (IDictionary<string, object>)x));
        }
        catch (Exception ex)
        {
            errManual = "No fue posible consultar los pagos manuales.";
            _logger.LogError(ex, "ContraRecibo: Error al obtener pagos manuales");
        }

        // A summary failure is only logged as a warning and leaves an empty list. It never counts
        // toward the 500 below.
        var resumenManual = new List<IDictionary<string, object>>();
        try
        {
            var resumen = await connection.ObtenerResumenManualAsync(id);
            resumenManual = resumen.Select(x => (IDictionary<string, object>)x).ToList();
        }
        catch (Exception ex)
        {
            _logger.LogWarning(ex, "ContraRecibo: Error al obtener resumen de pagos manuales");
        }

        // A 500 is returned only when both sources fail. With one failure the response is 200 with
        // partial rows and the matching err field set.
        if (errBritevex != null && errManual != null)
        {
            _logger.LogError("ContraRecibo: Sin fuentes de pagos. BriteVex: {ErrBritevex}. Manual: {ErrManual}", errBritevex, errManual);
            return StatusCode(500, new { error = "Error al obtener pagos del contra-recibo." });
        }

        return Ok(new
        {
            pagos = SinCamposInternos(pagos),
            resumenManual = resumenManual == null ? null : SinCamposInternos(resumenManual),
            errBritevex,
            errManual
        });
    }

    // -----------------------------------------------------------------------
    // Ficha técnica del CFDI por folio.
    // -----------------------------------------------------------------------
    [NonAction] // no route template in the source
    [HttpGet]
    public async Task<IActionResult> ObtenerFichaCfdi(string folio)
    {
        try
        {
            using var connection = new SqlConnection(_connectionString);

            // IDOR: un cliente (portal) solo obtiene la ficha de sus propias
            // facturas; la consulta se limita a su idCliente.
            long? idClienteScope = !EsInterno() ? ClientesScopeClaims.IdClienteDesdeClaims(User) : null;
            // A portal caller whose claims give no client id is refused rather than queried
            // without a scope.
            if (!EsInterno() && !idClienteScope.HasValue)
                return Forbid();

            // Internal callers pass a null scope, and folio is passed as given.
            var ficha = await connection.ObtenerFichaCfdiAsync(folio, idClienteScope);

            return Ok(ficha.Select(x => (IDictionary<string, object>)x).ToList());
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "ContraRecibo: Error en ObtenerFichaCfdi para folio {Folio}", folio);
            return StatusCode(500, new { error = "Error al obtener ficha del CFDI." });
        }
    }
}
