/*
 * Runs fixed SELECT queries through Dapper on a connection that the caller opens and owns. The
 * list methods return each row as a dynamic object whose property names are the SQL column
 * aliases, so renaming an alias changes what consumers receive. The DocumentId returned for a
 * relation is the key used to read that document's status.
 */
using System.Threading.Tasks;
using Dapper;

namespace EnlaceComercialPro.Modulos.Facturacion.Datos
{
    // Operaciones de datos para catálogos del módulo de Facturación.
    // Estrictamente SELECT; ningún INSERT/UPDATE/DELETE vive aquí.
    public static class FacturasCatalogosDatos
    {
        /// <summary>
        /// Keeps employees that are not soft-deleted and whose active flag is 1 or NULL, so a
        /// missing flag counts as active. Texto repeats the trimmed name and value is the ID as
        /// text. Rows are ordered by trimmed code.
        /// </summary>
        public static async Task<System.Collections.Generic.List<object>> VendedoresAsync(System.Data.IDbConnection db)
        {
            // EmployeeTypeID = 4 → Representante de ventas
            const string sql = @"
                        SELECT * FROM
                        (
                            SELECT
                                EmployeeID as Id,
                                RTRIM(EmployeeCode) as Codigo,
                                RTRIM(EmployeeTradename) as Nombre,
                                RTRIM(EmployeeTradename) as Texto,
                                CONVERT(VARCHAR(32), EmployeeID) as value
                            FROM basEmployee WITH(NOLOCK)
                            WHERE EmployeeTypeID = 4
                              AND DeletedOn IS NULL
                              AND ISNULL(EmployeeActive, 1) = 1
                        ) AS src
                        ORDER BY Codigo";

            return (await db.QueryAsync<dynamic>(sql)).AsList();
        }
        /// <summary>
        /// Lists every warehouse without a DeletedOn mark and applies no active-flag filter. Rows
        /// are sorted by the raw name column, while Codigo and Nombre come back trimmed.
        /// </summary>
        public static async Task<System.Collections.Generic.List<object>> AlmacenesAsync(System.Data.IDbConnection db)
        {
            const string sql = @"
                        SELECT
                            WarehouseID AS Id,
                            RTRIM(WarehouseCode) AS Codigo,
                            RTRIM(WarehouseName) AS Nombre
                        FROM invWarehouse WITH(NOLOCK)
                        WHERE DeletedOn IS NULL
                          
                        ORDER BY WarehouseName";

            return (await db.QueryAsync<dynamic>(sql)).AsList();
        }

        // Catálogo de condiciones de pago con su cantidad de días para cálculo de vencimiento.
        internal const string SqlCondicionesPago = @"
                        SELECT t.PaymentTermID as id,
                               t.PaymentTermName as nombre,
                               ISNULL((SELECT MAX(pd.PaymentUnit * CASE pd.PaymentPeriodID WHEN 1 THEN 1 WHEN 2 THEN 7 WHEN 3 THEN 30
                                                                     WHEN 4 THEN 90 WHEN 5 THEN 180 WHEN 6 THEN 360 ELSE 0 END)
                                       FROM engPaymentTermDetail pd WITH(NOLOCK) WHERE pd.PaymentTermID = t.PaymentTermID), 0) as dias
                        FROM engPaymentTerm t WITH(NOLOCK)
                        WHERE t.DeletedOn IS NULL AND ISNULL(t.Sales, 1) = 1
                        ORDER BY dias, t.PaymentTermName";
        public static async Task<System.Collections.Generic.List<object>> CondicionesPagoAsync(System.Data.IDbConnection db)
        {
            // For each term, dias is the largest PaymentUnit times its period's day factor: period
            // IDs 1 through 6 give 1, 7, 30, 90, 180 and 360, and any other ID gives 0. For
            // example, details of 2 units of period 3 and 45 units of period 1 give max(60, 45) =
            // 60. A term with no detail rows gets 0. Terms whose Sales flag is NULL are kept.
            return (await db.QueryAsync<dynamic>(SqlCondicionesPago)).AsList();
        }
        // Catálogo de clientes para autocompletar: basCustomer + engCustomer + basPartner.
        public static async Task<System.Collections.Generic.List<object>> ClientesAsync(System.Data.IDbConnection db)
        {
            // A customer is listed only when it has a non-deleted engCustomer row and an active
            // basPartner row with the same ID. The name falls back to the full name when the
            // commercial name is NULL. NULL text fields come back as empty strings and a NULL
            // credit limit as 0.00.
            const string sql = @"
                        SELECT
                            c.CustomerID AS id,
                            p.PartnerCode AS code,
                            ISNULL(p.PartnerCommercialName, p.PartnerFullName) AS name,
                            RTRIM(ISNULL(p.PartnerFederalTaxId,'')) AS taxId,
                            RTRIM(ISNULL(p.PartnerStreet,'')) AS street,
                            RTRIM(ISNULL(p.PartnerZipCode,'')) AS zip,
                            RTRIM(ISNULL(p.PartnerDepartment,'')) AS state,
                            RTRIM(ISNULL(p.PartnerCity,'')) AS city,
                            c.CustomerCreditDaysTypeID AS paymentTermId,
                            CAST(ISNULL(c.CustomerCreditLimit,0) AS decimal(18,2)) AS creditLimit
                        FROM basCustomer c
                        INNER JOIN engCustomer ec2 ON ec2.CustomerID = c.CustomerID AND ec2.DeletedOn IS NULL
                        INNER JOIN basPartner p ON p.PartnerID = c.CustomerID
                        WHERE c.DeletedOn IS NULL AND p.PartnerActive = 1
                        ORDER BY name";
            return (await db.QueryAsync<dynamic>(sql)).AsList();
        }

        public static Task<long?> DocumentoDeRelacionAsync(System.Data.IDbConnection db, long relacionId)
        {
            const string sql = @"SELECT DocumentId FROM FacturaRelaciones WITH(NOLOCK) WHERE RelacionId = @Id AND Activo = 1";
            // Returns null when no active relation matches relacionId.
            return db.QueryFirstOrDefaultAsync<long?>(sql, new { id = relacionId });
        }

        public static Task<(System.DateTime? Fc, string Ef, int? Ni, int? Er)> EstadoParaRelacionesAsync(System.Data.IDbConnection db, long documentId)
        {
            const string sql = @"SELECT FechaConfirmacion, EstadoFinal, NumeroIntentos, EstadoRecepcion FROM FacturaDocumentos WITH(NOLOCK) WHERE DocumentId = @Id";
            // Columns map to Fc, Ef, Ni and Er by position, so the SELECT order must stay as it
            // is. When no document matches, the result is the default tuple with every field null.
            return db.QueryFirstOrDefaultAsync<(System.DateTime?, string, int?, int?)>(sql, new { id = documentId });
        }
    }
}
