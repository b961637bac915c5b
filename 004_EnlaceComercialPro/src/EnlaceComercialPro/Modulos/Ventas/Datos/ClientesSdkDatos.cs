/*
 * Static Dapper data access for customer records, run over a connection the caller supplies.
 * Queries that return email and phone first read the column names of dbo.TblClientes. They then
 * build CAST/COALESCE expressions, so the SQL runs whichever contact columns exist. Creating a
 * customer follows a fixed order on one connection: take the session application lock with
 * CandadoAltaAsync, look for a duplicate RFC with ClientePorRfcAsync, then release the lock with
 * LiberarCandadoAsync. Blocking sets FechaCancelacion, which hides the customer from the listing
 * and RFC lookups.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Ventas.Datos
{
    public static class ClientesSdkDatos
    {
        /// <summary>
        /// Adds the primary column first, then the contact column, using only those present in
        /// miCols. Example: with both Email and EmailComercial and len 255 it returns
        /// "CAST(COALESCE(c.Email, c.EmailComercial) AS NVARCHAR(255))".
        /// </summary>
        static string ExpresionContacto(HashSet<string> miCols, string alias, string colPrincipal, string colContacto, int len)
        {
            var f = new List<string>();
            if (miCols.Contains(colPrincipal)) f.Add($"{alias}.{colPrincipal}");
            if (miCols.Contains(colContacto)) f.Add($"{alias}.{colContacto}");
            // With neither column present, a typed NULL keeps the output column in the SELECT with
            // a fixed type.
            if (f.Count == 0) return $"CAST(NULL AS NVARCHAR({len}))";
            if (f.Count == 1) return $"CAST({f[0]} AS NVARCHAR({len}))";
            return $"CAST(COALESCE({string.Join(", ", f)}) AS NVARCHAR({len}))";
        }
        /// <summary>
        /// The set ignores case, so a lookup for "Email" also matches a column stored as "email".
        /// </summary>
        static async Task<HashSet<string>> ColumnasAsync(IDbConnection db)
            => (await db.QueryAsync<string>("SELECT c.name FROM sys.columns c JOIN sys.tables t ON t.object_id = c.object_id WHERE OBJECT_SCHEMA_NAME(t.object_id) = 'dbo' AND t.name = 'TblClientes';")).ToHashSet(StringComparer.OrdinalIgnoreCase);

        public static async Task<HashSet<string>> ColumnasClienteAsync(IDbConnection db)
            => (await db.QueryAsync<string>("SELECT c.name FROM sys.columns c JOIN sys.tables t ON t.object_id = c.object_id WHERE OBJECT_SCHEMA_NAME(t.object_id) = 'dbo' AND t.name = 'TblClientes';")).ToHashSet(StringComparer.OrdinalIgnoreCase);

        public static async Task<IEnumerable<dynamic>> ListaAsync(IDbConnection db)
        {
            var miCols = await ColumnasAsync(db);
            string aliasEmail = ExpresionContacto(miCols, "c", "Email", "EmailComercial", 255);
            string aliasTel = ExpresionContacto(miCols, "c", "Telefono", "TelefonoOficina", 50);

            var colsCliente = await ColumnasClienteAsync(db);
            // When an optional column is missing, a typed NULL is selected under the same alias,
            // so every row still carries NombreComercial and RegimenFiscal.
            string nombreComercial = colsCliente.Contains("NombreComercial") ? "c.NombreComercial AS NombreComercial" : "CAST(NULL AS NVARCHAR(255)) AS NombreComercial";
            string regimenFiscal = colsCliente.Contains("RegimenFiscal") ? "c.RegimenFiscal AS RegimenFiscal" : "CAST(NULL AS NVARCHAR(50)) AS RegimenFiscal";

            // Only rows with Activo = 1 and no FechaCancelacion are returned, ordered by
            // RazonSocial. The fiscal address columns are renamed to the names callers read, such
            // as Estado and DireccionCP.
            return await db.QueryAsync<dynamic>(
                $@"SELECT c.ClienteID, c.RazonSocial, c.RFC,
                    {aliasEmail} AS Email,
                    {aliasTel} AS Telefono,
                         c.DirFiscalEstado AS [Estado], c.DirFiscalMunicipio AS [Municipio], c.DirFiscalLocalidad AS [Ciudad],
                         c.DirFiscalCalle AS DireccionCalle, c.DirFiscalNumExt AS DireccionNumExt,
                         c.DirFiscalColonia AS DireccionColonia, c.DirFiscalCP AS DireccionCP,
                    {nombreComercial}, {regimenFiscal}
                  FROM TblClientes c
              WHERE c.Activo = 1 AND c.FechaCancelacion IS NULL
              ORDER BY c.RazonSocial;");
        }

        /// <summary>
        /// Runs the five catalog queries one after another on the same connection and returns only
        /// active rows. Payment terms are ordered by Dias, and regimes and CFDI uses by Valor, then
        /// Nombre.
        /// </summary>
        public static async Task<(IEnumerable<dynamic> Catalogos, IEnumerable<dynamic> Terminos,
                    IEnumerable<dynamic> Regimenes, IEnumerable<dynamic> Usos, IEnumerable<dynamic> Bancos)> CatalogosAsync(IDbConnection db)
        {
            var catalogos = await db.QueryAsync<dynamic>(
                "SELECT CatalogoID, Nombre FROM TblCatalogos WHERE Tipo = 'catalogo' AND Activo = 1 ORDER BY Nombre;");
            var terminos = await db.QueryAsync<dynamic>(
                "SELECT TerminoID, Nombre, Dias FROM TblTerminosPago WHERE Activo = 1 ORDER BY Dias;");
            var regimenes = await db.QueryAsync<dynamic>(
                "SELECT CatalogoID, Nombre, Valor FROM TblCatalogos WHERE Tipo = 'regimen_fiscal' AND Activo = 1 ORDER BY Valor, Nombre;");
            var usos = await db.QueryAsync<dynamic>(
                "SELECT CatalogoID, Nombre, Valor FROM TblCatalogos WHERE Tipo = 'uso_cfdi' AND Activo = 1 ORDER BY Valor, Nombre;");
            var bancos = await db.QueryAsync<dynamic>(
                "SELECT BancoId AS BancoID, Nombre FROM TblBancos WHERE Activo = 1 ORDER BY Nombre;");
            return (catalogos, terminos, regimenes, usos, bancos);
        }

        /// <summary>
        /// Returns null when no customer has the ID. Operaciones counts that customer's
        /// transactions in any state except 'cancelado'.
        /// </summary>
        public static Task<dynamic?> ChequeoEdicionAsync(IDbConnection dbChk, long beId) =>
            dbChk.QueryFirstOrDefaultAsync<dynamic>(
                "SELECT SaldoFavor, LimiteCredito, DiasCredito, (SELECT COUNT(1) FROM TblTransacciones t WHERE t.ClienteID=@id AND t.Estado<>'cancelado') AS Operaciones FROM TblClientes WHERE ClienteID=@id", new { id = beId });

        /// <summary>
        /// Returns the sp_getapplock code: 0 or 1 means the lock was granted, and a negative value
        /// means a timeout or failure after up to 30000 ms. The lock belongs to the session, so it
        /// must be released on this same connection.
        /// </summary>
        public static Task<int> CandadoAltaAsync(IDbConnection lockConn, string res) =>
            lockConn.ExecuteScalarAsync<int>(
                "DECLARE @r int; EXEC @r = sp_getapplock @Resource=@res, @LockMode='Exclusive', @LockOwner='Session', @LockTimeout=30000; SELECT @r;", new { res });

        /// <summary>
        /// Removes spaces, hyphens and dots from the stored RFC and uppercases it. The caller must
        /// normalise rfcNorm the same way: a stored "abc-010101 xyz" matches "ABC010101XYZ".
        /// </summary>
        public static Task<dynamic?> ClientePorRfcAsync(IDbConnection lockConn, string rfcNorm) =>
            lockConn.QueryFirstOrDefaultAsync<dynamic>(
                "SELECT TOP 1 ClienteID, RazonSocial FROM TblClientes WHERE UPPER(REPLACE(REPLACE(REPLACE(RFC,' ',''),'-',''),'.',''))=@rfcNorm AND Activo=1 AND FechaCancelacion IS NULL", new { rfcNorm });

        public static Task LiberarCandadoAsync(IDbConnection lockConn, string res) =>
            lockConn.ExecuteAsync("EXEC sp_releaseapplock @Resource=@res, @LockOwner='Session'", new { res });

        /// <summary>
        /// Keeps the given connection string but targets dbName with a 3-second connect timeout.
        /// The connection comes back unopened, and the caller disposes it.
        /// </summary>
        public static SqlConnection ConexionEmpresa(string cs, string dbName)
            => new SqlConnection(new SqlConnectionStringBuilder(cs) { InitialCatalog = dbName, ConnectTimeout = 3 }.ConnectionString);

        /// <summary>
        /// Only uppercases the stored RFC without stripping separators, so rfc must already be
        /// uppercase to match. Returns null when no active, uncancelled customer matches.
        /// </summary>
        public static async Task<object?> ClienteEnEmpresaAsync(IDbConnection db, string rfc)
        {
            var miCols = await ColumnasAsync(db);
            string aliasEmail = ExpresionContacto(miCols, "c", "Email", "EmailComercial", 255);
            string aliasTel = ExpresionContacto(miCols, "c", "Telefono", "TelefonoOficina", 50);
            string sql = $@"SELECT c.ClienteID, c.RazonSocial, {aliasEmail} AS Email, {aliasTel} AS Telefono
                 FROM TblClientes c
                 WHERE UPPER(c.RFC) = @rfc AND c.Activo = 1 AND c.FechaCancelacion IS NULL";
            return await db.QueryFirstOrDefaultAsync<dynamic>(sql, new { rfc });
        }

        /// <summary>
        /// Returns the number of rows updated, which is 0 when the ID doesn't exist. The
        /// cancellation time is stamped in UTC.
        /// </summary>
        public static Task<int> BloquearAsync(IDbConnection db, int id) =>
            db.ExecuteAsync("UPDATE dbo.TblClientes SET FechaCancelacion = SYSUTCDATETIME() WHERE ClienteID = @id", new { id });
        /// <summary>
        /// Clearing FechaCancelacion makes the customer appear again only if Activo is still 1.
        /// </summary>
        public static Task<int> DesbloquearAsync(IDbConnection db, int id) =>
            db.ExecuteAsync("UPDATE dbo.TblClientes SET FechaCancelacion = NULL WHERE ClienteID = @id", new { id });
        /// <summary>
        /// Writes NombreUsuario as NULL and the time in UTC. This runs as a separate statement from
        /// BloquearAsync.
        /// </summary>
        public static Task AuditoriaBloqueoAsync(IDbConnection db, string u, string d) =>
            db.ExecuteAsync("INSERT INTO dbo.TblBitacoraAccesos (UsuarioLogin,NombreUsuario,Accion,Detalle,FechaHora) VALUES (@u, NULL, 'Bloqueo cliente', @d, SYSUTCDATETIME())",
                            new { u = u, d = d });
        public static Task AuditoriaDesbloqueoAsync(IDbConnection db, string u, string d) =>
            db.ExecuteAsync("INSERT INTO dbo.TblBitacoraAccesos (UsuarioLogin,NombreUsuario,Accion,Detalle,FechaHora) VALUES (@u, NULL, 'Desbloqueo cliente', @d, SYSUTCDATETIME())",
                            new { u = u, d = d });

        /// <summary>
        /// Counts pending import rows suggested as customers (TipoSugerido 1) for each RFC and
        /// original name pair, most frequent first.
        /// </summary>
        public static Task<IEnumerable<dynamic>> CandidatosClientesAsync(IDbConnection db) =>
            db.QueryAsync<dynamic>(
                @"SELECT Rfc, NombreOriginal, COUNT(*) Apariciones FROM dbo.TblImportacionPendientes WHERE EstadoSync='PENDIENTE' AND TipoSugerido=1 GROUP BY Rfc, NombreOriginal ORDER BY COUNT(*) DESC;");

        /// <summary>
        /// Same grouping as for customers, but for rows suggested as suppliers (TipoSugerido 2).
        /// </summary>
        public static Task<IEnumerable<dynamic>> CandidatosProveedoresAsync(IDbConnection db) =>
            db.QueryAsync<dynamic>(
                @"SELECT Rfc, NombreOriginal, COUNT(*) Apariciones FROM dbo.TblImportacionPendientes WHERE EstadoSync='PENDIENTE' AND TipoSugerido=2 GROUP BY Rfc, NombreOriginal ORDER BY COUNT(*) DESC;");

        /// <summary>
        /// Changes only contacts still at TipoEntidadBase 3, so repeating the call does nothing. It
        /// runs in the caller's transaction tx, which must belong to db.
        /// </summary>
        public static Task CorregirTipoAsync(IDbConnection db, int t, long id, IDbTransaction tx) =>
            db.ExecuteAsync(
                "UPDATE dbo.TblContactoMaestro SET TipoEntidadBase=@t WHERE TipoEntidadBase=3 AND ContactoBeId=@id", new { t, id }, transaction: tx);
    }
}
