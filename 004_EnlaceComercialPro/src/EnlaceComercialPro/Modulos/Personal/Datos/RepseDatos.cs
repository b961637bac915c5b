/*
 * Static data-access methods for the subcontracting registry, each of which sends one named SQL
 * text from SueltaRepse through Dapper on a connection the caller supplies. Nothing here opens,
 * commits or disposes the connection or a transaction; the caller owns both. Reads return dynamic
 * rows, caller-typed rows or positional value tuples, and existence checks turn a scalar result
 * into a bool. The import methods take an IDbTransaction so the caller can run the client lookup
 * or insert, the contract lookup or insert, the marking step and the worker-list rewrite as one
 * unit.
 */
using System.Data;
using Dapper;

namespace EnlaceComercialPro.Modulos.Personal.Datos;

/// <summary>
/// Holds no state, so every call depends only on its arguments and the connection it is given.
/// </summary>
public static class RepseDatos
{
  // =========================================================================
  // CATÁLOGO RÉPSE — tablas, clientes, contratos, centros
  // =========================================================================
  public static async Task<bool> TablasAsync(IDbConnection db) => await db.ExecuteScalarAsync<int?>(SueltaRepse.TablasRepse) == 1;
  public static Task<IEnumerable<dynamic>> ClientesAsync(IDbConnection db) => db.QueryAsync(SueltaRepse.ClientesRepse);
  public static Task<IEnumerable<dynamic>> ContratosAsync(IDbConnection db) => db.QueryAsync(SueltaRepse.ContratosRepse);
  public static Task<IEnumerable<dynamic>> CentrosConActivosAsync(IDbConnection db) => db.QueryAsync(SueltaRepse.CentrosConActivosRepse);
  /// <summary>
  /// The check tests only for a non-null scalar, so any returned value, even 0, counts as existing;
  /// when the query yields no row, the result is false.
  /// </summary>
  public static async Task<bool> CentroExisteAsync(IDbConnection db, int centro) => await db.ExecuteScalarAsync<int?>(SueltaRepse.CentroExisteRepse01, new { centro }) is not null;

  // =========================================================================
  // CLIENTE
  // =========================================================================
  public static async Task<bool> ClienteConRegistroPatronalAsync(IDbConnection db) => await db.ExecuteScalarAsync<int?>(SueltaRepse.ClienteConRegistroPatronalRepse) == 1;
  /// <summary>
  /// This returns the first column of the first row, typically the new key, while the update
  /// methods below return the affected-row count from ExecuteAsync.
  /// </summary>
  public static Task<int> InsertarClienteAsync(IDbConnection db, object args) => db.ExecuteScalarAsync<int>(SueltaRepse.InsertarClienteRepse, args);
  public static Task<int> ActualizarClienteAsync(IDbConnection db, object args) => db.ExecuteAsync(SueltaRepse.ActualizarClienteRepse, args);
  /// <summary>
  /// The anonymous parameter names rpCli and id must match the placeholders in the SQL text;
  /// renaming them breaks the binding.
  /// </summary>
  public static Task<int> GuardarRegistroPatronalClienteAsync(IDbConnection db, int id, string registroPatronal) => db.ExecuteAsync(SueltaRepse.GuardarRegistroPatronalClienteRepse, new { rpCli = registroPatronal, id });
  public static async Task<bool> ClienteExisteAsync(IDbConnection db, int id) => await db.ExecuteScalarAsync<int?>(SueltaRepse.ClienteExisteRepse, new { c = id }) is not null;

  // =========================================================================
  // CONTRATO
  // =========================================================================
  public static async Task<bool> ContratoDuplicadoAsync(IDbConnection db, object args) => await db.ExecuteScalarAsync<int>(SueltaRepse.ContratoDuplicadoRepse, args) > 0;
  public static Task<int> InsertarContratoAsync(IDbConnection db, object args) => db.ExecuteScalarAsync<int>(SueltaRepse.InsertarContratoRepse, args);
  /// <summary>
  /// A null result means either no row or a null state value, and callers cannot tell these two
  /// apart.
  /// </summary>
  public static Task<string?> EstadoContratoAsync(IDbConnection db, int id) => db.ExecuteScalarAsync<string?>(SueltaRepse.EstadoContratoRepse, new { id });
  public static Task<int> ActualizarContratoPresentadoAsync(IDbConnection db, object args) => db.ExecuteAsync(SueltaRepse.ActualizarContratoPresentadoRepse, args);
  public static Task<int> ActualizarContratoAsync(IDbConnection db, object args) => db.ExecuteAsync(SueltaRepse.ActualizarContratoRepse, args);
  public static Task<int> EliminarContratoAsync(IDbConnection db, int id, string usuario) => db.ExecuteAsync(SueltaRepse.EliminarContratoRepse, new { id, u = usuario });
  public static Task<IEnumerable<dynamic>> TrabajadoresAsync(IDbConnection db, int id) => db.QueryAsync(SueltaRepse.TrabajadoresRepse, new { id });
  /// <summary>
  /// This yields default(T) when no row matches, so a reference T comes back null. Rows after the
  /// first are ignored.
  /// </summary>
  public static Task<T?> ContratoParaValidarAsync<T>(IDbConnection db, int id) => db.QueryFirstOrDefaultAsync<T>(SueltaRepse.ContratoParaValidarRepse, new { id });
  // conPeriodos elige la consulta con periodos.
  public static Task<IEnumerable<T>> PersonasEnCentroAsync<T>(IDbConnection db, int centro, DateTime ini, DateTime fin, bool conPeriodos)
      => db.QueryAsync<T>(conPeriodos ? SueltaRepse.PersonasEnCentroConPeriodosRepse : SueltaRepse.PersonasEnCentroRepse,
          new { centro, ini, fin });
  public static Task<int?> AnteriorPresentadoAsync(IDbConnection db, int clienteId, int anio, int cuatrimestre)
      => db.ExecuteScalarAsync<int?>(SueltaRepse.AnteriorPresentadoRepse, new { c = clienteId, a = anio, q = cuatrimestre });
  public static Task<IEnumerable<(string Nss, string Nombre)>> PresentadosAsync(IDbConnection db, int contratoId)
      => db.QueryAsync<(string, string)>(SueltaRepse.PresentadosRepse, new { ant = contratoId });
  /// <summary>
  /// Sb is nullable, so a NULL salary column maps to null instead of failing conversion.
  /// </summary>
  public static Task<IEnumerable<(string Nss, decimal? Sb, string Clasificacion)>> DeclaradosAsync(IDbConnection db, int contratoId)
      => db.QueryAsync<(string, decimal?, string)>(SueltaRepse.DeclaradosRepse, new { id = contratoId });
  public static Task<IEnumerable<int>> CentrosDelCuatrimestreAsync(IDbConnection db, int anio, int cuatrimestre)
      => db.QueryAsync<int>(SueltaRepse.CentrosDelCuatrimestreRepse, new { a = anio, q = cuatrimestre });
  public static Task<IEnumerable<(string Nss, string Nombre)>> PlantaPorNssAsync(IDbConnection db)
      => db.QueryAsync<(string, string)>(SueltaRepse.PlantaPorNssRepse);
  /// <summary>
  /// The parameter names anio and cuatrimestre differ from the a and q used by
  /// CentrosDelCuatrimestreAsync, because each one must match its own SQL text.
  /// </summary>
  public static Task<IEnumerable<int>> BorradoresDelCuatrimestreAsync(IDbConnection db, int anio, int cuatrimestre)
      => db.QueryAsync<int>(SueltaRepse.BorradoresDelCuatrimestreRepse, new { anio, cuatrimestre });
  /// <summary>
  /// Runs entirely inside the caller's transaction; if any write fails, rolling back is left to the
  /// caller, and nothing is committed here.
  /// </summary>
  public static async Task ReemplazarListaEnlaceAsync(IDbConnection db, IDbTransaction tx, int id, IEnumerable<(string Nss, string Curp, string Nombre, decimal? Sbc, DateTime? Inicio)> trabajadores)
  {
    // The statement that takes only the id always runs before any row is written, even when
    // trabajadores is empty.
    await db.ExecuteAsync(SueltaRepse.ReemplazarListaEnlaceAsyncRepse, new { id }, tx);
    // Each worker costs one round trip, and its start date is bound as @ini.
    foreach (var t in trabajadores)
      await db.ExecuteAsync(SueltaRepse.ReemplazarListaEnlaceRepse, new { id, Nss = t.Nss, Curp = t.Curp, Nombre = t.Nombre, Sbc = t.Sbc, ini = t.Inicio }, tx);
  }

  public static Task<IEnumerable<T>> ContratosSisubAsync<T>(IDbConnection db, int anio, int cuatrimestre)
      => db.QueryAsync<T>(SueltaRepse.ContratosSisubRepse, new { anio, cuat = cuatrimestre });
  /// <summary>
  /// As with the other tuple queries, the columns must come in the order NSS, name, hire date,
  /// classification.
  /// </summary>
  public static Task<IEnumerable<(string Nss, string Nombre, DateTime? Alta, string Clasificacion)>> TrabajadoresGuardadosAsync(IDbConnection db, int contratoId)
      => db.QueryAsync<(string Nss, string Nombre, DateTime? Alta, string Clasificacion)>(SueltaRepse.TrabajadoresGuardadosRepse, new { id = contratoId });
  // Nombre del empleado por su NSS.
  public static Task<string?> NombrePorNssAsync(IDbConnection db, string nss)
      => db.ExecuteScalarAsync<string?>(SueltaRepse.NombrePorNssRepse, new { n = nss });

  // --- Importar SISUB: escritura dentro de la transacción recibida -----
  // El cliente se busca por RFC dentro de la transacción.
  public static Task<int?> ClientePorRfcAsync(IDbConnection db, IDbTransaction tx, string rfc)
      => db.ExecuteScalarAsync<int?>(SueltaRepse.ClientePorRfcRepse, new { Rfc = rfc }, tx);

  public static Task<int> InsertarClienteIcsoeAsync(IDbConnection db, IDbTransaction tx, object c)
      => db.ExecuteScalarAsync<int>(SueltaRepse.InsertarClienteIcsoeRepse, c, tx);

  public static Task<int> CompletarClienteIcsoeAsync(IDbConnection db, IDbTransaction tx, object c)
      => db.ExecuteAsync(SueltaRepse.CompletarClienteIcsoeRepse, c, tx);

  /// <summary>
  /// Gets its parameters from the properties of pc. A null result means there is no matching
  /// contract, and the caller then falls through to the draft or insert path.
  /// </summary>
  public static Task<int?> ContratoPorIcsoeIdAsync(IDbConnection db, IDbTransaction tx, object pc)
      => db.ExecuteScalarAsync<int?>(SueltaRepse.ContratoPorIcsoeIdRepse, pc, tx);

  /// <summary>
  /// A null result means the client has no draft contract.
  /// </summary>
  public static Task<int?> BorradorDelClienteAsync(IDbConnection db, IDbTransaction tx, object pc)
      => db.ExecuteScalarAsync<int?>(SueltaRepse.BorradorDelClienteRepse, pc, tx);

  /// <summary>
  /// Returns the scalar from the insert, usually the new contract id, which the worker rewrite then
  /// uses.
  /// </summary>
  public static Task<int> InsertarContratoIcsoeAsync(IDbConnection db, IDbTransaction tx, object pc)
      => db.ExecuteScalarAsync<int>(SueltaRepse.InsertarContratoIcsoeRepse, pc, tx);

  public static Task<int> MarcarPresentadoAsync(IDbConnection db, IDbTransaction tx, object p)
      => db.ExecuteAsync(SueltaRepse.MarcarPresentadoRepse, p, tx);

  public static async Task ReemplazarPresentadosAsync(IDbConnection db, IDbTransaction tx, int contratoId, IEnumerable<(string Nss, string Curp, string Nombre, decimal? Sbc, DateTime? Inicio)> trabajadores)
  {
    // Runs before the per-worker writes, so an empty list still executes this statement.
    await db.ExecuteAsync(SueltaRepse.ReemplazarPresentadosAsyncRepse0, new { con = contratoId }, tx);
    // Each write is enlisted in tx, so a failure on any worker can be rolled back by the caller
    // together with the contract and client writes.
    foreach (var t in trabajadores)
      await db.ExecuteAsync(SueltaRepse.ReemplazarPresentadosRepse, new { con = contratoId, Nss = t.Nss, Curp = t.Curp, Nombre = t.Nombre, Sbc = t.Sbc, Inicio = t.Inicio }, tx);
  }
}
