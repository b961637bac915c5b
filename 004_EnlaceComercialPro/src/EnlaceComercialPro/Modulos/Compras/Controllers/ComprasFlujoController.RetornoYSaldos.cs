/*
 * Staff-facing purchasing endpoints that record how a purchase returns for collection, update a
 * return record, export a supplier's rows as an XLSX file, and list balances and a supplier's
 * documents. Each action opens its own connection from ConnFactory with the controller's
 * connection string and hands the query work to ComprasFlujoService. Every failure is caught,
 * logged and answered with a JSON body carrying ok = false. Validation failures return 400 before
 * any database work, and 404 is used when nothing matches. The list endpoints first check whether
 * the schema exists and pass that flag on, so a missing schema is logged rather than failing.
 */
using Dapper;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Compras.Modelos;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using MiniExcelLibs;
using System.Collections.Concurrent;
using System.Security.Cryptography;
using UglyToad.PdfPig;

namespace EnlaceComercialPro.Modulos.Compras.Controllers
{
    public partial class ComprasFlujoController : ControllerBase
    {
        [HttpPost("{id}/retorno-cxc")]
        public async Task<IActionResult> MarcarRetornoCyC([FromRoute] long id, [FromBody] System.Text.Json.JsonElement body)
        {
            // A missing property, a non-number or a value outside the long range leaves the id at
            // 0, so the check below rejects it. For example, "id_estrategia": "7" sent as a string
            // yields 0 and a 400 response.
            long _retCxcModIdRto = body.TryGetProperty("id_modelo_retorno", out var _retModEl) && _retModEl.TryGetInt64(out var _retModV) ? _retModV : 0;
            long _retCxcStrIdRto = body.TryGetProperty("id_estrategia", out var _retStrEl) && _retStrEl.TryGetInt64(out var _retStrV) ? _retStrV : 0;
            if (_retCxcModIdRto <= 0 || _retCxcStrIdRto <= 0)
                return BadRequest(new { ok = false, mensaje = "Faltan id_modelo_retorno o id_estrategia." });
            try
            {
                using var _retCxcConn = ConnFactory.Create(_connectionString);
                // The connection is opened once here so that both service calls below run on the
                // same open connection.
                await _retCxcConn.OpenAsync();
                var _retCxcIdProv = await ComprasFlujoService.ResolverModeloRetornoAsync(_retCxcConn, _retCxcModIdRto);
                // A resolved id of 0 or less means no matching purchase, and the strategy is
                // applied only after a positive id is found.
                if (_retCxcIdProv <= 0) return NotFound(new { ok = false, mensaje = "Compra no encontrada." });
                await ComprasFlujoService.AplicarEstrategiaRetornoAsync(_retCxcConn, _retCxcStrIdRto, _retCxcIdProv);
                return Ok(new { ok = true });
            }
            catch (Exception _retCxcEx)
            {
                _logger.LogError(_retCxcEx, "CF marcar-retorno-cxc error");
                return StatusCode(500, new { ok = false, mensaje = "Error al marcar retorno CyC." });
            }
        }

        [HttpPost("retorno/actualizar")]
        public async Task<IActionResult> ActualizarRetorno([FromBody] System.Text.Json.JsonElement body)
        {
            int _retUpdId = 0;
            // The value must be a JSON number that fits an int. A string such as "12", a fraction
            // or a value beyond int range leaves the id at 0.
            if (body.TryGetProperty("id", out var _retUpdEl) && _retUpdEl.ValueKind == System.Text.Json.JsonValueKind.Number)
                _retUpdEl.TryGetInt32(out _retUpdId);
            if (_retUpdId <= 0)
                return BadRequest(new { ok = false, mensaje = "Id inválido." });
            try
            {
                using var _retUpdConn = ConnFactory.Create(_connectionString);
                var _retUpdFilas = await ComprasFlujoService.ActualizarRetornoAsync(_retUpdConn, _retUpdId);
                // The service result is read as the number of affected rows, so 0 is answered with
                // 404 instead of success.
                if (_retUpdFilas == 0)
                    return NotFound(new { ok = false, mensaje = "Registro no encontrado." });
                return Ok(new { ok = true, mensaje = "Registro actualizado." });
            }
            catch (Exception _retUpdEx)
            {
                _logger.LogError(_retUpdEx, "CF actualizar-retorno error");
                return StatusCode(500, new { ok = false, mensaje = "Error al marcar retorno CyC." });
            }
        }

        /// <summary>
        /// Returns the entity's main RFC together with every valid RFC it has. Num and Key are
        /// trimmed, upper-cased and kept only when _rxRfc matches. Num wins as the main value, and
        /// Key is used only if Num fails. Because the set ignores case, equal values collapse into
        /// one entry.
        /// </summary>
        private async Task<(string, HashSet<string>)> ObtenerRfcsEmpresaAsync()
        {
            var _rfcSet = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            var _rfcPrincipal = "";
            try
            {
                using var _rfcConn = ConnFactory.Create(_connectionString);
                RfcEntidadFila _rfcFila = await ComprasFlujoService.ObtenerRfcEntidadAsync(_rfcConn);
                var _rfcNum = (_rfcFila?.Num ?? "").Trim().ToUpperInvariant();
                var _rfcKey = (_rfcFila?.Key ?? "").Trim().ToUpperInvariant();
                if (_rxRfc.IsMatch(_rfcNum)) _rfcSet.Add(_rfcNum);
                if (_rxRfc.IsMatch(_rfcKey)) _rfcSet.Add(_rfcKey);
                _rfcPrincipal = _rxRfc.IsMatch(_rfcNum) ? _rfcNum : _rxRfc.IsMatch(_rfcKey) ? _rfcKey : "";
            }
            catch (Exception _rfcEx)
            {
                // A lookup failure is not fatal: the caller gets an empty main value and an empty
                // set.
                _logger.LogWarning(_rfcEx, "CF rfc-empresa no disponible");
            }
            return (_rfcPrincipal, _rfcSet);
        }

        [HttpGet("proveedores/{proveedorId}/excel")]
        public async Task<IActionResult> ExportarProveedorExcel([FromRoute] long proveedorId)
        {
            try
            {
                using var _xlsConn = ConnFactory.Create(_connectionString);
                var _xlsFilas = (await ComprasFlujoService.ListarFilasExportacionAsync(_xlsConn, proveedorId))
                    .Select(r =>
                    {
                        // Dapper returns dynamic rows, which are read through the dictionary
                        // interface. A row without one of the eight columns throws and ends in the
                        // 500 response.
                        var m = (IDictionary<string, object>)r;
                        return new Dictionary<string, object>
                        {
                            ["Campo1"] = Convert.ToString(m["Campo1"]),
                            ["Campo2"] = Convert.ToString(m["Campo2"]),
                            ["Campo3"] = Convert.ToString(m["Campo3"]),
                            ["Campo4"] = m["Campo4"],
                            ["Campo5"] = Convert.ToString(m["Campo5"]),
                            ["Campo6"] = Convert.ToString(m["Campo6"]),
                            ["Campo7"] = m["Campo7"],
                            ["Campo8"] = Convert.ToString(m["Campo8"])
                        };
                    })
                    .ToList();
                // When there are no rows, a single placeholder row reading "Sin registros" is
                // added so the file still has a data row under the headers.
                if (_xlsFilas.Count == 0)
                {
                    _xlsFilas.Add(new Dictionary<string, object>
                    {
                        ["Campo1"] = "",
                        ["Campo2"] = "",
                        ["Campo3"] = "",
                        ["Campo4"] = 0,
                        ["Campo5"] = "",
                        ["Campo6"] = "",
                        ["Campo7"] = null,
                        ["Campo8"] = "Sin registros"
                    });
                }
                using var _xlsStream = new MemoryStream();
                // The true argument writes the dictionary keys as the header row of sheet "Hoja1".
                MiniExcel.SaveAs(_xlsStream, _xlsFilas, true, "Hoja1", ExcelType.XLSX, null);
                // ToArray copies the buffer before the using block disposes the stream.
                return File(_xlsStream.ToArray(), "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet", $"proveedor_{proveedorId}.xlsx");
            }
            catch (Exception _xlsEx)
            {
                _logger.LogError(_xlsEx, "CF exportar-excel error");
                return StatusCode(500, new { ok = false, mensaje = "Error al exportar." });
            }
        }

        [HttpGet("saldos")]
        public async Task<IActionResult> ListarSaldos([FromQuery] string? search, [FromQuery] bool soloSaldo = false, [FromQuery] int page = 1, [FromQuery] int size = 50)
        {
            try
            {
                using var _salConn = ConnFactory.Create(_connectionString);
                // A missing schema is only logged, and the flag is passed to the service so the
                // query can adapt.
                var _salEsquemaOk = await ComprasFlujoService.ExisteEsquemaAsync(_salConn);
                if (!_salEsquemaOk)
                    _logger.LogWarning("CF saldos: esquema no disponible");
                // The size is limited to 1–500 and the page to 1–100000. For example, page=3 and
                // size=50 give an offset of (3−1)×50 = 100, and size=0 becomes 1. The response
                // echoes the page as it was requested.
                var _salSize = Math.Clamp(size, 1, 500);
                var _salOffset = Math.Max(0, (Math.Clamp(page, 1, 100000) - 1) * _salSize);
                // The accounting database name is resolved from the company RFC, and it is passed
                // on only when DbNameOk accepts it. Otherwise null is passed.
                var _salDb = await ResolverContabDb(_salConn, await AddEmpresaRfc(_salConn));
                var (items, total) = await ComprasFlujoService.ListarSaldosAsync(_salConn, _salEsquemaOk, DbNameOk(_salDb) ? _salDb : null, SaldoRealSql("c"), soloSaldo, search, _salOffset, _salSize);
                return Ok(new { ok = true, total, page, size = _salSize, items });
            }
            catch (Exception _salEx)
            {
                _logger.LogError(_salEx, "CF listar-saldos error");
                return StatusCode(500, new { ok = false, mensaje = "Error al consultar." });
            }
        }

        [HttpGet("proveedores/{provId}/documentos")]
        public async Task<IActionResult> ListarDocumentosProveedor([FromRoute] long provId)
        {
            try
            {
                using var _docConn = ConnFactory.Create(_connectionString);
                var _docEsquemaOk = await ComprasFlujoService.ExisteEsquemaAsync(_docConn);
                // FolioSql and SaldoRealSql supply SQL fragments over table alias "c", which the
                // service places into its query for this supplier.
                var items = await ComprasFlujoService.ListarDocumentosProveedorAsync(_docConn, _docEsquemaOk, FolioSql("c", "folio"), SaldoRealSql("c"), provId);
                return Ok(new { ok = true, items });
            }
            catch (Exception _docEx)
            {
                _logger.LogError(_docEx, "CF documentos-proveedor error provId={ProvId}", provId);
                return StatusCode(500, new { ok = false, mensaje = "Error al consultar." });
            }
        }
    }
}
