/*
 * ImportFitDatos, the reads and writes ImportFitController.Importar (ImportFitController.ImportarCierre.cs)
 * calls, written from those calls. Where the step stands in PrenominaDatos it is joined there
 * (period state, employees and incident types by code, concepts by type and number, clearing the
 * import, inserting incidents, summing movements, incapacity days and types); the rest runs the
 * statements of ImportFitSql, which are not in the source, with the values as parameters.
 */
using System.Data;
using Dapper;

namespace EnlaceComercialPro.Modulos.Nomina.Datos;

public static class ImportFitDatos
{
    /// <summary>¿El periodo de pago está bloqueado (cerrado)?</summary>
    public static async Task<bool> PeriodoCerradoAsync(IDbConnection cn, int idPeriodo)
    {
        var estado = await PrenominaDatos.EstadoPeriodoAsync(cn, idPeriodo);
        return estado != null && Convert.ToInt32(estado.Bloqueado ?? 0) != 0;
    }

    /// <summary>¿El periodo sigue abierto? (existe y no está bloqueado), leído en la transacción.</summary>
    public static async Task<bool> PeriodoAbiertoAsync(IDbConnection cn, IDbTransaction tx, int idPeriodo) =>
        await cn.ExecuteScalarAsync<int?>("SELECT CASE WHEN ISNULL(Bloqueado,0)=0 THEN 1 ELSE 0 END FROM [dbo].[PeriodoOrdinario] WHERE Id=@p",
            new { p = idPeriodo }, tx) == 1;

    public static async Task<bool> TieneTarjetasAsync(IDbConnection cn, int idPeriodo, IDbTransaction? tx) =>
        await cn.ExecuteScalarAsync<int>(ImportFitSql.TieneTarjetas, new { p = idPeriodo }, tx) != 0;

    /// <summary>Catálogo (Id, código): 3 = empleados por código, 4 = tipos de incidencia por descripción.</summary>
    public static async Task<IEnumerable<(int, string)>> CatalogoAsync(IDbConnection cn, int catalogo) => catalogo switch
    {
        3 => (await PrenominaDatos.EmpleadosCodigoAsync(cn)).Select(x => (x.Id, (x.Codigo ?? "").Trim())),
        4 => (await PrenominaDatos.TiposIncidenciaIdDescripcionAsync(cn)).Select(x => (x.Id, x.Descripcion)),
        _ => await cn.QueryAsync<(int, string)>(ImportFitSql.Catalogo, new { catalogo }),
    };

    public static async Task<IEnumerable<(int, string, int)>> ConceptosAsync(IDbConnection cn) =>
        (await PrenominaDatos.ConceptosIdTipoNumeroAsync(cn)).Select(x => (x.Id, x.Tipo ?? "", x.Numero));

    /// <summary>Configuración (clave, valor) de la importación FIT en la base de personal.</summary>
    public static Task<IEnumerable<(string, string)>> ConfiguracionAsync(IDbConnection ecp) =>
        ecp.QueryAsync<(string, string)>(ImportFitSql.Configuracion);

    /// <summary>Una opción está activa con "S", "1" o "true".</summary>
    public static bool OpcionActiva(Dictionary<string, string> cfg, string clave) =>
        cfg.TryGetValue(clave, out var v) && (v ?? "").Trim().ToUpperInvariant() is "S" or "1" or "TRUE";

    public static async Task<bool> ConceptosFijosActivosAsync(IDbConnection ecp, string nominaDb, int idPeriodo) =>
        await ecp.ExecuteScalarAsync<int>(ImportFitSql.ConceptosFijosActivos, new { db = nominaDb, p = idPeriodo }) != 0;

    public static Task BorrarImportacionAsync(IDbConnection cn, int idPeriodo, IDbTransaction tx) =>
        PrenominaDatos.LimpiarImportadoAsync(cn, tx, idPeriodo);

    public static Task<int> PrepararEmpleadosAsync(IDbConnection cn, IDbTransaction tx, int idPeriodo, List<int> ids) =>
        cn.ExecuteAsync(ImportFitSql.PrepararEmpleados, new { p = idPeriodo, ids }, tx);

    public static Task<int> AltaConceptosFijosAsync(IDbConnection cn, IDbTransaction tx, int idPeriodo, List<int> ids, List<int> conceptos) =>
        cn.ExecuteAsync(ImportFitSql.AltaConceptosFijos, new { p = idPeriodo, ids, conceptos }, tx);

    public static async Task<IEnumerable<(int, DateTime)>> IncapacidadesPeriodoAsync(IDbConnection cn, IDbTransaction tx, int idPeriodo, List<int> ids) =>
        (await PrenominaDatos.DiasConTarjetaIncapacidadAsync(cn, tx, idPeriodo, ids)).Select(x => (x.EmpleadoId, x.Dia));

    public static Task<IEnumerable<int>> IncidenciasIncapacidadAsync(IDbConnection cn, IDbTransaction tx) =>
        PrenominaDatos.TiposIncapacidadAsync(cn, tx);

    public static Task<int> InsertarIncidenciaAsync(IDbConnection cn, IDbTransaction tx, int idPeriodo, int idEmpleado, int idTipo, DateTime fecha, decimal valor) =>
        PrenominaDatos.InsertarIncidenciaFitAsync(cn, tx, idPeriodo, idEmpleado, idTipo, fecha, valor);

    /// <summary>Suma el importe al movimiento del empleado y concepto; devuelve (1 si ya existía, el importe previo).</summary>
    public static async Task<(int, decimal)> InsertarMovimientoAsync(IDbConnection cn, IDbTransaction tx, int idPeriodo, int idEmpleado, int idConcepto, decimal importe)
    {
        var (bandera, nuevo) = await PrenominaDatos.SumarMovimientoFitAsync(cn, tx, idPeriodo, idEmpleado, idConcepto, importe);
        return (bandera, bandera == 1 ? nuevo - importe : 0m);
    }

    public static Task<int> RegistrarTarjetaIncapacidadAsync(IDbConnection ecp, int idJustificante, int idTarjeta, string nominaDb, bool conAviso) =>
        ecp.ExecuteAsync(ImportFitSql.RegistrarTarjeta, new { j = idJustificante, t = idTarjeta, db = nominaDb, aviso = conAviso });

    public static async Task<bool> BitacoraDisponibleAsync(IDbConnection ecp, int modulo) =>
        await ecp.ExecuteScalarAsync<int>(ImportFitSql.BitacoraDisponible, new { modulo }) != 0;

    public static Task<int> RegistrarImportacionAsync(IDbConnection ecp, int idCierre, string usuario, int idPeriodo, string resumen) =>
        ecp.ExecuteAsync(ImportFitSql.RegistrarImportacion, new { id = idCierre, u = usuario, p = idPeriodo, r = resumen });
}
