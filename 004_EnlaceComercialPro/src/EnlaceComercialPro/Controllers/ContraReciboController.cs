/*
 * Serves HTTP endpoints for contra-recibos, which group invoice folios listed in
 * ECP_DetalleFacturas, and for the payments uploaded against them, querying SQL Server through
 * Dapper with a new connection per request. Callers whose role is neither Admin nor Staff are
 * narrowed to the client id in their "ClienteId" claim before the queries run. Invoice totals and
 * balances come from docDocument rows of type 5 that are not cancelled, with an OUTER APPLY
 * ranking that picks one document per folio. Four methods carry NonAction, so routing does not
 * reach them.
 */
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;
using Dapper;
using System.Security.Claims;
using System.Xml.Serialization;
using EnlaceComercialPro.Services;
using ClaimTypes = System.Security.Claims.ClaimTypes;
using ActualizarPagoRequest = EnlaceComercialPro.Modulos.Finanzas.Modelos.ActualizarPagoRequest;

namespace EnlaceComercialPro.Controllers
{
    using EnlaceComercialPro.Repositories;

    [Authorize]
    [ApiController]
    [EnlaceComercialPro.Filters.RequiresModule("MOD_CONTRARECIBOS", "MOD_FINANCIERO")]
    public partial class ContraReciboController : Controller
    {
        private readonly ICompanyContext _companyContext;
        private readonly string _rutaDocumentosXml;
        private readonly IDashboardRepository _dashboardRepository;
        private readonly ILogger<ContraReciboController> _logger;

        /// <summary>
        /// Returns one page of contra-recibos with client name, date, trimmed plant, distinct
        /// invoice count, summed total and balance, and the number of uploaded payments. Each
        /// filter is appended only when supplied, so a null or empty string means no filter.
        /// </summary>
        [HttpGet("/api/EnlaceComercialPro/buscar-registros")]
        public async Task<IActionResult> BuscarRegistros([FromQuery] int? clienteId, [FromQuery] string inicio, [FromQuery] string fin, [FromQuery] string folio, [FromQuery] string estatus, [FromQuery] int offset = 0, [FromQuery] int limit = 50)
        {
            try
            {
                // Admin and Staff keep the requested clienteId. Anyone else has it replaced by
                // their ClienteId claim, and a missing or empty claim leaves the query-string
                // value in place. int.Parse throws on a non-numeric claim, which the catch turns
                // into a 500.
                var role = User.Claims.FirstOrDefault(c => c.Type == ClaimTypes.Role)?.Value ?? "";
                if (role != "Admin" && role != "Staff")
                {
                    var userClienteId = User.Claims.FirstOrDefault(c => c.Type == "ClienteId")?.Value;
                    if (!string.IsNullOrEmpty(userClienteId)) clienteId = int.Parse(userClienteId);
                }

                // The DISTINCT subquery counts and sums a folio listed twice in one contra-recibo
                // only once. The OUTER APPLY ranks totals above 0.01 first, then documents with an
                // SAT UUID, then the newest DocumentID. A folio with no matching invoice still
                // counts but adds 0 through ISNULL. WHERE 1=1 lets every filter begin with AND.
                using var db = new SqlConnection(_connectionString);
                string sql = @"
                    SELECT m.IdContraRecibo as id, c.OfficialName as cliente, m.FechaCR as fecha, LTRIM(RTRIM(m.Planta)) as planta, 
                            COUNT(d.Folio) as facturas, 
                            SUM(ROUND(CAST(ISNULL(doc.Total, 0) AS DECIMAL(18,2)), 2)) as total, 
                            SUM(ROUND(CAST(ISNULL(doc.Balance, 0) AS DECIMAL(18,2)), 2)) as saldo,
                            (SELECT COUNT(1) FROM ECP_PagosRecibidos p WITH(NOLOCK) WHERE p.IdContraRecibo = m.IdContraRecibo) as pagosSubidos
                    FROM (SELECT DISTINCT Folio, IdContraRecibo FROM ECP_DetalleFacturas WITH(NOLOCK)) d
                    INNER JOIN ECP_ContraRecibos m ON d.IdContraRecibo = m.IdContraRecibo
                    INNER JOIN orgBusinessEntity c WITH(NOLOCK) ON m.BusinessEntityID = c.BusinessEntityID
                    OUTER APPLY (
                        SELECT TOP 1 doc.Total, doc.Balance
                        FROM docDocument doc WITH(NOLOCK) 
                        LEFT JOIN docDocumentCFDiSAT sat WITH(NOLOCK) ON doc.DocumentID = sat.DocumentID
                        WHERE doc.Folio = d.Folio
                          AND doc.CancelledOn IS NULL 
                          AND doc.DocumentTypeID = 5
                        ORDER BY 
                            CASE WHEN doc.Total > 0.01 THEN 1 ELSE 0 END DESC, -- Prioridad a montos reales
                            CASE WHEN sat.UUID IS NOT NULL THEN 1 ELSE 0 END DESC,
                            doc.DocumentID DESC, 
                            doc.Total DESC
                    ) doc
                    WHERE 1=1 ";

                if (clienteId.HasValue) sql += " AND m.BusinessEntityID = @clienteId ";
                if (!string.IsNullOrEmpty(inicio)) sql += " AND m.FechaCR >= @inicio ";
                if (!string.IsNullOrEmpty(fin)) sql += " AND m.FechaCR <= @fin ";
                // Matches the contra-recibo number exactly as text, or any contained invoice folio
                // by substring. For example, "12" matches contra-recibo 12 and also folios "A120"
                // or "312".
                if (!string.IsNullOrEmpty(folio)) sql += " AND (CAST(m.IdContraRecibo AS VARCHAR) = @folio OR m.IdContraRecibo IN (SELECT IdContraRecibo FROM ECP_DetalleFacturas WHERE Folio LIKE @folioFiltro)) ";

                // Filtro por estatus de pago
                string aging = "";
                // The balance is only known after grouping, so status filters go into HAVING with
                // 1.00 as tolerance. A balance of 0.80 is PAGADAS. A balance of 1.50 with one
                // uploaded payment is EN_REVISION, and with none it is PENDIENTES. CON_ADEUDO is
                // any balance above 1.00, whatever the payments. An unrecognised value adds no
                // filter.
                if (!string.IsNullOrEmpty(estatus))
                {
                    if (estatus == "PAGADAS") 
                        aging = " HAVING SUM(ROUND(CAST(ISNULL(doc.Balance, 0) AS DECIMAL(18,2)), 2)) <= 1.00 ";
                    else if (estatus == "EN_REVISION") 
                        aging = " HAVING SUM(ROUND(CAST(ISNULL(doc.Balance, 0) AS DECIMAL(18,2)), 2)) > 1.00 AND (SELECT COUNT(1) FROM ECP_PagosRecibidos p WITH(NOLOCK) WHERE p.IdContraRecibo = m.IdContraRecibo) > 0 ";
                    else if (estatus == "PENDIENTES") 
                        aging = " HAVING SUM(ROUND(CAST(ISNULL(doc.Balance, 0) AS DECIMAL(18,2)), 2)) > 1.00 AND (SELECT COUNT(1) FROM ECP_PagosRecibidos p WITH(NOLOCK) WHERE p.IdContraRecibo = m.IdContraRecibo) = 0 ";
                    else if (estatus == "CON_ADEUDO") 
                        aging = " HAVING SUM(ROUND(CAST(ISNULL(doc.Balance, 0) AS DECIMAL(18,2)), 2)) > 1.00 ";
                }

                // HAVING has to sit between GROUP BY and ORDER BY, and SQL Server requires the
                // ORDER BY for OFFSET/FETCH to be valid.
                sql += " GROUP BY m.IdContraRecibo, c.OfficialName, m.FechaCR, m.Planta " + aging + " ORDER BY m.IdContraRecibo DESC";
                
                // offset and limit go through unchecked. SQL Server rejects a negative offset or a
                // fetch count below 1, and that error comes back as a 500.
                sql += " OFFSET @offset ROWS FETCH NEXT @limit ROWS ONLY";

                var p = new DynamicParameters();
                p.Add("@clienteId", clienteId);
                p.Add("@inicio", inicio);
                p.Add("@fin", fin);
                p.Add("@folio", folio);
                // Wraps the folio in % for the LIKE. A null folio gives "%%", but that parameter
                // is only referenced when the folio filter was appended.
                p.Add("@folioFiltro", "%" + folio + "%");
                p.Add("@offset", offset);
                p.Add("@limit", limit);
                p.Add("@estatus", estatus);

                var data = await db.QueryAsync(sql, p);
                // Each dynamic row is cast to a dictionary so it serializes as a JSON object keyed
                // by the SQL aliases.
                return Ok(data.Select(x => (IDictionary<string, object>)x).ToList());
            }
            catch (Exception ex) { return StatusCode(500, new { message = ex.Message }); }
        }

        [NonAction] // route served by the fuller copy
        [HttpGet("/api/EnlaceComercialPro/obtener-info-factura/{folio}/{clienteId}")]
        public async Task<IActionResult> ObtenerInfoFactura(string folio, int clienteId, [FromQuery] int? crId = null)
        {
            // Checks a folio before it joins a contra-recibo. It rejects folios already used
            // elsewhere, missing or cancelled invoices, and invoices owned by another client, and
            // otherwise returns the total, a stamped flag and the plant. Every outcome, exceptions
            // included, is a 200 with a success flag.
            try {
                using var db = new SqlConnection(_connectionString);
                // Leading letters are stripped so "ABC123" also finds rows stored as "123". A
                // folio made only of letters becomes empty.
                var folioLimpio = System.Text.RegularExpressions.Regex.Replace(folio ?? "", @"^[A-Za-z]+", "").Trim();
                
                // Validación de duplicados
                var idCR = await db.QueryFirstOrDefaultAsync<int?>("SELECT IdContraRecibo FROM ECP_DetalleFacturas WHERE Folio = @folio OR Folio = @folioLimpio", new { folio, folioLimpio });
                // crId lets the contra-recibo being edited keep its own folios. When crId is null,
                // any existing link counts as a conflict. If the folio sits in several
                // contra-recibos, the first row returned is the one reported.
                if (idCR.HasValue && idCR != crId)
                {
                    // Only the first payment's reception folio is quoted in the message.
                    var folRecep = await db.QueryFirstOrDefaultAsync<string>("SELECT FolioRecepcion FROM ECP_PagosRecibidos WHERE IdContraRecibo = @id", new { id = idCR });
                    var msgPago = !string.IsNullOrEmpty(folRecep) ? $" y está pagado con el comprobante {folRecep}." : ".";
                    return Ok(new { success = false, message = $"¡Alto! El folio {folio} ya está en el Contra Recibo #{idCR}{msgPago}" });
                }

                // The third condition matches a caller who sent prefix plus number, e.g. prefix
                // "A" and folio "123" match "A123". Among the matches, the highest total and then
                // the newest DocumentID wins.
                var info = await db.QueryFirstOrDefaultAsync<dynamic>(@"
                    SELECT TOP 1 ROUND(CAST(ISNULL(doc.Total, 0) AS DECIMAL(18,2)), 2) as TotalesTotal, v.CFDIFolioFiscal, doc.BusinessEntityID as IdClienteFactura, ISNULL(doc.Title, '') as PlantaFactura
                    FROM docDocument doc WITH(NOLOCK) 
                    LEFT JOIN vwCFDDocuments v WITH(NOLOCK) ON doc.Folio = v.Folio 
                    WHERE (doc.Folio = @folio OR doc.Folio = @folioLimpio OR (ISNULL(doc.FolioPrefix,'') + doc.Folio) = @folio)
                      AND doc.CancelledOn IS NULL 
                      AND doc.DocumentTypeID = 5
                    ORDER BY doc.Total DESC, doc.DocumentID DESC", new { folio, folioLimpio });

                if (info == null) return Ok(new { success = false, message = "La factura no existe o está cancelada." });

                IDictionary<string, object> row = (IDictionary<string, object>)info;
                // The cast gives null when the value is DBNull or not a boxed int, and the owner
                // check is then skipped.
                var idFactura = row["IdClienteFactura"] as int?;
                if (idFactura.HasValue && idFactura != clienteId) return Ok(new { success = false, message = "¡ERROR! Esta factura le pertenece a OTRO CLIENTE." });

                var saldoLimpio = 0m;
                // saldo carries the rounded invoice total, parsed with invariant culture. A failed
                // parse leaves it at 0.
                decimal.TryParse(row["TotalesTotal"]?.ToString() ?? "0", System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, out saldoLimpio);

                return Ok(new { success = true, saldo = saldoLimpio, timbrada = !string.IsNullOrEmpty(row["CFDIFolioFiscal"]?.ToString()), plantaFactura = row["PlantaFactura"]?.ToString()?.Trim() });
            } catch (Exception ex) { return Ok(new { success = false, message = "Error interno: " + ex.Message }); }
        }

        /// <summary>
        /// Returns the contra-recibo header and its invoices, each with trimmed folio, plant,
        /// rounded amount and stamped flag, ordered by Orden and then folio.
        /// </summary>
        [NonAction] // route served by the fuller copy
        [HttpGet("/api/EnlaceComercialPro/registro/{id}")]
        public async Task<IActionResult> GetRegistro(int id)
        {
            try
            {
                using var db = new SqlConnection(_connectionString);
                var header = await db.QueryFirstOrDefaultAsync<dynamic>("SELECT BusinessEntityID as IdCliente, FechaCR as Fecha, Planta FROM ECP_ContraRecibos WHERE IdContraRecibo = @id", new { id });
                if (header == null) return NotFound();

                var role = User.Claims.FirstOrDefault(c => c.Type == ClaimTypes.Role)?.Value ?? "";
                // When a non-staff caller's ClienteId differs from the owner, the response is the
                // same 404 as for an unknown id. A claim that is missing, empty or "0" skips this
                // check.
                if (role != "Admin" && role != "Staff")
                {
                    var userClienteId = User.Claims.FirstOrDefault(c => c.Type == "ClienteId")?.Value;
                    if (!string.IsNullOrEmpty(userClienteId) && userClienteId != "0" && Convert.ToInt32(((IDictionary<string, object>)header)["IdCliente"]) != int.Parse(userClienteId)) return NotFound();
                }

                // DISTINCT over folio, plant and Orden collapses repeated detail rows, and a null
                // Orden becomes 0, which sorts first. This OUTER APPLY puts stamped documents
                // ahead of higher totals, while the search ranks positive totals first.
                var facturas = await db.QueryAsync(@"
                    SELECT 
                        LTRIM(RTRIM(df.Folio)) as folio, 
                        LTRIM(RTRIM(df.Planta)) as planta, 
                        ROUND(CAST(ISNULL(dinfo.Total, 0) AS DECIMAL(18,2)), 2) as monto,
                        CAST(CASE WHEN dinfo.CFDIFolioFiscal IS NOT NULL THEN 1 ELSE 0 END AS BIT) as timbrado
                    FROM (SELECT DISTINCT Folio, IdContraRecibo, Planta, ISNULL(Orden, 0) as Orden FROM ECP_DetalleFacturas WITH(NOLOCK)) df 
                    OUTER APPLY (
                        SELECT TOP 1 doc.Total, v.CFDIFolioFiscal
                        FROM docDocument doc WITH(NOLOCK) 
                        LEFT JOIN vwCFDDocuments v WITH(NOLOCK) ON doc.DocumentID = v.DocumentID 
                        WHERE doc.Folio = df.Folio 
                          AND doc.CancelledOn IS NULL 
                          AND doc.DocumentTypeID = 5
                        ORDER BY CASE WHEN v.CFDIFolioFiscal IS NOT NULL THEN 1 ELSE 0 END DESC, doc.Total DESC, doc.DocumentID DESC
                    ) dinfo
                    WHERE df.IdContraRecibo = @id ORDER BY df.Orden ASC, df.Folio ASC", new { id });

                var h = (IDictionary<string, object>)header;
                var list = facturas.Select(x => (IDictionary<string, object>)x).ToList();
                return Ok(new { clienteId = h["IdCliente"], fecha = h["Fecha"], planta = h["Planta"], facturas = list });
            }
            catch (Exception ex) { return StatusCode(500, new { message = ex.Message }); }
        }

        /// <summary>
        /// Sums a client's type-5 documents that are neither cancelled nor deleted, for the chosen
        /// month, the chosen year and all time.
        /// </summary>
        [HttpGet("/api/EnlaceComercialPro/ventas-resumen")]
        public async Task<IActionResult> GetVentasResumen([FromQuery] int clienteId, [FromQuery] int? mes, [FromQuery] int? anio)
        {
            try {
                // The date column is read from sys.columns: the first docDocument column, in
                // column order, whose system_type_id is in the listed set and whose name lacks
                // "Cancel". CreatedOn is used when none is found.
                using var db = new SqlConnection(_connectionString);
                
                // Detectar columna de fecha válida
                string dateCol = await db.QueryFirstOrDefaultAsync<string>("SELECT TOP 1 name FROM sys.columns WHERE object_id = OBJECT_ID('docDocument') AND system_type_id IN (40, 42, 43, 58, 61) AND name NOT LIKE '%Cancel%' ORDER BY column_id") ?? "CreatedOn";
                
                var role = User.Claims.FirstOrDefault(c => c.Type == ClaimTypes.Role)?.Value ?? "";
                if (role != "Admin" && role != "Staff")
                {
                    var userClienteId = User.Claims.FirstOrDefault(c => c.Type == "ClienteId")?.Value;
                    // Unlike the search, a claim of "0" is ignored here and the requested
                    // clienteId stays.
                    if (!string.IsNullOrEmpty(userClienteId) && userClienteId != "0") clienteId = int.Parse(userClienteId);
                }

                // A missing mes or anio defaults to the server's current month or year, each on
                // its own.
                int m = mes ?? DateTime.Now.Month;
                int y = anio ?? DateTime.Now.Year;

                // A column name can't be a SQL parameter, so dateCol is interpolated. It holds
                // either a name read from sys.columns or the literal fallback.
                string sql = $@"
                    SELECT 
                        ISNULL(SUM(CASE WHEN MONTH({dateCol}) = @mesActual AND YEAR({dateCol}) = @anioActual THEN Total ELSE 0 END), 0) as VentasMes,
                        ISNULL(SUM(Total), 0) as VentasHistoricas,
                        ISNULL(SUM(CASE WHEN YEAR({dateCol}) = @anioActual THEN Total ELSE 0 END), 0) as VentasAnio
                    FROM docDocument WITH(NOLOCK)
                    WHERE DocumentTypeID=5 AND BusinessEntityID=@clienteId AND CancelledOn IS NULL AND DeletedOn IS NULL
                ";

                // An aggregate with no GROUP BY returns one row even when nothing matches, and
                // ISNULL then yields zeros. The zero response below handles a null result in the
                // same way.
                var res = await db.QueryFirstOrDefaultAsync(sql, new { clienteId, mesActual = m, anioActual = y });
                if(res != null) {
                   var d = (IDictionary<string, object>)res;
                   return Ok(new { 
                      VentasMes = d["VentasMes"], 
                      VentasHistoricas = d["VentasHistoricas"],
                      VentasAnio = d["VentasAnio"]
                   });
                }
                return Ok(new { VentasMes = 0, VentasHistoricas = 0, VentasAnio = 0 });
            } catch (Exception ex) { return StatusCode(500, new { message = ex.Message }); }
        }

        /// <summary>
        /// Restricted to Admin and Gerente. It deletes payment records by reception folio and then
        /// removes the stored file.
        /// </summary>
        [NonAction] // route served by the fuller copy
        [HttpDelete("/api/EnlaceComercialPro/eliminar-pago/{folio}")]
        [Authorize(Roles = "Admin,Gerente")] // Protegemos la eliminación
        public async Task<IActionResult> EliminarPago(string folio)
        {
            using SqlConnection db = new SqlConnection(_connectionString);
            // Obtener la ruta física del archivo antes de borrar el registro
            string rutaArchivo = await db.QueryFirstOrDefaultAsync<string>(
                "SELECT RutaArchivo FROM ECP_PagosRecibidos WHERE FolioRecepcion = @folio",
                new { folio }
            );

            // Every row with this folio is deleted, but only one path was read, so with duplicate
            // rows only one file is removed.
            int filas = await db.ExecuteAsync(
                "DELETE FROM ECP_PagosRecibidos WHERE FolioRecepcion = @folio",
                new { folio }
            );

            // When nothing was deleted the file is left alone and the response is 404.
            if (filas == 0) return NotFound();

            // Liberar el espacio físico en el servidor
            if (!string.IsNullOrEmpty(rutaArchivo) && System.IO.File.Exists(rutaArchivo))
            {
                // A failed file delete is swallowed, so the caller still gets 200 once the rows
                // are gone.
                try { System.IO.File.Delete(rutaArchivo); } catch { /* Fallo silencioso al borrar archivo físico */ }
            }

            return Ok();
        }

        /// <summary>
        /// Rewrites a stored payment: MontoValidado and the monto and detalles keys of JSON_Acuse
        /// take the request's values, and the other keys are kept.
        /// </summary>
        [NonAction] // route served by the fuller copy
        [HttpPost("/api/EnlaceComercialPro/actualizar-pago-procesado")]
        public async Task<IActionResult> ActualizarPagoProcesado([FromBody] ActualizarPagoRequest req)
        {
            using SqlConnection db = new SqlConnection(_connectionString);

            string folioRecepcion = req.FolioRecepcion;
            // A null or empty reception folio stops here before any query runs.
            if (string.IsNullOrEmpty(folioRecepcion)) return BadRequest("Folio de recepción no proporcionado.");

            // 1. Obtener JSON_Acuse existente
            var registro = await db.QueryFirstOrDefaultAsync(
                "SELECT * FROM ECP_PagosRecibidos WHERE FolioRecepcion = @folio",
                new { folio = folioRecepcion });

            if (registro == null) return NotFound("Pago no encontrado.");

            // Deserializing into Dictionary<string, object> keeps the untouched keys as
            // JsonElement values, which serialize back unchanged.
            var acuseDict = System.Text.Json.JsonSerializer.Deserialize<Dictionary<string, object>>(registro.JSON_Acuse.ToString()!);

            // 2. Preparar merge
            acuseDict!["monto"] = req.NuevoMonto;
            // detalles is replaced as a whole by the request's invoice list, not merged with the
            // earlier entries.
            acuseDict["detalles"] = req.NuevasFacturas;

            string newJson = System.Text.Json.JsonSerializer.Serialize(acuseDict);

            // 3. Guardar en BD
            await db.ExecuteAsync(@"
                UPDATE ECP_PagosRecibidos 
                SET MontoValidado = @monto, 
                    JSON_Acuse = @json 
                WHERE FolioRecepcion = @folio",
                new { monto = req.NuevoMonto, json = newJson, folio = folioRecepcion });

            // Returns the merged acknowledgment. Exceptions are not caught here, unlike the query
            // endpoints.
            return Ok(acuseDict);
        }
    }
}
