/*
 * Reads stock-count documents, their lines and recent movements from the company database through
 * Dapper, and holds the SQL fragments, limits and table-creation scripts that the rest of the
 * partial class builds on. Each query opens its own SqlConnection from the current company's
 * connection string and disposes it when the method returns, so no connection or transaction state
 * is kept between calls. The history and movement readers share one pattern: an optional depot set
 * becomes numbered parameters appended to the WHERE clause, where null means no filter and an
 * empty set means no rows. The lock and threshold helpers take the caller's open connection and
 * transaction and run inside them, so their scope belongs to the caller.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Text.Json;
using System.Threading.Tasks;
using Dapper;
using EnlaceComercialPro.Models;
using EnlaceComercialPro.Modulos.Inventarios.Modelos;
using SynoBex.Modulos.Inventarios.Datos;
using Microsoft.AspNetCore.Http;
using Microsoft.Extensions.Configuration;

namespace EnlaceComercialPro.Modulos.Inventarios.Datos
{
    public partial class InventoryRepository : IInventoryRepository
    {
        /// <summary>
        /// Supplies the connection string. Because every query reads it at call time, the
        /// repository works against whichever company the context currently resolves.
        /// </summary>
        private readonly EnlaceComercialPro.Services.ICompanyContext _companyContext;
        /// <summary>
        /// Optional, and null when the constructor is called without it, so any code that reads it
        /// must check for null first.
        /// </summary>
        private readonly IHttpContextAccessor _httpContextAccessor;
        /// <summary>
        /// This is an expression-bodied property, not a cached field, so each new SqlConnection
        /// gets the context's current value.
        /// </summary>
        private string _connIBC => _companyContext.ConnectionString;

        private const string DEP_SIN_MOV_FILTRO = @"DocumentTypeID = 20 AND DepotID = @DepotID
        AND (CancelledOn IS NULL OR CancelledOn <= '1900-01-01')
        AND (DeletedOn IS NULL OR DeletedOn <= '1900-01-01')
        AND (AuthorizedOn IS NULL OR AuthorizedOn <= '1900-01-01')";

        /// <summary>
        /// This is the same filter without the depot condition, for queries that span every depot
        /// or add their own depot filter.
        /// </summary>
        private const string DEP_SIN_MOV_HIST_FILTRO = @"DocumentTypeID = 20
        AND (CancelledOn IS NULL OR CancelledOn <= '1900-01-01')
        AND (DeletedOn IS NULL OR DeletedOn <= '1900-01-01')
        AND (AuthorizedOn IS NULL OR AuthorizedOn <= '1900-01-01')";

        private const string RECURSO_BLOQUEO_TRIGGER = "InvTriggerBloqueo";
        private const int TOPE_INVENTARIO_GLOBAL = 50000;
        private const int PAG_TOPE = 500;
        private const int TOPE_PARTIDAS_AJUSTE = 2000;
        private const int TIMEOUT_LARGO = 180;
        private const string TIPOS_DOC_INVENTARIO = "2, 3, 4, 5, 6, 16, 17, 18, 19, 21, 22, 23, 24, 25, 40, 43, 47";
        private const string TIPOS_DOC_POS = "16, 17, 19";
        private const string TRIGGER_INVENTARIO = "ECP_TRG_INV_V4";

        // Subconsulta de existencias por depósito.
        private const string SQL_CURR = @"
        SELECT ProductID, DepotID,
               SUM(ISNULL(QtyPresent, 0)) AS QtyPresent, SUM(ISNULL(QtyAvailable, 0)) AS QtyAvailable,
               SUM(ISNULL(QtyToDeliverToCustomer, 0)) AS PorEntregar, SUM(ISNULL(QtyToReceiveFromSupplier, 0)) AS PorRecibir,
               SUM(ISNULL(QtyOnTransit, 0)) AS EnTransito
        FROM vwLBSProductQuantityList WITH(NOLOCK)
        GROUP BY ProductID, DepotID";

        /// <summary>
        /// This is a select-list fragment, not a full query. It expects the product table aliased
        /// as p and a stock source aliased as q with SQL_CURR's column names, and every ISNULL
        /// makes a missing stock row come out as 0.
        /// </summary>
        private const string SQL_PROD_BASE = @"
            CAST(p.ProductID AS int) AS ProductID, ISNULL(p.ProductKey, '') AS Codigo, p.BarCode AS CodigoBarras,
            ISNULL(p.ProductName, '') AS Nombre, CAST(q.DepotID AS bigint) AS DepotID,
            CAST(ISNULL(q.QtyPresent, 0) AS float) AS Existencia, CAST(ISNULL(q.QtyAvailable, 0) AS float) AS Disponible,
            CAST(ISNULL(q.PorEntregar, 0) AS float) AS PorEntregar, CAST(ISNULL(q.PorRecibir, 0) AS float) AS PorRecibir,
            CAST(ISNULL(q.EnTransito, 0) AS float) AS EnTransito,
            CAST(ISNULL(p.PriceList, 0) AS float) AS PrecioBase,
            CAST(ISNULL(p.SalePriceTypeID, 0) AS int) AS SalePriceTypeID,
            CAST(ISNULL(p.QtyMinimum, 0) AS float) AS QtyMinimum, CAST(ISNULL(p.QtyMax, 0) AS float) AS QtyMax,
            (SELECT VolumeUntil, SalePricePercent FROM orgProductPriceVolume pv WITH(NOLOCK) WHERE pv.ProductID = p.ProductID ORDER BY VolumeUntil ASC FOR JSON PATH) AS EscalasJson";

        private const int TOPE_HISTORIAL = 5000;
        private const int TOPE_MOVIMIENTOS = 100;
        private const int MODULO_INVENTARIO = 3;
        private const int TIPO_DOC_AJUSTE = 4;
        private const string CLAVE_UMBRAL_AUTORIZACION = "INV_AJUSTE_UMBRAL_AUTORIZACION";
        private const int TIMEOUT_CANDADO_SEG = 15;
        private const decimal UMBRAL_AUTORIZACION_DEFECTO = 10000m;

        /// <summary>
        /// Being static, the dictionary is shared by every repository instance and request thread,
        /// and ConcurrentDictionary keeps concurrent reads and writes consistent.
        /// </summary>
        private static readonly ConcurrentDictionary<string, bool> _tablasInicializadas = new ConcurrentDictionary<string, bool>();

        // Crea las tablas de soporte ECP_* si no existen (bloques IF OBJECT_ID ... CREATE TABLE idempotentes).
        internal const string SQL_INIT_TABLES_AJUSTE = @"
IF OBJECT_ID('dbo.ECP_InventarioAjusteEnCurso','U') IS NULL
    CREATE TABLE dbo.ECP_InventarioAjusteEnCurso (
        DepotID  INT           NOT NULL CONSTRAINT PK_ECP_InventarioAjusteEnCurso PRIMARY KEY,
        TomaId   INT           NOT NULL,
        Desde    DATETIME      NOT NULL CONSTRAINT DF_ECP_InventarioAjusteEnCurso_Desde DEFAULT GETDATE(),
        Hasta    DATETIME      NOT NULL,
        Usuario  NVARCHAR(128) NULL
    );";

        /// <summary>
        /// The unique constraint on (TomaId, IdemKey) makes a second insert with the same key for
        /// the same count fail with a constraint violation. The index block checks sys.indexes
        /// first, so running the script again changes nothing.
        /// </summary>
        internal const string SQL_INIT_TABLES_IDEMPOTENCIA = @"
IF OBJECT_ID('dbo.ECP_InventarioTomaLote','U') IS NULL
    CREATE TABLE dbo.ECP_InventarioTomaLote (
        Id       BIGINT IDENTITY(1,1) NOT NULL CONSTRAINT PK_ECP_InventarioTomaLote PRIMARY KEY,
        TomaId   INT           NOT NULL,
        IdemKey  NVARCHAR(64)  NOT NULL,
        Fecha    DATETIME      NOT NULL CONSTRAINT DF_ECP_InventarioTomaLote_Fecha DEFAULT GETDATE(),
        Usuario  NVARCHAR(128) NULL,
        Modo     VARCHAR(12)   NULL,
        Partidas INT           NULL,
        CONSTRAINT UQ_ECP_InventarioTomaLote UNIQUE (TomaId, IdemKey)
    );
IF OBJECT_ID('dbo.ECP_InventarioTomaBitacora','U') IS NULL
    CREATE TABLE dbo.ECP_InventarioTomaBitacora (
        Id        BIGINT IDENTITY(1,1) NOT NULL CONSTRAINT PK_ECP_InventarioTomaBitacora PRIMARY KEY,
        Fecha     DATETIME       NOT NULL CONSTRAINT DF_ECP_InventarioTomaBitacora_Fecha DEFAULT GETDATE(),
        Usuario   NVARCHAR(128)  NULL,
        Accion    VARCHAR(40)    NOT NULL,
        DepotID   INT            NULL,
        TomaId    INT            NULL,
        DocumentId BIGINT        NULL,
        Folios    NVARCHAR(200)  NULL,
        Valor     DECIMAL(18,2)  NULL,
        Partidas  INT            NULL,
        Motivo    NVARCHAR(500)  NULL,
        Detalle   NVARCHAR(1000) NULL,
        Ip        VARCHAR(45)    NULL
    );
IF OBJECT_ID('dbo.ECP_InventarioTomaBitacora','U') IS NOT NULL
   AND NOT EXISTS (SELECT 1 FROM sys.indexes WHERE name = 'IX_ECP_InventarioTomaBitacora_Toma' AND object_id = OBJECT_ID('dbo.ECP_InventarioTomaBitacora'))
    CREATE NONCLUSTERED INDEX IX_ECP_InventarioTomaBitacora_Toma ON dbo.ECP_InventarioTomaBitacora (TomaId, Id);";

        /// <summary>
        /// Only the company context and the optional accessor are kept. The configuration argument
        /// is not stored.
        /// </summary>
        public InventoryRepository(IConfiguration configuration, EnlaceComercialPro.Services.ICompanyContext companyContext, IHttpContextAccessor httpContextAccessor = null)
        {
            _companyContext = companyContext;
            _httpContextAccessor = httpContextAccessor;
        }

        // Conteo activo del depósito y total movido en los últimos 30 días.
        public async Task<System.Collections.Generic.IEnumerable<EnlaceComercialPro.Modulos.Inventarios.Modelos.ConteoActivoRow>> GetInventarioActualAsync(int sucursalId)
        {
            // The connection is disposed when the using block ends, after the awaited query has
            // finished reading.
            using (var db = new Microsoft.Data.SqlClient.SqlConnection(_connIBC))
            {
                // The first statement picks the newest row by TimeStamp that has ECStatus 1, falls
                // within the last 30 days and matches a type-20 document for the depot that is not
                // deleted, cancelled or authorized. Because of TOP 1, the sequence has zero or one
                // rows.
                return await db.QueryAsync<EnlaceComercialPro.Modulos.Inventarios.Modelos.ConteoActivoRow>(
                    @"SELECT TOP 1 Id AS Id, FechaCapturaCorte AS FechaCapturaCorte, Detalle AS Detalle
                      FROM InvSolicitudMovimientoGeneral WITH(NOLOCK)
                      WHERE ECStatus = 1
                        AND TimeStamp >= DATEADD(day, -30, GETDATE())
                        AND Id IN (SELECT DocumentID FROM InvDocumentos WITH(NOLOCK)
                                   WHERE DepotID = @DepotID AND DocumentTypeID = 20
                                     AND (DeletedOn IS NULL OR DeletedOn <= '1900-01-01')
                                     AND (CancelledOn IS NULL OR CancelledOn <= '1900-01-01')
                                     AND (AuthorizedOn IS NULL OR AuthorizedOn <= '1900-01-01'))
                      ORDER BY TimeStamp DESC;
                    SELECT ISNULL(SUM(d.LBSQty),0) AS TotalMovido
                      FROM InvDocumentosDetalle d WITH(NOLOCK)
                      INNER JOIN InvDocumentos td WITH(NOLOCK)
                        ON td.DocumentID = d.DocumentID AND td.DocumentTypeID = 20
                      WHERE td.DepotID = @DepotID
                        AND td.DdeFecha >= DATEADD(day, -30, GETDATE())
                        AND ISNULL(d.ECDetailActivationNumber,0) <= 0
                        AND (d.LBSIsMovement = 1 OR d.LBSIsIn = 1 OR d.LBSIsOut = 1);",
                    new { DepotID = sucursalId });
            }
        }

        public async Task<IEnumerable<HistorialInventarioRow>> GetHistorialInventarioAsync(IReadOnlyCollection<int> depots = null)
        {
            // `using var` keeps the connection open until the method returns, which is after the
            // awaited query completes.
            using var db = new Microsoft.Data.SqlClient.SqlConnection(_connIBC);

            var inClause = string.Empty;
            var parametros = new DynamicParameters();
            parametros.Add("TopN", TOPE_HISTORIAL);

            // Filtro opcional de depósitos: cuando el caller pasa un set NO vacío
            // se añade AND td.DepotID IN (…) al WHERE. Con el parámetro a null el SQL
            // queda sin filtro. Si el set viene vacío añadimos 1=0 -> lista vacía.
            if (depots != null && depots.Count > 0) {
                // For depots {3, 8} this builds "@DAD0,@DAD1", and the loop below binds DAD0=3 and
                // DAD1=8. Names and values come from two separate passes over the collection, so
                // they line up only if both passes enumerate in the same order.
                var idList = string.Join(",", depots.Select((d, i) => "@DAD" + i));
                inClause = "\n            AND td.DepotID IN (" + idList + ")";
                // A duplicate depot id just adds a second placeholder with the same value, which
                // the IN list tolerates.
                int i = 0;
                foreach (var d in depots) { parametros.Add("DAD" + i, d); i++; }
            } else if (depots != null && depots.Count == 0) {
                inClause = "\n            AND 1 = 0";
            }

            // Only the depot filter is concatenated into the SQL, and it holds parameter names
            // only, never depot values. The date filter compares FORMAT(DdeFecha, 'yyyyMM') as
            // text against a fixed year-month floor.
            string sql = @"
            SELECT TOP (@TopN)
                td.DocumentID, td.DdeSerie, td.DdeFolio, td.DdeFecha,
                cb.BP客 AS NombreCliente, cb.BPCompanyKey AS ClienteKey, tm.DepotKey AS AlmacenOrigen,
                ISNULL(CAST(td.LBSIsMovement AS int), 0) AS TipoMovimientoCodigo,
                ISNULL(CAST(td.LBSIsIn AS int), 0) AS EsEntrada,
                ISNULL(CAST(td.LBSIsOut AS int), 0) AS EsSalida,
                ISNULL(CAST(td.LBSIsSale AS int), 0) AS EsVenta
            FROM InvDocumentos td WITH(NOLOCK)
            LEFT JOIN basBusinessPartners cb WITH(NOLOCK) ON cb.BPID = td.BPID
            LEFT JOIN invDepots tm WITH(NOLOCK) ON tm.DepotID = td.DepotID
            WHERE td.DocumentTypeID = 20
              AND (td.CancelledOn IS NULL OR td.CancelledOn <= '1900-01-01')
              AND (td.DeletedOn IS NULL OR td.DeletedOn <= '1900-01-01')
              AND (td.AuthorizedOn IS NULL OR td.AuthorizedOn <= '1900-01-01')
              AND FORMAT(td.DdeFecha, 'yyyyMM') >= '202512'" + inClause + @"
            ORDER BY td.DdeFecha DESC, td.DocumentID DESC;";

            // Rows come newest first, and on equal dates the higher DocumentID comes first, capped
            // by @TopN.
            return await db.QueryAsync<HistorialInventarioRow>(sql, parametros);
        }

        public async Task<IEnumerable<DetalleDocumentoRow>> GetDetalleDocumentoAsync(int documentId)
        {
            using var db = new Microsoft.Data.SqlClient.SqlConnection(_connIBC);

            // Lines with a positive ECDetailActivationNumber are left out, and NULL counts as 0.
            // The LEFT JOIN keeps a line whose product row is missing, with null code, barcode and
            // name.
            const string sql = @"
            SELECT
                p.ProductKey AS Codigo, p.BarCode AS CodigoBarras, p.ProductName AS Nombre,
                d.LBSQty AS Cantidad, d.LBSPrice AS Precio, d.LBSCost AS Costo,
                d.LBSTaxTransfered AS Iva, d.LBSIsIn AS IE, d.LBSIsOut AS SA, d.LBSIsSale AS Venta
            FROM InvDocumentosDetalle d WITH(NOLOCK)
            LEFT JOIN orgProduct p WITH(NOLOCK) ON p.ProductID = d.ProductID
            WHERE d.DocumentID = @DocumentID
              AND ISNULL(d.ECDetailActivationNumber,0) <= 0
            ORDER BY d.ArticleNumber;";

            // An unknown document id gives an empty sequence, not an error.
            return await db.QueryAsync<DetalleDocumentoRow>(sql, new { DocumentID = documentId });
        }

        public async Task<IEnumerable<MovimientoAlmacenRow>> GetMovimientosAlmacenAsync(IReadOnlyCollection<int> depots = null)
        {
            using var db = new Microsoft.Data.SqlClient.SqlConnection(_connIBC);

            // Filtro opcional de depósitos: cuando el caller pasa un set NO vacío
            // se añade AND d.DepotID IN (…) a la consulta. Con el parámetro a null
            // el SQL queda sin filtro. Si el set viene vacío añadimos 1=0 -> dataset
            // vacío, así la página funciona sin depósitos asignados.
            var inClause = string.Empty;
            var parametros = new DynamicParameters();
            parametros.Add("TopN", TOPE_MOVIMIENTOS);
            // The same three-way rule as the history query applies, using the DMA prefix so its
            // parameter names stay distinct from that query's.
            if (depots != null && depots.Count > 0)
            {
                var idList = string.Join(",", depots.Select((d, i) => "@DMA" + i));
                inClause = "\n              AND d.DepotID IN (" + idList + ")";
                int i = 0;
                foreach (var d in depots) { parametros.Add("DMA" + i, d); i++; }
            }
            else if (depots != null && depots.Count == 0)
            {
                // Sin depositos: filtro vacio garantizado -> el endpoint responde 200 con [].
                inClause = "\n              AND 1 = 0";
            }

            // Although InvDocumentos is LEFT JOINed, the WHERE conditions on doc columns drop any
            // line without a matching document row. Zero-quantity lines are also excluded.
            string sql = @"
            SELECT TOP (@TopN)
                d.DocumentID, p.ProductKey AS Codigo, p.BarCode AS CodigoBarras, p.ProductName AS Nombre,
                d.DepotID, dep.DepotKey AS NombreDeposito, d.LBSQty AS Cantidad, d.LBSCost AS Costo,
                d.LBSIsIn AS EsEntrada, d.LBSIsOut AS EsSalida, d.LBSIsSale AS EsVenta,
                doc.DdeFecha AS Fecha, doc.DdeSerie AS Serie, doc.DdeFolio AS Folio
            FROM InvDocumentosDetalle d WITH(NOLOCK)
            LEFT JOIN orgProduct p WITH(NOLOCK) ON p.ProductID = d.ProductID
            LEFT JOIN invDepots dep WITH(NOLOCK) ON dep.DepotID = d.DepotID
            LEFT JOIN InvDocumentos doc WITH(NOLOCK) ON doc.DocumentID = d.DocumentID
            WHERE doc.DocumentTypeID = 20
              AND (doc.CancelledOn IS NULL OR doc.CancelledOn <= '1900-01-01')
              AND (doc.DeletedOn IS NULL OR doc.DeletedOn <= '1900-01-01')
              AND (doc.AuthorizedOn IS NULL OR doc.AuthorizedOn <= '1900-01-01')
              AND d.LBSQty <> 0
              AND ISNULL(d.ECDetailActivationNumber,0) <= 0
              AND FORMAT(doc.DdeFecha, 'yyyyMM') >= '202512'" + inClause + @"
            ORDER BY doc.DdeFecha DESC, d.DocumentID DESC;";

            // Returns at most TOPE_MOVIMIENTOS lines, newest document date first.
            return await db.QueryAsync<MovimientoAlmacenRow>(sql, parametros);
        }

        // --- INVENTARIO GLOBAL ------------------------------------------------------

        private static string KardexKey(int depotId) => "KDX:" + depotId;

        // Candado de aplicación EXCLUSIVO por recurso (sp_getapplock, dueño de sesión).
        // Devuelve el código de sp_getapplock (>= 0 cuando se obtuvo el candado).
        private static async Task<int> TomarAplicationLockAsync(Microsoft.Data.SqlClient.SqlConnection db, System.Data.IDbTransaction tran, string recurso, int timeoutMs = 15000)
        {
            // Because the owner is Session rather than Transaction, the lock is not released when
            // the passed transaction commits or rolls back. It lasts until it is released on the
            // same connection or the connection closes. timeoutMs is in milliseconds, so the
            // default waits 15 seconds.
            return await db.QuerySingleAsync<int>(
                @"DECLARE @rc int;
                  EXEC @rc = sp_getapplock @Resource = @recurso, @LockMode = N'Exclusive', @LockOwner = N'Session', @LockTimeout = @to;
                  SELECT @rc;",
                new { recurso, to = timeoutMs }, tran);
        }

        // El umbral sale de los parámetros (INV_AJUSTE_UMBRAL_AUTORIZACION) para poder
        // moverse sin recompilar; sin parámetro se usa el umbral por defecto.
        private async Task<decimal> ObtenerUmbralAutorizacionAsync(
        Microsoft.Data.SqlClient.SqlConnection db, System.Data.IDbTransaction tran)
        {
            // The match ignores case, because both columns are upper-cased and compared against
            // the upper-case constant, and a row matches on either the key or the name. A stored
            // value of "2500" comes back as 2500.00.
            var umbral = await db.QuerySingleOrDefaultAsync<decimal?>(
                @"SELECT TOP 1 CAST(v AS decimal(18,2)) FROM (
                      SELECT PlhSettingValue AS v FROM dbo.orgParametersDetailMenu WITH(NOLOCK)
                      WHERE UPPER(PlhSettingKey) = N'" + CLAVE_UMBRAL_AUTORIZACION + @"' OR UPPER(PlhSettingName) = N'" + CLAVE_UMBRAL_AUTORIZACION + @"') x;",
                null, tran);
            // No matching row and a NULL value both yield the 10000 default.
            return umbral ?? UMBRAL_AUTORIZACION_DEFECTO;
        }

        /// <summary>
        /// Dapper fills these properties by column name, so the queries feeding this class must
        /// alias their columns Installed and Enabled.
        /// </summary>
        private sealed class TriggerEstadoRow
        {
            public int Installed { get; set; }
            public int Enabled { get; set; }
        }

        /// <summary>
        /// It is filled by column name as well, so the columns must be named Instalado and Vigente.
        /// </summary>
        private sealed class BloqueoEstadoRow
        {
            public int Instalado { get; set; }
            public int Vigente { get; set; }
        }

        /// <summary>
        /// Both Codigo and ProductKey are mapped separately by name, so a query must alias a column
        /// to each one it wants filled. Columns left unmatched stay null.
        /// </summary>
        private sealed class ProductoClaveRow
        {
            public string Codigo { get; set; }
            public int ProductID { get; set; }
            public string ProductKey { get; set; }
            public string ProductName { get; set; }
        }
    }
}
