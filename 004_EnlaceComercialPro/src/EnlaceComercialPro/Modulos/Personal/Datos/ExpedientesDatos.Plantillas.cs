/*
 * The members ExpedientesImportarBritevexController calls on ExpedientesDatos for templates that keep
 * the HR files in the Plantillas schema (Plantillas.ExpedientesRH, CentrosTrabajo, Turnos and their
 * assignment and history tables). AplicaAsync asks whether the schema's table is there; DesdeBritevex
 * is the payroll row of ExpedienteDesdeBritevex.Fila. The other statements are in PlantillasSql,
 * whose text is not in the source, so the import writes nothing here.
 */
using System.Data;
using Dapper;
using EnlaceComercialPro.Modulos.Personal.Modelos;
using EnlaceComercialPro.Modulos.Personal.Servicios;

namespace EnlaceComercialPro.Modulos.Personal.Datos;

public static partial class ExpedientesDatos
{
    /// <summary>
    /// OBJECT_ID with type 'U' finds only a user table named Plantillas.ExpedientesRH, so a view or
    /// synonym with that name does not count. The CASE turns the result into 0 or 1, and only 1
    /// gives true.
    /// </summary>
    public static async Task<bool> AplicaAsync(IDbConnection db)
        => await db.ExecuteScalarAsync<int>("SELECT CASE WHEN OBJECT_ID(@tabla, 'U') IS NULL THEN 0 ELSE 1 END",
            new { tabla = "Plantillas.ExpedientesRH" }) == 1;

    /// <summary>
    /// This only passes the call on. The returned object is what InsertarAsync sends to Dapper,
    /// which binds its properties by name, so they must match the parameter names of
    /// PlantillasSql.InsertarExpediente.
    /// </summary>
    public static object DesdeBritevex(EmpleadoNominaCpq e, string empresa, string usuario, string origen)
        => ExpedienteDesdeBritevex.Fila(e, empresa, usuario, origen);

    /// <summary>
    /// Dapper's ExecuteScalarAsync&lt;int&gt; returns the first column of the first row the
    /// statement yields, converted to int. When nothing comes back, it gives 0.
    /// </summary>
    public static Task<int> InsertarAsync(IDbConnection db, IDbTransaction tx, object fila)
        => db.ExecuteScalarAsync<int>(PlantillasSql.InsertarExpediente, fila, tx);

    /// <summary>(Id, Codigo, Curp, Nss) de cada expediente.</summary>
    public static Task<IEnumerable<(int, string, string, string)>> IdentidadesAsync(IDbConnection db)
        => db.QueryAsync<(int, string, string, string)>(PlantillasSql.Identidades);

    /// <summary>
    /// Dapper fills the (int, string) tuple by column position, not by name, so the first column
    /// must be the numeric one. Passing tx as null runs the query with no transaction.
    /// </summary>
    public static Task<IEnumerable<(int, string)>> CentrosAsync(IDbConnection db, IDbTransaction? tx)
        => db.QueryAsync<(int, string)>(PlantillasSql.Centros, transaction: tx);

    /// <summary>
    /// Any count above zero gives true, and 0 gives false. The answer is the kind of flag
    /// RegistrarHistorialCentroAsync takes as conFecha.
    /// </summary>
    public static async Task<bool> HistorialCentrosConFechaAsync(IDbConnection db, IDbTransaction tx)
        => await db.ExecuteScalarAsync<int>(PlantillasSql.HistorialCentrosConFecha, transaction: tx) > 0;

    /// <summary>
    /// The nullable int lets a missing row come back as null instead of 0. The name looked up is
    /// always the literal "MATRIZ".
    /// </summary>
    public static Task<int?> MatrizIdAsync(IDbConnection db, IDbTransaction tx)
        => db.ExecuteScalarAsync<int?>(PlantillasSql.MatrizId, new { nombre = "MATRIZ" }, tx);

    public static Task<int> ContarCentrosAsync(IDbConnection db, IDbTransaction tx)
        => db.ExecuteScalarAsync<int>(PlantillasSql.ContarCentros, transaction: tx);

    /// <summary>
    /// A null registroPatronal is sent by Dapper as a database NULL. The int returned is the
    /// statement's scalar, not a count of affected rows.
    /// </summary>
    public static Task<int> CrearCentroAsync(IDbConnection db, IDbTransaction tx, string nombre, string? registroPatronal, string notas, string usuario)
        => db.ExecuteScalarAsync<int>(PlantillasSql.CrearCentro, new { nombre, registroPatronal, notas, usuario }, tx);

    /// <summary>
    /// ExecuteAsync returns the number of affected rows, so 0 means nothing matched id.
    /// </summary>
    public static Task<int> AsignarCentroAsync(IDbConnection db, IDbTransaction tx, int id, int centro, string usuario)
        => db.ExecuteAsync(PlantillasSql.AsignarCentro, new { id, centro, usuario }, tx);

    /// <summary>
    /// conFecha chooses the statement: true uses HistorialCentroConFecha and false uses
    /// HistorialCentro. The fecha value goes in the parameter object in both cases.
    /// </summary>
    public static Task<int> RegistrarHistorialCentroAsync(IDbConnection db, IDbTransaction tx, int id, int centro, string usuario,
                                                          string motivo, DateTime fecha, bool conFecha)
        => db.ExecuteAsync(conFecha ? PlantillasSql.HistorialCentroConFecha : PlantillasSql.HistorialCentro,
            new { id, centro, usuario, motivo, fecha }, tx);

    public static Task<int> ContarAsignacionesCentroAsync(IDbConnection db, IDbTransaction tx, int id)
        => db.ExecuteScalarAsync<int>(PlantillasSql.ContarAsignacionesCentro, new { id }, tx);

    /// <summary>
    /// hasta may be null, and Dapper sends that as a database NULL.
    /// </summary>
    public static Task<int> AbrirAsignacionCentroAsync(IDbConnection db, IDbTransaction tx, int id, int centro, DateTime desde, DateTime? hasta,
                                                       string motivo, string usuario)
        => db.ExecuteAsync(PlantillasSql.AbrirAsignacionCentro, new { id, centro, desde, hasta, motivo, usuario }, tx);

    /// <summary>
    /// Because the scalar is read as int, a search with no match comes back as 0. A caller can
    /// therefore take 0 as "no such shift" only if real ids are never 0.
    /// </summary>
    public static Task<int> BuscarTurnoAsync(IDbConnection db, IDbTransaction tx, int centro, string nombre)
        => db.ExecuteScalarAsync<int>(PlantillasSql.BuscarTurno, new { centro, nombre }, tx);

    /// <summary>
    /// entrada and salida are TimeSpan values, which Dapper sends as SQL time parameters. comida
    /// and dias are passed as given.
    /// </summary>
    public static Task<int> CrearTurnoAsync(IDbConnection db, IDbTransaction tx, string nombre, int centro, TimeSpan entrada, TimeSpan salida,
                                            int comida, string dias, string usuario)
        => db.ExecuteScalarAsync<int>(PlantillasSql.CrearTurno, new { nombre, centro, entrada, salida, comida, dias, usuario }, tx);

    public static Task<int> AsignarTurnoAsync(IDbConnection db, IDbTransaction tx, int id, int turno, string usuario)
        => db.ExecuteAsync(PlantillasSql.AsignarTurno, new { id, turno, usuario }, tx);

    public static Task<int> ContarAsignacionesTurnoAsync(IDbConnection db, IDbTransaction tx, int id)
        => db.ExecuteScalarAsync<int>(PlantillasSql.ContarAsignacionesTurno, new { id }, tx);

    /// <summary>
    /// Unlike AbrirAsignacionCentroAsync, this takes no motivo. It returns the affected-row count.
    /// </summary>
    public static Task<int> AbrirAsignacionTurnoAsync(IDbConnection db, IDbTransaction tx, int id, int turno, DateTime desde, DateTime? hasta, string usuario)
        => db.ExecuteAsync(PlantillasSql.AbrirAsignacionTurno, new { id, turno, desde, hasta, usuario }, tx);
}
