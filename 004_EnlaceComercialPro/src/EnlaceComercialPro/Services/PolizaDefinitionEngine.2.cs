using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Services;

/// <summary>
/// Motor estático para procesar las reglas de definición de las pólizas y generar las líneas de asiento.
/// </summary>
public static class PolizaDefinitionEngine
{
    /// <summary>
    /// Tolerancia de redondeo ($0.05 MXN) para la validación de cuadre entre DEBE y HABER.
    /// </summary>
    public const decimal TOLERANCIA_CUADRE = 0.05m;

    /// <summary>
    /// This is one posting line. Debe and Haber are never both set by GenerarLineasAsync.
    /// </summary>
    public class PolizaLinea
    {
        public string Cuenta { get; set; } = string.Empty;
        public string NombreCta { get; set; } = string.Empty;
        public long CatalogID { get; set; }
        public decimal Debe { get; set; }
        public decimal Haber { get; set; }
        public int TipoMovto { get; set; }
        public string Moneda { get; set; } = "MXN";
        public string UUID { get; set; } = string.Empty; // Vinculación fiscal
    }

    public class PolizaDefinitionMeta
    {
        public int TipoPolizaID { get; set; }
        public long Diario { get; set; }
    }

    /// <summary>
    /// Obtiene los metadatos adicionales de la definicion (TipoPoliza y Diario).
    /// </summary>
    public static async Task<PolizaDefinitionMeta> ObtenerDefinitionMetaAsync(SqlConnection db, int polizaDefinitionId, SqlTransaction? trx = null)
    {
        var meta = await db.QueryFirstOrDefaultAsync<PolizaDefinitionMeta>(@"
                SELECT TipoPolizaID, ISNULL(Diario, 0) AS Diario
                FROM accPolizaDefinition WITH(NOLOCK)
                WHERE PolizaDefinitionID = @defId AND DeletedOn IS NULL",
            new { defId = polizaDefinitionId }, trx);

        // A missing or deleted definition returns fixed defaults instead of null, so callers never
        // get a null result.
        return meta ?? new PolizaDefinitionMeta { TipoPolizaID = 7, Diario = 0 };
    }

    /// <summary>
    /// Genera las líneas de la póliza basándose en el diccionario de reglas proporcionado.
    /// </summary>
    public static async Task<List<PolizaLinea>> GenerarLineasAsync(SqlConnection db, long documentId, int polizaDefinitionId = 31, SqlTransaction? trx = null)
    {
        // 1. Obtener ítems de la definición SQL estandarizada
        var defItems = (await db.QueryAsync<dynamic>(@"
                SELECT PolizaDefinitionItemID, TipoMovimientoID, NombrePartida, Cuenta,
                       Porcentaje, FuenteImporteID, CondicionCampo, CondicionValor,
                       SuprimirMovimientosEn0, ConcentrarCuentasSimilares, ValorAbsoluto, Orden
                FROM accPolizaDefinitionItem 
                WHERE PolizaDefinitionID = @defId
                ORDER BY Orden", new { defId = polizaDefinitionId }, trx)).ToList();



        // 1.5 Obtener datos base del documento y UUID
        var doc = await db.QueryFirstOrDefaultAsync<dynamic>(@"
                SELECT d.DocumentID, d.Total, d.SubTotal, d.TotalTax,
                       CAST(d.BusinessEntityID AS VARCHAR(20)) as ClientCode, d.BusinessEntityID,
                       d.CurrencyID, ISNULL(d.Rate, 1) as Rate,
                       cfd.CFDIFolioFiscal AS UUID
                FROM docDocument d WITH(NOLOCK)
                INNER JOIN orgBusinessEntity b WITH(NOLOCK) ON d.BusinessEntityID = b.BusinessEntityID
                LEFT JOIN docDocumentCFD cfd WITH(NOLOCK) ON d.DocumentID = cfd.DocumentID
                WHERE d.DocumentID = @documentId", new { documentId }, trx);

        // An unknown document yields an empty list rather than an exception. The inner join also
        // makes a document without a business entity row look unknown.
        if (doc == null) return new List<PolizaLinea>();

        // The CFD row is optional through the left join, so the UUID falls back to an empty
        // string. That value is then copied onto every line.
        string documentUUID = doc.UUID as string ?? string.Empty;

        // 2. Desglose de impuestos granular por ítem usando CTE para asignar correctamente IEPS mixtos
        var impuestosExtra = await db.QueryFirstOrDefaultAsync<dynamic>(@"
                WITH ItemFlags AS (
                    SELECT DocumentItemID,
                           MAX(CASE WHEN TaxTypeName='IEPS' THEN 1 ELSE 0 END) AS HasIeps,
                           MAX(CASE WHEN TaxTypeName='IVA'  AND TaxPerc = 0.08 THEN 1 WHEN TaxTypeName='IVA' AND TaxPerc > 0 THEN 2 ELSE 0 END) AS HasIvaPos
                    FROM docDocumentTaxDetail WITH(NOLOCK)
                    WHERE DocumentID = @documentId
                    GROUP BY DocumentItemID
                ),
                Tagged AS (
                    SELECT t.TaxTypeName, t.TaxPerc, t.TaxBase, t.Amount,
                           ISNULL(f.HasIeps,  0) AS HasIeps,
                           ISNULL(f.HasIvaPos,0) AS HasIvaPos
                    FROM docDocumentTaxDetail t WITH(NOLOCK)
                    LEFT JOIN ItemFlags f ON f.DocumentItemID = t.DocumentItemID
                    WHERE t.DocumentID = @documentId
                )
                SELECT
                    ISNULL(SUM(CASE WHEN TaxTypeName='IVA' AND TaxPerc=0.16 THEN TaxBase ELSE 0 END),0) AS Iva16Base,
                    ISNULL(SUM(CASE WHEN TaxTypeName='IVA' AND TaxPerc=0.16 THEN Amount  ELSE 0 END),0) AS Iva16Tax,
                    -- IVA 8% de ítems SIN IEPS
                    ISNULL(SUM(CASE WHEN TaxTypeName='IVA' AND TaxPerc=0.08 AND HasIeps=0 THEN TaxBase ELSE 0 END),0) AS Iva8PureBase,
                    ISNULL(SUM(CASE WHEN TaxTypeName='IVA' AND TaxPerc=0.08 AND HasIeps=0 THEN Amount  ELSE 0 END),0) AS Iva8PureTax,
                    -- IVA 8% de ítems CON IEPS (combo IVA8+IEPS8)
                    ISNULL(SUM(CASE WHEN TaxTypeName='IVA' AND TaxPerc=0.08 AND HasIeps=1 THEN TaxBase ELSE 0 END),0) AS Iva8IepsBase,
                    ISNULL(SUM(CASE WHEN TaxTypeName='IVA' AND TaxPerc=0.08 AND HasIeps=1 THEN Amount  ELSE 0 END),0) AS Iva8IepsTax,
                    -- IEPS de ítems CON IVA 0% (combo IEPS8+IVA0)
                    ISNULL(SUM(CASE WHEN TaxTypeName='IEPS' AND HasIvaPos=0 THEN TaxBase ELSE 0 END),0) AS IepsIva0Base,
                    ISNULL(SUM(CASE WHEN TaxTypeName='IEPS' AND HasIvaPos=0 THEN Amount  ELSE 0 END),0) AS IepsIva0Tax,
                    -- IEPS de ítems CON IVA 8% (combo IVA8+IEPS8)
                    ISNULL(SUM(CASE WHEN TaxTypeName='IEPS' AND HasIvaPos=1 THEN TaxBase ELSE 0 END),0) AS IepsIva8Base,
                    ISNULL(SUM(CASE WHEN TaxTypeName='IEPS' AND HasIvaPos=1 THEN Amount  ELSE 0 END),0) AS IepsIva8Tax,
                    -- IVA 0% bruto (incluye base de productos IEPS+IVA0)
                    ISNULL(SUM(CASE WHEN TaxTypeName='IVA' AND TaxPerc=0 THEN TaxBase ELSE 0 END),0) AS Iva0RawBase
                FROM Tagged", new { documentId }, trx);
        // The flags are set per item. IVA 8% is split by whether the same item also has IEPS. IEPS
        // is split by the item's IVA: 0 for no IVA above zero, 1 for IVA 8%, 2 for another positive
        // rate, so IEPS on an item with IVA 16% lands in neither combo. Tax rows with no matching item get both flags as 0.
        decimal iva0RawBase = (decimal)(impuestosExtra?.Iva0RawBase ?? 0m);
        decimal iepsIva0B = (decimal)(impuestosExtra?.IepsIva0Base ?? 0m);
        decimal iepsIva0T = (decimal)(impuestosExtra?.IepsIva0Tax ?? 0m);
        // Iva0RawBase also holds the IVA 0% base of items that carry IEPS. Both the IEPS base and
        // the IEPS amount of those items are taken out, and the result is floored at zero.
        // Example: raw 1000, IEPS base 200, IEPS tax 16 gives 784.
        decimal iva0PureBase = Math.Max(0m, iva0RawBase - iepsIva0B - iepsIva0T);
        decimal iva16Base = (decimal)(impuestosExtra?.Iva16Base ?? 0m);
        decimal iva16Tax = (decimal)(impuestosExtra?.Iva16Tax ?? 0m);
        decimal iva8PureBase = (decimal)(impuestosExtra?.Iva8PureBase ?? 0m);
        decimal iva8PureTax = (decimal)(impuestosExtra?.Iva8PureTax ?? 0m);
        decimal iva8IepsBase = (decimal)(impuestosExtra?.Iva8IepsBase ?? 0m);
        decimal iva8IepsTax = (decimal)(impuestosExtra?.Iva8IepsTax ?? 0m);
        decimal iepsIva8B = (decimal)(impuestosExtra?.IepsIva8Base ?? 0m);
        decimal iepsIva8T = (decimal)(impuestosExtra?.IepsIva8Tax ?? 0m);

        // 2.5 Identificar montos exentos
        var montoExento = await db.QueryFirstOrDefaultAsync<decimal>(@"
                SELECT ISNULL(SUM(di.Total), 0)
                FROM docDocumentItem di WITH(NOLOCK)
                WHERE di.DocumentID = @documentId
                  AND (di.DeletedOn IS NULL OR di.DeletedOn < '1900-01-01')
                  AND NOT EXISTS (
                      SELECT 1 FROM docDocumentTaxDetail t WITH(NOLOCK)
                      WHERE t.DocumentItemID = di.DocumentItemID
                  )", new { documentId }, trx);

        var tc = new TaxContext(
            iva0PureBase, iva16Base, iva16Tax,
            iva8PureBase, iva8PureTax,
            iva8IepsBase, iva8IepsTax,
            iepsIva0B, iepsIva0T,
            iepsIva8B, iepsIva8T);

        // 2.7 Construir líneas base evaluando diccionario puro
        bool algunaConcentra = defItems.Any(i => Convert.ToBoolean(i.ConcentrarCuentasSimilares ?? false));
        var lineas = new List<PolizaLinea>();

        foreach (var item in defItems)
        {
            string cuentaRaw = (string)(item.Cuenta ?? "");
            // Double quotes stored around the account in the definition are stripped before the
            // catalog lookup.
            string cuenta = cuentaRaw.Replace("\"", "");
            // A null movement type defaults to 1, which is the credit side. A null source defaults
            // to 1, which only matters for debit items.
            int tipoMov = (int)(item.TipoMovimientoID ?? 1);

            int fuenteId = (int)(item.FuenteImporteID ?? 1);
            string? condCampo = item.CondicionCampo as string;

            bool suprimirEn0 = Convert.ToBoolean(item.SuprimirMovimientosEn0 ?? false);
            bool valorAbsoluto = Convert.ToBoolean(item.ValorAbsoluto ?? false);

            decimal importe = 0m;

            // Only a debit item with source 1 gets the document total. Its configured account is
            // replaced by the customer account. Source ids other than 1, 3, 8 and 9 leave the
            // amount at 0, so the line is skipped below.
            if (tipoMov == -1 && fuenteId == 1)
            {
                importe = (decimal)(doc.Total ?? 0m);
                string code = (string)(doc.ClientCode ?? "");
                // The code passed here is the business entity id as text, not a separate customer
                // code.
                cuenta = await ResolverCuentaClienteAsync(db, (int)doc.BusinessEntityID, code, trx);
            }
            else if (fuenteId == 3) // Ventas
            {
                // Exento uses the item totals of undeleted items that have no tax detail rows at
                // all.
                importe = ObtenerVentas(condCampo ?? "", tc, montoExento);
            }
            else if (fuenteId == 8) // IVA
            {
                importe = ObtenerIVA(condCampo ?? "", tc);
            }
            else if (fuenteId == 9) // IEPS
            {
                importe = ObtenerIEPS(condCampo ?? "", tc);
            }

            if (valorAbsoluto)
            {
                importe = Math.Abs(importe);
            }

            if (suprimirEn0 && importe == decimal.Zero) continue;

            // Eliminaremos líneas TOTAL 0 para no registrar movimientos en blanco.
            if (importe == decimal.Zero) continue;

            // Resolvemos el ID del catálogo y el nombre
            var catRow = await db.QueryFirstOrDefaultAsync<dynamic>(
                "SELECT AccountingCatalogID, AccountName, AliasAccountNumber FROM engrefAccountingCatalog WITH(NOLOCK) WHERE AliasAccountNumber = @alias AND DeletedOn IS NULL",
                new { alias = cuenta }, trx);

            // If the alias is not in the catalog or is deleted, the line is dropped without error.
            // The resulting imbalance only surfaces in ValidarCuadre.
            if (catRow != null)
            {
                lineas.Add(new PolizaLinea
                {
                    Cuenta = (string)catRow.AliasAccountNumber,
                    NombreCta = (string)catRow.AccountName,
                    CatalogID = (long)catRow.AccountingCatalogID,
                    Debe = tipoMov == -1 ? Math.Abs(importe) : 0m,
                    Haber = tipoMov == 1 ? Math.Abs(importe) : 0m,
                    TipoMovto = tipoMov,
                    Moneda = "MXN",
                    UUID = documentUUID  // Vinculación fiscal en cada línea
                });
            }
        }

        // 2.8 Concentrar cuentas duplicadas SOLO si la definición lo requiere
        if (algunaConcentra && lineas.Count > 0)
        {
            // Merging happens after the zero-amount filter and the catalog lookup, so only
            // resolved accounts are merged.
            lineas = ConcentrarCuentas(lineas);
        }

        return lineas;
    }

    /// <summary>
    /// Valida que SUM(DEBE) == SUM(HABER) con tolerancia de $0.05 MXN.
    /// Lanza excepción si la póliza está descuadrada.
    /// </summary>
    public static void ValidarCuadre(List<PolizaLinea> lineas)
    {
        // Each line is rounded to 2 decimals (0.005 becomes 0.01) before summing. A difference of
        // exactly 0.05 still passes. An empty list sums to 0 against 0 and passes.
        var totalDebe = lineas.Sum(l => Math.Round(l.Debe, 2, System.MidpointRounding.AwayFromZero));
        var totalHaber = lineas.Sum(l => Math.Round(l.Haber, 2, System.MidpointRounding.AwayFromZero));
        if (Math.Abs(totalDebe - totalHaber) > TOLERANCIA_CUADRE)
        {
            string detalle = string.Join(" | ", lineas.Select(l => $"{l.Cuenta}(D:{l.Debe:F2}/H:{l.Haber:F2})"));
            throw new EnlaceComercialPro.Services.Contabilidad.PolizaDescuadradaException(totalDebe, totalHaber, detalle);
        }
    }

    /// <summary>
    /// Concentra las líneas por NumCta sumando montos.
    /// Se invoca solo si la definición tiene ConcentrarCuentasSimilares = 1.
    /// </summary>
    public static List<PolizaLinea> ConcentrarCuentas(List<PolizaLinea> lineas)
    {
        // Lines are grouped by account, movement type and currency, so a debit and a credit to the
        // same account stay as separate lines. Name, CatalogID and UUID come from the first line
        // of each group, and groups keep the order in which they first appear.
        return lineas
            .GroupBy(l => new { l.Cuenta, l.TipoMovto, l.Moneda })
            .Select(g => new PolizaLinea
            {
                Cuenta = g.First().Cuenta,
                NombreCta = g.First().NombreCta,
                CatalogID = g.First().CatalogID,
                Debe = g.Sum(l => l.Debe),
                Haber = g.Sum(l => l.Haber),
                TipoMovto = g.First().TipoMovto,
                Moneda = g.First().Moneda,
                UUID = g.First().UUID
            })
            .ToList();
    }

    // --- SISTEMA DE DIGESTIÓN UNIVERSAL DE IMPUESTOS ---
    private record TaxContext(
        decimal Iva0PureBase,   // Base a 0% de productos SIN IEPS (neto de IEPS+IVA0)
        decimal Iva16Base,      // Base a 16%
        decimal Iva16Tax,       // Total Impuesto a 16%
        decimal Iva8PureBase,   // IVA 8% de productos que NO pagan IEPS
        decimal Iva8PureTax,    // Impuesto IVA 8% original
        decimal Iva8IepsBase,   // Base IVA 8% de productos QUE SÍ pagan IEPS
        decimal Iva8IepsTax,    // Impuesto IVA 8% de productos QUE SÍ pagan IEPS
        decimal IepsIva0Base,   // Base IEPS a 8% de productos con IVA 0%
        decimal IepsIva0Tax,    // Impuesto IEPS a 8% de productos con IVA 0%
        decimal IepsIva8Base,   // Base IEPS a 8% de productos con IVA 8%
        decimal IepsIva8Tax     // Impuesto IEPS a 8% de productos con IVA 8%
    );

    private static decimal ObtenerVentas(string condCampo, TaxContext tc, decimal montoExento)
    {
        if (string.IsNullOrEmpty(condCampo)) return 0m;

        if (condCampo == "Exento") return montoExento;
        // The exclusions on "IEPS" have to come before the combo checks. Without them, "IVA 8%
        // IEPS 8%" would match the plain IVA 8% branch, and "IEPS 8% IVA 0%" would match IVA 0%.
        // Contains is ordinal and case-sensitive.
        if (condCampo.Contains("IVA 16%") && !condCampo.Contains("IEPS")) return tc.Iva16Base;
        // Productos IVA 8% puro (sin IEPS)
        if (condCampo.Contains("IVA 8%") && !condCampo.Contains("IEPS")) return tc.Iva8PureBase;
        if (condCampo.Contains("IVA 0%") && !condCampo.Contains("IEPS")) return tc.Iva0PureBase;

        // Base gravable para el cálculo del Impuesto IEPS (cuentas 4100)
        if (condCampo.Contains("IEPS 8% IVA 0%")) return tc.IepsIva0Base;
        if (condCampo.Contains("IVA 8% IEPS 8%")) return tc.IepsIva8Base;

        return 0m;
    }

    private static decimal ObtenerIVA(string condCampo, TaxContext tc)
    {
        if (string.IsNullOrEmpty(condCampo)) return 0m;
        if (condCampo.Contains("IVA 16%") && !condCampo.Contains("IEPS")) return tc.Iva16Tax;
        // Solo IVA 8% puro
        if (condCampo.Contains("IVA 8%") && !condCampo.Contains("IEPS")) return tc.Iva8PureTax;
        // This is only reached because the branch above rejects any text containing "IEPS".
        if (condCampo.Contains("IVA 8% IEPS 8%")) return tc.Iva8IepsTax;
        return 0m;
    }

    private static decimal ObtenerIEPS(string condCampo, TaxContext tc)
    {
        if (string.IsNullOrEmpty(condCampo)) return 0m;
        // IEPS de productos con IVA 0% (cuentas resumidas 115-/512-)
        if (condCampo.Contains("IEPS 8% IVA 0%")) return tc.IepsIva0Tax;
        // IEPS de productos con IVA 8% (cuentas resumidas 115-/512-)
        if (condCampo.Contains("IVA 8% IEPS 8%")) return tc.IepsIva8Tax;
        return 0m;
    }

    /// <summary>
    /// Busca la cuenta contable asignada al cliente del documento.
    /// Prioridad: 1) Cuenta usada en la póliza de pago más reciente, 2) Búsqueda por código en catálogo.
    /// </summary>
    private static async Task<string> ResolverCuentaClienteAsync(SqlConnection db, int businessEntityId, string clientCode, SqlTransaction? trx = null)
    {
        // 1. Buscar la cuenta que fue usada en pólizas de pago anteriores para este cliente
        var cuentaDeFacturacion = await db.QueryFirstOrDefaultAsync<string>(@"
                SELECT TOP 1 t.NumCtaAlias 
                FROM accPolizaTransaccion t WITH(NOLOCK)
                INNER JOIN accPoliza p WITH(NOLOCK) ON t.PolizaID = p.PolizaID
                INNER JOIN docDocument d WITH(NOLOCK) ON p.DocumentID = d.DocumentID
                WHERE d.BusinessEntityID = @bid AND t.Debe > 0 AND t.NumCtaAlias LIKE '1113%' AND p.DeletedOn IS NULL
                ORDER BY p.CreatedOn DESC",
            new { bid = businessEntityId }, trx);

        // The first choice is the 1113 debit account of the most recently created non-deleted entry for
        // any document of the same business entity. An empty string counts as not found.
        if (!string.IsNullOrEmpty(cuentaDeFacturacion))
            return cuentaDeFacturacion;

        // 2. Fallback: buscar en el catálogo una 1113-* donde el AccountName contenga el código del cliente como número completo
        var cuentaDefault = await db.QueryFirstOrDefaultAsync<string>(@"
                SELECT TOP 1 AliasAccountNumber FROM engrefAccountingCatalog WITH(NOLOCK)
                WHERE AliasAccountNumber LIKE '1113%' AND DeletedOn IS NULL
                AND ' ' + AccountName + ' ' LIKE '%[^0-9]' + @code + '[^0-9]%'",
            new { code = clientCode }, trx);

        // The last resort builds the alias from the id, padded to at least 3 digits. For example,
        // id 7 gives "1113-007-00" and id 1234 gives "1113-1234-00".
        return cuentaDefault ?? ("1113-" + businessEntityId.ToString().PadLeft(3, '0') + "-00");
    }
}
