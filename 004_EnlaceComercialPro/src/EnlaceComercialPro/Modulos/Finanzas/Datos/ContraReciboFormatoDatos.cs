/*
 * Supplies the data for the printable counter-receipt: the customer header with fiscal address,
 * the linked invoices with their paid totals, the issuing company name, and the final balance
 * table. ColumnaFechaAsync checks the schema for a FechaPP column on MontosPorPago. Its answer is
 * meant to be passed to RenglonesImpresionAsync, which only ever puts one of two fixed column
 * names into its SQL.
 */
using Dapper;
using System.Data;

namespace EnlaceComercialPro.Modulos.Finanzas.Datos
{
    public static class ContraReciboFormatoDatos
    {
        // ----------------------------------
        //  IMPRIMIBLE - CABECERA EMPRESA
        // ----------------------------------
        // ----------------------------------
        public static Task<dynamic?> EncabezadoAsync(IDbConnection db, int id)
        {
            // Builds the address with "+". With SQL Server's default settings this makes the whole
            // address NULL when any part is NULL. Only the address of type FISCAL is joined.
            const string ENCABEZADO = @"
SELECT c.Id AS id, c.BusinessEntityID AS clienteId, c.folio, c.FechaCR,
b.NombreEmpresa AS clienteNombre, b.RFC,
dom.Calle + ' ' + dom.NoExterior + ', ' + dom.Colonia + ', ' + dom.Municipio + ', ' + dom.Estado
AS clienteDireccion
FROM tbMaestroContraRecibos c WITH (NOLOCK)
LEFT JOIN view_CR_BusinessEntity b ON b.BusinessEntityID = c.BusinessEntityID
LEFT JOIN Paquete_EB.vwDomicilioClienteVendedor dom WITH (NOLOCK)
    ON dom.BusinessEntityID = b.BusinessEntityID AND dom.TipoDireccion = 'FISCAL'
WHERE c.Id = @id;";
            return db.QueryFirstOrDefaultAsync(ENCABEZADO, new { id });
        }

        public static Task<IEnumerable<dynamic>> FacturasInfoAsync(IDbConnection db, int id, long cliente)
        {

            // Pagado sums the text amounts in Ingreso.Pago after trimming and removing "$",
            // non-breaking spaces (CHAR(160)), spaces and commas. For example, " $1,250.50 "
            // counts as 1250.50. Text that cannot be converted becomes NULL, and SUM skips it.
            // Only Ingreso rows with Aplica = 2 are joined, and an invoice with none shows 0.
            const string FACTURAS_INFO = @"
SELECT
    f.Folio,
    f.folio2,
    f.DocumentId,
    CONVERT(varchar(10), f.FechaPago, 23) AS FechaPago,
    DATEDIFF(DAY, f.FechaPago, GETDATE()) AS DiasRestantes,
    COALESCE(SUM(TRY_CONVERT(DECIMAL(18,2), REPLACE(REPLACE(REPLACE(REPLACE(LTRIM(RTRIM(I.Pago)), '$',''), CHAR(160),''), ' ', ''), ',', ''))),0) AS Pagado,
    f.Importe AS Total,
    fe.Uuid AS Timbrado,
    (SELECT TOP 1 M.Planta FROM tbCR_MarcasFactura M WITH (NOLOCK) WHERE M.DocumentId = f.DocumentId) AS Destino
FROM Paquete_EB.vwParaCR f
LEFT JOIN Paquete_EB.tbFacturaElectronica fe 
    ON fe.MiDocumentoID = f.DocumentId
LEFT JOIN Paquete_EB.Ingreso I 
    ON CONVERT(VARCHAR, I.FactId) = f.DocumentId AND I.Aplica = 2
WHERE f.DocumentId IN (SELECT DocumentId FROM tbCR_MarcasFactura WHERE IdCR = @id AND ClienteId = @cli)
GROUP BY f.Folio, f.folio2, f.DocumentId, f.FechaPago, f.Importe, fe.Uuid
ORDER BY f.FechaPago ASC;";
            return db.QueryAsync<dynamic>(FACTURAS_INFO, new { id, cli = cliente });

        }

        public static Task<string?> EmpresaEmisoraAsync(IDbConnection db)
        {
            // Prefers the fiscal name and falls back to the company name. The first row returned
            // is used.
            const string EMPRESA_EMISORA = @"
SELECT ISNULL(NombreFiscal, NombreEmpresa) FROM Paquete_EB.ConfigEmpresa WITH (NOLOCK);";
            return db.QueryFirstOrDefaultAsync<string>(EMPRESA_EMISORA);
        }
        // ----------------------------------
        //  IMPRIMIBLE - TABLA FINAL
        // ----------------------------------
        // ----------------------------------
        public static async Task<string> ColumnaFechaAsync(IDbConnection db)
        {
            const string SI_COL_FECHA_PP = @"
IF EXISTS (
    SELECT 1
    FROM sys.columns c
    JOIN sys.tables t ON t.object_id = c.object_id
    JOIN sys.schemas s ON s.schema_id = t.schema_id
    WHERE s.name = 'Paquete_EB'
    AND t.name = 'MontosPorPago'
    AND c.name = 'FechaPP'
)
SELECT 'FechaPP' ELSE SELECT 'FechaEmision';";
            var val = await db.QueryFirstOrDefaultAsync<string>(SI_COL_FECHA_PP);
            // Any result other than exactly "FechaPP", including null, falls back to
            // "FechaEmision".
            return (val != null && val.Equals("FechaPP", StringComparison.InvariantCulture)) ? val : "FechaEmision";
        }

        public static Task<IEnumerable<dynamic>> RenglonesImpresionAsync(IDbConnection db, int id, long cliente, string columnaFecha)
        {
            // Keeps the interpolated column name to one of two literal values, whatever the caller
            // passes.
            string columna = string.Equals(columnaFecha, "FechaPP", StringComparison.OrdinalIgnoreCase) ? "FechaPP" : "FechaEmision";
            // BaseFacturas holds the receipt's invoices, and PagosAgrupados totals their synced,
            // non-deleted payment amounts. Type 'S' payments are split by EsCarryOver: 0 goes into
            // PagosMes and 1 into HistoricosPosteriores. Cancelled invoices (Status 3) get zero
            // payments and a Saldado of 0. For example, Importe 1000 with PagosMes 300 and
            // HistoricosPosteriores 200 gives Saldado 500.
            string sql = $@"
WITH BaseFacturas AS (
    SELECT
        m.Folio AS Folio,
        f.FechaRecepcionD AS FechaRecepcion,
        COALESCE(TRY_CONVERT(DECIMAL(18,2), f.NetoaPagar), 0) AS Importe,
        f.DocumentId AS IdFactura,
        CASE WHEN f.Status = 3 THEN 1 ELSE 0 END AS Cancelado
    FROM tbCR_MarcasFactura m WITH (NOLOCK)
    LEFT JOIN Paquete_EB.vwParaCR f WITH (NOLOCK) ON f.DocumentId = m.DocumentId
    WHERE m.IdCR = @id AND m.ClienteId = @cli
),
PagosAgrupados AS (
    SELECT
        p.DocumentId AS DocumentId,
        COALESCE(SUM(CASE WHEN p.SyncConEnlace = 1 AND p.DeletedAtSwc IS NULL AND p.Tipo <> 'S' THEN COALESCE(TRY_CONVERT(DECIMAL(18,2), p.PPTotal), 0) ELSE 0 END), 0)
        +
        COALESCE(SUM(CASE WHEN p.SyncConEnlace = 1 AND p.DeletedAtSwc IS NULL AND p.Tipo = 'S' AND COALESCE(p.EsCarryOver, 0) = 0 THEN COALESCE(TRY_CONVERT(DECIMAL(18,2), p.PPTotal), 0) ELSE 0 END), 0) AS PagosMes,
        COALESCE(SUM(CASE WHEN p.SyncConEnlace = 1 AND p.DeletedAtSwc IS NULL AND p.Tipo = 'S' AND COALESCE(p.EsCarryOver, 0) = 1 THEN COALESCE(TRY_CONVERT(DECIMAL(18,2), p.PPTotal), 0) ELSE 0 END), 0) AS HistoricosPosteriores,
        MIN(p.{columna}) AS PrimerPago,
        MAX(p.{columna}) AS UltimoPago
    FROM Paquete_EB.MontosPorPago p WITH (NOLOCK)
    WHERE p.DocumentId IN (SELECT IdFactura FROM BaseFacturas WHERE IdFactura IS NOT NULL)
    GROUP BY p.DocumentId
),
PagosCalc AS (
    SELECT
        b.*,
        CASE WHEN b.Cancelado = 1 THEN 0 ELSE COALESCE(pg.PagosMes, 0) END AS PagosMes,
        CASE WHEN b.Cancelado = 1 THEN 0 ELSE COALESCE(pg.HistoricosPosteriores, 0) END AS HistoricosPosteriores,
        pg.PrimerPago,
        pg.UltimoPago
    FROM BaseFacturas b
    LEFT JOIN PagosAgrupados pg ON pg.DocumentId = b.IdFactura
)
SELECT
    Folio,
    FechaRecepcion,
    Importe,
    PagosMes,
    HistoricosPosteriores,
    PrimerPago,
    UltimoPago,
    CASE WHEN Cancelado = 1 THEN 0 ELSE (Importe - PagosMes - HistoricosPosteriores) END AS Saldado
FROM PagosCalc
ORDER BY FechaRecepcion ASC;";
            return db.QueryAsync<dynamic>(sql, new { id, cli = cliente });
        }
    }
}
