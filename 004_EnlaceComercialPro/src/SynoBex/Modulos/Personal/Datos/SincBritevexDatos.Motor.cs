/*
 * The members SincBritevexMotor calls under the names of another generation. Most join a member
 * of SincBritevexDatos (or of NominaBritevexDatos, ExpedienteDesdeBritevex, Bitacora) that does the
 * same job; the rest are written over the tables this class already uses. The statements for the
 * centre and shift assignment are in SincBritevexSql, whose text is not in the source.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using Dapper;
using EnlaceComercialPro.Modulos.Personal.Datos;
using EnlaceComercialPro.Modulos.Personal.Modelos;
using EnlaceComercialPro.Modulos.Personal.Servicios;
using Microsoft.Data.SqlClient;

namespace SynoBex.Modulos.Personal.Datos;

public static partial class SincBritevexDatos
{
    /// <summary>Valores de [estado] en la bitácora, como los cuenta ConteoPorEstadoAsync (en mayúsculas).</summary>
    public static class EstadoEvento
    {
        /// <summary>
        /// The bitácora's states are stored and compared as these upper-case literals.
        /// ConteoPorEstadoAsync groups on UPPER([estado]), so its counts come back under these
        /// keys. CerrarDecisionesAbiertasAsync writes "CERRADO", which has no constant here.
        /// </summary>
        public const string Pendiente = "PENDIENTE";
        public const string Confirmado = "CONFIRMADO";
        public const string Sincronizado = "SINCRONIZADO";
        public const string Descartado = "DESCARTADO";
        public const string Fallido = "FALLIDO";
    }

    /// <summary>
    /// Most members from here on hand their arguments, in the same order, to a member that does the
    /// same job, so the sync engine can call them by the names it uses. A change to a parameter
    /// list here must match that target's signature.
    /// </summary>
    public static Task<bool> TablasListasAsync(IDbConnection db) => ListasAsync(db);

    public static Task<bool> EsBaseNominaAsync(IDbConnection db) => NominaBritevexDatos.EsNominaAsync(db);

    public static Task<ConfigSincBritevex> ObtenerConfigAsync(IDbConnection db, IDbTransaction? tx = null) => ConfigAsync(db, tx);

    public static string T(string? s, int max) => ExpedienteDesdeBritevex.T(s, max);

    public static bool EsActivo(string? estado) => ExpedienteDesdeBritevex.ActivoCpq(estado);

    /// <summary>sp_getapplock sobre la transacción: un valor negativo es que no se obtuvo.</summary>
    public static Task<int> TryTomarCandadoAsync(IDbConnection db, IDbTransaction tx, string recurso, int esperaMs)
        => EnlaceComercialPro.Modulos.Plataforma.Datos.CandadosDatos.TomarAsync(db, tx, recurso, esperaMs);

    /// <summary>
    /// Returns the target's dictionary unchanged.
    /// </summary>
    public static Task<Dictionary<string, FotoEmpleadoCpq>> FotosAsync(IDbConnection db, IDbTransaction tx) => FotoAsync(db, tx);

    /// <summary>Reescribe la foto de los códigos dados: borra la fila de cada uno y la vuelve a insertar.</summary>
    public static async Task<int> GuardarFotosAsync(IDbConnection db, IDbTransaction tx, IEnumerable<FotoEmpleadoCpq> filas)
    {
        // The rows are copied to a list first, so the input is enumerated once and the count below
        // matches the rows that were deleted.
        var lista = filas.ToList();
        // Every code is deleted before any insert, so each code ends with only the newly written
        // row. With codes A and B, this makes two deletes followed by one GuardarFotoAsync call
        // that carries both rows.
        foreach (var f in lista)
            await BorrarFotoCodigoAsync(db, tx, f.Codigo);
        // An empty input returns 0 without calling GuardarFotoAsync. Otherwise the result is
        // whatever GuardarFotoAsync reports, and the deletions are not counted in it.
        return lista.Count == 0 ? 0 : await GuardarFotoAsync(db, tx, lista);
    }

    public static Task<int> BorrarFotoAsync(IDbConnection db, IDbTransaction tx, string codigo) => BorrarFotoCodigoAsync(db, tx, codigo);

    /// <summary>
    /// The twelve-argument EventoAsync it calls is a different overload from the three-argument
    /// EventoAsync declared just below. The compiler picks between them by their parameters.
    /// </summary>
    public static Task<int> RegistrarEventoAsync(IDbConnection db, IDbTransaction tx, string tipo, string? subtipo, string? codigo,
                                                 int? expedienteId, string nombre, string detalle, string? antes, string? despues,
                                                 string estado, string? clave)
        => EventoAsync(db, tx, tipo, subtipo, codigo, expedienteId, nombre, detalle, antes, despues, estado, clave);

    /// <summary>
    /// Returns null when PendienteAsync finds no row for the id.
    /// </summary>
    public static Task<EventoFila?> EventoAsync(IDbConnection db, IDbTransaction tx, int id) => PendienteAsync(db, tx, id);

    public static Task<int> MarcarEventoAsync(IDbConnection db, IDbTransaction tx, int id, string resolucion, string usuario)
        => ResolverAsync(db, tx, id, resolucion, usuario);

    public static Task<int> MarcarCorridaAsync(IDbConnection db, IDbTransaction tx, string? error) => MarcarRevisionAsync(db, tx, error);

    public static Task<int> QuitarPausaAsync(IDbConnection db, IDbTransaction tx, string usuario) => ReanudarAsync(db, tx, usuario);

    public static Task<int> PurgarEventosAsync(IDbConnection db, IDbTransaction tx) => PurgarAsync(db, tx);

    /// <summary>
    /// Unlike its neighbours, this takes a SqlConnection and an optional transaction, and passes
    /// both straight to Bitacora.RegistrarAsync.
    /// </summary>
    public static Task RegistrarBitacoraAsync(SqlConnection db, string usuario, string accion, string detalle, string? ip, IDbTransaction? tx)
        => Bitacora.RegistrarAsync(db, usuario, accion, detalle, ip, tx);

    public static Task<HashSet<string>> DecisionesAbiertasAsync(IDbConnection db, IDbTransaction tx) => CodigosPendientesAsync(db, tx);

    public static Task<HashSet<string>> DecisionesCerradasAsync(IDbConnection db, IDbTransaction tx) => ClavesCerradasAsync(db, tx);

    public static Task<IEnumerable<ExpedienteSinc>> ExpedientesSincAsync(IDbConnection db, IDbTransaction tx) => ExpedientesAsync(db, tx);

    public static Task<int> CrearExpedienteAsync(IDbConnection db, IDbTransaction tx, object fila) => InsertarAsync(db, tx, fila);

    /// <summary>
    /// LigarAsync and LigarCodigoAsync both call CambiarCodigoAsync with identical arguments, so
    /// they behave the same.
    /// </summary>
    public static Task<int> LigarAsync(IDbConnection db, IDbTransaction tx, int id, string codigo, string usuario)
        => CambiarCodigoAsync(db, tx, id, codigo, usuario);

    public static Task<int> LigarCodigoAsync(IDbConnection db, IDbTransaction tx, int id, string codigo, string usuario)
        => CambiarCodigoAsync(db, tx, id, codigo, usuario);

    public static Task<int> DesligarAsync(IDbConnection db, IDbTransaction tx, int id, string usuario) => DesligarCodigoAsync(db, tx, id, usuario);

    public static Task<int> RetirarAsync(IDbConnection db, IDbTransaction tx, int id, DateTime fecha, string usuario)
        => BajaAsync(db, tx, id, fecha, usuario);

    /// <summary>
    /// A null ingreso is passed through to ReactivarAsync as is.
    /// </summary>
    public static Task<int> DevolverAsync(IDbConnection db, IDbTransaction tx, int id, DateTime? ingreso, string usuario)
        => ReactivarAsync(db, tx, id, ingreso, usuario);

    /// <summary>
    /// The curp comes before the id here, as OtroConCurpAsync expects. A null result is the
    /// target's answer, passed through unchanged.
    /// </summary>
    public static Task<int?> ExpedienteConCurpAsync(IDbConnection db, IDbTransaction tx, string curp, int id)
        => OtroConCurpAsync(db, tx, curp, id);

    public static Task<int> AplicarCambioAsync(IDbConnection db, IDbTransaction tx, int id, string campo, object? valor, string usuario)
        => ActualizarCampoAsync(db, tx, id, campo, valor, usuario);

    public static Task<int> CentroPorDeptoAsync(IDbConnection db, IDbTransaction tx, string departamento)
        => CentroDeCompanerosAsync(db, tx, departamento);

    /// <summary>Cierra sin resolución de un admin (resuelto_por queda NULL) las decisiones pendientes.</summary>
    public static Task<int> CerrarDecisionesAbiertasAsync(IDbConnection db, IDbTransaction tx)
        => db.ExecuteAsync(@"UPDATE [dbo].[sinc_britevex_evento]
            SET [estado] = @cerrado, [resolucion] = @r, [fecha_resolvio] = SYSUTCDATETIME()
            WHERE [estado] = @pendiente AND [tipo] = @tipo",
            new { cerrado = "CERRADO", r = "Cerrada al reactivar la corrida automática.", pendiente = EstadoEvento.Pendiente, tipo = "decision" }, tx);

    /// <summary>
    /// The window is measured in UTC from the current instant. With dias = 7, rows whose [fecha]
    /// falls within the last seven days are counted, and dias = 0 keeps only rows dated at or after
    /// now. Dapper maps each result row to the tuple by position: the upper-cased state first, then
    /// its count.
    /// </summary>
    public static async Task<IEnumerable<(string, int)>> ConteoPorEstadoAsync(IDbConnection db, int dias)
        => await db.QueryAsync<(string, int)>(
            "SELECT UPPER([estado]), COUNT(*) FROM [dbo].[sinc_britevex_evento] " +
            "WHERE [fecha] >= DATEADD(DAY, -@dias, SYSUTCDATETIME()) GROUP BY UPPER([estado])", new { dias });

    /// <summary>Todos los eventos pendientes, sin ventana de días ni tope.</summary>
    public static Task<IEnumerable<EventoFila>> EventosAsync(IDbConnection db)
        => db.QueryAsync<EventoFila>(
            "SELECT * FROM [dbo].[sinc_britevex_evento] WHERE [estado] = @pendiente ORDER BY [fecha] DESC, [id] DESC",
            new { pendiente = EstadoEvento.Pendiente });

    // Centros de costo y turnos: sus sentencias no están en la fuente (SincBritevexSql).

    public static async Task<bool> UsaCentrosAsync(IDbConnection db, IDbTransaction tx)
        => await db.ExecuteScalarAsync<int>(SincBritevexSql.UsaCentros, transaction: tx) > 0;

    /// <summary>
    /// The tuple is filled by column position, so the statement must return an int column followed
    /// by a string column.
    /// </summary>
    public static Task<IEnumerable<(int, string)>> CentrosAsync(IDbConnection db, IDbTransaction tx)
        => db.QueryAsync<(int, string)>(SincBritevexSql.Centros, transaction: tx);

    /// <summary>
    /// The scalar is read as an int, and any value above zero counts as true.
    /// </summary>
    public static async Task<bool> RegistraHistorialCentroAsync(IDbConnection db, IDbTransaction tx)
        => await db.ExecuteScalarAsync<int>(SincBritevexSql.RegistraHistorialCentro, transaction: tx) > 0;

    /// <summary>
    /// Dapper binds the anonymous object's property names (id, centro, usuario, desde, historial)
    /// to the statement's @ parameters. Renaming one of these properties breaks that binding.
    /// </summary>
    public static Task<int> AsignarCentroAsync(IDbConnection db, IDbTransaction tx, int id, int centro, string usuario, DateTime desde, bool historial)
        => db.ExecuteAsync(SincBritevexSql.AsignarCentro, new { id, centro, usuario, desde, historial }, tx);

    /// <summary>
    /// Uses the same positive-means-true reading as UsaCentrosAsync.
    /// </summary>
    public static async Task<bool> UsaTurnosAsync(IDbConnection db, IDbTransaction tx)
        => await db.ExecuteScalarAsync<int>(SincBritevexSql.UsaTurnos, transaction: tx) > 0;

    /// <summary>
    /// Returns the scalar as an int. The caller interprets the value.
    /// </summary>
    public static Task<int> TurnoAsync(IDbConnection db, IDbTransaction tx, int centro, string turno)
        => db.ExecuteScalarAsync<int>(SincBritevexSql.Turno, new { centro, turno }, tx);

    /// <summary>
    /// The raw int is returned rather than a bool, so the caller decides which values allow the
    /// assignment.
    /// </summary>
    public static Task<int> PuedeAsignarTurnoAsync(IDbConnection db, IDbTransaction tx, int id, int turno)
        => db.ExecuteScalarAsync<int>(SincBritevexSql.PuedeAsignarTurno, new { id, turno }, tx);

    /// <summary>
    /// Binds id, turno, desde and usuario by name, the same way AsignarCentroAsync does, and
    /// returns the affected-row count.
    /// </summary>
    public static Task<int> AsignarTurnoAsync(IDbConnection db, IDbTransaction tx, int id, int turno, DateTime desde, string usuario)
        => db.ExecuteAsync(SincBritevexSql.AsignarTurno, new { id, turno, desde, usuario }, tx);
}
