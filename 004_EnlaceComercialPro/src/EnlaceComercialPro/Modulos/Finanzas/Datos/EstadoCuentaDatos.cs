/*
 * Reads the three parts of the compact account statement for one client. Each method takes the
 * connection as a nullable parameter but dereferences it with !, so callers must pass a real, open
 * connection. Table prefixes are interpolated into the SQL from Sql helpers, while client id,
 * dates and credit days always travel as Dapper parameters.
 */
using Dapper;

namespace EnlaceComercialPro.Modulos.Finanzas.Datos
{
    /// <summary>Lecturas para el resumen combinado de Estado de Cuenta Compacto. Agrupa tres
    /// piezas que el controlador une por IdCliente: datos del cliente, facturas pendientes y
    /// los ContraRecibos pendientes. Sin estado; recibe una conexión abierta por parámetro.</summary>
    public static class EstadoCuentaDatos
    {
        /// <summary>Datos básicos del cliente activo para el encabezado del estado de cuenta.</summary>
        public static Task<dynamic?> ClienteAsync(System.Data.IDbConnection? db, int clienteId)
            => db!.QueryFirstOrDefaultAsync<dynamic?>(Sql.clienteEdoCta, new { clienteId });

        /// <summary>Facturas pendientes de pago del cliente en el periodo
        /// [@inicio, @finExcl), con los días de crédito indicados.</summary>
        public static Task<IEnumerable<dynamic>> FacturasAsync(System.Data.IDbConnection? db, int clienteId, DateTime inicio, DateTime finExclusivo, int diasCredito)
        {
            // The same dv1 prefix serves DocumentosDigital and MovimientosTipo, while
            // NotasCreditoFolio takes the BangParam form of it.
            string ld = Sql.LStripD("dv1");
            // The credit-note amount is subtracted only when a NotasCreditoFolio row matches, and
            // total and extratotalcredito use the identical expression; saldo then removes
            // TotalPagado. Example: TotalImporte 1000, note 200 and TotalPagado 300 give total 800
            // and saldo 500. dias_restantes is diasCredito plus ClienteDiasExtra minus days since
            // vigenciaFecha, e.g. 30 + 5 - 10 = 25, and turns negative once the elapsed days
            // exceed credit plus extra.
            string sql = $@"SELECT DocumentosDigital.Id,
                                   folio AS folio,
                                   movFechaOperacion AS fecha,
                                   CONVERT(decimal(18,2), IIF(ncFolio.DocumentoId IS NULL, TotalImporte, TotalImporte - COALESCE(ncFolio.Monto, 0))) AS total,
                                   CONVERT(decimal(18,2), IIF(ncFolio.DocumentoId IS NULL, TotalImporte, TotalImporte - COALESCE(ncFolio.Monto, 0))) AS extratotalcredito,
                                   CONVERT(decimal(18,2), (IIF(ncFolio.DocumentoId IS NULL, TotalImporte, TotalImporte - COALESCE(ncFolio.Monto, 0)) - TotalPagado)) AS saldo,
                                   DATEDIFF(day, vigenciaFecha, GETDATE()) AS dias_vencidos,
                                   COALESCE(ClienteDiasExtra, 0) AS dias_extra,
                                   ((@diasCredito + COALESCE(ClienteDiasExtra, 0)) - DATEDIFF(day, vigenciaFecha, GETDATE())) AS dias_restantes,
                                   vigenciaFecha AS vigencia
                            FROM {ld}DocumentosDigital
                            LEFT JOIN DocumentosTipo ON DocumentosTipo.Id = DocumentosDigital.DocumentosDigitalTipoId
                            LEFT JOIN {Sql.BangParam("dv1")}NotasCreditoFolio ncFolio ON ncFolio.DocumentoId = DocumentosDigital.Id
                            LEFT JOIN {ld}MovimientosTipo ON MovimientosTipo.Id = DocumentosDigital.MovimientosTipoId
                            WHERE ClienteId = @clienteId
                              AND DocumentosDigitalTipoId in (1,47,49,76)
                              AND MovimientosEstadoId in (1,3)
                              AND fechaRevision >= @inicio AND fechaRevision < @finExcl";
            // finExclusivo is bound as @finExcl, so fechaRevision uses a half-open range: passing
            // the first day of the next month as the end covers the whole month, including times
            // on its last day.
            return db!.QueryAsync<dynamic>(sql, new { clienteId, inicio, finExcl = finExclusivo, diasCredito });
        }

        /// <summary>ContraRecibos pendientes del cliente, con su nota de crédito más reciente.</summary>
        public static Task<IEnumerable<dynamic>> ContraRecibosAsync(System.Data.IDbConnection? db, int clienteId)
        {
            // Total, ExtraTotalCredito and Saldo all carry CRMontoNeto, and Facturas counts the
            // detail rows of each receipt. OUTER APPLY keeps receipts with no credit note (the nc
            // columns come back null) and, among several receptions with the same NR_Operacion,
            // takes the highest Id. NR_Status 1, 2 and 3 become '1', '99' and '98', any other
            // value null. The document is joined on the first 36 characters of NR_Operacion
            // against FolioFiscalUUID.
            string sql = $@"SELECT cr.IdFolioPago AS Numfolio,
                                   cr.CRFechaHora AS Fecha,
                                   cr.CRMontoNeto AS Total,
                                   cr.CRMontoNeto AS ExtraTotalCredito,
                                   cr.CRMontoNeto AS Saldo,
                                   (SELECT COUNT(*) FROM ContraRecibosDetalles d WHERE d.CRId = cr.Id) AS Facturas,
                                   nc.nc_folio AS FolioNotaCredito,
                                   nc.nc_total AS TotalDevolucion,
                                   nc.nc_decision AS decide,
                                   nc.nc_archivo AS pdf_nombre
                            FROM {Sql.LStripD(Sql.prefixContraRecibos)}ContraRecibos cr
                            OUTER APPLY (
                                 SELECT TOP 1 nrz.NR_FolioElectronico AS nc_folio,
                                        dv.TotalImporte AS nc_total,
                                        nrz.NR_Documento AS nc_archivo,
                                        CASE nrz.NR_Status
                                             WHEN 1 THEN '1'
                                             WHEN 2 THEN '99'
                                             WHEN 3 THEN '98'
                                             ELSE NULL
                                        END AS nc_decision
                                 FROM NotaCreditoRecepciones nrz
                                 INNER JOIN {Sql.BangParam(Sql.prefixContraRecibos)}DocumentosDigital dv ON dv.FolioFiscalUUID = SUBSTRING(nrz.NR_Operacion, 1, 36)
                                 WHERE nrz.NR_Operacion = cr.CRNotaCredito
                                 ORDER BY nrz.Id DESC
                            ) nc
                            WHERE cr.Vigente = 1
                              AND cr.CuentaBancariaId = 0
                              AND cr.ClienteId       = @clienteId";
            // The column aliases in the SELECT are the member names the caller reads from each
            // dynamic row.
            return db!.QueryAsync<dynamic>(sql, new { clienteId });
        }
    }
}
