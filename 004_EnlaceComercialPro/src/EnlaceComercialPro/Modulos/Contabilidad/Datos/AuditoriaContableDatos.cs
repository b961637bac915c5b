/*
 * Runs audit queries against an accounting database and an invoice database whose names are passed
 * in on each call, plus one update that sets an invoice's status. Each public method opens its own
 * SqlConnection from the connection string and builds SQL text. That text splices in the bracketed
 * database name from Bd, shared filter fragments and, where needed, a month column name or an
 * integer. It then runs the SQL through Dapper and returns dynamic rows as a list of objects, or a
 * single value. No state is kept between calls, so the methods can run in any order.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Contabilidad.Datos
{
    /// <summary>
    /// The filter constants are raw SQL fragments that rely on the aliases they name.
    /// FiltroCuentasAuditables needs lorlerel_cuentas as c, FiltroTiposDescomposicion needs the
    /// derived table as x, and FiltroCfdisVigentes needs cp and dd and begins with its own WHERE. A
    /// query that uses one of them must keep those aliases.
    /// </summary>
    public static class AuditoriaContableDatos
    {
        // Cuentas auditables: vigentes, afectables y con codigo numerico.
        private const string FiltroCuentasAuditables = "ISNULL(c.EsBaja,0)=0 AND ISNULL(c.Afectable,0)=1 AND c.Codigo LIKE '[0-9]%'";
        // Tipos de cuenta que entran en la descomposicion Balance / ER.
        private const string FiltroTiposDescomposicion = "x.Tipo IN ('A','G','I')";
        // CFDIs del RFC en el ejercicio que no estan cancelados.
        private const string FiltroCfdisVigentes = @"
                        WHERE (RTRIM(cp.RFCEmisor)=@rfc OR RTRIM(cp.RFCReceptor)=@rfc) AND cp.FechaAnio=@anio
                          AND (dd.CancelStatus IS NULL OR dd.CancelStatus NOT LIKE 'Cancelado%')";

        // Nombre de base de datos citado como identificador para que no pueda alterar la consulta.
        private static string Bd(string nombre) => "[" + (nombre ?? string.Empty).Replace("]", "]]") + "]";

        #region DIOT

        // Totales por tercero para la DIOT del periodo, separando servicios, IEPS e importaciones, y tasa cero de gravado.
        public static async Task<List<object>> DiotAsync(string cs, string contabDb, int anio, int periodo)
        {
            // The same expression feeds the SELECT and the GROUP BY, so the grouping key and the
            // output column always match.
            const string rfcTercero = "RTRIM(cp.RFCReceptor)";
            // The using declaration disposes the connection when the method returns; Dapper opens
            // a closed connection itself for the call.
            using var conn = new SqlConnection(cs);
            // Derived table dd takes the type-3 movements of the period. cuenta5 is the RFC of the
            // longest five-character account code that prefixes the movement's account. imp is
            // Monto times (1 + the first IVA TasaOCuota of the same policy); if none is found, the
            // fallback is a fixed rate for negative amounts and zero otherwise. A rate of 0.16
            // turns a Monto of 1000 into 1160. esCero is 1 when no IVA rate or a zero rate is
            // found, so a third party can appear in two rows.
            var sql = $@"SELECT {rfcTercero} AS rfc, SUM(CASE WHEN dd.cuenta5 > 0 THEN dd.imp ELSE 0 END) AS serv,
                              SUM(CASE WHEN dd.cuenta5 < 0 THEN dd.imp ELSE 0 END) AS ieps,
                              SUM(CASE WHEN dd.cuenta5 = 0 THEN dd.imp ELSE 0 END) AS impor, dd.esCero AS esCero
                         FROM (SELECT m.SPolizaId, m.Monto,
                                      (SELECT TOP 1 t.RFC FROM {Bd(contabDb)}.dbo.lorlerel_cuentas t
                                        WHERE t.EsBaja = 0 AND t.Codigo <> '0' AND LEN(t.Codigo) = 5
                                          AND LEFT(m.POlCuentaCodigo,LEN(RTRIM(t.Codigo))) = RTRIM(t.Codigo) AND t.RFC IS NOT NULL
                                  ORDER BY LEN(RTRIM(t.Codigo)) DESC) AS cuenta5,
                                      m.Monto*(1+CONVERT(decimal(18,6),COALESCE((
                                        SELECT TOP 1 CONVERT(decimal(18,6),d.TasaOCuota)
                                          FROM SAV7.cat_polizasdet d INNER JOIN SAV7.cat_polizas p ON p.SMovPolId = d.SPolId
                                         WHERE d.TipoImp = 'IVA' AND p.SPolizaId = m.SPolizaId AND p.Ejercicio = @anio AND p.Periodo = @periodo),
                                        CASE WHEN m.Monto < 0 THEN 0.160000 ELSE 0 END),0))) AS imp,
                                      CASE WHEN COALESCE((SELECT TOP 1 d.TasaOCuota
                                        FROM SAV7.cat_polizasdet d INNER JOIN SAV7.cat_polizas p ON p.SMovPolId = d.SPolId
                                       WHERE d.TipoImp = 'IVA' AND p.SPolizaId = m.SPolizaId AND p.Ejercicio = @anio AND p.Periodo = @periodo),0) = 0 THEN 1 ELSE 0 END AS esCero
                                 FROM {Bd(contabDb)}.dbo.lorlerel_movimientos m
                                WHERE m.POlPerId = @periodo AND m.TipoPol = 3 AND @anio-200 BETWEEN m.POlEjeId AND m.POLEdoPol
                                  AND m.POlSubCta = RIGHT(m.POlCuentaCodigo,LEN(m.POlCuentaCodigo)-LEN(RTRIM(@anio-200)))) dd
                         INNER JOIN SAV7.cat_polizas pp ON pp.SPolizaId = dd.SPolizaId
                         INNER JOIN SAV7.cat_polizasdet pdet ON pdet.SPolId = pp.SMovPolId
                         INNER JOIN SAV7.cat_cuentas cc ON cc.SCuentaContableId = pdet.SCuentaId
                         INNER JOIN {Bd(contabDb)}.dbo.lorlerel_empresa_cuentas cp ON cp.Codigo = LEFT(cc.Codigo,14)
                        WHERE cc.Codigo LIKE REPLICATE('[0-9]',14) AND cp.RFCReceptor IS NOT NULL AND cp.FechaAnio =1
                        GROUP BY {rfcTercero}, dd.esCero ORDER BY rfc, dd.esCero";
            // Dapper binds anio and periodo to @anio and @periodo by name.
            var rows = await conn.QueryAsync(sql, new { anio, periodo });
            return rows.ToList();
        }

        #endregion

        #region Cuentas y saldos

        // Cuadre global del mes: suma de los saldos de las cuentas de Balance y de las de ER.
        public static async Task<(double SoloBalance, double SoloER)> CuadreDescomposicionAsync(string cs, string contabDb, int ej, int mes)
        {
            // mes becomes part of a column name, so mes 3 reads SaldoFinal3. A value with no
            // matching SaldoFinal column makes the server reject the query, and nothing here
            // checks the range.
            string colMes = "SaldoFinal" + mes;

            using var conn = new SqlConnection(cs);
            IDictionary<string, object> d = await conn.QueryFirstOrDefaultAsync(
                $@"SELECT
                     SUM(CASE WHEN {FiltroTiposDescomposicion} AND (x.TieneBal=1 OR x.TieneER=0)
                              THEN x.Dif ELSE 0 END) AS soloBalance,
                     SUM(CASE WHEN {FiltroTiposDescomposicion} AND (x.TieneER=1 AND x.TieneBal=0)
                              THEN x.Dif ELSE 0 END) AS soloER
                     FROM (
                       SELECT c.Codigo, c.Tipo, (CASE WHEN LEFT(c.Codigo,1) IN ('1','2','3') OR c.Tipo IN ('A','E') THEN 1 ELSE 0 END) AS TieneBal, (CASE WHEN LEFT(c.Codigo,1) IN ('4','5','6') OR c.Tipo IN ('I','G') THEN 1 ELSE 0 END) AS TieneER,
                              ISNULL(b.{colMes},0) AS Dif
                         FROM {Bd(contabDb)}.dbo.lorlerel_cuentas c
                    LEFT JOIN {Bd(contabDb)}.dbo.lorlerel_balanza b ON b.CuendaCodigo = c.Codigo AND b.AnioBal = @ej
                        WHERE {FiltroCuentasAuditables}) x",
                new { ej });
            // The dynamic Dapper row is read as a dictionary by alias, so these keys must match
            // the AS names in the SQL.
            return (Convert.ToDouble(d["soloBalance"]), Convert.ToDouble(d["soloER"]));
        }

        // Cuadre del mes por seccion (primer digito del codigo), con la misma regla de naturaleza.
        public static async Task<List<object>> CuadrePorSeccionAsync(string cs, string contabDb, int ej, int mes)
        {
            string colMes = "SaldoFinal" + mes;

            using var conn = new SqlConnection(cs);
            // combinado adds Dif for every auditable account in the section, including types
            // outside A, G and I. It can therefore differ from soloBalance plus soloER.
            var rows = await conn.QueryAsync(
                $@"SELECT x.Seccion AS seccion,
                          SUM(CASE WHEN {FiltroTiposDescomposicion} AND (x.TieneBal=1 OR x.TieneER=0) THEN x.Dif ELSE 0 END) AS soloBalance,
                          SUM(CASE WHEN {FiltroTiposDescomposicion} AND (x.TieneER=1 AND x.TieneBal=0) THEN x.Dif ELSE 0 END) AS soloER,
                          SUM(x.Dif) AS combinado
                     FROM (
                       SELECT LEFT(c.Codigo,1) AS Seccion, c.Codigo, c.Tipo, (CASE WHEN LEFT(c.Codigo,1) IN ('1','2','3') OR c.Tipo IN ('A','E') THEN 1 ELSE 0 END) AS TieneBal, (CASE WHEN LEFT(c.Codigo,1) IN ('4','5','6') OR c.Tipo IN ('I','G') THEN 1 ELSE 0 END) AS TieneER,
                              ISNULL(b.{colMes},0) AS Dif
                         FROM {Bd(contabDb)}.dbo.lorlerel_cuentas c
                    LEFT JOIN {Bd(contabDb)}.dbo.lorlerel_balanza b ON b.CuendaCodigo = c.Codigo AND b.AnioBal = @ej
                        WHERE {FiltroCuentasAuditables}) x
                 GROUP BY x.Seccion
                 ORDER BY x.Seccion",
                new { ej });
            return rows.ToList();
        }

        // Pólizas descuadradas (debe != haber) del periodo.
        public static async Task<List<object>> PolizasDescuadradasAsync(string cs, string contabDb, int anio, int mes)
        {
            using var conn = new SqlConnection(cs);
            // The LEFT JOIN keeps policies with no type-3 movements, but their debe and haber are
            // both 0 and fail the HAVING. The difference is rounded to cents: debe 100.004 against
            // haber 100.00 rounds to 0 and is not listed. baja is 1 when CtaCargoId is 0.
            var sql = $@"SELECT p.Documento AS documento, p.FechaAnio AS anio, p.FechaMesCodigo AS mes, p.TipoPoliza AS tipoPoliza,
                              CASE WHEN p.CtaCargoId = 0 THEN 1 ELSE 0 END AS baja, p.FechaAlta AS alta,
                              ISNULL(SUM(m.Cargo),0) AS debe,
                              ISNULL(SUM(m.Abono),0) AS haber
                         FROM {Bd(contabDb)}.dbo.lorlerel_polizas p
                    LEFT JOIN {Bd(contabDb)}.dbo.lorlerel_movimientos m ON m.PolizaId = p.Id AND m.TipoPol = 3
                        WHERE p.FechaAnio = @anio AND p.FechaMesCodigo = @mes
                     GROUP BY p.Id, p.Documento, p.FechaAnio, p.FechaMesCodigo, p.TipoPoliza, p.CtaCargoId, p.FechaAlta
                       HAVING ROUND(ISNULL(SUM(m.Cargo),0) - ISNULL(SUM(m.Abono),0), 2) <> 0";
            var rows = await conn.QueryAsync(sql, new { anio, mes });
            return rows.ToList();
        }

        // Cuentas de mayor (primer segmento de seg1 digitos) cuyo saldo del mes no coincide con la suma de sus subcuentas.
        public static async Task<List<object>> DriftCuentasMayorAsync(string cs, string contabDb, int ej, int mes, int seg1)
        {
            // seg1 is spliced into the SQL as an integer and sets the length of the ledger prefix.
            string colMes = "SaldoFinal" + mes;

            using var conn = new SqlConnection(cs);
            // A ledger row is a code at least seg1 long whose characters after the prefix are all
            // zeros. With seg1 3, code 1100000 gives Mayor 110. Subaccounts are the auditable
            // accounts sharing that prefix, minus the ledger code itself. A ledger with no
            // subaccounts is listed with its whole nonzero balance as dif.
            var sql = $@"SELECT m.Mayor AS codigo, m.Nombre AS nombre, ROUND(m.Saldo,2) AS saldoMayor,
                              ROUND(ISNULL(SUM(s.Saldo),0),2) AS sumaSubcuentas, ROUND(m.Saldo - ISNULL(SUM(s.Saldo),0),2) AS dif
                         FROM (SELECT c.Codigo, LEFT(c.Codigo,{seg1}) AS Mayor, c.Nombre, ISNULL(b.{colMes},0) AS Saldo
                                 FROM {Bd(contabDb)}.dbo.lorlerel_cuentas c
                            LEFT JOIN {Bd(contabDb)}.dbo.lorlerel_balanza b ON b.CuendaCodigo = c.Codigo AND b.AnioBal = @ej
                                WHERE REPLACE(SUBSTRING(c.Codigo,{seg1 + 1},50),'0','') = '' AND LEN(RTRIM(c.Codigo)) >= {seg1}) m
                    LEFT JOIN (SELECT c.Codigo, ISNULL(b.{colMes},0) AS Saldo
                                 FROM {Bd(contabDb)}.dbo.lorlerel_cuentas c
                            LEFT JOIN {Bd(contabDb)}.dbo.lorlerel_balanza b ON b.CuendaCodigo = c.Codigo AND b.AnioBal = @ej
                                WHERE {FiltroCuentasAuditables}) s ON LEFT(s.Codigo,{seg1}) = m.Mayor AND s.Codigo <> m.Codigo
                     GROUP BY m.Mayor, m.Nombre, m.Saldo
                       HAVING ROUND(m.Saldo - ISNULL(SUM(s.Saldo),0),2) <> 0
                     ORDER BY m.Mayor";
            var rows = await conn.QueryAsync(sql, new { ej });
            return rows.ToList();
        }

        // Cuentas de ingreso cuyo primer digito coincide con su naturaleza y que no figuran en lorlerel_ejercicios.
        public static async Task<List<object>> RastreoPorEjercicioAsync(string cs, string contabDb)
        {
            using var conn = new SqlConnection(cs);
            // An account qualifies when its first digit equals its Naturaleza and its Tipo is I.
            // Its code must also be absent from lorlerel_ejercicios, and it must not be '9000' or
            // the highest Anio followed by '000' (Anio 25 gives 25000).
            var rows = await conn.QueryAsync(
                $@"SELECT c.Codigo AS cta
                     FROM {Bd(contabDb)}.dbo.lorlerel_cuentas c
                    WHERE LEFT(c.Codigo,1) = c.Naturaleza AND c.Tipo = 'I'
                      AND c.Codigo NOT IN (SELECT e.Codigo FROM {Bd(contabDb)}.dbo.lorlerel_ejercicios e)
                      AND c.Codigo NOT IN (CONCAT((SELECT MAX(e.Anio) FROM {Bd(contabDb)}.dbo.lorlerel_ejercicios e),'000'),'9000')
                      AND {FiltroCuentasAuditables}
                    ORDER BY c.Codigo");
            return rows.ToList();
        }

        // Cuentas cuyo saldo inicial del ejercicio de origen no coincide con el saldo final del ejercicio anterior.
        public static async Task<List<object>> CuentasConTraspasoAlteradoAsync(string cs, string contabDb, int anioOrigen)
        {
            using var conn = new SqlConnection(cs);
            // SaldoAnterior of the origin year is compared with Sa from the previous year's
            // accumulated row, and missing rows count as 0. SaldoAnterior 1500.00 against Sa
            // 1450.00 gives TraspasoAlterado 50.00. Rows are sorted by largest absolute difference
            // first. Codes made of a year followed by '000' are excluded.
            var sql = $@"SELECT a.Codigo AS Cuenta, c.Nombre AS Nombre, c.Naturaleza AS Naturaleza,
                                CAST(ROUND(ISNULL(b.SaldoAnterior,0) - ISNULL(p.Sa,0), 2) AS DECIMAL(18,2)) AS TraspasoAlterado,
                                CAST(ISNULL(p.Sa,0) AS DECIMAL(18,2)) AS SaldoCierre,
                                CAST(ISNULL(b.SaldoAnterior,0) AS DECIMAL(18,2)) AS SaldoAnterior
                           FROM {Bd(contabDb)}.dbo.lorlerel_movimientos_acum AS a
                     INNER JOIN {Bd(contabDb)}.dbo.lorlerel_cuentas AS c ON c.Codigo = a.Codigo
                      LEFT JOIN {Bd(contabDb)}.dbo.lorlerel_movimientos_acum AS p ON p.Codigo = a.Codigo AND p.Anio = @yp
                      LEFT JOIN {Bd(contabDb)}.dbo.lorlerel_balanza AS b ON b.CuendaCodigo = a.Codigo AND b.AnioBal = @yo
                          WHERE a.Anio = @yo
                            AND ROUND(ISNULL(b.SaldoAnterior,0) - ISNULL(p.Sa,0), 2) <> 0
                            AND a.Codigo NOT IN (SELECT CONCAT(e.Anio,'000') FROM {Bd(contabDb)}.dbo.lorlerel_ejercicios AS e)
                     ORDER BY ABS(ROUND(ISNULL(b.SaldoAnterior,0) - ISNULL(p.Sa,0), 2)) DESC, a.Codigo";
            // The previous year is computed here rather than in SQL, so yp is always yo minus one.
            var rows = await conn.QueryAsync(sql, new { yo = anioOrigen, yp = anioOrigen - 1 });
            return rows.ToList();
        }

        // Historial de ejercicios para una cuenta (por código o por nombre), agrupado por tipo de transacción.
        public static async Task<List<object>> HistorialCuentaAsync(string cs, string contabDb, string codigo)
        {
            using var conn = new SqlConnection(cs);
            // A movement matches on the exact code or on any account whose name contains the text;
            // % or _ in the input act as LIKE wildcards. The CASE takes the first branch that
            // fits, so the POlDatPol range test wins over POLLinId and TipoPol. A TipoPol 5
            // movement with POLLinId 0 is labelled BALANCE, not CIERRE. Groups are ordered by
            // EjercicioPol, then first month.
            var sql = $@"SELECT x.EjercicioPol, x.TipoTransaccion,
                               ROUND(SUM(x.Cargo),2) AS Cargo, ROUND(SUM(x.Abono),2) AS Abono, COUNT(*) AS NumMovs, MIN(x.POlPerId) AS MesIni, MAX(x.POlPerId) AS MesFin
                          FROM (SELECT m.POLEdoPol AS EjercicioPol,
                                       CASE WHEN m.POlDatPol BETWEEN 2907 AND 2908 AND EXISTS(SELECT 1 FROM {Bd(contabDb)}.dbo.lorlerel_movimientos cl WHERE cl.POLEdoPol=m.POLEdoPol AND cl.PolizaGen=m.PolizaGen AND cl.TipoPol=5) THEN 'DIARIO+CIERRE' WHEN m.POlDatPol BETWEEN 2907 AND 2908 THEN 'DIARIO' WHEN m.POLLinId = 0 THEN 'BALANCE' WHEN m.TipoPol=5 THEN 'CIERRE' WHEN m.POLLinId = 1 THEN 'SORVA-D' WHEN m.POLLinId = 2 THEN 'MASTER-D' ELSE 'ESTADO CUENTA' END AS TipoTransaccion,
                                       ISNULL(m.Cargo,0) AS Cargo, ISNULL(m.Abono,0) AS Abono, m.POlPerId
                                  FROM {Bd(contabDb)}.dbo.lorlerel_movimientos m
                                 WHERE m.MovCuentaCodigo = @cod
                                    OR m.MovCuentaCodigo IN (SELECT c.Codigo FROM {Bd(contabDb)}.dbo.lorlerel_cuentas c WHERE c.Nombre LIKE '%' + @cod + '%')) x
                    GROUP BY x.EjercicioPol, x.TipoTransaccion
                    ORDER BY x.EjercicioPol, MIN(x.POlPerId)";
            var rows = await conn.QueryAsync(sql, new { cod = codigo });
            return rows.ToList();
        }

        // Cuentas de naturaleza A o G con saldo al cierre del mes pero sin movimientos en el ejercicio hasta ese mes.
        public static async Task<List<object>> SaldosSinMovimientoAsync(string cs, string contabDb, int ej, int mes)
        {
            // The running sum covers months 1 through mes.
            string colMes = "SaldoFinal" + mes;
            var movimientos = new List<string>();
            // With mes 3 this adds three ISNULL terms for Movimientos1 to Movimientos3. With mes 0
            // or less the list stays empty.
            for (int i = 1; i <= mes; i++)
            {
                movimientos.Add($"ISNULL(b.Movimientos{i},0)");
            }
            // An empty list yields empty parentheses in the WHERE clause, which the server
            // rejects.
            string sumaMovimientos = string.Join(" + ", movimientos);

            using var conn = new SqlConnection(cs);
            // The INNER JOIN drops accounts with no balanza row. The movements test uses their net
            // sum, so +100 and −100 in different months add to 0 and still qualify. Results are
            // sorted by Tipo, then by largest absolute balance.
            var sql = $@"SELECT c.Codigo AS codigo, c.Nombre AS nombre, c.Tipo AS tipo, c.Naturaleza AS naturaleza,
                              ROUND(ISNULL(b.{colMes},0),2) AS saldo
                         FROM {Bd(contabDb)}.dbo.lorlerel_cuentas c
                   INNER JOIN {Bd(contabDb)}.dbo.lorlerel_balanza b ON b.CuendaCodigo = c.Codigo AND b.AnioBal = @ej
                        WHERE c.EsBaja=0 AND c.Afectable=1 AND c.Tipo IN ('A','G')
                          AND ROUND(ISNULL(b.{colMes},0),2) <> 0
                          AND ({sumaMovimientos}) = 0
                     ORDER BY c.Tipo, ABS(ISNULL(b.{colMes},0)) DESC, c.Codigo";
            var rows = await conn.QueryAsync(sql, new { ej });
            return rows.ToList();
        }

        #endregion

        #region CFDIs

        // Base ADD asociada al RFC de la empresa.
        public static async Task<string> AddDeEmpresaAsync(string cs, string rfc)
        {
            using var conn = new SqlConnection(cs);
            // The connection belongs to this method and is disposed once the awaited call returns,
            // so the callee must not keep it.
            return await NominaCfdiDatos.AddDeEmpresaAsync(conn, rfc);
        }

        // CFDIs cancelados en SAT con póliza del ejercicio en contabilidad.
        // Con namespaces mixtos se deduplica por UUID y se conserva siempre la versión más alta.
        public static async Task<List<object>> CanceladasConPolizaAsync(string cs, string contabDb, string addDb, int anio)
        {
            using var conn = new SqlConnection(cs);
            // Movements of the year with POLAplicacion 1 are joined to invoices through
            // POlOtroIdRef = SAT_Id, keeping EstatusSAT 1 and only the invoice row of the highest
            // version (INTERSECT also matches two NULL versions). Each matching pair of movement and
            // invoice row gives one result row, ordered by certification time.
            var sql = $@"SELECT cp.SAT_Id AS uuid, RTRIM(cp.RFCEmisor) AS emisor, RTRIM(cp.RFCReceptor) AS receptor, cp.EstatusSAT AS cancelado, RTRIM(cp.FechaGFechaHoraCertificacionRFC) AS fecha, cp.TipoTotalComprobante AS tipo, TRIM(cp.FolioFolio) AS folio, RTRIM(ISNULL(cp.SerieSerie,'')) AS serie, cm.POlPerId AS periodo, cm.PolizaTipo AS tipoPoliza, p.Documento AS poliza FROM {Bd(contabDb)}.dbo.lorlerel_movimientos cm INNER JOIN {Bd(contabDb)}.dbo.lorlerel_polizas p ON p.Id = cm.PolizaId INNER JOIN {Bd(addDb)}.dbo.cfdi_pfc cp ON cp.SAT_Id = cm.POlOtroIdRef WHERE cm.POLAplicacion=1 AND cm.POLEdoPol=@anio AND cp.EstatusSAT=1 AND EXISTS (SELECT 1 FROM ( SELECT SAT_Id, ISNULL(SellosTFDSelloCFDVersion, SellosTFDVersion) AS Ver, ROW_NUMBER() OVER (PARTITION BY SAT_Id ORDER BY COALESCE(SellosTFDSelloCFDVersion,SellosTFDVersion) DESC) AS rn FROM {Bd(addDb)}.dbo.cfdi_pfc WHERE EstatusSAT=1) x WHERE x.rn = 1 AND x.SAT_Id = cp.SAT_Id AND EXISTS (SELECT x.Ver INTERSECT SELECT ISNULL(cp.SellosTFDSelloCFDVersion, cp.SellosTFDVersion))) ORDER BY cp.FechaGFechaHoraCertificacionRFC";
            var rows = await conn.QueryAsync(sql, new { anio });
            return rows.ToList();
        }

        // Total de CFDIs vigentes del RFC en el ejercicio (sin tope), para acotar el listado completo.
        public static async Task<int> CfdisDelEjercicioTotalAsync(string cs, string addDb, string rfc, int anio)
        {
            using var conn = new SqlConnection(cs);
            // The FROM and filter mirror CfdisDelEjercicioAsync without TOP, so the caller can
            // compare this count with tope to tell whether the list was cut. The filter tests
            // columns of the LEFT-joined cp, so a dd row without a cfdi_pfc_dir match fails the
            // RFC test and is not counted.
            var sql = $@"SELECT COUNT(*) FROM {Bd(addDb)}.dbo.cfdi_pfc dd LEFT JOIN {Bd(addDb)}.dbo.cfdi_pfc_dir cp ON cp.SAT_Id=dd.SAT_Id AND cp.FechaExacta=dd.FechaExacta AND cp.FechaAnio=dd.FechaAnio{FiltroCfdisVigentes}";
            // COUNT always returns one row, so the default of 0 only applies if no row comes back
            // at all.
            return await conn.QueryFirstOrDefaultAsync<int>(sql, new { rfc, anio });
        }

        // CFDIs vigentes del RFC como emisor o receptor en el ejercicio, acotados al tope indicado.
        public static async Task<List<object>> CfdisDelEjercicioAsync(string cs, string addDb, string rfc, int anio, int tope)
        {
            using var conn = new SqlConnection(cs);
            // tope is spliced into TOP as an integer: 0 returns no rows and a negative value is
            // rejected by the server. The newest certification comes first, so the cut drops the
            // oldest invoices.
            var sql = $@"SELECT TOP ({tope}) cp.SAT_Id AS uuid, RTRIM(cp.RFCEmisor) AS emisor, RTRIM(cp.RFCReceptor) AS receptor, cp.FechaAnio AS anio, RTRIM(cp.FechaGFechaHoraCertificacionRFC) AS fecha, cp.TipoTotalComprobante AS tipo, TRIM(cp.FolioFolio) AS folio, RTRIM(ISNULL(cp.SerieSerie,'')) AS serie FROM {Bd(addDb)}.dbo.cfdi_pfc dd LEFT JOIN {Bd(addDb)}.dbo.cfdi_pfc_dir cp ON cp.SAT_Id=dd.SAT_Id AND cp.FechaExacta=dd.FechaExacta AND cp.FechaAnio=dd.FechaAnio{FiltroCfdisVigentes} AND (@anio = 0 OR cp.FechaAnio = @anio) ORDER BY cp.FechaGFechaHoraCertificacionRFC DESC";
            var rows = await conn.QueryAsync(sql, new { rfc, anio });
            return rows.ToList();
        }

        // CFDIs contabilizados en lorlerel_movimientos del ejercicio (para distinguir contabilizado de registrado en ADD
        // jamás llevado a contabilidad). Con namespaces mixtos se deduplica por UUID y se conserva siempre la versión más alta.
        public static async Task<List<object>> CfdisContabilizadosAsync(string cs, string contabDb, string addDb, int anio)
        {
            using var conn = new SqlConnection(cs);
            // DISTINCT gives each UUID once even when several movements point to it. Only invoices
            // with ACuse_Codigo '000' count, and only movements whose policy still exists in
            // lorlerel_polizas.
            var sql = $@"SELECT DISTINCT cp.SAT_Id AS uuid FROM {Bd(contabDb)}.dbo.lorlerel_movimientos cm INNER JOIN {Bd(addDb)}.dbo.cfdi_pfc cp ON cp.SAT_Id=cm.POlOtroIdRef WHERE cm.POLAplicacion=1 AND cm.POLEdoPol=@anio AND cp.ACuse_Codigo='000' AND cp.SAT_Id IN (SELECT x.SAT_Id FROM ( SELECT SAT_Id, ISNULL(SellosTFDSelloCFDVersion, SellosTFDVersion) AS Ver, ROW_NUMBER() OVER (PARTITION BY SAT_Id ORDER BY COALESCE(SellosTFDSelloCFDVersion,SellosTFDVersion) DESC) AS rn FROM {Bd(addDb)}.dbo.cfdi_pfc WHERE ACuse_Codigo='000') x WHERE x.rn = 1) AND EXISTS (SELECT 1 FROM {Bd(contabDb)}.dbo.lorlerel_polizas p WHERE p.Id = cm.PolizaId)";
            var rows = await conn.QueryAsync(sql, new { anio });
            return rows.ToList();
        }

        // Marca un CFDI como cancelado en la base ADD.
        public static async Task<int> MarcarCanceladoEnAddAsync(string cs, string addDb, string uuid)
        {
            using var conn = new SqlConnection(cs);
            // Both tables are updated in one batch with the same @u. If the UUID has one row in
            // each table, ExecuteAsync reports 2; an unknown UUID reports 0.
            var sql = $@"UPDATE {Bd(addDb)}.dbo.cfdi_pfc SET EstatusSAT = 1 WHERE SAT_Id = @u;
                         UPDATE {Bd(addDb)}.dbo.cfdi_pfc_dir SET EstatusSAT = 1 WHERE SAT_Id = @u";
            return await conn.ExecuteAsync(sql, new { u = uuid });
        }

        #endregion
    }
}
