using System.Data;
using Dapper;

namespace EnlaceComercialPro.Modulos.Facturacion.Datos;

/// <summary>
/// Writing of payment journal entries (written from its callers): the same entry log that
/// FacturasPolizaDatos writes for invoices (BRITEVEX_ADMINPAQ PolizasLog / PolizasMovsLog, local
/// currency only), the application-lock resources in the form of the module's other lock resources,
/// and the invoices a receipt settles (PolizaCobroDatos). The link of an entry to its CFDI names a
/// table that is not in the source: PagosPolizaEscrituraSql is a compile-only stand-in (""), so that
/// step does not run here.
/// </summary>
public static partial class PagosPolizaEscrituraDatos
{
    public static string RecursoSincronizar(long polizaId) => $"PolizaSync:{polizaId}";

    public static string RecursoFolio(int tipo, int ejercicio, int periodo) => $"PolizaFolio:{tipo}:{ejercicio}:{periodo}";

    public static Task<long> SiguienteFolioAsync(IDbConnection db, IDbTransaction tx, int tipo, int ejercicio, int periodo)
        => FacturasPolizaDatos.SiguienteFolioAsync(db, tx, tipo, ejercicio, periodo);

    public static Task<long> InsertarPolizaAsync(IDbConnection db, IDbTransaction tx, PolizaNueva p)
        => FacturasPolizaDatos.InsertarPolizaAsync(db, tx, new FacturasPolizaDatos.PolizaNueva(
            p.DocumentId, p.Tipo, p.Num, p.Fecha, p.Concepto, p.Entidad, p.Ejercicio, p.Periodo, p.EmpresaId, p.Diario, p.DefId));

    public static Task<long> InsertarMovimientoAsync(IDbConnection db, IDbTransaction tx,
        long polizaId, string numCta, string nombreCta, string? numCtaAlias, string concepto,
        decimal debe, decimal haber, long diario, long catalogId, string referencia)
        => FacturasPolizaDatos.InsertarMovimientoAsync(db, tx, polizaId, numCta, nombreCta, numCtaAlias, concepto,
            debe, haber, 0, 0, "MXN", 1, diario, catalogId, referencia);

    public static Task InsertarComprobanteAsync(IDbConnection db, IDbTransaction tx, long polizaId, long documentoId)
        => db.ExecuteAsync(new CommandDefinition(PagosPolizaEscrituraSql.Comprobante, new { polizaId, documentoId }, tx));

    public static async Task<List<object>> FacturasDelCobroAsync(IDbConnection db, IDbTransaction tx, long finOpId)
        => (await PolizaCobroDatos.FacturasPagadasAsync(db, tx, finOpId)).Cast<object>().ToList();

    /// <summary>Datos para insertar el encabezado de la póliza de un cobro (PolizasLog).</summary>
    public sealed record PolizaNueva(long DocumentId, int Tipo, long Num, DateTime Fecha, string Concepto,
        string Entidad, int Ejercicio, int Periodo, long EmpresaId, long Diario, int DefId);
}

/* Compile-only stand-in: this statement is not in the source; it answers "". */
internal static class PagosPolizaEscrituraSql
{
    internal static string Comprobante => "";
}
