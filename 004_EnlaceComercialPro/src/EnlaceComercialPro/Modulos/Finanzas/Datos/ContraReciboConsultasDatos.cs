/*
 * Runs the read-only Dapper queries behind the counter-receipt screens: a paged, filtered search,
 * duplicate-folio checks, the header and its linked invoices, customer and unlinked-invoice lists,
 * payment history, payment attachments and manual payment records. Every method runs its SQL on
 * the caller's IDbConnection and returns Dapper's task without awaiting it, so the caller owns the
 * connection's lifetime and awaits the result. Several queries accept a folio in either of two
 * forms, the raw value or a copy with hyphens removed, so callers pass both. Most results are
 * dynamic rows, and the SQL column aliases become the property names callers read.
 */
using Dapper;
using EnlaceComercialPro.Modulos.Finanzas.Modelos;
using System.Data;

namespace EnlaceComercialPro.Modulos.Finanzas.Datos
{
    public static class ContraReciboConsultasDatos
    {
        /// <summary>
        /// Builds the search in stages: the fixed SELECT, then a WHERE clause only for each filter
        /// whose input is present, then GROUP BY, an optional HAVING clause for the status,
        /// ordering and paging. All parameters are always bound, even when their clause was not
        /// appended.
        /// </summary>
        public static Task<IEnumerable<dynamic>> BuscarAsync(
            IDbConnection db,
            int? clienteId, string? inicio, string? fin, string? folio, string estatus,
            int offset, int limit)
        {
            // The Facturas column counts distinct mark folios that equal either the receipt folio
            // or a folio built from three ConfigEmpresa values plus MiId with its '.0000000' text
            // removed. For example, a MiId rendered as 42.0000000 adds "42" to the end. The LEFT
            // JOIN to Pago can repeat a receipt row once per payment, and the GROUP BY below
            // collapses those repeats.
            string sql = @" SELECT 
                            S.Id AS ID,
                            S.folio AS [Folio CR],
                            S.FechaCR AS [Fecha CR],
                            S.Planta AS Destino,
                            B.NombreEmpresa AS Cliente,
                        
                            (
                                SELECT COUNT(DISTINCT M.Folio)
                                FROM tbCR_MarcasFactura M
                                WHERE 
                                    (
                                        M.Folio = S.folio 
                                        OR 
                                        M.Folio = (
                                            (
                                                SELECT 
                                                    CAST(CAST(Valor AS int) AS varchar(50)) 
                                                FROM Paquete_EB.ConfigEmpresa 
                                                WHERE Propiedad = 'CapSerDoc'
                                            ) + '/'
                                            + UPPER(
                                                (
                                                    SELECT Valor 
                                                    FROM Paquete_EB.ConfigEmpresa 
                                                    WHERE Propiedad = 'CapAnoDoc'
                                                )
                                            )
                                            + '-' 
                                            + UPPER(
                                                (
                                                    SELECT Valor 
                                                    FROM Paquete_EB.ConfigEmpresa 
                                                    WHERE Propiedad = 'CapDigDoc'
                                                )
                                            ) 
                                            + REPLACE(CAST(S.MiId AS varchar(50)), '.0000000', '')
                                        )
                                    )
                                  AND M.ClienteId = S.BusinessEntityID
                            ) AS [Facturas]
                        FROM tbMaestroContraRecibos S WITH (NOLOCK)
                        LEFT JOIN view_CR_BusinessEntity B ON B.BusinessEntityID = S.BusinessEntityID
                        LEFT JOIN Paquete_EB.Pago P ON P.Folio = S.folio
                        WHERE 1=1
                            ";

            if (clienteId.HasValue)
                sql += " AND S.BusinessEntityID = @ClienteId";

            if (!string.IsNullOrWhiteSpace(inicio))
                sql += " AND S.FechaCR >= @FechaInicio";

            if (!string.IsNullOrWhiteSpace(fin))
                sql += " AND S.FechaCR <= @FechaFin";

            // The LIKE pattern is @TextoBusqueda, built below with the wildcards escaped, so the
            // folio text matches anywhere in S.Folio as a literal.
            if (!string.IsNullOrWhiteSpace(folio))
                sql += " AND S.Folio LIKE @TextoBusqueda";

            // Stays empty when no status is given or the status matches none of the four known
            // words, so no HAVING clause is added.
            string filtroEstatus = "";

            if (!string.IsNullOrWhiteSpace(estatus))
            {
                // APLICADA keeps receipts whose latest payment date is today or earlier. When a
                // receipt has no payment row, its own FechaCR takes the place of the payment date.
                if (estatus.Equals("APLICADA", StringComparison.CurrentCultureIgnoreCase))
                {
                    filtroEstatus = "HAVING CONVERT(DATE, MAX(ISNULL(P.Fecha, S.FechaCR))) <= CONVERT(DATE, GETDATE())";
                }
                else if (estatus.Equals("FUTURA", StringComparison.CurrentCultureIgnoreCase))
                {
                    // FUTURA is the reverse case: the latest payment date, or FechaCR when there
                    // is none, falls after today.
                    filtroEstatus = "HAVING CONVERT(DATE, MAX(ISNULL(P.Fecha, S.FechaCR))) > CONVERT(DATE, GETDATE())";
                }
                else if (estatus.Equals("PENDIENTE", StringComparison.CurrentCultureIgnoreCase))
                {
                    // PENDIENTE keeps receipts for which the LEFT JOIN found no payment row at
                    // all, so every P.Id in the group is NULL.
                    filtroEstatus = "HAVING MAX(P.Id) IS NULL";
                }
                else if (estatus.Equals("VENCIDA", StringComparison.CurrentCultureIgnoreCase))
                {
                    // VENCIDA is PENDIENTE restricted to receipts whose date has already arrived.
                    // S.FechaCR can be used in HAVING because it is one of the GROUP BY columns.
                    filtroEstatus = "HAVING MAX(P.Id) IS NULL AND CONVERT(DATE, S.FechaCR) <= CONVERT(DATE, GETDATE())";
                }
            }

            // The HAVING text has to go between GROUP BY and ORDER BY. SQL Server also needs an
            // ORDER BY before OFFSET/FETCH is allowed.
            sql = sql + " GROUP BY S.Id, S.folio, S.FechaCR, S.Planta, S.MiId, B.NombreEmpresa " + filtroEstatus + " ORDER BY S.Folio DESC";
            // Paging skips @Offset rows and returns @Limit rows. For example, offset 40 with limit
            // 20 returns rows 41 to 60 in descending folio order.
            sql += " OFFSET @Offset ROWS FETCH NEXT @Limit ROWS ONLY;";

            var p = new DynamicParameters();

            p.Add("@ClienteId", clienteId);
            p.Add("@FechaInicio", inicio);
            p.Add("@FechaFin", fin);
            p.Add("@Folio", folio);

            // Wraps the LIKE wildcard characters in brackets so they match literally. "[" is
            // replaced first so the brackets added by the later replacements are not escaped
            // again. For example, "A_1-2" becomes "A[_]1[-]2", and the pattern becomes
            // "%A[_]1[-]2%". A null folio gives "%%".
            string tokenLimpio = (folio ?? "")
                .Replace("[", "[[]")
                .Replace("%", "[%]")
                .Replace("_", "[_]")
                .Replace("-", "[-]");

            p.Add("@TextoBusqueda", $"%{tokenLimpio}%");

            p.Add("@Offset", offset);
            p.Add("@Limit", limit);
            p.Add("@Estatus", estatus);

            return db.QueryAsync<dynamic>(sql, p);
        }
        // ----------------------------------
        //  VALIDACIÓN SERVIDOR DE FOLIO DUPLICADO
        // ----------------------------------
        public static Task<int?> CrConFolioAsync(IDbConnection db, string folio, string folioLimpio, int? scopeDup)
        {
            // A folio is a duplicate if it matches exactly or matches once hyphens are removed. A
            // non-null @ScopeDup leaves that receipt out of the check, so a receipt being edited
            // does not collide with itself. The result is the id of a conflicting receipt, or null
            // when there is none.
            const string CR_CON_FOLIO = @"
SELECT TOP 1 id 
FROM tbMaestroContraRecibos WITH (NOLOCK)
WHERE (folio = @folio OR REPLACE(folio,'-','') = @folioLimpio)
AND (@ScopeDup IS NULL OR id <> @ScopeDup);";
            return db.QueryFirstOrDefaultAsync<int?>(CR_CON_FOLIO, new { folio, folioLimpio, scopeDup });
        }

        public static Task<string?> FolioRecepcionAsync(IDbConnection db, int? idCR)
        {
            // Returns null when no receipt has that id, and also when idCR is null, because the
            // comparison with NULL matches no row.
            const string FOLIO_RECEPCION = @"SELECT folio
FROM tbMaestroContraRecibos
WHERE id = @id";
            return db.QueryFirstOrDefaultAsync<string>(FOLIO_RECEPCION, new { id = idCR });
        }

        public static Task<dynamic?> FacturaPorFolioAsync(IDbConnection db, string folio, string folioLimpio, int clienteId)
        {
            // Looks up an electronic invoice of the given customer by its document folio, raw or
            // without hyphens. The result is null when none matches. Style 23 formats the
            // reception date as yyyy-mm-dd.
            const string fact = @"
SELECT TOP 1
d.FolioAtt,
fe.MiEmpresaID,
fe.NombreEmpresa AS ClienteNombre,
CONVERT(varchar(10), fe.FechaRecepcion, 23) AS FechaRecepcion
FROM Paquete_EB.tbFacturaElectronica fe
LEFT JOIN Paquete_EB.tbDocumentos d ON d.MiId = fe.MiDocumentoID
WHERE fe.MiEmpresaID = @clienteId
AND (d.FolioAtt = @folio OR REPLACE(d.FolioAtt,'-','') = @folioLimpio);";
            return db.QueryFirstOrDefaultAsync(fact, new { folio, folioLimpio, clienteId });
        }
        // ----------------------------------
        //  DETALLE
        // ----------------------------------
        public static Task<dynamic?> EncabezadoAsync(IDbConnection db, int id)
        {
            // Returns one header row or null. facturasMarcadas is 1 when the receipt has at least
            // one invoice mark row. The plant name comes from the selection-criteria table, keyed
            // by the receipt's Planta value.
            const string ENCABEZADO = @"
SELECT
c.Id AS id, c.BusinessEntityID AS clienteId, c.folio, c.FechaCR, c.planta AS plantaId,
c.rutaArchivo, c.nombreArchivo, c.SyncEstatus,
b.NombreEmpresa AS clienteNombre,
p.dato AS plantaNombre,
CASE WHEN EXISTS (SELECT 1 FROM tbCR_MarcasFactura m WITH (NOLOCK) WHERE m.IdCR = @id) THEN 1 ELSE 0 END AS facturasMarcadas
FROM tbMaestroContraRecibos c WITH (NOLOCK)
LEFT JOIN view_CR_BusinessEntity b ON b.BusinessEntityID = c.BusinessEntityID
LEFT JOIN tbCR_CriterioSeleccionDatos p ON p.MiId = c.Planta
WHERE c.Id = @id;";
            return db.QueryFirstOrDefaultAsync<dynamic>(ENCABEZADO, new { id });
        }

        public static Task<IEnumerable<dynamic>> DetalleAsync(IDbConnection db, int id, long cli)
        {
            // Lists the invoices linked to this receipt through mark rows, limited to marks for
            // customer @cli and ordered oldest reception date first.
            const string DETALLE = @"
SELECT
    fe.MiDocumentoID AS MiId,
    d.FolioAtt       AS Folio,
    CONVERT(varchar(10), fe.FechaRecepcion, 23) AS FechaRecepcion,
    fe.ImporteTotal  AS Importe
FROM Paquete_EB.tbFacturaElectronica fe
LEFT JOIN Paquete_EB.tbDocumentos d
    ON d.MiId = fe.MiDocumentoID
WHERE fe.MiDocumentoID IN (
    SELECT DocumentId
    FROM tbCR_MarcasFactura
    WHERE IdCR = @id
      AND ClienteId = @cli
)
ORDER BY fe.FechaRecepcion ASC;";
            return db.QueryAsync<dynamic>(DETALLE, new { id, cli = cli });
        }
        public static Task<IEnumerable<dynamic>> ClientesAsync(IDbConnection db, bool mostrarTodos)
        {
            // The join yields one row per invoice, so DISTINCT reduces the list to one row per
            // customer.
            const string CLIENTES_TODOS = @"
SELECT DISTINCT
    c.BusinessEntityID    AS BusinessEntityID,
    c.NombreEmpresa       AS NombreEmpresa
FROM view_CR_BusinessEntity AS c WITH (NOLOCK)
INNER JOIN Paquete_EB.tbFacturaElectronica AS f WITH (NOLOCK)
        ON f.MiempresaID = c.BusinessEntityID
ORDER BY c.NombreEmpresa;";
            // Keeps only customers who have an invoice received in the last three days of
            // GETDATE().
            const string CLIENTES_SOLO_ACTIVOS = @"
SELECT DISTINCT
    c.BusinessEntityID    AS BusinessEntityID,
    c.NombreEmpresa       AS NombreEmpresa
FROM view_CR_BusinessEntity AS c WITH (NOLOCK)
WHERE EXISTS (
    SELECT 1
    FROM Paquete_EB.tbFacturaElectronica AS f WITH (NOLOCK)
    WHERE f.MiempresaID = c.BusinessEntityID
      AND f.FechaRecepcion >= DATEADD(DAY, -3, GETDATE())
)
ORDER BY c.NombreEmpresa;";

            // When mostrarTodos is false, the list is limited to the recent customers.
            string sql = !mostrarTodos ? CLIENTES_SOLO_ACTIVOS : CLIENTES_TODOS;
            return db.QueryAsync<dynamic>(sql);
        }


        public static Task<IEnumerable<dynamic>> FacturasPendientesAsync(IDbConnection db, int clienteId, string? inicio, string? fin)
        {

            // The LEFT JOIN combined with "m.DocumentId IS NULL" keeps only the customer's
            // invoices that have no mark row on any receipt, that is, invoices not yet linked.
            string sql = $@"
SELECT
    f.MiDocumentoID AS MiId,
    d.FolioAtt AS Folio,
    CONVERT(varchar(10), f.FechaRecepcion, 23) AS FechaRecepcion,
    f.ImporteTotal AS Importe
FROM Paquete_EB.tbFacturaElectronica AS f WITH (NOLOCK)
LEFT JOIN Paquete_EB.tbDocumentos d ON d.MiId = f.MiDocumentoID
LEFT JOIN tbCR_MarcasFactura AS m
      ON m.DocumentId = f.MiDocumentoID
WHERE f.MiempresaID = @clienteId
  AND m.DocumentId IS NULL";

            // Each date bound is optional and is passed as a string for SQL Server to convert when
            // the query runs.
            if (!string.IsNullOrWhiteSpace(inicio)) sql += " AND f.FechaRecepcion >= @inicio";
            if (!string.IsNullOrWhiteSpace(fin)) sql += " AND f.FechaRecepcion <= @fin";

            sql += " ORDER BY f.FechaRecepcion ASC;";

            return db.QueryAsync<dynamic>(sql, new { clienteId, inicio, fin });
        }

        public static Task<IEnumerable<dynamic>> PlantasAsync(IDbConnection db, int clienteId)
        {
            // Returns the customer itself as its only plant, using the same BusinessEntityID for
            // both ClienteId and PlantaId.
            const string PLANTAS = @"SELECT DISTINCT
BusinessEntityID AS ClienteId,
BusinessEntityID AS PlantaId,
NombreEmpresa AS Descripcion
FROM view_CR_BusinessEntity
WHERE BusinessEntityID = @clienteId;";
            return db.QueryAsync<dynamic>(PLANTAS, new { clienteId });
        }
        public static Task<IEnumerable<dynamic>> PagosFacturaAsync(IDbConnection db, string folio, long? miId)
        {
            // Finds payments whose folio equals @folio or equals the folio of document @miId.
            // DiasRestantes counts days from the payment date to today. For example, a payment
            // three days ago gives 3, and one dated tomorrow gives -1. Style 105 formats the date
            // as dd-mm-yyyy.
            string sql = @"
SELECT 
    CONVERT(varchar(10), Fecha, 105) AS FechaFmt,
    DATEDIFF(DAY, Fecha, CONVERT(date, GETDATE())) AS DiasRestantes,
    folio,
    fechaPago,
    ReferenciaPago
FROM Paquete_EB.Pago 
WHERE (Folio = @folio OR Folio IN (SELECT folio FROM Paquete_EB.tbDocumentos WHERE MiId = @miId))
ORDER BY Fecha DESC";
            return db.QueryAsync<dynamic>(sql, new { folio, miId });
        }

        public static Task<string?> RepXmlRutaAsync(IDbConnection db, string folio, long? miId)
        {
            // Returns the RepXML value of the most recent payment by Id, ignoring nulls, blanks
            // and a lone '-'. The result is null when no payment has a usable value.
            string sql = @"
SELECT RepXML
FROM Paquete_EB.Pago 
WHERE (Folio = @folio OR Folio IN (SELECT folio FROM Paquete_EB.tbDocumentos WHERE MiId = @miId))
AND RepXML IS NOT NULL AND LTRIM(RTRIM(RepXML)) <> '' AND RepXML <> '-'
ORDER BY Id DESC;";
            return db.QueryFirstOrDefaultAsync<string>(sql, new { folio, miId });
        }
        public static Task<IEnumerable<dynamic>> HistorialPagosRecientesAsync(IDbConnection db, int? clienteId)
        {
            // The customer filter goes into the SQL only when clienteId has a value, and the
            // parameter object is null otherwise. Both cases are limited to payments from the last
            // 15 days.
            string sql = @"
SELECT 
    BusinessEntityID,
    folio AS FolioCR,
    CONVERT(varchar(10), fecha, 23) AS FechaPago,
    busquedafolio AS Factura
FROM Paquete_EB.Pago 
WHERE 1=1 " + (clienteId.HasValue ? " AND BusinessEntityID = @ClienteId" : "") + @" 
  AND fecha >= DATEADD(day, -15, GETDATE())
ORDER BY Fecha DESC;";
            return db.QueryAsync<dynamic>(sql, clienteId.HasValue ? new { ClienteId = clienteId.Value } : null);
        }

        // ----------------------------------
        //  DESCARGA Y ANEXOS
        // ----------------------------------
        public static Task<long?> DuenoAsync(IDbConnection db, int id)
        {
            // Returns the customer that owns the receipt, or null when the id does not exist.
            const string DUENO = @"SELECT BusinessEntityID FROM tbMaestroContraRecibos WHERE Id = @id;";
            return db.ExecuteScalarAsync<long?>(DUENO, new { id });
        }

        public static Task<IEnumerable<dynamic>> PagosBritevexAsync(IDbConnection db, int id)
        {
            // Gathers payments recorded against the receipt folio or against the folio of any
            // invoice marked on it. Rows with no method, reference or payment form are skipped.
            const string BRITEVEX = @"
SELECT Folio, FechaPago AS FechaPago, ReferenciaPago, MetodoPago, FormaPago
FROM Paquete_EB.Pago 
WHERE (Folio = (SELECT folio FROM tbMaestroContraRecibos WHERE id = @id) 
    OR Folio IN (SELECT folio FROM Paquete_EB.tbDocumentos d WHERE d.MiId IN (SELECT DocumentId FROM tbCR_MarcasFactura WHERE IdCR = @id)))
    AND (MetodoPago IS NOT NULL OR ReferenciaPago IS NOT NULL OR FormaPago IS NOT NULL)
ORDER BY Fecha;";
            return db.QueryAsync<dynamic>(BRITEVEX, new { id });
        }

        public static Task<IEnumerable<dynamic>> PagosManualesAsync(IDbConnection db, int id)
        {
            // ISNULL turns missing name and file fields into empty strings. Style 120 cut to 16
            // characters gives creadoEn as yyyy-mm-dd hh:mi. Rows are ordered by date, with id as
            // the tiebreaker.
            const string MANUALES = @"
SELECT
    id,
    tipo,
    ISNULL(nombre, '') AS nombre,
    REPLACE(CONVERT(varchar(10), fecha, 105), '.', '/') AS fecha,
    monto,
    metodoPago,
    referencia,
    ISNULL(rutaArchivo, '') AS rutaArchivo,
    ISNULL(nombreArchivo, '') AS nombreArchivo,
    creadoPor,
    CONVERT(varchar(16), creadoEn, 120) AS creadoEn
FROM Paquete_EB.tbCR_ComplementosPago
WHERE idCR = @id
ORDER BY fecha, id;";
            return db.QueryAsync<dynamic>(MANUALES, new { id });
        }
        public static Task<IEnumerable<dynamic>> ResumenPagosManualesAsync(IDbConnection db, int id)
        {
            // Always returns a single row. With no records, cant is 0 and montoTotal is NULL,
            // because SUM over an empty set is NULL.
            const string RESUMEN = @"
SELECT SUM(ISNULL(monto, 0)) AS montoTotal, COUNT(1) AS cant
FROM Paquete_EB.tbCR_ComplementosPago
WHERE idCR = @id;";
            return db.QueryAsync<dynamic>(RESUMEN, new { id });
        }

    }
}
