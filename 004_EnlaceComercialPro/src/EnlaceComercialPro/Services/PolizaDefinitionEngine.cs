/*
 * Turns one sales invoice into journal-entry lines by walking the rows of an entry definition in
 * order. For each row it works out an amount from the row's source number and condition text,
 * finds the row's account in the catalog and posts the amount as a debit or a credit, in local
 * currency and, for foreign invoices, also in the invoice currency. GenerarLineasAsync reads the
 * definition, the invoice, its per-rate bases and taxes and the document-level tax totals, can
 * merge lines through ConcentrarCuentas, and returns a PolizaLineas that also lists the sources it
 * could not compute. ValidarCuadre takes such a list and an optional rounding account from
 * ResolverCuentaRedondeoAsync, rounds the lines to cents, checks the balance and either appends a
 * rounding line or throws. ObtenerDefinitionMetaAsync separately reads the definition's entry type
 * and journal.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using Dapper;
using EnlaceComercialPro.Modulos.Facturacion.Servicios;
using EnlaceComercialPro.Services.Contabilidad;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Services
{
    /// <summary>
    /// Motor de polizas contables por definicion.
    /// Definición: PolizaDefinition + PolizaDefinitionDetail.
    /// Lectura directa desde SQL Server con Dapper.
    /// </summary>
    public static class PolizaDefinitionEngine
    {
        /// <summary>Tolerancia para diferencia de cuadre (5 centavos).</summary>
        public const decimal TOLERANCIA_CUADRE = 0.05m;

        /// <summary>
        /// Fuentes del detalle de definición que este motor implementa
        /// (reglas taxativas para facturas de venta EVM_B). Cualquier otra
        /// fuente se omite y se reporta en el diagnóstico de desfase.
        /// </summary>
        public static readonly HashSet<int> FuentesSoportadas = new()
        {
            1,  // Total a cargo del cliente
            3,  // Bases por tasa
            8,  // Impuestos por tasa
            19, // IEPS por tasa
            18, // Impuesto IVA 16%
            28, // Impuesto IEPS
        };

        /// <summary>
        /// Fuentes de definición que este motor aún no implementa (conceptos
        /// de saldo a favor y compensación ligados al EVM_X). Se omiten y se
        /// reportan en el desfase para no cuadrar de menos en silencio.
        /// </summary>
        public static readonly IReadOnlyDictionary<int, string> FuentesNoSoportadas = new Dictionary<int, string>
        {
            [2]  = "Total de la factura",
            [4]  = "Antes de impuestos del saldo a favor",
            [5]  = "Antes de impuestos (+) del EVM_X",
            [29] = "IVA 16% del saldo a favor",
            [30] = "IVA 16% del saldo a favor",
            [31] = "IVA 8% del saldo a favor",
            [32] = "IVA 8% del EVM_X",
            [33] = "IEPS del saldo a favor",
            [46] = "Ganancia por saldo a favor (EVM_X)",
            [44] = "Ganancia por saldo a favor",
            [57] = "Pérdida del dólar por saldo a favor (EVM_X)",
            [58] = "Pérdida del dólar por saldo a favor",
            [366] = "Tasa no gravada del saldo a favor",
            [367] = "Tasa no gravada del EVM_X",
        };

        #region Diagnostic

        /// <summary>
        /// Subclase de <c>List&lt;PolizaLinea&gt;</c> que lleva el diagnóstico
        /// de desfase contable: fuentes de definición que el motor no
        /// implementa (<see cref="FuentesOmitidas"/>). Derivar de List
        /// preserva los índices, <c>Count</c> y el orden de las líneas, por
        /// lo que no altera el contrato que consumen los callers.
        /// </summary>
        public sealed class PolizaLineas : List<PolizaLinea>
        {
            /// <summary>
            /// Starts empty. GenerarLineasAsync fills it after construction, so a PolizaLineas
            /// built elsewhere reports no omitted sources.
            /// </summary>
            private readonly List<string> _fuentesOmitidas = new();

            /// <summary>
            /// Copies the given lines into the list in their current order.
            /// </summary>
            public PolizaLineas(IEnumerable<PolizaLinea> lineas) : base(lineas) { }

            /// <summary>Descripciones de las fuentes de definición omitidas
            /// (deduplicadas), para el reporte de desfase.</summary>
            public List<string> FuentesOmitidas => _fuentesOmitidas;
        }

        #endregion

        #region Models

        /// <summary>
        /// One debit or credit line. A generated line has an amount on only one side, chosen by
        /// TipoMovto.
        /// </summary>
        public class PolizaLinea
        {
            public string Cuenta { get; set; } = string.Empty;
            public string NombreCta { get; set; } = string.Empty;
            public long CatalogID { get; set; }
            /// <summary>
            /// Amount after conversion by the invoice exchange rate. For MXP invoices it is the
            /// invoice amount itself.
            /// </summary>
            public decimal Debe { get; set; }
            public decimal Haber { get; set; }
            /// <summary>
            /// Amount in the invoice currency. It is 0 on every line of an MXP invoice.
            /// </summary>
            public decimal DebeME { get; set; }
            public decimal HaberME { get; set; }
            /// <summary>-1 = Cargo (Debe), 1 = Abono (Haber).</summary>
            public int TipoMovto { get; set; }
            /// <summary>Clave de moneda de la línea (ej. "MXP" o "USD").</summary>
            public string Moneda { get; set; } = "MXP";
            /// <summary>
            /// 1 for MXP lines, otherwise the invoice exchange rate used to work out Debe/Haber.
            /// </summary>
            public decimal TipoCambio { get; set; } = 1m;
            /// <summary>
            /// Copied from the invoice so every line of one entry carries the same UUID.
            /// </summary>
            public string UUID { get; set; } = string.Empty;
        }

        /// <summary>
        /// Filled by Dapper from the matching column names of the definition row.
        /// </summary>
        public class PolizaDefinitionMeta
        {
            public int TipoPolizaID { get; set; }
            public long Diario { get; set; }
        }

        /// <summary>
        /// Bases e impuestos por tasa de la factura, usados por las fuentes
        /// de definición 3, 8 y 19.
        /// </summary>
        private sealed record FuenteTipoCambio(
            decimal Iva0PureBase, decimal Iva16Base, decimal Iva16Tax,
            decimal Iva8PureBase, decimal Iva8PureTax,
            decimal Iva8IepsBase, decimal Iva8IepsTax,
            decimal IepsIva0Base, decimal IepsIva0Tax,
            decimal IepsIva8Base, decimal IepsIva8Tax);

        #endregion

        #region Meta

        /// <summary>
        /// Obtiene TipoPolizaID y Diario de la tabla PolizaDefinition.
        /// Si no existe registro, usa valores por defecto: Ingreso / Diario 0.
        /// </summary>
        public static async Task<PolizaDefinitionMeta> ObtenerDefinitionMetaAsync(
            SqlConnection db,
            int polizaDefinitionId,
            SqlTransaction? trx = null)
        {
            const string sql = @"
SELECT TipoPolizaID, Diario
FROM PolizaDefinition
WHERE PolizaDefinitionID = @defId;";

            // Takes the first matching row, if any. When no definition row exists, the fixed
            // defaults below apply instead of an error.
            var result = await db.QueryFirstOrDefaultAsync<PolizaDefinitionMeta>(sql, new { defId = polizaDefinitionId }, trx);

            if (result == null)
            {
                return new PolizaDefinitionMeta { TipoPolizaID = 7, Diario = 0 };
            }

            return result;
        }

        #endregion

        #region Generar Líneas

        /// <summary>
        /// Genera las líneas contables de una póliza desde una definición.
        /// </summary>
        public static async Task<List<PolizaLinea>> GenerarLineasAsync(
            SqlConnection db,
            long documentId,
            int polizaDefinitionId = 31,
            SqlTransaction? trx = null,
            string? prefijoCuentaClientes = null)
        {
            // 1. Líneas de la definición
            const string sqlDet = @"
SELECT PolizaDefinitionDetailID, CNT_20, TipoMovto, Fuente, Condicion, OmitirSiCero, ValorAbsoluto, Concentrar, DefAlias
FROM PolizaDefinitionDetail
WHERE PolizaDefinitionID = @defId
ORDER BY PolizaDefinitionDetailID";
            // Ordering by detail ID makes the output lines follow the definition's row order,
            // unless concentration regroups them later.
            var defList = (await db.QueryAsync(sqlDet, new { defId = polizaDefinitionId }, trx)).ToList();

            // 2. Datos de la factura
            const string sqlFactura = "SELECT * FROM ix_data_vvem_b WHERE DocumentID = @documentId";
            // A missing invoice yields an empty plain List rather than a PolizaLineas, so there
            // are no omitted-source diagnostics in that case.
            var factura = await db.QueryFirstOrDefaultAsync(sqlFactura, new { documentId }, trx);
            if (factura == null)
                return new List<PolizaLinea>();

            string uuid = factura.UUID as string ?? string.Empty;
            // The currency key is trimmed and upper-cased, and a null key becomes "MXP", so " usd
            // " and "USD" are treated the same.
            string monedaFactura = ((factura.Moneda as string) ?? "MXP").Trim().ToUpperInvariant();
            if (string.IsNullOrWhiteSpace(monedaFactura))
                monedaFactura = "MXP";
            bool esMxp = string.Equals(monedaFactura, "MXP", StringComparison.OrdinalIgnoreCase);
            // A null rate becomes 1. For non-MXP invoices a rate of zero or below falls back to
            // TipoCambioDOF, or to 1 if that is null too. MXP invoices never use the rate.
            decimal tipoCambio = factura.TipoCambio != null ? Convert.ToDecimal(factura.TipoCambio) : 1m;
            if (!esMxp && tipoCambio <= 0m)
                tipoCambio = factura.TipoCambioDOF != null ? Convert.ToDecimal(factura.TipoCambioDOF) : 1m;

            // 3. Bases e impuestos por tasa de la factura
            const string sqlTasas = "SELECT * FROM ix_data_vvem_b_tasas WHERE DocumentID = @documentId";
            // May return null. Every per-rate value below then falls back to 0.
            var tasasRow = await db.QueryFirstOrDefaultAsync(sqlTasas, new { documentId }, trx);

            // Document-level tax totals (IdDetalle = 0). They feed only sources 18 and 28 and are
            // summed independently of the per-rate row.
            const string sqlTaxes = @"
SELECT
    COALESCE(SUM(CASE WHEN IdImpuesto = 2 AND Tasa = 0.160 THEN Importe ELSE 0 END), 0) AS MontoIVA_16,
    COALESCE(SUM(CASE WHEN IdImpuesto = 3                  THEN Importe ELSE 0 END), 0) AS MontoIEPS
FROM DatosFiscalesADICIONALES WHERE IdDocumento = @documentId AND IdDetalle = 0";
            var taxesRow = await db.QueryFirstOrDefaultAsync(sqlTaxes, new { documentId }, trx);
            // The null checks make a missing aggregate row count as zero instead of failing the
            // conversion.
            decimal montoIva16 = Convert.ToDecimal(taxesRow?.MontoIVA_16 ?? 0m);
            decimal montoIeps = Convert.ToDecimal(taxesRow?.MontoIEPS ?? 0m);

            decimal baseIva0 = (decimal)(tasasRow?.BaseIVA_0Pure ?? 0m);
            decimal iepsIva0Base = (decimal)(tasasRow?.BaseIVA0PureTax ?? 0m);
            decimal iepsIva0Tax = (decimal)(tasasRow?.MontoIVA0PureTax ?? 0m);
            // Clamped at zero. With BaseIVA_0Pure 1000, BaseIVA0PureTax 300 and MontoIVA0PureTax
            // 24 the result is 1000 - 300 - 24 = 676, while 200 - 300 - 24 would give 0 rather
            // than -124.
            decimal iva0PureBase = Math.Max(0m, baseIva0 - iepsIva0Base - iepsIva0Tax);
            decimal iva8PureBase = (decimal)(tasasRow?.BaseIVA8Pure ?? 0m);
            decimal iva8PureTax = (decimal)(tasasRow?.TaxIVA8Pure ?? 0m);
            decimal iva8IepsBase = (decimal)(tasasRow?.BaseIVA_8PureTax ?? 0m);
            decimal iva8IepsTax = (decimal)(tasasRow?.IVA_8 ?? 0m);
            decimal iepsIva8Base = (decimal)(tasasRow?.BaseIVA8PureTax ?? 0m);
            decimal iepsIva8Tax = (decimal)(tasasRow?.MontoIVA8PureTax ?? 0m);
            decimal iva16Base = (decimal)(tasasRow?.BaseIVA_16 ?? 0m);
            decimal iva16Tax = (decimal)(tasasRow?.MontoIVA_16 ?? 0m);

            const string sqlExento = @"
SELECT COALESCE(SUM(Importe), 0)
FROM DatosFiscalesADICIONALES
WHERE IdDocumento = @documentId AND IdImpuesto = 2 AND Tasa IS NULL";
            // Sum of rows with IdImpuesto 2 and no Tasa. It is returned by source 3 for the EXENTO
            // condition and is also passed to the sale rules.
            decimal montoExento = await db.QueryFirstOrDefaultAsync<decimal>(sqlExento, new { documentId }, trx);

            // Groups the per-rate values read above so the three fallback resolvers (ImporteBase,
            // ImporteImpuesto, ImporteIeps) can pick from one record by condition text.
            var tc = new FuenteTipoCambio(
                Iva0PureBase: iva0PureBase,
                Iva16Base:    iva16Base,
                Iva16Tax:     iva16Tax,
                Iva8PureBase: iva8PureBase,
                Iva8PureTax:  iva8PureTax,
                Iva8IepsBase: iva8IepsBase,
                Iva8IepsTax:  iva8IepsTax,
                IepsIva0Base: iepsIva0Base,
                IepsIva0Tax:  iepsIva0Tax,
                IepsIva8Base: iepsIva8Base,
                IepsIva8Tax:  iepsIva8Tax);

            // Decided once from all the definition's Condicion values. When it is true, sources 3,
            // 8 and 19 first ask PolizaVentaReglas for an amount.
            bool aplicaReglas = PolizaVentaReglas.EsDefinicionEstandar(defList.Select(r => r.Condicion as string));

            decimal totalIva16 = Convert.ToDecimal(tasasRow?.TotalIVA_16 ?? 0m);
            decimal totalIva16Incluible = Convert.ToDecimal(tasasRow?.TotalIVA_16_Incluible ?? 0m);
            // Unlike the per-rate record, this carries the full exempt amount and the unadjusted
            // baseIva0 rather than the clamped iva0PureBase.
            var taxes = new PolizaVentaReglas.Impuestos(
                totalIva16, totalIva16Incluible, baseIva0, iepsIva0Tax, iepsIva8Tax, montoExento);

            // Las definiciones con reglas de venta no soportan facturas con devoluciones.
            bool conDevoluciones = aplicaReglas
                && defList.Any(r => string.Equals(r.Condicion as string, "DEVOLUCION", StringComparison.OrdinalIgnoreCase));
            // The returns query runs only when rule-based definitions contain a DEVOLUCION row.
            // One negative Importe on the document then blocks the whole entry with an exception.
            if (conDevoluciones)
            {
                const string sqlDevoluciones = @"
SELECT COUNT(1)
FROM DatosFiscalesADICIONALES
WHERE IdDocumento = @documentId AND Importe < 0";
                conDevoluciones = await db.ExecuteScalarAsync<int>(sqlDevoluciones, new { documentId }, trx) > 0;
            }
            if (conDevoluciones)
                throw new PolizaConfiguracionException(
                    "La factura tiene partidas de devolución que esta definición de póliza aún no soporta.");

            // A single row with Concentrar set makes the whole entry concentrated, not just that
            // row.
            bool concentrar = defList.Any(r => ComoBool((object?)r.Concentrar));

            // 4. Generar líneas
            var lineasFactura = new List<PolizaLinea>();
            // Diagnóstico de desfase: fuentes del detalle que este motor no implementa.
            var fuentesOmitidas = new List<string>();
            foreach (var r in defList)
            {
                // Spaces are removed because the value serves both as a prefix source for customer
                // accounts and as the alias matched against CNT_01 in the catalog.
                string cntDef = ((string)(r.CNT_20 ?? "")).Replace(" ", "");
                // A null TipoMovto defaults to 1 (credit) and a null Fuente defaults to 1, before
                // the validation below.
                int tipoMov = (int)(r.TipoMovto ?? 1);
                int fuente = (int)(r.Fuente ?? 1);
                string? condicion = r.Condicion as string;
                bool omitirSiCero = ComoBool((object?)r.OmitirSiCero);
                bool valorAbsoluto = ComoBool((object?)r.ValorAbsoluto);
                decimal imp = 0m;

                // Any value other than -1 or 1 stops generation for the whole definition instead
                // of skipping the row.
                if (tipoMov != -1 && tipoMov != 1)
                    throw new PolizaConfiguracionException(
                        $"La definición {polizaDefinitionId} tiene un TipoMovto inválido ({tipoMov}); se espera -1 (cargo) o 1 (abono).");

                // Source 1 produces an amount only on a debit row. A source 1 credit row keeps imp
                // at 0 and is dropped further down without being reported.
                if (tipoMov == -1 && fuente == 1)
                {
                    // Cargo al cliente por el total de la factura.
                    imp = (decimal)(factura.Total ?? 0m);
                    // Prefix precedence: the caller's prefijoCuentaClientes, then the digits
                    // before the first hyphen of the definition account, then "105". For example,
                    // "105-01" gives "105".
                    string prefijo = string.IsNullOrWhiteSpace(prefijoCuentaClientes)
                        ? ObtenerPrefijoCuenta(cntDef) ?? "105"
                        : prefijoCuentaClientes;
                    long clienteId = Convert.ToInt64(factura.ClienteID);
                    string rfc = Convert.ToString(factura.RFC) ?? string.Empty;
                    string nombre = Convert.ToString(factura.Nombre) ?? string.Empty;
                    // The customer-specific account replaces the definition account, so the
                    // catalog lookup below searches with what this call returns.
                    cntDef = await ContabilidadPolizaHelpers.ResolverCuentaClienteVentaAsync(
                        db, clienteId, nombre, rfc, polizaDefinitionId, prefijo, trx);
                }
                else if (fuente == 3)
                {
                    // A non-null rule result takes precedence. Null, or rules not applying, falls
                    // back to matching the condition text against the per-rate record.
                    decimal? porReglas = aplicaReglas ? PolizaVentaReglas.ImporteEstandar(3, condicion, taxes) : null;
                    imp = porReglas ?? ImporteBase(condicion, tc, montoExento);
                }
                else if (fuente == 8)
                {
                    decimal? porReglas = aplicaReglas ? PolizaVentaReglas.ImporteEstandar(8, condicion, taxes) : null;
                    imp = porReglas ?? ImporteImpuesto(condicion, tc);
                }
                else if (fuente == 19)
                {
                    decimal? porReglas = aplicaReglas ? PolizaVentaReglas.ImporteEstandar(19, condicion, taxes) : null;
                    imp = porReglas ?? ImporteIeps(condicion, tc);
                }
                else if (fuente == 18)
                {
                    // Sources 18 and 28 ignore the row's condition and always post the
                    // document-level totals read earlier.
                    imp = montoIva16;
                }
                else if (fuente == 28)
                {
                    imp = montoIeps;
                }

                // Applied before the zero check. Since the posted amount is also taken as an
                // absolute value further down, the sign never decides debit or credit.
                if (valorAbsoluto)
                    imp = Math.Abs(imp);

                // Any source outside FuentesSoportadas never gets an amount from the branches
                // above, so it always reaches this block and is recorded instead of being posted.
                if (imp == 0m && !FuentesSoportadas.Contains(fuente))
                {
                    string desc = FuentesNoSoportadas.TryGetValue(fuente, out var nom)
                        ? nom
                        : string.Concat("Fuente de definición #", fuente.ToString());
                    // La columna DefAlias de cada fila trae el concepto humano
                    // del registro; se incluye en el reporte de desfase.
                    string aliasConcepto = (Convert.ToString(r.DefAlias) ?? "").Trim();
                    // For example, alias "Anticipo" and source 44 give "Concepto Anticipo
                    // (Ganancia por saldo a favor)". An unknown source 99 without an alias gives
                    // "Fuente de definición #99".
                    string descripcion = aliasConcepto.Length > 0
                        ? string.Concat(new[] { "Concepto ", aliasConcepto, " (", desc, ")" })
                        : desc;
                    // Several rows with the same alias and source are reported once.
                    if (!fuentesOmitidas.Contains(descripcion))
                        fuentesOmitidas.Add(descripcion);
                }

                // Every zero amount is skipped, whether or not OmitirSiCero is set, so a generated
                // entry contains no zero lines.
                if ((omitirSiCero && imp == 0m) || imp == 0m)
                    continue;

                const string sqlCuenta = @"
SELECT CNT_20, NombreCta, CatalogoCtaID
FROM F3.Aspel.dbo.CTPell00
WHERE RTRIM(CNT_01) = RTRIM(@alias)";
                // Matches the trimmed CNT_01 of the account catalog against the definition or
                // customer account, and returns the catalog's own account code, name and ID for
                // the line.
                var cuenta = await db.QueryFirstOrDefaultAsync(sqlCuenta, new { alias = cntDef }, trx);
                // A row with a nonzero amount but an unknown account aborts generation and names
                // the concept, so one entry is never posted with a line missing.
                if (cuenta == null)
                {
                    string concepto = Convert.ToString(r.DefAlias) ?? string.Empty;
                    throw new PolizaConfiguracionException(
                        $"La cuenta '{cntDef}' del concepto '{concepto}' (definición {polizaDefinitionId}) no existe en el catálogo de cuentas.");
                }

                // The sign is dropped here, and the side comes only from TipoMovto. A -50 on a
                // credit row is posted as Haber 50.
                decimal importe = Math.Abs(imp);
                decimal importeMn, importeMe, tipoCambioLinea;
                string moneda;
                if (esMxp)
                {
                    importeMn = importe;
                    importeMe = 0m;
                    moneda = "MXP";
                    tipoCambioLinea = 1m;
                }
                else
                {
                    importeMe = importe;
                    // Only the local amount is rounded, to two places with midpoints away from
                    // zero. For example, 125.50 USD at 17.2345 gives 2162.92975, which becomes
                    // 2162.93, while the foreign amount stays 125.50.
                    importeMn = Math.Round(importe * tipoCambio, 2, MidpointRounding.AwayFromZero);
                    moneda = monedaFactura;
                    tipoCambioLinea = tipoCambio;
                }

                lineasFactura.Add(new PolizaLinea
                {
                    Cuenta     = (string)cuenta.CNT_20,
                    NombreCta  = (string)cuenta.NombreCta,
                    CatalogID  = (long)cuenta.CatalogoCtaID,
                    Debe       = tipoMov == -1 ? importeMn : 0m,
                    Haber      = tipoMov ==  1 ? importeMn : 0m,
                    DebeME     = tipoMov == -1 ? importeMe : 0m,
                    HaberME    = tipoMov ==  1 ? importeMe : 0m,
                    TipoMovto  = tipoMov,
                    Moneda     = moneda,
                    TipoCambio = tipoCambioLinea,
                    UUID       = uuid,
                });
            }

            // Merging happens before the result is wrapped, so the omitted-source list survives
            // concentration.
            if (concentrar && lineasFactura.Count > 0)
                lineasFactura = ConcentrarCuentas(lineasFactura);

            var resultado = new PolizaLineas(lineasFactura);
            resultado.FuentesOmitidas.AddRange(fuentesOmitidas);
            return resultado;
        }

        /// <summary>
        /// Fuente 3: base gravable según la condición del renglón
        /// (exento, 16%, 8%, 0% o bases con IEPS).
        /// </summary>
        private static decimal ImporteBase(string? condCampo, FuenteTipoCambio tc, decimal montoExento)
        {
            // Checks run in order and Contains is case-sensitive, while EXENTO is compared without
            // case. "IVA 16%" returns Iva16Base, and "IEPS 8%" skips the plain 8% check because it
            // mentions IEPS, then returns IepsIva8Base. Text matching nothing returns 0.
            if (string.IsNullOrEmpty(condCampo)) return 0m;
            if (string.Equals(condCampo, "EXENTO", StringComparison.OrdinalIgnoreCase)) return montoExento;
            if (condCampo.Contains("16%") && !condCampo.Contains("IEPS")) return tc.Iva16Base;
            if (condCampo.Contains("8%") && !condCampo.Contains("IEPS")) return tc.Iva8PureBase;
            if (condCampo.Contains("0%") && !condCampo.Contains("IEPS")) return tc.Iva0PureBase;
            if (condCampo.Contains("IEPS 0%")) return tc.IepsIva0Base;
            if (condCampo.Contains("IEPS 8%")) return tc.IepsIva8Base;
            return 0m;
        }

        /// <summary>
        /// Fuente 8: impuesto trasladado según la condición del renglón.
        /// </summary>
        private static decimal ImporteImpuesto(string? condCampo, FuenteTipoCambio tc)
        {
            if (string.IsNullOrEmpty(condCampo)) return 0m;
            if (condCampo.Contains("16%") && !condCampo.Contains("IEPS")) return tc.Iva16Tax;
            if (condCampo.Contains("8%") && !condCampo.Contains("IEPS")) return tc.Iva8PureTax;
            // A "IEPS 8%" condition on source 8 returns the IVA charged on that IEPS base
            // (Iva8IepsTax), not the IEPS amount itself, which belongs to source 19.
            if (condCampo.Contains("IEPS 8%")) return tc.Iva8IepsTax;
            return 0m;
        }

        /// <summary>
        /// Fuente 19: IEPS según la condición del renglón.
        /// </summary>
        private static decimal ImporteIeps(string? condCampo, FuenteTipoCambio tc)
        {
            // Only the IEPS 0% and IEPS 8% conditions yield an amount. Any other text, including a
            // plain IVA rate, gives 0 and the row is then skipped.
            if (string.IsNullOrEmpty(condCampo)) return 0m;
            if (condCampo.Contains("IEPS 0%")) return tc.IepsIva0Tax;
            if (condCampo.Contains("IEPS 8%")) return tc.IepsIva8Tax;
            return 0m;
        }

        /// <summary>
        /// Prefijo numérico de la cuenta de la definición (parte previa al
        /// guion); null si la cuenta no lo trae.
        /// </summary>
        private static string? ObtenerPrefijoCuenta(string cuentaDef)
        {
            // Example: "105-01-003" gives "105". "-01" (hyphen first), "ABC-01" (not all digits)
            // and a value without a hyphen give null.
            if (string.IsNullOrWhiteSpace(cuentaDef)) return null;
            int guion = cuentaDef.IndexOf('-');
            if (guion <= 0) return null;
            string prefijo = cuentaDef.Substring(0, guion).Trim();
            return Regex.IsMatch(prefijo, @"^\d+$") ? prefijo : null;
        }

        /// <summary>
        /// A bool is taken as is and null is false. Anything else goes through Convert.ToBoolean,
        /// so a numeric 0 or 1 from a bit column maps to false or true.
        /// </summary>
        private static bool ComoBool(object? valor)
            => valor is bool b ? b : valor != null && Convert.ToBoolean(valor);

        #endregion

        #region Helpers

        /// <summary>
        /// A blank alias means no rounding account and returns null, which ValidarCuadre accepts. A
        /// configured alias that is missing from the catalog throws instead of being silently
        /// ignored.
        /// </summary>
        public static async Task<PolizaLinea?> ResolverCuentaRedondeoAsync(
            SqlConnection db,
            string aliasConfigurado,
            SqlTransaction? trx = null)
        {
            if (string.IsNullOrWhiteSpace(aliasConfigurado))
                return null;

            var cuentaRedondeo = await ContabilidadPolizaHelpers.ResolverCuentaCatalogoAsync(db, aliasConfigurado, trx);

            if (cuentaRedondeo == null)
                throw new PolizaConfiguracionException(
                    $"Cuenta de redondeo '{aliasConfigurado.Trim()}' no encontrada en F3.Aspel.dbo.CTPell00. Configura la cuenta correcta con la plantilla XLSX antes de generar la póliza.");
            return cuentaRedondeo;
        }

        /// <summary>
        /// Concentra múltiples líneas de la misma cuenta, tipo de movimiento
        /// y moneda en una sola sumando Debe/Haber. Útil cuando una póliza
        /// tiene varias fuentes que caen en la misma cuenta, para que el
        /// comprobante muestre una sola línea.
        /// </summary>
        public static List<PolizaLinea> ConcentrarCuentas(List<PolizaLinea> lineas)
        {
            return lineas
                .GroupBy(l => new { l.Cuenta, l.TipoMovto, l.Moneda })
                .Select(g =>
                {
                    var first = g.First();
                    return new PolizaLinea
                    {
                        Cuenta = first.Cuenta,
                        NombreCta = first.NombreCta,
                        CatalogID = first.CatalogID,
                        Debe = g.Sum(l => l.Debe),
                        Haber = g.Sum(l => l.Haber),
                        DebeME = g.Sum(l => l.DebeME),
                        HaberME = g.Sum(l => l.HaberME),
                        TipoMovto = first.TipoMovto,
                        Moneda = first.Moneda,
                        TipoCambio = first.TipoCambio,
                        UUID = first.UUID
                    };
                })
                .ToList();
        }

        /// <summary>
        /// Valida que la suma de Debe vs Haber cuadre al centavo.
        ///
        /// <paramref name="cuentaRedondeo"/> es OPCIONAL: si la diferencia
        /// está dentro de la tolerancia y hay cuenta de redondeo, se agrega
        /// una línea en Debe o Haber según el signo de la diferencia. En
        /// otro caso se lanza el diagnóstico de descuadre.
        /// </summary>
        public static void ValidarCuadre(
            List<PolizaLinea> lineas,
            PolizaLinea? cuentaRedondeo = null)
        {
            // Rounds the callers' lines in place, to two places with midpoints away from zero, so
            // the list passed in is changed even when an exception is thrown.
            foreach (var l in lineas)
            {
                l.Debe = Math.Round(l.Debe, 2, MidpointRounding.AwayFromZero);
                l.Haber = Math.Round(l.Haber, 2, MidpointRounding.AwayFromZero);
            }

            // Only local amounts are checked. DebeME/HaberME are not compared.
            decimal totalDebe = lineas.Sum(l => l.Debe);
            decimal totalHaber = lineas.Sum(l => l.Haber);
            decimal diff = totalDebe - totalHaber;
            decimal diag = Math.Abs(diff);

            // After rounding to cents any nonzero difference is at least 0.01, so this returns
            // only when the totals are exactly equal.
            if (diag <= 0.005m) return;

            string detalle = string.Join("; ",
                lineas.Select(l => $"{l.Cuenta} (D {l.Debe:0.00} / H {l.Haber:0.00})"));

            // Example: Debe 1160.03 and Haber 1160.00 give diff 0.03. That is within 0.05, so a
            // rounding line with Haber 0.03 and TipoMovto 1 is appended. A diff of -0.02 would
            // instead add Debe 0.02 with TipoMovto -1.
            if (diag <= TOLERANCIA_CUADRE
                && cuentaRedondeo != null
                && !string.IsNullOrWhiteSpace(cuentaRedondeo.Cuenta))
            {
                // The rounding line takes its UUID from the first existing line, or an empty
                // string when the list is empty.
                var de = lineas.FirstOrDefault();
                lineas.Add(new PolizaLinea
                {
                    Cuenta = cuentaRedondeo.Cuenta,
                    NombreCta = cuentaRedondeo.NombreCta,
                    CatalogID = cuentaRedondeo.CatalogID,
                    Debe = diff < 0m ? diag : 0m,
                    Haber = diff > 0m ? diag : 0m,
                    TipoMovto = diff < 0m ? -1 : 1,
                    Moneda = "MXP",
                    TipoCambio = 1m,
                    UUID = de?.UUID ?? string.Empty,
                });
                return;
            }

            // The hint appears only when the difference is small enough to absorb but no usable
            // rounding account was given.
            string sugerencia = diag <= TOLERANCIA_CUADRE
                ? " Configure una cuenta de redondeo para absorber la diferencia."
                : string.Empty;

            // Detalle de fuentes de definición sin implementación: cada una
            // provoca un desfase silencioso si no se reporta aquí.
            string omitidas = string.Empty;
            // The omitted sources are reported only for differences above the tolerance, and only
            // when the list is the PolizaLineas returned by GenerarLineasAsync. A plain List
            // passed in loses this detail.
            if (diag > TOLERANCIA_CUADRE && lineas is PolizaLineas pl && pl.FuentesOmitidas.Count > 0)
                omitidas = string.Concat(" Fuentes de definición no implementadas: [", string.Join(", ", pl.FuentesOmitidas), "].");

            // The message carries the difference, both totals, any omitted sources, the hint and
            // every line's account with its rounded debit and credit, so the imbalance can be
            // traced without rerunning.
            throw new PolizaDescuadradaException(
                $"La póliza no cuadra por {diag:0.00} (Debe {totalDebe:0.00}, Haber {totalHaber:0.00}).{omitidas}{sugerencia} Líneas: {detalle}");
        }

        #endregion
    }
}
