/*
 * Reads journal voucher data with Dapper from one SQL Server view. The view's column list is
 * looked up from sys.columns on every call, so filters, sort column and key column adapt to
 * whatever columns the view exposes. ListarAsync and DetalleAsync each open their own connection
 * and call ColumnasAsync first. An empty column list is treated as the view being absent, so they
 * return null or a SinVista status instead of throwing. ListarAsync runs one batch that returns a
 * filtered, sorted page plus the filtered row count. PendientesDeSincronizarAsync does not use the
 * view and returns queue ids that have no matching ledger entry.
 */
using Dapper;
using Microsoft.Data.SqlClient;
using System.Data;
using System.Text;

namespace EnlaceComercialPro.Modulos.Contabilidad.Datos
{
    // ------------------------------------------------------------
    // Fuente de datos de la Lista de polizas, del detalle de una poliza y de los pendientes de
    // sincronizar con el calendario. LECTURA pura (Dapper) sobre la vista operativa
    // dbo.vwLBSAccountingPolizasList; las columnas se detectan en vivo.
    // ------------------------------------------------------------
    public static class PolizasDatos
    {
        // Vista operativa unica. Si la vista aun no opera en el servidor, el listado devuelve
        // Sin datos y el detalle SinVista, sin lanzar excepcion.
        public const string VistaPolizas = "vwLBSAccountingPolizasList";

        // ---- columnas de la vista (SELECT * -> claves del dictionary) ----
        public static async Task<List<string>> ColumnasAsync(SqlConnection db, string vista) =>
            (await db.QueryAsync<string>(
                @"SELECT c.name FROM sys.columns c 
                  JOIN sys.objects o ON o.object_id=c.object_id
                  WHERE o.name=@vw ORDER BY c.column_id", new { vw = vista })).ToList();

        /// <summary>
        /// The match ignores case, so a request for Fecha also accepts a view column named FECHA;
        /// an empty list always yields false.
        /// </summary>
        public static bool TieneColumna(List<string> cols, string name) =>
            cols.Any(c => c.Equals(name, StringComparison.OrdinalIgnoreCase));

        // ---- Listado dinamico server-side: filtros sobre las COLUMNAS REALES de la vista,
        // ORDER BY sobre una columna existente y paginacion OFFSET/FETCH, mas el total filtrado.
        public static async Task<PolizasPagina?> ListarAsync(
            string connectionString,
            DateTime?    fechaIni,
            DateTime?    fechaFin,
            int?         ejercicio,
            int?         periodo,
            int?         tipo,
            string       folio,
            string       concepto,
            int          offset,
            int          size,
            string       orderBy,
            string       orderDir)
        {
            // The using declaration disposes the connection when the method returns, after the
            // multi-reader declared later has been disposed.
            using var db = new SqlConnection(connectionString);
            await db.OpenAsync();
            // Names come back in column_id order; the lookup filters on object name only, not on
            // schema.
            var cols = await ColumnasAsync(db, VistaPolizas);
            if (cols.Count == 0) 
                return null; // Vista fuera de servicio -> Sin datos
            // Construccion dinamica del WHERE segun parametros disponibles
            var whereClause = new StringBuilder("WHERE 1=1");
            // Only filter values go through parameters; column names are literals written here, so
            // each filter is appended only when the view has that column and is otherwise silently
            // dropped rather than causing an invalid-column error.
            var parameters = new DynamicParameters();
            if (fechaIni.HasValue && TieneColumna(cols, "Fecha"))
            {
                // The date range is half-open: fechaIni is included and fechaFin is excluded, so
                // midnight of one day to midnight of the next covers exactly that day.
                whereClause.Append(" AND Fecha >= @fechaIni");
                parameters.Add("fechaIni", fechaIni.Value);
            }
            
            if (fechaFin.HasValue && TieneColumna(cols, "Fecha"))
            {
                whereClause.Append(" AND Fecha < @fechaFin");
                parameters.Add("fechaFin", fechaFin.Value);
            }
            
            if (ejercicio.HasValue && TieneColumna(cols, "SHOrder"))
            {
                whereClause.Append(" AND SHOrder = @ejercicio");
                parameters.Add("ejercicio", ejercicio.Value);
            }
            
            if (periodo.HasValue && TieneColumna(cols, "BSOrder"))
            {
                whereClause.Append(" AND BSOrder = @periodo");
                parameters.Add("periodo", periodo.Value);
            }
            
            if (tipo.HasValue)
            {
                if (TieneColumna(cols, "TpID"))
                {
                    whereClause.Append(" AND TpID = @tipo");
                    parameters.Add("tipo", tipo.Value);
                }
                else if (TieneColumna(cols, "TPID"))
                {
                    whereClause.Append(" AND TPID = @tipo");
                    parameters.Add("tipo", tipo.Value);
                }
            }
            
            if (!string.IsNullOrWhiteSpace(folio))
            {
                if (TieneColumna(cols, "POLIZA"))
                {
                    whereClause.Append(" AND POLIZA LIKE @folio");
                    // The text is wrapped in % for a contains match, so folio 12 matches 12, 120
                    // and A-512; a % or _ typed by the user also acts as a wildcard.
                    parameters.Add("folio", $"%{folio}%");
                }
                else if (TieneColumna(cols, "FOLIO"))
                {
                    whereClause.Append(" AND FOLIO LIKE @folio");
                    parameters.Add("folio", $"%{folio}%");
                }
            }
            
            if (!string.IsNullOrWhiteSpace(concepto) && TieneColumna(cols, "Concepto"))
            {
                whereClause.Append(" AND Concepto LIKE @concepto");
                parameters.Add("concepto", $"%{concepto}%");
            }
            
            // Construccion del ORDER BY: columna pedida si existe, si no los candidatos por defecto
            string orderByField = string.IsNullOrWhiteSpace(orderBy) || !cols.Any(c => c.Equals(orderBy, StringComparison.OrdinalIgnoreCase))
                ? (cols.FirstOrDefault(c => c.Equals("Folio", StringComparison.OrdinalIgnoreCase))
                   ?? cols.FirstOrDefault(c => c.Equals("Fecha", StringComparison.OrdinalIgnoreCase))
                   ?? cols.FirstOrDefault(c => c.Equals("POLIZA", StringComparison.OrdinalIgnoreCase))
                   ?? cols.First())
                : cols.First(c => c.Equals(orderBy, StringComparison.OrdinalIgnoreCase));
            
            // orderByField is always one of the view's own column names, so the caller's orderBy
            // text is never copied into the SQL. An unknown or empty orderBy falls back to Folio,
            // then Fecha, then POLIZA, then the first column. The direction is DESC only when
            // orderDir trims and uppercases to DESC: " desc " gives DESC, while null or anything
            // else gives ASC.
            string direction = (orderDir?.Trim().ToUpperInvariant() == "DESC") ? "DESC" : "ASC";
            
            // OFFSET/FETCH depends on the ORDER BY above; offset counts skipped rows, so page 3
            // with 20 rows per page uses offset 40 and size 20. SQL Server rejects a negative
            // offset or a size below 1.
            parameters.Add("offset", offset);
            parameters.Add("size", size);
            
            // Pagina ordenada server-side y total de filas filtradas
            string sql = $@"SELECT * 
                        FROM {VistaPolizas} 
                        {whereClause}
                        ORDER BY {orderByField} {direction}
                        OFFSET @offset ROWS FETCH NEXT @size ROWS ONLY;
                        
                        SELECT COUNT(*) FROM {VistaPolizas} {whereClause};";
            
            // Both statements share the same WHERE text and parameters, so the count applies the
            // page's filters but not its paging. The result sets must be read in order, page
            // first.
            using var multi = await db.QueryMultipleAsync(sql, parameters);
            // The non-generic ReadAsync yields Dapper dynamic rows, each also usable as
            // IDictionary<string, object>, as DetalleAsync relies on.
            var page = (await multi.ReadAsync()).ToList();
            int total = await multi.ReadSingleAsync<int>();
            
            // The applied sort column and direction are returned because they can differ from the
            // requested orderBy and orderDir.
            return new PolizasPagina(cols, page, total, orderByField, direction);
        }

        // DetalleAsync -- cabecera y movimientos de una poliza sobre la misma vista operativa que
        // ListarAsync; la columna clave se detecta en vivo.
        public static async Task<PolizaDetalle> DetalleAsync(string connectionString, long polizaId)
        {
            // One empty list is shared by every early return, so the movements passed to
            // PolizaDetalle are never null.
            var sinMovimientos = new List<IDictionary<string, object>>();
            using var db = new SqlConnection(connectionString);
            await db.OpenAsync();

            // 1) VISTA: disponible?
            var cList = await ColumnasAsync(db, VistaPolizas);

            if (cList.Count == 0)
                return new PolizaDetalle(PolizaDetalleEstado.SinVista, null, sinMovimientos);

            // 2) CABECERA: determinada por PK canonica (Id) o fallback (POLIZA).
            string? key = cList.FirstOrDefault(c => c.Equals("Id", StringComparison.OrdinalIgnoreCase))
                       ?? cList.FirstOrDefault(c => c.Equals("POLIZA", StringComparison.OrdinalIgnoreCase));
            // Id is preferred over POLIZA. With neither column there is nothing to address a
            // single voucher by, so SinClave is returned.
            if (key == null)
                return new PolizaDetalle(PolizaDetalleEstado.SinClave, null, sinMovimientos);

            // The key name comes from sys.columns and is bracketed, while the id value itself is
            // bound as a parameter.
            var byRef = await db.QueryAsync<object?>(
                $"SELECT * FROM {VistaPolizas} WHERE [{key}] = @id", new { id = polizaId });
            // Only the first matching row becomes the header; any other rows with the same key are
            // not used here.
            var raw = byRef.FirstOrDefault();
            if (raw is null)
                return new PolizaDetalle(PolizaDetalleEstado.NoEncontrada, null, sinMovimientos);
            // A row that is not a dictionary is reported as NoMapeable instead of failing on a
            // cast.
            if (raw is not IDictionary<string, object> cab)
                return new PolizaDetalle(PolizaDetalleEstado.NoMapeable, null, sinMovimientos);

            // 3) MOVIMIENTOS: rama canonica (Id) vs fallback (POLIZA).
            var movDict = new List<IDictionary<string, object>>();
            // A second schema check, this time through INFORMATION_SCHEMA. When Id exists, the
            // movements are every view row whose Id equals polizaId, so the header row is among
            // them.
            bool puedeMov =
                (await db.ExecuteScalarAsync<int>(
                    $@"SELECT COUNT(*) FROM INFORMATION_SCHEMA.COLUMNS
                      WHERE TABLE_NAME = N'{VistaPolizas}' AND COLUMN_NAME = N'Id'")) > 0;
            if (puedeMov)
            {
                var movs = await db.QueryAsync<object?>(
                    $"SELECT * FROM {VistaPolizas} WHERE Id = @pid", new { pid = polizaId });
                // Rows that are not dictionaries are dropped rather than failing the whole detail.
                var movList = movs
                    .Select(r => r as IDictionary<string, object>)
                    .Where(d => d is not null)
                    .Select(d => d!)
                    .ToList<IDictionary<string, object>>();
                movDict.AddRange(movList);
            }
            else
            {
                // This branch runs whenever the POLIZA column exists, whether or not FOLIO exists
                // too.
                bool puedeDice = (await db.ExecuteScalarAsync<int>(
                    $@"SELECT COUNT(*) FROM INFORMATION_SCHEMA.COLUMNS
                      WHERE TABLE_NAME = N'{VistaPolizas}' AND COLUMN_NAME = N'POLIZA'")) > 0;
                if (puedeDice)
                {
                    var movs = await db.QueryAsync<object?>(
                        $"SELECT * FROM {VistaPolizas} WHERE POLIZA = @pid", new { pid = polizaId });
                    movDict.AddRange(movs
                        .Select(r => r as IDictionary<string, object>)
                        .Where(d => d != null)
                        .Select(d => d!)
                        .ToList<IDictionary<string, object>>());
                }
            }

            // Ok is returned even when no movement branch ran or nothing matched, so Ok with an
            // empty list means the header was found but no lines were loaded.
            return new PolizaDetalle(PolizaDetalleEstado.Ok, cab, movDict);
        }

        // PendientesDeSincronizarAsync -- Ids de la cola de importacion al calendario que aun no
        // tienen registro en el ledger de sincronizacion.
        public static async Task<List<long>> PendientesDeSincronizarAsync(string connectionString, int limite, int ejDesde)
        {
            using var db = new SqlConnection(connectionString);
            await db.OpenAsync();
            // A ledger entry counts whether it stores the numeric id or its text form. Only
            // entries with EJERCICIO at or above ejDesde mark an id as synchronised, so an id
            // logged only for an earlier year is listed again. ORDER BY c.Id makes TOP return the
            // lowest pending ids, so limite 50 gives the 50 smallest.
            const string sql = @"
                SELECT TOP (@lim) c.Id
                FROM dbo.InicioXImportarCalendar c
                WHERE NOT EXISTS (
                    SELECT 1 FROM dbo.TB_SYNC_LEDGER L 
                    WHERE (L.POLIZA = c.Id OR L.POLIZA = CAST(c.Id AS VARCHAR(50)))
                    AND L.EJERCICIO >= @ejDesde
                )
                ORDER BY c.Id";
            // limite is bound inside TOP (...), which SQL Server accepts in parentheses; a
            // negative value makes the statement fail.
            var result = await db.QueryAsync<long>(sql, new { lim = limite, ejDesde = ejDesde });
            return result.ToList();
        }
    }
}
