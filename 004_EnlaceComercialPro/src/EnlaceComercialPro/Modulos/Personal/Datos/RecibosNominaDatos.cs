/*
 * Creates and checks a local receipt cache table, fills it from a NominasSat table, and reads one
 * employee's receipts and counts from either source. SincronizarAsync first confirms that
 * NominasSat exists, then marks, updates and inserts inside one transaction on the caller's
 * connection. The read and count queries share FiltroEmpleado, which picks an employee by CURP or,
 * failing that, by RFC, through the @curp and @rfc parameters. SatDesc builds the NominasSat name
 * that the sync SQL interpolates, optionally in another database. No state is kept between calls;
 * every method works only on the connection passed in.
 */
using Dapper;
using System.Data;
using System.Text.RegularExpressions;

namespace EnlaceComercialPro.Modulos.Personal.Datos;

/// <summary>
/// Acceso a los recibos de nómina del empleado: la tabla cacheada bajo demanda
/// (RecibosNomina) y los recibos oficiales del SAT (via NominasSat).
/// Los empleados se leen por CURP/RFC: son ajenos a este sistema y no tienen Id
/// fijo.
/// </summary>
public static partial class RecibosNominaDatos
{
    /// <summary>
    /// CURP wins whenever it is given: with curp "X" and rfc "Y" only Curp = 'X' is tested, and the
    /// RFC is used only when curp is NULL. With both NULL, neither branch is true, so no rows
    /// match.
    /// </summary>
    private const string FiltroEmpleado =
        "((@curp IS NOT NULL AND Curp = @curp) OR (@curp IS NULL AND @rfc IS NOT NULL AND RfcReceptor = @rfc))";

    /// <summary>Crea la tabla RecibosNomina si no existe. Idempotente.</summary>
    public static async Task<bool> TablasAsync(IDbConnection db)
    {
        // Each step checks before creating, so reruns are harmless: the table is created only when
        // missing, and each index only when the table exists and lacks that index name. The last
        // SELECT reports whether the table exists after the batch.
        const string sql = @"
IF OBJECT_ID('dbo.RecibosNomina', 'U') IS NULL
CREATE TABLE dbo.RecibosNomina (
    Id INT IDENTITY(1,1) NOT NULL CONSTRAINT PK_RecibosNomina PRIMARY KEY,
    CurpEmpleado NVARCHAR(18) NULL,
    RfcEmpleado NVARCHAR(13) NULL,
    FechaPago DATE NULL, FechaInicialPago DATE NULL, FechaFinalPago DATE NULL,
    NumDiasPagados DECIMAL(10,2) NULL, TipoNomina NVARCHAR(5) NULL,
    Periodicidad NVARCHAR(20) NULL,
    TotalPercepciones DECIMAL(18,2) NULL, TotalDeducciones DECIMAL(18,2) NULL,
    TotalOtrosPagos DECIMAL(18,2) NULL,
    RegistroPatronal NVARCHAR(20) NULL, Departamento NVARCHAR(200) NULL,
    ClaveEntFed NVARCHAR(10) NULL,
    RfcPatron NVARCHAR(13) NULL, TipoRelacion NVARCHAR(MAX) NULL,
    CfdiRelacionado NVARCHAR(36) NULL, ConceptoNomina NVARCHAR(MAX) NULL,
    IngresoMesGravado DECIMAL(18,2) NULL, IngresoMesExento DECIMAL(18,2) NULL,
    IngresoAcumuladoGravado DECIMAL(18,2) NULL, IngresoAcumuladoExento DECIMAL(18,2) NULL,
    DiasPorPagar DECIMAL(10,2) NULL,
    EspecieOrigen NVARCHAR(MAX) NULL, TipoTransporte NVARCHAR(MAX) NULL,
    NumViaje NVARCHAR(MAX) NULL, ResidenciaFiscal NVARCHAR(MAX) NULL,
    Uuid NVARCHAR(36) NULL,
    Version NVARCHAR(5) NULL DEFAULT '1.2',
    CertificadoNumeroSerie NVARCHAR(50) NULL,
    XmlTimbrado VARBINARY(MAX) NULL,
    FechaCargaXml DATETIME2 NULL
);

IF OBJECT_ID('dbo.RecibosNomina', 'U') IS NOT NULL
   AND NOT EXISTS (SELECT 1 FROM sys.indexes
                   WHERE name='IX_RecibosNomina_Uuid' AND object_id=OBJECT_ID('dbo.RecibosNomina'))
CREATE INDEX IX_RecibosNomina_Uuid ON dbo.RecibosNomina (Uuid);

IF OBJECT_ID('dbo.RecibosNomina', 'U') IS NOT NULL
   AND NOT EXISTS (SELECT 1 FROM sys.indexes
                   WHERE name='IX_RecibosNomina_Empleado' AND object_id=OBJECT_ID('dbo.RecibosNomina'))
CREATE INDEX IX_RecibosNomina_Empleado ON dbo.RecibosNomina (CurpEmpleado, RfcEmpleado);

SELECT CAST(CASE WHEN OBJECT_ID('dbo.RecibosNomina', 'U') IS NOT NULL THEN 1 ELSE 0 END AS BIT)";
        // A NULL or any value other than 1 yields false.
        return await db.ExecuteScalarAsync<int?>(sql) == 1;
    }

    /// <summary>
    /// Hay al menos un recibo cacheado en RecibosNomina.
    /// </summary>
    public static async Task<bool> ConRecibosAsync(IDbConnection db)
    {
        // This reads dbo.RecibosNomina directly, so SQL Server raises an error instead of
        // returning false when the table is missing. ExisteTablaAsync tells that case apart.
        const string sql = "SELECT CASE WHEN EXISTS (SELECT 1 FROM dbo.RecibosNomina) THEN 1 ELSE 0 END";
        // An empty table gives 0, hence false.
        return await db.ExecuteScalarAsync<int?>(sql) == 1;
    }

    /// <summary>
    /// ¿Existe la tabla RecibosNomina? Una tabla que falta no significa "sin
    /// recibos": si se confunde, la ficha del empleado muestra vacío y el
    /// usuario no puede distinguir "aún no se sincroniza" de "no hay datos".
    /// </summary>
    public static async Task<bool> ExisteTablaAsync(IDbConnection db)
    {
        // OBJECT_ID with type 'U' matches only user tables, so a view of the same name reads as
        // missing.
        return await db.ExecuteScalarAsync<int?>(
            "SELECT CASE WHEN OBJECT_ID('dbo.RecibosNomina', 'U') IS NOT NULL THEN 1 ELSE 0 END") == 1;
    }

    /// <summary>¿Existe la tabla EmpleadoExpedientes?</summary>
    public static async Task<bool> ConExpedientesAsync(IDbConnection db)
    {
        // The same probe as ExisteTablaAsync, but aimed at dbo.EmpleadoExpedientes rather than the
        // receipt table.
        return await db.ExecuteScalarAsync<int?>(
            "SELECT CASE WHEN OBJECT_ID('dbo.EmpleadoExpedientes', 'U') IS NOT NULL THEN 1 ELSE 0 END") == 1;
    }

    /// <summary>
    /// Cruza la tabla cacheada con NominasSat: completa los recibos cacheados y copia
    /// a la caché los recibos que aún no están. Devuelve cuántos se trajeron; 0 si
    /// NominasSat no existe o el marcado falla.
    /// </summary>
    public static async Task<int> SincronizarAsync(IDbConnection db, string? satDb = null)
    {
        // The name from SatDesc goes in as a parameter to OBJECT_ID, so a missing table returns 0
        // before any transaction is opened.
        if ((await db.ExecuteScalarAsync<int?>(
                "SELECT CASE WHEN OBJECT_ID(@t, 'U') IS NULL THEN 0 ELSE 1 END", new { t = SatDesc(satDb) })) != 1)
            return 0;

        // BeginTransaction needs an already open connection. Every later statement passes tx so
        // all of them commit or roll back together.
        using var tx = db.BeginTransaction();

        // 1) Marca que el recibo existe también en el SAT.
        if (await NominasSatDatos.MarcarOficiales(db, tx, "RecibosNomina", "CurpEmpleado", "RfcEmpleado") < 0)
        {
            // A negative result from MarcarOficiales undoes whatever that call wrote, and the
            // method then reports no receipts brought in.
            tx.Rollback();
            // Zero here means the same as "NominasSat missing", so callers cannot tell the two
            // apart.
            return 0;
        }

        // 2) Completa los recibos cacheados con lo que trae NominasSat y copia los que faltan.
        var sql = $@"
UPDATE rn SET RfcPatron = satn.RfcPatron, TipoRelacion = satn.TipoRelacion,
              CfdiRelacionado = satn.CfdiRelacionado, ConceptoNomina = satn.ConceptoNomina,
              IngresoMesGravado = satn.IngresoMesGravado, IngresoMesExento = satn.IngresoMesExento,
              IngresoAcumuladoGravado = satn.IngresoAcumuladoGravado,
              IngresoAcumuladoExento = satn.IngresoAcumuladoExento,
              DiasPorPagar = satn.DiasPorPagar,
              EspecieOrigen = satn.EspecieOrigen, TipoTransporte = satn.TipoTransporte,
              NumViaje = satn.NumViaje, ResidenciaFiscal = satn.ResidenciaFiscal
  FROM dbo.RecibosNomina rn
  JOIN {SatDesc(satDb)} satn ON satn.RfcEmpleado = rn.RfcEmpleado AND satn.FechaPago = rn.FechaPago
 WHERE rn.RfcPatron IS NULL
   AND satn.RfcPatron IS NOT NULL;

INSERT INTO dbo.RecibosNomina
    (CurpEmpleado, RfcEmpleado, FechaPago, FechaInicialPago, FechaFinalPago,
     NumDiasPagados, TipoNomina, Periodicidad,
     TotalPercepciones, TotalDeducciones, TotalOtrosPagos,
     ClaveEntFed, RegistroPatronal, Departamento, RfcPatron,
     Uuid, Version, CertificadoNumeroSerie,
     TipoRelacion, CfdiRelacionado, ConceptoNomina,
     IngresoMesGravado, IngresoMesExento, IngresoAcumuladoGravado, IngresoAcumuladoExento,
     DiasPorPagar, EspecieOrigen, TipoTransporte, NumViaje, ResidenciaFiscal)
SELECT satn.CurpEmpleado, satn.RfcEmpleado, satn.FechaPago, satn.FechaInicialPago,
       satn.FechaFinalPago, satn.NumDiasPagados, satn.TipoNomina, satn.Periodicidad,
       satn.TotalPercepciones, satn.TotalDeducciones, satn.TotalOtrosPagos,
       satn.ClaveEntFed, satn.RegistroPatronal, satn.Departamento, satn.RfcPatron,
       satn.UUID, satn.Version, satn.NoCertificado,
       satn.TipoRelacion, satn.CfdiRelacionado, satn.ConceptoNomina,
       satn.IngresoMesGravado, satn.IngresoMesExento,
       satn.IngresoAcumuladoGravado, satn.IngresoAcumuladoExento,
       satn.DiasPorPagar, satn.EspecieOrigen, satn.TipoTransporte, satn.NumViaje,
       satn.ResidenciaFiscal
  FROM {SatDesc(satDb)} satn
  LEFT JOIN dbo.RecibosNomina rn
    ON rn.RfcEmpleado = satn.RfcEmpleado AND rn.FechaPago = satn.FechaPago
 WHERE rn.Id IS NULL;

SELECT @@ROWCOUNT;";
        // The UPDATE only fills cached rows whose RfcPatron is still NULL, so rows completed in an
        // earlier run are not overwritten. The INSERT copies SAT rows that have no cached row with
        // the same RfcEmpleado and FechaPago. @@ROWCOUNT follows the INSERT, so the count covers
        // only newly copied rows, not updated ones.
        var traidos = await db.ExecuteScalarAsync<int>(sql, transaction: tx);
        // If the batch throws, Commit is never reached and the using disposal ends the uncommitted
        // transaction.
        tx.Commit();

        // With three new SAT rows and two rows completed, this returns 3.
        return traidos;
    }

    /// <summary>
    /// Nombre calificado de la tabla NominasSat, protegido contra inyección: se
    /// interpola en el FROM de varias consultas, así que se valida aquí.
    /// </summary>
    private static string SatDesc(string? satDb) =>
        satDb != null
            ? $"{Regex.Replace(satDb, @"[^A-Za-z0-9_]", "")}.[dbo].NominasSat"
            : "dbo.NominasSat";

    /// <summary>
    /// Recibos de un empleado, por CURP/RFC, de la caché o de NominasSat,
    /// del más reciente al más antiguo.
    /// </summary>
    public static Task<IEnumerable<dynamic>> DeEmpleadoAsync(
        IDbConnection db, string? curp, string? rfc, bool conSat)
    {
        // conSat switches the whole query between the SAT table and the cache; both branches use
        // the same column list, and the filter names each table's own employee columns.
        var desde = conSat ? "dbo.NominasSat" : "dbo.RecibosNomina";
        var filtro = conSat
            ? FiltroEmpleado
            : FiltroEmpleado.Replace("Curp = @curp", "CurpEmpleado = @curp").Replace("RfcReceptor = @rfc", "RfcEmpleado = @rfc");
        // UUID y Version se alias-an a mayúsculas para que la clave de cada fila sea siempre la misma.
        var sql = $@"SELECT *, UUID AS UUID, Version AS Version,
                       COALESCE(NULLIF(RfcPatron, ''), NULLIF(RfcEmpleado, ''), RfcPatron, RfcEmpleado) AS RfcRazonSocial,
                       CAST(XmlTimbrado AS XML).value('(/Comprobante/Nomina12/Receptor/@Files)[1]', 'NVARCHAR(20)') AS Files,
                       CAST(XmlTimbrado AS XML).value('(/Comprobante/Nomina12/Receptor/@IsRescue)[1]', 'NVARCHAR(20)') AS IsRescue
                  FROM {desde}
                 WHERE {filtro}
                 ORDER BY FechaPago DESC";
        // Dapper returns dynamic rows whose keys come from the column names. RfcRazonSocial uses
        // NULLIF so that blank RFCs count as missing: with RfcPatron NULL and RfcEmpleado 'ABC' it
        // gives 'ABC'. Files and IsRescue are NULL when XmlTimbrado is NULL or the attribute is
        // absent.
        return db.QueryAsync(sql, new { curp, rfc });
    }

    /// <summary>
    /// Última fecha de pago de recibo en el sistema: el ancla con la que se
    /// decide qué expedientes permiten alta.
    /// </summary>
    public static Task<DateTime?> UltimaFechaPagoAsync(IDbConnection db) =>
        db.ExecuteScalarAsync<DateTime?>("SELECT MAX(FechaPago) FROM dbo.NominasSat");

    /// <summary>XML timbrado guardado y el Files (TXT/XML) que declara.</summary>
    public static Task<(byte[]? Xml, string? Files)> XmlAsync(IDbConnection db, int reciboId) =>
        db.QueryFirstOrDefaultAsync<(byte[]? Xml, string? Files)>(
            @"SELECT XmlTimbrado AS Xml,
                     XmlTimbrado.value('(/Comprobante/Nomina12/Receptor/@Files)[1]', 'NVARCHAR(20)') AS Files
                FROM dbo.NominasSat WHERE Id = @reciboId", new { reciboId });

    /// <summary>Recibos de la empresa aún sin verificar, de un empleado.</summary>
    public static Task<IEnumerable<T>> PorVerificarAsync<T>(IDbConnection db, string? curp, string? rfc, int maximo) =>
        db.QueryAsync<T>(
            $@"SELECT TOP (@max) UUID AS UUID, FechaPago,
                     CAST(RfcReceptor AS NVARCHAR(20)) AS Receptor
                FROM dbo.NominasSat
               WHERE {FiltroEmpleado}
                 AND Estado IS NULL AND RutaPdfSat IS NOT NULL
               ORDER BY FechaPago DESC",
            new { max = maximo, curp, rfc });

    /// <summary>
    /// Counts the same rows PorVerificarAsync lists, without its TOP limit: no Estado yet and a
    /// stored RutaPdfSat.
    /// </summary>
    public static Task<int> ContarSinVerificarAsync(IDbConnection db, string? curp, string? rfc) =>
        db.ExecuteScalarAsync<int>(
            $@"SELECT COUNT(*) FROM dbo.NominasSat
               WHERE {FiltroEmpleado}
                 AND Estado IS NULL AND RutaPdfSat IS NOT NULL", new { curp, rfc });

    /// <summary>
    /// Only rows with Estado exactly 0 are counted. Rows with Estado NULL fail the comparison and
    /// are left out.
    /// </summary>
    public static Task<int> ContarCanceladosAsync(IDbConnection db, string? curp, string? rfc) =>
        db.ExecuteScalarAsync<int>(
            $@"SELECT COUNT(*) FROM dbo.NominasSat
               WHERE {FiltroEmpleado}
                 AND Estado = 0", new { curp, rfc });
}
