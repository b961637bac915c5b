/*
 * Members the FinanzasController pieces call and that stand in no piece, written from their
 * callers. The reconciliation look-ups use the tables the older finance API (Controllers/
 * FinanzasController) reads and writes: ECP_EstadosCuenta, ECP_PagosRecibidos,
 * docFinancialOperation and ECP_Conciliacion. Look-ups whose SQL is not in the source read
 * FinanzasControladoresSql (compile-only). DbHelper, ArchivoStorage and Proc are the names the
 * pieces use for the company connection and the documents root.
 */
using System.Data;
using System.IO.Compression;
using System.Security.Claims;
using System.Xml.Linq;
using Dapper;
using EnlaceComercialPro.Modulos.Finanzas.Datos;
using EnlaceComercialPro.Modulos.Finanzas.Modelos;
using EnlaceComercialPro.Modulos.Finanzas.Servicios;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Finanzas.Controllers
{
    public partial class FinanzasController
    {
        /// <summary>
        /// Each access builds a new record around the current connection string, and
        /// GetConnectionStringAsync hands that string back as an already completed task.
        /// </summary>
        private ConexionFinanzas DbHelper => new(_connectionString);

        /// <summary>
        /// Each access builds a new record over the documents root, and a null root becomes an
        /// empty string. ResolveReceptionPath then returns null for every path, because it rejects
        /// a blank root.
        /// </summary>
        private RaizRecepciones ArchivoStorage => new(_rutaDocumentosXml ?? "");

        private sealed record ConexionFinanzas(string Cnn)
        {
            public Task<string> GetConnectionStringAsync() => Task.FromResult(Cnn);
        }

        private sealed record RaizRecepciones(string Raiz)
        {
            /// <summary>
            /// Returns the root exactly as stored, not normalised. Callers pass it back into
            /// ResolveReceptionPath, which does the normalising.
            /// </summary>
            public string GetReceptionStorageRoot() => Raiz;

            // A stored relative path resolves inside the root only; anything else gives null.
            public string? ResolveReceptionPath(string raiz, string? relativa)
            {
                if (string.IsNullOrWhiteSpace(raiz) || string.IsNullOrWhiteSpace(relativa)) return null;
                // The trailing separator keeps a sibling folder from passing the prefix test: with
                // root "/data/docs", the path "/data/docs2/x" does not start with "/data/docs/".
                var baseCompleta = Path.GetFullPath(raiz).TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar;
                // Backslashes become slashes and leading slashes are dropped so Path.Combine does
                // not take the stored path as rooted. GetFullPath collapses "..", so "\\a\\b.xml"
                // gives "/data/docs/a/b.xml" while "../x" lands outside the root.
                var completa = Path.GetFullPath(Path.Combine(baseCompleta, relativa.Replace('\\', '/').TrimStart('/')));
                // The prefix test is ordinal and so case-sensitive here, unlike EstaDentroDeRaices
                // below, which ignores case.
                return completa.StartsWith(baseCompleta, StringComparison.Ordinal) ? completa : null;
            }
        }

        /// <summary>
        /// The date is passed in as text, so SelloValidoConFecha can rebuild the chain for a
        /// candidate date other than the one in the XML.
        /// </summary>
        private static string CadenaOriginalUnica(XElement comprobante, XNamespace cfdi, string fecha)
            => CfdiCadenaOriginal.Construir(comprobante, cfdi, fecha);

        // An invoice document is served only once stamped: estado 3 or 4 in dbo.documentos, the
        // states the XML download prefers.
        private async Task<bool> DocTimbradoOKAsync(Repositories.IDashboardRepository repositorio, ILogger logger, string? rutaDocumentos, long idDocumento)
        {
            try
            {
                await using var db = new SqlConnection(_connectionString);
                // No matching row yields null, which is neither 3 nor 4, so an unknown id counts
                // as not stamped.
                var estado = await db.QueryFirstOrDefaultAsync<int?>("SELECT estado FROM dbo.documentos WHERE Id = @idDocumento", new { idDocumento });
                return estado is 3 or 4;
            }
            catch (Exception ex)
            {
                // A failed read is logged and answered as not stamped, so callers refuse the
                // document instead of surfacing the exception.
                logger.LogWarning(ex, "No se pudo leer el estado del documento {IdDocumento}", idDocumento);
                return false;
            }
        }

        // The CFDI 4.0 rebuilt from the issued document (CpDocumentoEmitido); staff (the footer flag) may print a draft.
        private async Task<(string? Xml, Dictionary<string, string>? Tokens)> ReconstruirCfdiXmlDesdeBd(long documentId, bool incluirPieGeneradoPor = false)
            => await ObtenerTagsDesdeDocumentoAsync(documentId, incluirPieGeneradoPor);

        /// <summary>
        /// The statement runs inside the caller's transaction, so it commits or rolls back with the
        /// closing it belongs to.
        /// </summary>
        private static Task PropagarPcpsCobroContratoConciliableAsync(SqlConnection cn, IDbTransaction tx, int idCierre)
            => cn.ExecuteAsync(FinanzasControladoresSql.PropagarPcpsCobroContratoConciliable, new { idCierre }, tx);

        /// <summary>
        /// Only deposits (Abonos &gt; 0) whose date lies in the inclusive range are returned.
        /// Grouping folds a movement linked to several conciliation rows into one row. conciliado
        /// is 1 when any link exists, and the two MAX ids may come from different link rows.
        /// Ordering by date, then Id, keeps equal dates stable.
        /// </summary>
        private static Task<IEnumerable<dynamic>> ConsultarAbonosConciliacionAsync(SqlConnection cn, DateTime desde, DateTime hasta)
            => cn.QueryAsync(@"
                SELECT e.Id AS idMovBanco, e.Fecha AS fecha, e.Referencia AS referencia, e.Concepto AS concepto,
                       e.Ordenante AS ordenante, e.ClaveRastreo AS claveRastreo, e.Abonos AS monto,
                       CASE WHEN MAX(c.IdConciliacion) IS NOT NULL THEN 1 ELSE 0 END AS conciliado,
                       MAX(c.IdConciliacion) AS idConciliacion, MAX(c.IdPagoRecibido) AS idPagoRecibido
                FROM ECP_EstadosCuenta e WITH(NOLOCK)
                LEFT JOIN ECP_Conciliacion c WITH(NOLOCK) ON e.Id = c.IdMovBanco
                WHERE e.Abonos > 0 AND e.Fecha >= @desde AND e.Fecha <= @hasta
                GROUP BY e.Id, e.Fecha, e.Referencia, e.Concepto, e.Ordenante, e.ClaveRastreo, e.Abonos
                ORDER BY e.Fecha ASC, e.Id ASC", new { desde, hasta });

        /// <summary>
        /// Received payments and uncancelled type-31 financial operations are merged into one list.
        /// Operation ids are negated so both kinds share idPago and
        /// ECP_Conciliacion.IdPagoRecibido: operation 57 appears as -57. The first branch compares
        /// full datetimes, but the second compares dates only, so an operation late on the hasta
        /// day is included. Column names come from the first SELECT, and the ORDER BY sorts the
        /// whole union.
        /// </summary>
        private static Task<IEnumerable<dynamic>> ConsultarRepsConciliacionAsync(SqlConnection cn, DateTime desde, DateTime hasta)
            => cn.QueryAsync(@"
                SELECT p.IdPago AS idPago, p.FolioRecepcion AS folio, p.MontoValidado AS monto, p.FechaCarga AS fecha,
                       CASE WHEN MAX(c.IdConciliacion) IS NOT NULL THEN 1 ELSE 0 END AS conciliado
                FROM ECP_PagosRecibidos p WITH(NOLOCK)
                LEFT JOIN ECP_Conciliacion c WITH(NOLOCK) ON p.IdPago = c.IdPagoRecibido
                WHERE p.FechaCarga >= @desde AND p.FechaCarga <= @hasta
                GROUP BY p.IdPago, p.FolioRecepcion, p.MontoValidado, p.FechaCarga
                UNION ALL
                SELECT -f.FinancialOperationID, MAX(f.DocumentNumber), MAX(f.Amount), MAX(f.DateOperation),
                       CASE WHEN MAX(cc.IdConciliacion) IS NOT NULL THEN 1 ELSE 0 END
                FROM docFinancialOperation f WITH(NOLOCK)
                LEFT JOIN ECP_Conciliacion cc WITH(NOLOCK) ON -f.FinancialOperationID = cc.IdPagoRecibido
                WHERE CAST(f.DateOperation AS DATE) >= CAST(@desde AS DATE) AND CAST(f.DateOperation AS DATE) <= CAST(@hasta AS DATE)
                  AND f.DocumentTypeID = 31 AND f.CancelledOn IS NULL
                GROUP BY f.FinancialOperationID
                ORDER BY fecha ASC", new { desde, hasta });

        /// <summary>
        /// The query takes no parameters.
        /// </summary>
        private static Task<IEnumerable<dynamic>> ConsultarHuerfanasConciliacionAsync(SqlConnection cn)
            => cn.QueryAsync(FinanzasControladoresSql.HuerfanasConciliacion);

        /// <summary>
        /// The difference is stored as given, whereas RegistrarConciliacionAsync always stores 0
        /// and moves the amount into the notes.
        /// </summary>
        private static Task ConcAplicarAsync(SqlConnection db, IDbTransaction tx, int idMovBanco, int idPago, string? folio,
            string tipoMatch, decimal diferencia, string? notas, string usuario)
            => ConciliacionSql.InsertarAsync(db, tx, idMovBanco, idPago, folio, tipoMatch, diferencia, notas, usuario);

        private static async Task<(string? Estado, string? Nombre, string? NumeroRecepcion)> ResolverDocumentoAsync(SqlConnection db, long docId)
        {
            // Dapper fills the value tuple by column position. No row gives the default tuple,
            // with all three members null.
            return await db.QueryFirstOrDefaultAsync<(string?, string?, string?)>(FinanzasControladoresSql.ResolverDocumentoConciliacion, new { docId });
        }
    }

    public partial class FinanzasController
    {
        // Paths the CFDI zip (ZipDocumentos) takes from the database: kept only when they name a file of the
        // expected type that exists inside one of the document roots.
        private static bool EstaDentroDeRaices(string ruta, List<string> raices)
        {
            // Each root is normalised and given a trailing separator before the case-insensitive
            // prefix test, so "/Docs/a.xml" matches the root "/docs".
            var completa = Path.GetFullPath(ruta);
            return raices.Any(r => completa.StartsWith(Path.GetFullPath(r).TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase));
        }

        private static string? ResolverRutaSegura(string? ruta, string extension, List<string> raices)
        {
            // The extension test runs on the trimmed text before anything touches the file system:
            // ".xml" accepts "A.XML ".
            if (string.IsNullOrWhiteSpace(ruta) || !ruta.Trim().EndsWith(extension, StringComparison.OrdinalIgnoreCase)) return null;
            // A relative stored path resolves against the process's current directory, so it
            // passes only if that location falls inside a root.
            var completa = Path.GetFullPath(ruta.Trim());
            // Both checks must hold, inside a root and present on disk; otherwise the path is
            // dropped as null.
            return EstaDentroDeRaices(completa, raices) && System.IO.File.Exists(completa) ? completa : null;
        }

        private static string? ResolverAbsolutaPorRel(string? relativa, string extension, List<string> raices)
        {
            if (string.IsNullOrWhiteSpace(relativa)) return null;
            // The stored path is normalised and its extension swapped. For example,
            // "\\emitidos\\f1.xml" with ".pdf" becomes "emitidos/f1.pdf", so the sibling file of
            // another type is found.
            var rel = Path.ChangeExtension(relativa.Trim().Replace('\\', '/').TrimStart('/'), extension);
            // Roots are tried in list order, and the first candidate that stays within the roots
            // and exists wins.
            return raices.Select(r => Path.GetFullPath(Path.Combine(r, rel)))
                .FirstOrDefault(c => EstaDentroDeRaices(c, raices) && System.IO.File.Exists(c));
        }

        // Invoice verification (VerificarFactura) on the table the older finance API keeps (ECP_FacturasVerificacion).
        private static Task<CfdiRef?> BuscarTripletaCoDocAsync(SqlConnection db, string folio, long? id)
            => db.QueryFirstOrDefaultAsync<CfdiRef?>(FinanzasControladoresSql.CfdiPorDocumentoOOperacion, new { folio, id });

        /// <summary>
        /// The look-up uses the folio alone and returns null when no row matches.
        /// </summary>
        private static Task<CfdiRef?> BuscarTriplOperacionFolioAsync(SqlConnection db, string folio)
            => db.QueryFirstOrDefaultAsync<CfdiRef?>(FinanzasControladoresSql.CfdiPorFolio, new { folio });

        private static Task<string?> ObtenerUuidFacturaDocumentoAsync(SqlConnection db, long idDocumento)
            => db.QueryFirstOrDefaultAsync<string?>(FinanzasControladoresSql.UuidFacturaDocumento, new { idDocumento });

        /// <summary>
        /// A non-null id means the document already has a verification row, which callers can check
        /// before inserting.
        /// </summary>
        private static Task<int?> ObtenerVerificacionFacturaAsync(SqlConnection db, long idDocumento)
            => db.QueryFirstOrDefaultAsync<int?>("SELECT IdVerificacion FROM ECP_FacturasVerificacion WHERE IdDocumento = @idDocumento", new { idDocumento });

        /// <summary>
        /// The UUID argument goes into the Folio column. The insert itself makes no check for an
        /// earlier row.
        /// </summary>
        private static Task RegistrarVerificacionFacturaAsync(SqlConnection db, long idDocumento, string uuid, string usuario, string? notas)
            => db.ExecuteAsync(@"INSERT INTO ECP_FacturasVerificacion (IdDocumento, Folio, UsuarioVerifica, Notas)
                                 VALUES (@idDocumento, @uuid, @usuario, @notas)", new { idDocumento, uuid, usuario, notas });
    }

    public partial class FinanzasController
    {
        // The anti-fraud verdict of a document (AntiFraude) is kept as tokens of its request.
        private static Task<dynamic?> CargarDocumentoAsync(SqlConnection cn, long documentId)
            => cn.QueryFirstOrDefaultAsync(FinanzasControladoresSql.DocumentoAntiFraude, new { documentId });

        private static Task<dynamic?> CargarReferenciaAsync(SqlConnection cn, long referenciaId)
            => cn.QueryFirstOrDefaultAsync(FinanzasControladoresSql.ReferenciaAntiFraude, new { referenciaId });

        private static Task<dynamic?> CargarAnalisisAsync(SqlConnection cn, long analisisId)
            => cn.QueryFirstOrDefaultAsync(FinanzasControladoresSql.AnalisisAntiFraude, new { analisisId });

        // One line of text: control characters become spaces, runs of spaces collapse, ends trimmed.
        private static string LimpiarToken(string valor)
            => System.Text.RegularExpressions.Regex.Replace(new string((valor ?? "").Select(c => char.IsControl(c) ? ' ' : c).ToArray()), " {2,}", " ").Trim();

        // Adds the reference's stored tokens to the dictionary (CpDocumentoEmitido: "the reference and
        // issuer token helpers add their entries to the same dictionary"); the anti-fraud step writes.
        private static async Task AgregarTokensReferenciaAsync(SqlConnection cn, long solicitudId, Dictionary<string, string> tokens)
        {
            // Pairs are read by position. A key already present, or repeated in the result, keeps
            // the last value read, and null values become "".
            foreach (var (clave, valor) in await cn.QueryAsync<(string Clave, string? Valor)>(FinanzasControladoresSql.TokensReferencia, new { solicitudId }))
                tokens[clave] = valor ?? "";
        }

        private static async Task ActualizarTokensAntiFraudeAsync(SqlConnection cn, long solicitudId, long referenciaId,
            Dictionary<string, string> tokens, Func<string, string> limpiar)
        {
            // Each token is a separate statement, run one after another without a transaction, so
            // a failure part way keeps the rows already written. Only values pass through the
            // cleaner; keys are written as they are.
            foreach (var (clave, valor) in tokens)
                await cn.ExecuteAsync(FinanzasControladoresSql.TokensAntiFraude, new { solicitudId, referenciaId, clave, valor = limpiar(valor) });
        }
    }

    /// <summary>
    /// Thin wrappers over FinanzasControladoresSql statements, in which a null filter or date
    /// reaches SQL as NULL.
    /// </summary>
    internal static class ConsultasFinanzas
    {
        internal static Task<IEnumerable<dynamic>> MovimientosAsync(SqlConnection con, DateTime desde, DateTime hasta, string? filtroCliente)
            => con.QueryAsync(FinanzasControladoresSql.MovimientosFinanzas, new { desde, hasta, filtroCliente });

        internal static Task<IEnumerable<dynamic>> EstadoCuentaAsync(SqlConnection con, long? clienteId, DateTime? desde, DateTime? hasta)
            => con.QueryAsync(FinanzasControladoresSql.EstadoCuentaFinanzas, new { clienteId, desde, hasta });

        /// <summary>
        /// limite is passed to the SQL as a parameter, and this code applies no cap of its own.
        /// </summary>
        internal static Task<IEnumerable<dynamic>> ConciliacionAsync(SqlConnection con, DateTime? desde, DateTime? hasta, string? filtroCliente, int limite)
            => con.QueryAsync(FinanzasControladoresSql.ConciliacionFinanzas, new { desde, hasta, filtroCliente, limite });
    }

    internal static class ConciliacionSql
    {
        internal static async Task PrepararConexionAsync(SqlConnection conn)
        {
            // The connection is opened only if it is not already open, so it stays open for the
            // transaction the caller starts next.
            if (conn.State != ConnectionState.Open) await conn.OpenAsync();
            // The IF NOT EXISTS guard makes repeated calls harmless. It checks the table name
            // only, in any schema, and leaves IdConciliacion, Diferencia and FechaConcilia to
            // column defaults.
            await conn.ExecuteAsync(@"
                IF NOT EXISTS (SELECT 1 FROM sys.tables WHERE name = 'ECP_Conciliacion')
                CREATE TABLE ECP_Conciliacion (
                    IdConciliacion   INT IDENTITY(1,1) PRIMARY KEY,
                    IdMovBanco       INT NOT NULL,
                    IdPagoRecibido   INT,
                    FolioFinanciero  NVARCHAR(100),
                    TipoMatch        NVARCHAR(50),
                    Diferencia       DECIMAL(18,2) DEFAULT 0,
                    Notas            NVARCHAR(MAX),
                    UsuarioConcilia  NVARCHAR(200),
                    FechaConcilia    DATETIME DEFAULT GETDATE()
                )");
        }

        /// <summary>
        /// Null means either no movement or a null Abonos. Callers cannot tell the two apart from
        /// this value.
        /// </summary>
        internal static Task<decimal?> ObtenerMontoMovimientoAsync(SqlConnection db, IDbTransaction trx, int idMovBanco)
            => db.QueryFirstOrDefaultAsync<decimal?>("SELECT Abonos FROM ECP_EstadosCuenta WHERE Id = @idMovBanco", new { idMovBanco }, trx);

        /// <summary>
        /// TOP (1) without ORDER BY returns one of the matching links, so it serves only to test
        /// whether any link exists.
        /// </summary>
        internal static Task<int?> ObtenerConciliacionMovimientoAsync(SqlConnection db, IDbTransaction trx, int idMovBanco)
            => db.QueryFirstOrDefaultAsync<int?>("SELECT TOP (1) IdConciliacion FROM ECP_Conciliacion WHERE IdMovBanco = @idMovBanco", new { idMovBanco }, trx);

        internal static Task<int?> ObtenerConciliacionPagoAsync(SqlConnection db, IDbTransaction trx, int idPago)
            => db.QueryFirstOrDefaultAsync<int?>("SELECT TOP (1) IdConciliacion FROM ECP_Conciliacion WHERE IdPagoRecibido = @idPago", new { idPago }, trx);

        /// <summary>
        /// The tuple reads (amount, folio) by position, and a missing payment gives (null, null).
        /// </summary>
        internal static async Task<(decimal?, string?)> ObtenerPagoRecibidoAsync(SqlConnection db, IDbTransaction trx, int idPago)
            => await db.QueryFirstOrDefaultAsync<(decimal?, string?)>(
                "SELECT MontoValidado, FolioRecepcion FROM ECP_PagosRecibidos WHERE IdPago = @idPago", new { idPago }, trx);

        /// <summary>
        /// It returns the same shape as ObtenerPagoAlternoAsync's sibling above, taking a positive
        /// operation id. A cancelled or non-type-31 operation reads as (null, null).
        /// </summary>
        internal static async Task<(decimal?, string?)> ObtenerPagoAlternoAsync(SqlConnection db, IDbTransaction trx, int idOperacion)
            => await db.QueryFirstOrDefaultAsync<(decimal?, string?)>(
                "SELECT Amount, DocumentNumber FROM docFinancialOperation WHERE FinancialOperationID = @idOperacion AND DocumentTypeID = 31 AND CancelledOn IS NULL",
                new { idOperacion }, trx);

        /// <summary>
        /// The difference is always stored as 0 and the amount goes into the notes, formatted with
        /// the current culture: "Auto" with 1500.5 gives "Auto (1500.50)", or "Auto (1500,50)"
        /// where the comma is the decimal separator.
        /// </summary>
        internal static Task RegistrarConciliacionAsync(SqlConnection db, IDbTransaction trx, int idMovBanco, int idPago, string? folio,
            string tipoMatch, decimal monto, string notas, string usuario)
            => InsertarAsync(db, trx, idMovBanco, idPago, folio, tipoMatch, 0m, $"{notas} ({monto:0.00})", usuario);

        /// <summary>
        /// All values run in the caller's transaction. IdConciliacion and FechaConcilia come from
        /// the table's identity and default.
        /// </summary>
        internal static Task InsertarAsync(SqlConnection db, IDbTransaction trx, int idMovBanco, int idPago, string? folio,
            string tipoMatch, decimal diferencia, string? notas, string usuario)
            => db.ExecuteAsync(@"
                INSERT INTO ECP_Conciliacion (IdMovBanco, IdPagoRecibido, FolioFinanciero, TipoMatch, Diferencia, Notas, UsuarioConcilia)
                VALUES (@idMovBanco, @idPago, @folio, @tipoMatch, @diferencia, @notas, @usuario)",
                new { idMovBanco, idPago, folio, tipoMatch, diferencia, notas, usuario }, trx);
    }

    internal static class SqlAppLockHelper
    {
        // sp_getapplock inside the caller's transaction: 0 or 1 granted, negative refused.
        internal static async Task<int> TryAdquirirAsync(SqlConnection db, IDbTransaction trx, string recurso)
        {
            var p = new DynamicParameters();
            p.Add("@Resource", recurso);
            // With an Exclusive mode and a Transaction owner, the lock is released by the
            // transaction's commit or rollback, so trx must be a live transaction.
            p.Add("@LockMode", "Exclusive");
            p.Add("@LockOwner", "Transaction");
            // The call waits up to 5000 ms. A timeout returns -1, a cancel -2, a deadlock -3 and a
            // parameter error -999.
            p.Add("@LockTimeout", 5000);
            p.Add("@r", dbType: DbType.Int32, direction: ParameterDirection.ReturnValue);
            await db.ExecuteAsync("sp_getapplock", p, trx, commandType: CommandType.StoredProcedure);
            // The result is read from the ReturnValue parameter after the call completes.
            return p.Get<int>("@r");
        }
    }

    internal static class Db
    {
        internal static async Task<SqlConnection> OpenAsync(string connectionString)
        {
            // The caller owns the returned open connection and must dispose it.
            var cn = new SqlConnection(connectionString);
            await cn.OpenAsync();
            return cn;
        }
    }

    internal static class Proc
    {
        internal static Task<IEnumerable<string>> ObtenerDistinctRutaDocumentoAsync(SqlConnection db)
            => db.QueryAsync<string>(FinanzasControladoresSql.DistinctRutaDocumento);
    }

    /// <summary>A file to put in a download zip, under its own name or the one given.</summary>
    internal sealed record DescargaArchivo(string Ruta, string? explicitName = null)
    {
        /// <summary>
        /// There are three cases. With no name, the file's own name is used. A name starting with
        /// "_" is a suffix: "/x/F1.xml" with "_acuse.pdf" gives "F1_acuse.pdf". Any other name
        /// replaces the file's name.
        /// </summary>
        internal string NombreEnZip => string.IsNullOrWhiteSpace(explicitName) ? Path.GetFileName(Ruta)
            : explicitName.StartsWith("_") ? Path.GetFileNameWithoutExtension(Ruta) + explicitName : explicitName;
    }

    internal static class DescargaArchivosHelper
    {
        internal static async Task<byte[]> ArmarZipEstreamandoAsync(IEnumerable<DescargaArchivo> archivos)
        {
            using var ms = new MemoryStream();
            // leaveOpen true keeps the stream usable after the archive is disposed. Disposal
            // writes the zip's central directory, so ToArray waits until after this block.
            using (var zip = new ZipArchive(ms, ZipArchiveMode.Create, true))
            {
                // Names are compared case-insensitively. A clash gets _2, _3 and so on, always
                // built from the original name: "F1.xml" then "f1.xml" gives "f1_2.xml".
                var usados = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
                foreach (var a in archivos)
                {
                    var nombre = a.NombreEnZip;
                    for (int n = 2; !usados.Add(nombre); n++)
                        nombre = Path.GetFileNameWithoutExtension(a.NombreEnZip) + $"_{n}" + Path.GetExtension(a.NombreEnZip);
                    await using var destino = zip.CreateEntry(nombre).Open();
                    // Files are copied one at a time into the in-memory zip. A missing file throws
                    // and ends the whole download.
                    await using var origen = File.OpenRead(a.Ruta);
                    await origen.CopyToAsync(destino);
                }
            }
            return ms.ToArray();
        }
    }

    internal static class ClaimsFinanzas
    {
        /// <summary>
        /// Forwards to GetClienteId and returns whatever customer id that gives for the signed-in
        /// user.
        /// </summary>
        internal static long? ObtenerIdCliente(this ClaimsPrincipal user) => user.GetClienteId();
    }
}
