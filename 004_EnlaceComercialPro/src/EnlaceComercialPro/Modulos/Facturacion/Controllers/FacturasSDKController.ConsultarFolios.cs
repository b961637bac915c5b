/*
 * Each lookup first asks the bridge over HTTP for a JSON list. It falls back to a query on the
 * client database through _connectionString when that call throws, returns a non-success status or
 * yields text that EsListaJson rejects. The database result is serialized with System.Text.Json.
 * All four lookups return null instead of throwing, both when every source fails and when the
 * database list is empty, so callers must treat null as nothing to show.
 * ConsultarFoliosLocalesAsync skips the bridge and runs only the database step, and
 * EnviarEmailFacturaRequest carries the fields for an email request.
 */
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using System.Text.Json;

namespace EnlaceComercialPro.Modulos.Facturacion.Controllers
{
    public partial class FacturasSDKController : ControllerBase
    {
        /// <summary>
        /// Consulta las facturas recientes en el Bridge; si no responde, las lee de la BD del cliente.
        /// </summary>
        private async Task<string?> ConsultarFoliosAsync()
        {
            // Any exception in the bridge step, including a timeout, is caught so control still
            // reaches the database fallback.
            try
            {
                using var http = _bridgeFactory.Create();
                // Caps the bridge wait at 8 seconds, which bounds how long an unreachable bridge
                // delays the fallback.
                http.Timeout = TimeSpan.FromSeconds(8);
                var r = await http.GetAsync("/api/stream/facturas/recientes?n=300");
                if (r.IsSuccessStatusCode)
                {
                    var texto = await r.Content.ReadAsStringAsync();
                    // Only text that passes EsListaJson is returned as-is; a non-success status or
                    // any other body falls through to the database without logging.
                    if (EsListaJson(texto)) return texto;
                }
            }
            catch (Exception ex)
            {
                // Logged only at information level because the database fallback still runs after
                // this.
                _logger.LogInformation(ex, "Bridge no disponible al consultar folios en cola – se omite paso 2 y 3");
            }

            try
            {
                // Fallback local
                using var cn = new SqlConnection(_connectionString);
                // The using declaration disposes the connection when this block exits, whether the
                // query succeeds or throws.
                var lista = await EjecutarTamlListaAsync(cn);
                // An empty list yields null rather than "[]", so callers cannot tell "no invoices"
                // apart from "both sources failed".
                if (lista.Count == 0) return null;
                // Serializar como lista JSON
                return JsonSerializer.Serialize(lista);
            }
            catch (Exception ex)
            {
                // Reached only when the database step throws; a bridge exception, if any, was
                // already logged above.
                _logger.LogWarning(ex, "No se pudo consultar folios por ningún medio (bridge ni TAML query_log)");
                return null;
            }
        }

        /// <summary>
        /// Consulta los folios pendientes en el Bridge; si no responde, los lee de la BD del cliente.
        /// </summary>
        private async Task<string?> ConsultarFoliosPendientesAsync()
        {
            // Here bridge exceptions are swallowed without logging, so only a database failure
            // leaves a log entry.
            try
            {
                using var http = _bridgeFactory.Create();
                http.Timeout = TimeSpan.FromSeconds(8);
                var r = await http.GetAsync("/api/stream/facturas/pendientes");
                if (r.IsSuccessStatusCode)
                {
                    var texto = await r.Content.ReadAsStringAsync();
                    if (EsListaJson(texto)) return texto;
                }
            }
            catch { }

            try
            {
                using var cn = new SqlConnection(_connectionString);
                var lista = await EjecutarTamlPendientesAsync(cn);
                // Same empty-to-null rule as the recent-invoice lookup.
                if (lista.Count == 0) return null;
                return JsonSerializer.Serialize(lista);
            }
            catch (Exception ex)
            {
                _logger.LogWarning(ex, "No se pudo consultar folios pendientes");
                return null;
            }
        }

        /// <summary>
        /// Consulta el historial de folios en el Bridge; si no responde, lo lee de la BD del cliente.
        /// </summary>
        private async Task<string?> ConsultarHistorialFoliosAsync()
        {
            // Same bridge-then-database order as the other lookups, using the history route and
            // the history query.
            try
            {
                using var http = _bridgeFactory.Create();
                http.Timeout = TimeSpan.FromSeconds(8);
                var r = await http.GetAsync("/api/stream/facturas/historial");
                if (r.IsSuccessStatusCode)
                {
                    var texto = await r.Content.ReadAsStringAsync();
                    if (EsListaJson(texto)) return texto;
                }
            }
            catch (Exception ex)
            {
                _logger.LogInformation(ex, "Bridge no disponible al consultar historial de folios");
            }

            try
            {
                using var cn = new SqlConnection(_connectionString);
                var lista = await EjecutarTamlHistorialAsync(cn);
                if (lista.Count == 0) return null;
                return JsonSerializer.Serialize(lista);
            }
            catch (Exception ex)
            {
                _logger.LogWarning(ex, "No se pudo consultar historial de folios");
                return null;
            }
        }

        /// <summary>
        /// Lee los folios directamente de la BD del cliente.
        /// </summary>
        private async Task<string?> ConsultarFoliosLocalesAsync()
        {
            // No bridge call is made; the result is null on an empty list or on any database
            // exception.
            try
            {
                using var cn = new SqlConnection(_connectionString);
                var lista = await EjecutarTamlLocalAsync(cn);
                if (lista.Count == 0) return null;
                return JsonSerializer.Serialize(lista);
            }
            catch (Exception ex)
            {
                _logger.LogWarning(ex, "No se pudo consultar folios locales");
                return null;
            }
        }
    }
}
