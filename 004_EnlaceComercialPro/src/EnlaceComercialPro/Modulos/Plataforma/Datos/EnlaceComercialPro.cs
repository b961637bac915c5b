/*
 * Each method opens and disposes its own SQL Server connection and runs Dapper queries whose text
 * comes from nsj.dltz, so no state is shared and calls can come in any order. The first returns
 * rows as dynamic objects. The second builds a record from a scalar, an optional second query and
 * a list query. The third writes a record and discards any error.
 */
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Plataforma.Datos
{
    public static class SetupDatos
    {
        /// <summary>
        /// Dynamic SQL with one block per online database whose id is above 4. A database is kept
        /// only if it has both orgBusinessEntity and orgDepot. Its name is the first owned
        /// OfficialName, then an orgCompany join, then the database name itself. Rows are returned
        /// ordered by that name.
        /// </summary>
        private const string ConsultaEmpresasBritevex = "\nCREATE TABLE #TempCompanies (dbName NVARCHAR(255), companyName NVARCHAR(MAX));\nDECLARE @sql NVARCHAR(MAX) = N'DECLARE @cname NVARCHAR(MAX);';\nSELECT @sql = @sql +\n    'SET @cname = NULL;\n    IF OBJECT_ID(''' + QUOTENAME(name) + '.dbo.orgBusinessEntity'', ''U'') IS NOT NULL\n       AND OBJECT_ID(''' + QUOTENAME(name) + '.dbo.orgDepot'', ''U'') IS NOT NULL\n    BEGIN\n        -- Estrategia 1: orgBusinessEntity WHERE IsOwned = 1 (BriteVex moderno)\n        BEGIN TRY\n            SELECT TOP 1 @cname = CAST(OfficialName AS NVARCHAR(MAX))\n            FROM ' + QUOTENAME(name) + '.dbo.orgBusinessEntity (NOLOCK)\n            WHERE IsOwned = 1 AND OfficialName IS NOT NULL;\n        END TRY BEGIN CATCH SET @cname = NULL; END CATCH\n        -- Estrategia 2: orgCompany JOIN (BriteVex viejo)\n        IF @cname IS NULL AND OBJECT_ID(''' + QUOTENAME(name) + '.dbo.orgCompany'', ''U'') IS NOT NULL\n        BEGIN\n            BEGIN TRY\n                SELECT TOP 1 @cname = CAST(b.OfficialName AS NVARCHAR(MAX))\n                FROM ' + QUOTENAME(name) + '.dbo.orgCompany c (NOLOCK)\n                INNER JOIN ' + QUOTENAME(name) + '.dbo.orgBusinessEntity b (NOLOCK)\n                  ON c.BusinessEntityID = b.BusinessEntityID;\n            END TRY BEGIN CATCH SET @cname = NULL; END CATCH\n        END\n        -- Fallback ultimo: usar el dbName como display name\n        IF @cname IS NULL SET @cname = ''' + name + ''';\n        INSERT INTO #TempCompanies (dbName, companyName) VALUES (''' + name + ''', @cname);\n    END;\n    '\nFROM sys.databases\nWHERE database_id > 4 AND state_desc = 'ONLINE' AND name NOT LIKE 'document_%' AND name NOT LIKE 'other_%' AND name NOT LIKE 'DB_Directory';\n\nEXEC sp_executesql @sql;\nSELECT dbName, companyName FROM #TempCompanies ORDER BY companyName;\nDROP TABLE #TempCompanies;\n";
        public static async Task<List<dynamic>> EmpresasBritevexAsync(string conexionMaster)
        {
            using var cn = new SqlConnection(conexionMaster);
            await cn.OpenAsync();
            var r = await cn.QueryAsync<dynamic>(nsj.dltz(18535));
            return r.ToList();
        }
    }

    public static class SistemaEstadoDatos
    {
        /// <summary>
        /// Base and Empresa can hold null despite their types, because the null-forgiving operators
        /// in LeerAsync only silence warnings.
        /// </summary>
        public sealed record EstadoBase(string Servidor, string Base, string Empresa,
            List<string> TablasExistentes);
        public static async Task<EstadoBase> LeerAsync(string conexion, string[] tablasReq)
        {
            using var cn = new SqlConnection(conexion);
            await cn.OpenAsync();
            // Yields null when the query returns no row.
            var baseDatos = await cn.QueryFirstOrDefaultAsync<string>(nsj.dltz(10318));
            // Taken from the connection's data source, not from a query.
            var servidor = cn.DataSource;
            string? empresa = null;
            // The company query runs only when this scalar is exactly 1; any other value leaves
            // empresa null.
            var tieneLink = await cn.ExecuteScalarAsync<int>(nsj.dltz(18540));
            if (tieneLink == 1)
            {
                empresa = await cn.QueryFirstOrDefaultAsync<string>(nsj.dltz(18399));
            }
            // The string array is passed as an enumerable parameter, which Dapper expands into one
            // parameter per element.
            var t = await cn.QueryAsync<string>(nsj.dltz(18541), new { tablasReq });
            return new EstadoBase(servidor, baseDatos!, empresa!, t.ToList());
        }
        /// <summary>
        /// The caller never sees an exception: failures while opening or executing are swallowed.
        /// </summary>
        public static async Task RegistrarDesconexionAsync(string conexion, string usuario, string detalle)
        {
            try
            {
                // The connection is left closed here because Dapper opens a closed connection for
                // the call and closes it afterwards.
                await using var cn = new SqlConnection(conexion);
                await cn.ExecuteAsync(nsj.dltz(18542), new { u = usuario, d = detalle });
            }
            catch { }
        }
    }
}
