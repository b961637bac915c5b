using Dapper;
using EnlaceComercialPro.Modulos.Soporte.Modelos;
using Microsoft.Data.SqlClient;
using System.Data;

namespace EnlaceComercialPro.Modulos.Soporte.Datos
{
    /// <summary>
    /// Acceso a dbo.TicketsCotizacionesBritevex (SQL crudo con Dapper). Mismo SQL usado por el AuthBridge.
    /// </summary>
    public static class CotizadorBritevexDatos
    {
        /// <summary>Condición por RFC de licencia: no vacío, distinto de los RFC genéricos (XAXX/XEXX)
        /// e igual al RFC de la empresa ligada (e2).</summary>
        private const string FiltroSerieAsociado = @"
                    (NULLIF(LTRIM(RTRIM(q.RfcLicencia)), '') IS NOT NULL
                     AND UPPER(LTRIM(RTRIM(q.RfcLicencia))) NOT IN ('XAXX010101000', 'XEXX010101000')
                     AND UPPER(LTRIM(RTRIM(e2.RFC))) = UPPER(LTRIM(RTRIM(q.RfcLicencia))))";

        /// <summary>Condición para filtrar por vendedor: OR entre el titular (AsignadoA) y cualquier Team miembro.</summary>
        private const string FiltroVisibilidadTitularOTeam = @"
                    (e2.AsignadoA = @soloDe
                     OR EXISTS (SELECT 1 FROM dbo.ECRMP_EmpresasTeam t WHERE t.IdEmpresa = e2.IdEmpresa AND t.Usuario = @soloDe))";

        /// <summary>
        /// Alcance por vendedor: la Serie de la cotización coincide con una licencia de una empresa visible
        /// (titular o Team), o el RFC de licencia cumple <see cref="FiltroSerieAsociado"/> con esa empresa.
        /// Si @soloDe es NULL (admin) el filtro no aplica.
        /// </summary>
        private const string FiltroSerieAplicable = @"
            (@soloDe IS NULL OR EXISTS (
                SELECT 1 FROM dbo.ECRMP_Empresas e2
                WHERE " + FiltroVisibilidadTitularOTeam + @"
                  AND ( EXISTS (SELECT 1 FROM dbo.ECRMP_Licencias l2
                                WHERE l2.IdEmpresa = e2.IdEmpresa
                                  AND NULLIF(LTRIM(RTRIM(q.Serie)), '') IS NOT NULL
                                  AND REPLACE(REPLACE(UPPER(LTRIM(RTRIM(l2.NumeroSerie))), '-', ''), ' ', '')
                                    = REPLACE(REPLACE(UPPER(LTRIM(RTRIM(q.Serie))), '-', ''), ' ', ''))
                        OR " + FiltroSerieAsociado + @")))";

        /// <summary>
        /// Misma forma que <see cref="FiltroSerieAplicable"/> pero SIN el componente de Serie del OR:
        /// solo autoriza por RFC de licencia de una empresa visible. Si @soloDe es NULL (admin) no aplica.
        /// </summary>
        private const string FiltroRfcPuro = @"
            (@soloDe IS NULL OR EXISTS (
                SELECT 1 FROM dbo.ECRMP_Empresas e2
                WHERE " + FiltroVisibilidadTitularOTeam + @"
                  AND " + FiltroSerieAsociado + @"))";

        /// <summary>
        /// True si la serie normalizada (OXXYX-XXXX) pertenece a una empresa que el usuario
        /// puede ver. Atrapa los bypass de serie canónica Y de RFC del certificado/demo:
        ///   - Asociados externos: serie en ECRMP_Licencias ligada a una empresa suya.
        ///   - Team miembros: AsignadoA o miembro de ECRMP_EmpresasTeam.
        /// Si <paramref name="soloDe"/> es null, no aplica restricción (gate de admin).
        /// </summary>
        public static async Task<bool> SerieEsDeAsync(System.Data.IDbConnection db, string serieNorm, string? soloDe)
        {
            const string sql = @"
            WITH licencia_claro AS (
                SELECT
                    REPLACE(LTRIM(RTRIM(l.NumeroSerie)), '-', '') AS Serie,
                    LTRIM(RTRIM(l.RFC)) AS RFC
                FROM dbo.ECRMP_Licencias l
                WHERE NULLIF(LTRIM(RTRIM(l.NumeroSerie)), '') IS NOT NULL
            ),
            alcance AS (
                SELECT TOP 5000
                    e.IdEmpresa,
                    LTRIM(RTRIM(e.RFC))          AS RfcEmpresaPropia,
                    LTRIM(RTRIM(lic.NumeroSerie)) AS SerieEmpresa
                FROM dbo.ECRMP_Empresas e
                OUTER APPLY (
                    SELECT TOP 1 NumeroSerie
                    FROM dbo.ECRMP_Licencias l
                    LEFT JOIN licencia_claro lc     ON lc.Serie = REPLACE(LTRIM(RTRIM(l.NumeroSerie)), '-', '')
                    LEFT JOIN ECRMP_ProductoSerie ps ON ps.Serie  = REPLACE(LTRIM(RTRIM(l.NumeroSerie)), '-', '')
                    LEFT JOIN ECRMP_Productos p      ON p.Id       = ps.ProductoSerieId
                    WHERE l.IdEmpresa = e.IdEmpresa
                    ORDER BY
                        CASE WHEN lc.Serie IS NULL THEN 0 ELSE 1 END,
                        CASE
                            WHEN p.Id IS NULL                                       THEN 0
                            WHEN p.Nombre LIKE 'BriteVex Facturacion%'              THEN 1
                            WHEN p.Nombre LIKE 'C.O.N.T.A. facturacion%'            THEN 2
                            WHEN p.Nombre LIKE 'BriteVex Facturación%'              THEN 1
                            WHEN p.Nombre LIKE 'C.O.N.T.A. facturación%'            THEN 2
                            ELSE                                                          10
                        END,
                        l.NumeroSerie
                ) lic
                WHERE (NULLIF(LTRIM(RTRIM(e.RFC)), '') IS NOT NULL
                       OR NULLIF(LTRIM(RTRIM(lic.NumeroSerie)), '') IS NOT NULL)
            )
            SELECT TOP (1) 1
            FROM alcance a
            WHERE
                (@soloDe = (SELECT TRIM(Asociado) FROM dbo.ECRMP_Empresas e WHERE e.IdEmpresa = a.IdEmpresa))
                OR EXISTS (SELECT 1 FROM dbo.ECRMP_EmpresasTeam t
                            WHERE t.IdEmpresa = a.IdEmpresa AND t.Usuario = @soloDe)
                OR EXISTS (
                    SELECT 1
                    FROM alcance a2
                    CROSS APPLY (VALUES
                        (REPLACE(REPLACE(UPPER(LTRIM(RTRIM(a2.SerieEmpresa))), '-', ''), ' ', '')),
                        (REPLACE(REPLACE(UPPER(LTRIM(RTRIM(a2.RfcEmpresaPropia))), '-', ''), ' ', ''))
                    ) AS x(Clave)
                    WHERE NULLIF(x.Clave, '') IS NOT NULL
                      AND x.Clave = @serieNorm
                      AND (@soloDe = (SELECT TRIM(Asociado) FROM dbo.ECRMP_Empresas e WHERE e.IdEmpresa = a2.IdEmpresa)
                           OR EXISTS (SELECT 1 FROM dbo.ECRMP_EmpresasTeam t WHERE t.IdEmpresa = a2.IdEmpresa AND t.Usuario = @soloDe))
                );";
            var n = await db.ExecuteScalarAsync<int>(sql, new { serieNorm, soloDe });
            return n == 1;
        }

        /// <summary>Inserta una cotización (estado 'Nuevo') y devuelve su Id.</summary>
        public static Task<int> InsertarAsync(System.Data.IDbConnection db, CotizacionBritevexDto dto, string tipoCompra, string rawJson)
        {
            const string sql = @"
INSERT INTO dbo.TicketsCotizacionesBritevex
    (Serie, Lote, ProductoStoreId, ProductoNombre, VersionLic, Usuarios, Multiempresa,
     Vigencia, RegistradoA, Rfc, TipoCompraId, TipoCompra,
     PrecioBase, PrecioSinIva, PrecioConIva, RawJson, Estado, Origen, CapturadoPor)
VALUES
    (@Serie, @Lote, @ProductoStoreId, @ProductoNombre, @VersionLic, @Usuarios, @Multiempresa,
     @Vigencia, @RegistradoA, @Rfc, @TipoCompraId, @TipoCompra,
     @PrecioBase, @PrecioSinIva, @PrecioConIva,
     CAST(@RawJson AS JSON),
     'Nuevo', @Origen, @CapturadoPor);
SELECT CAST(SCOPE_IDENTITY() AS int);";
            return db.ExecuteScalarAsync<int>(sql, new
            {
                dto.Serie,
                dto.Lote,
                dto.ProductoStoreId,
                dto.ProductoNombre,
                dto.VersionLic,
                dto.Usuarios,
                dto.Multiempresa,
                dto.Vigencia,
                dto.RegistradoA,
                dto.Rfc,
                dto.TipoCompraId,
                TipoCompra = tipoCompra,
                dto.PrecioBase,
                dto.PrecioSinIva,
                dto.PrecioConIva,
                Origen = dto.Origen ?? "Web",
                CapturadoPor = (string?)null,
                RawJson = rawJson
            });
        }

        /// <summary>"Apto CRM": producto presente en ≥1 cotización (materializa el join del query legacy producto/licencia por NOMBRE→StoreId).</summary>
        public static Task<IEnumerable<dynamic>> ProductosAsync(IDbConnection db)
        {
            const string sql = @"
SELECT s.Id AS ProductoId, MIN(NULLIF(LTRIM(RTRIM(q.ProductoNombre)), '')) AS Nombre, s.Name AS StoreName, s.TotalEm AS PrecioConIva
FROM dbo.TicketsCotizacionesBritevex q
JOIN dbo.ECRMP_Productos s ON s.Id = q.ProductoStoreId
GROUP BY s.Id, s.Name, s.TotalEm
ORDER BY Nombre;";
            return db.QueryAsync(sql);
        }

        /// <summary>
        /// Listado de cotizaciones con columnas enriquecidas. Si <paramref name="soloDe"/> no es null,
        /// filtra por la empresa enriquecida (e2) cuando existe; si e2 es null no aplica filtro (queda
        /// visible a los agentes con soloDe). Si <paramref name="soloDe"/> es null (admin) no se restringe.
        /// </summary>
        public static async Task<IEnumerable<dynamic>> ListarAsync(System.Data.IDbConnection db, string? serie, string? soloDe)
        {
            // q.RfcLicencia y q.RegistradoA viven en esta tabla (columnas físicas post-backfill)
            // y se usan directo en el WHERE — no hace falta subquery para Rfc/RegistradoA.
            // ID/IdVendedor/Origen se proyectan primero: son los que el cotizador llama por
            // nombre y antes no eran columna del resultado. Sin Origen el badge Web/AuthBridge
            // mostraba el fallback erróneo "TextBridge" en TODAS las filas (cotizaciones 15 y 16).
            const string sqlBase = @"
SELECT q.ID,
       q.IdVendedor,
       q.Origen,
       q.RegistradoA,
       NULLIF(LTRIM(RTRIM(q.ProductoNombre)), '') AS ProductoNombre,
       q.VersionLic,
       NULLIF(LTRIM(RTRIM(q.Capacitacion)), '') AS Capacitacion,
    CASE TipoCompraId
        WHEN 1 THEN 'Arrendamiento'
        WHEN 2 THEN 'Compra Normal'
        WHEN 3 THEN 'Todo Incluido'
        ELSE 'N/E'
    END AS TipoCompra,
    q.PrecioSinIva,
    q.PrecioConIva,
    CAST(NULLIF(NULLIF(LTRIM(RTRIM(q.Usuarios)), ''), 'null') AS INTEGER) AS NoUsuarios,
    NULLIF(LTRIM(RTRIM(q.Multiempresa)), '') AS Multiempresa,
    q.ProductoStoreId,
    t.Titulo AS Ticket,
    NULLIF(LTRIM(RTRIM(q.NumeroSerie)), '') AS NumeroSerie,
    NULLIF(LTRIM(RTRIM(q.RfcLicencia)), '') AS RfcLicencia,
    e2.IdEmpresa           AS IdEmpresa,
    e2.RazonSocial         AS Empresa,
    e2.Asociado            AS AsociadoEmpresa,
    e2.RFC                 AS Rfc,
    q.Fecha
FROM dbo.TicketsCotizacionesBritevex q
LEFT JOIN dbo.ECRMP_Tickets t ON t.IdTicket = q.IdTicket
/* Alcance del LISTADO (política 2026-09-12): el vendedor ve SOLO su set — su empresa por
   serie/RFC PERSISTIDA O una cotización sin vínculo que él mismo generó (IdVendedor = soloDe;
   el fallback 'Titular' del plugin atribuye al usuario autenticado). Se OMITE el bypass-por-Serie del
   set certificado/demo a propósito: ese bypass autoriza a un agente a ligar pruebas a la empresa maestra,
   pero NO debe desbordar el listado con las ligas que hacen otros agentes. La ficha individual sí cruza
   vínculos (sin filtro), así que el campo Empresa/RFC/Licencia se autorrellena igual. */
LEFT JOIN dbo.ECRMP_Empresas e2 ON (
    (e2.IdEmpresa = CAST(TRY_CAST(q.IdEmpresa AS float) AS int)
     OR (NULLIF(LTRIM(RTRIM(q.NumeroSerie)), '') IS NOT NULL
         AND REPLACE(REPLACE(UPPER(LTRIM(RTRIM(q.NumeroSerie))), '-', ''), ' ', '')
             COLLATE Modern_Spanish_CI_AI
           = LTRIM(RTRIM(ISNULL(
                 (SELECT TOP 1 l.NumeroSerie FROM dbo.ECRMP_Licencias l
                  WHERE l.IdEmpresa = e2.IdEmpresa
                    AND NULLIF(LTRIM(RTRIM(l.NumeroSerie)), '') IS NOT NULL), ''))))
     OR (NULLIF(LTRIM(RTRIM(q.RfcLicencia)), '') IS NOT NULL
         AND NULLIF(LTRIM(RTRIM(e2.RFC)), '') IS NOT NULL
         AND UPPER(LTRIM(RTRIM(q.RfcLicencia))) COLLATE Modern_Spanish_CI_AI
           = UPPER(LTRIM(RTRIM(e2.RFC))) COLLATE Modern_Spanish_CI_AI)
    )
)
WHERE (@soloDe IS NULL
   OR EXISTS (
      SELECT 1 FROM dbo.ECRMP_Empresas e
      WHERE 
        (e.AsignadoA = @soloDe
         OR EXISTS (SELECT 1 FROM dbo.ECRMP_EmpresasTeam t WHERE t.IdEmpresa = e.IdEmpresa AND t.Usuario = @soloDe))
        AND (
            (e.IdEmpresa = CAST(TRY_CAST(q.IdEmpresa AS float) AS int)
             OR (NULLIF(LTRIM(RTRIM(q.NumeroSerie)), '') IS NOT NULL
                 AND REPLACE(REPLACE(UPPER(LTRIM(RTRIM(q.NumeroSerie))), '-', ''), ' ', '')
                     COLLATE Modern_Spanish_CI_AI
                   = LTRIM(RTRIM(ISNULL(
                         (SELECT TOP 1 l.NumeroSerie FROM dbo.ECRMP_Licencias l
                          WHERE l.IdEmpresa = e.IdEmpresa
                            AND NULLIF(LTRIM(RTRIM(l.NumeroSerie)), '') IS NOT NULL), ''))))
             OR (NULLIF(LTRIM(RTRIM(q.RfcLicencia)), '') IS NOT NULL
                 AND NULLIF(LTRIM(RTRIM(e.RFC)), '') IS NOT NULL
                 AND UPPER(LTRIM(RTRIM(q.RfcLicencia))) COLLATE Modern_Spanish_CI_AI
                   = UPPER(LTRIM(RTRIM(e.RFC))) COLLATE Modern_Spanish_CI_AI)
            )
        )
   )
   OR ((q.IdEmpresa IS NULL
        OR NULLIF(LTRIM(RTRIM(q.IdEmpresa)), '') IS NULL OR TRY_CAST(q.IdEmpresa AS int) IS NULL)
       AND q.IdVendedor IS NOT NULL
       AND q.IdVendedor COLLATE Modern_Spanish_CI_AI
    = LTRIM(RTRIM(COALESCE(@soloDe, ''))) COLLATE Modern_Spanish_CI_AI
       AND LTRIM(RTRIM(COALESCE(@soloDe, ''))) <> ''))
";
            const string sqlWhere = @"
  AND (@serie IS NULL OR
       REPLACE(REPLACE(REPLACE(UPPER(LTRIM(RTRIM(NumeroSerie))),'OX','OXX'),'-',''),' ','')
     COLLATE Modern_Spanish_CI_AI =
       REPLACE(REPLACE(REPLACE(UPPER(LTRIM(RTRIM(@serie))),'OX','OXX'),'-',''),' ','')
COLLATE Modern_Spanish_CI_AI)";
            const string sqlWhereSinCollate = @"
  AND (@serie IS NULL OR
       REPLACE(REPLACE(REPLACE(UPPER(LTRIM(RTRIM(NumeroSerie))),'OX','OXX'),'-',''),' ','')
     =
       REPLACE(REPLACE(REPLACE(UPPER(LTRIM(RTRIM(@serie))),'OX','OXX'),'-',''),' ',''))";
            const string sqlTail = @"
ORDER BY Id DESC;";

            object param = new { serie = string.IsNullOrWhiteSpace(serie) ? null : serie, soloDe };
            try
            {
                // Con columnas físicas y ALTER NOT NULL en producción, las comparaciones directas
                // contra literales fallaban por mismatch de collations SQL. Se usa COLLATE
                // Modern_Spanish_CI_AI explícito.
                return await db.QueryAsync(sqlBase + sqlWhere + sqlTail, param);
            }
            catch (SqlException)
            {
                // Defensivo: si por alguna razón las columnas siguen sin collation
                // alineada, fallback al SQL crudo (compat hacia atrás).
                return await db.QueryAsync(sqlBase + sqlWhereSinCollate + sqlTail, param);
            }
        }

        /// <summary>Una solicitud por Id, enriquecida con la empresa asociada (mismo select).</summary>
        public static async Task<CotizacionBritevexRow?> PorIdAsync(IDbConnection db, int id, string? soloDe)
        {
            // q.RfcLicencia y q.RegistradoA son columnas físicas del registro (post-backfill).
            // IdVendedor/Origen/ID se proyectan con su nombre para que los consumers
            // (cotizador UI, logs) los lean sin depender de aliases case-insensitive.
            const string sqlConEmpresa = @"
SELECT q.ID,
       q.Serie,
       q.Lote,
       q.ProductoStoreId,
       q.ProductoNombre,
       q.VersionLic,
       q.Usuarios,
       q.Multiempresa,
       q.Vigencia,
       q.RegistradoA,
       q.Rfc,
       q.TipoCompraId,
       q.TipoCompra,
       q.PrecioBase,
       q.PrecioSinIva,
       q.PrecioConIva,
       q.RawJson,
       q.IdTicket,
       q.Estado,
       q.Fecha,
       q.Origen,
       q.IdVendedor,
       q.IdEmpresa,
       q.RegimenFiscal, q.RazonSocial, q.CpFiscal, q.RfcLicencia, q.ReceptorId,
       e2.IdEmpresa           AS IdEmpresaResolved,
       e2.RazonSocial         AS Empresa,
       e2.Asociado            AS AsociadoEmpresa,
       e2.RFC                 AS Rfc,
       t.Titulo AS TicketTitulo
FROM dbo.TicketsCotizacionesBritevex q
LEFT JOIN dbo.ECRMP_Tickets t ON t.IdTicket = q.IdTicket
/* Ficha individual (política 2026-09-12): se muestra CUALQUIERA que la pida — el alcance del vendedor SOLO
   degrada el CAMPO (Empresa/RFC/Licencia solo si qualifica), nunca el href/registro. Se omite el bypass-por-Serie
   del set certificado/demo a propósito: ese bypass autoriza a un agente a ligar pruebas a la empresa maestra,
   pero NO a añadir detalle a una ficha. */
LEFT JOIN dbo.ECRMP_Empresas e2 ON (
    (e2.IdEmpresa = CAST(TRY_CAST(q.IdEmpresa AS float) AS int)
     OR (NULLIF(LTRIM(RTRIM(q.NumeroSerie)), '') IS NOT NULL
         AND REPLACE(REPLACE(UPPER(LTRIM(RTRIM(q.NumeroSerie))), '-', ''), ' ', '')
             COLLATE Modern_Spanish_CI_AI
           = LTRIM(RTRIM(ISNULL(
                 (SELECT TOP 1 l.NumeroSerie FROM dbo.ECRMP_Licencias l
                  WHERE l.IdEmpresa = e2.IdEmpresa
                    AND NULLIF(LTRIM(RTRIM(l.NumeroSerie)), '') IS NOT NULL), ''))))
     OR (NULLIF(LTRIM(RTRIM(q.RfcLicencia)), '') IS NOT NULL
         AND NULLIF(LTRIM(RTRIM(e2.RFC)), '') IS NOT NULL
         AND UPPER(LTRIM(RTRIM(q.RfcLicencia))) COLLATE Modern_Spanish_CI_AI
           = UPPER(LTRIM(RTRIM(e2.RFC))) COLLATE Modern_Spanish_CI_AI)
    )
)
WHERE q.ID = @id";

            object param = new { id, soloDe };
            try
            {
                // Rellenamos Empresa SIEMPRE que exista vínculo Serie/RFC (no solo para vendedores no-admin).
                return await db.QueryFirstOrDefaultAsync<CotizacionBritevexRow>(sqlConEmpresa, param);
            }
            catch (SqlException)
            {
                // Defensivo: si la consulta enriquecida falla, devolvemos la cotización sin Empresa (Id, Serie, etc.).
                const string sqlFallback = @"
SELECT q.ID,
       q.Serie,
       q.Lote,
       q.ProductoStoreId,
       q.ProductoNombre,
       q.VersionLic,
       q.Usuarios,
       q.Multiempresa,
       q.Vigencia,
       q.RegistradoA,
       q.Rfc,
       q.TipoCompraId,
       q.TipoCompra,
       q.PrecioBase,
       q.PrecioSinIva,
       q.PrecioConIva,
       q.RawJson,
       q.IdTicket,
       q.Estado,
       q.Fecha,
       q.Origen,
       q.IdVendedor,
       q.RegimenFiscal,
       q.RazonSocial,
       q.CpFiscal,
       q.RfcLicencia,
       q.ReceptorId,
       t.Titulo AS TicketTitulo
FROM dbo.TicketsCotizacionesBritevex q
LEFT JOIN dbo.ECRMP_Tickets t ON t.IdTicket = q.IdTicket
WHERE q.ID = @id";
                return await db.QueryFirstOrDefaultAsync<CotizacionBritevexRow>(sqlFallback, param);
            }
        }
    }
}
