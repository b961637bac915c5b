/*
 * Static Dapper wrappers for work centres and for assigning employees to them, each running one
 * statement from CentrosSql or written inline. Methods that take an IDbTransaction run on it, so
 * existence checks, centre creation, assignment, history and period writes can commit or roll back
 * together. The connection passed must be the one that owns that transaction.
 */
using System.Data;
using Dapper;

namespace EnlaceComercialPro.Modulos.Personal.Datos;

public static class CentrosDatos
{
    /// <summary>
    /// to_regclass yields null for an unknown table, so the query is true only when the name
    /// resolves. A null or any scalar other than 1 returns false.
    /// </summary>
    public static async Task<bool> TablaAsync(IDbConnection db)
    {
        var e = await db.ExecuteScalarAsync<int?>("SELECT to_regclass('public.per_cli_centro_trabajo') IS NOT NULL");

        return e == 1;
    }

    /// <summary>
    /// activo is sorted descending, so inactive centres come after active ones, and each group is
    /// ordered by name.
    /// </summary>
    public static Task<IEnumerable<object>> ListaAsync(IDbConnection db)
    => db.QueryAsync<object>("SELECT * FROM per_cli_centro_trabajo ORDER BY activo DESC, nombre");

    /// <summary>
    /// Each subquery takes one open assignment (hasta IS NULL). The first is the one with the
    /// head-office flag, and the second has SINERGIA anywhere in its name or zone, matched
    /// case-insensitively. Either value is null when nothing matches.
    /// </summary>
    public static Task<(int? Matriz, int? Sinergia)> SinCentroAsync(IDbConnection db)
    => db.QueryFirstAsync<(int?, int?)>("SELECT (SELECT centro_id FROM per_cli_centros_personal WHERE es_matriz = 1 AND hasta IS NULL LIMIT 1), (SELECT centro_id FROM per_cli_centros_personal WHERE (UPPER(nombre) LIKE '%SINERGIA%' OR UPPER(zona) LIKE '%SINERGIA%') AND hasta IS NULL LIMIT 1)");

    public static Task<IEnumerable<object>> PersonalAsync(IDbConnection db, int id, string estatus)
    => db.QueryAsync<object>(CentrosSql.Personal, new { id, estatus });

    public static Task<IEnumerable<object>> PersonalEnFechaAsync(IDbConnection db, int id, DateTime dia)
    => db.QueryAsync<object>(CentrosSql.PersonalEnFecha, new { id, dia });

    public static Task<IEnumerable<object>> TodosAsync(IDbConnection db)
    => db.QueryAsync<object>("SELECT centro_trabajo_id, nombre, zona, direccion, codigo_postal, pais, telefono, registro_patronal, registro_patronal_serie, registro_patronal_verificador, maestro, notas, activo FROM per_cli_centro_trabajo ORDER BY es_matriz DESC, nombre");

    /// <summary>
    /// True when the count query returns more than zero; id is passed as given, even when it is
    /// null.
    /// </summary>
    public static async Task<bool> NombreOcupadoAsync(IDbConnection db, string nombre, int? id)
    => await db.ExecuteScalarAsync<int>(CentrosSql.NombreOcupado, new { nombre, id }) > 0;

    public static Task<int> ActualizarAsync(IDbConnection db, object p)
    => db.ExecuteAsync(CentrosSql.Actualizar, p);

    /// <summary>
    /// Returns the scalar that the insert statement yields, not an affected-row count as
    /// ActualizarAsync does.
    /// </summary>
    public static Task<int> InsertarAsync(IDbConnection db, object p)
    => db.ExecuteScalarAsync<int>(CentrosSql.Insertar, p);

    public static Task<int> ContarPersonalAsync(IDbConnection db, int id)
        => db.ExecuteScalarAsync<int>(CentrosSql.ContarPersonal, new { id });

    public static Task<int> ZonaAsync(IDbConnection db, int id, string zona, string usuario)
        => db.ExecuteAsync(CentrosSql.Zona, new { id, zona, u = usuario });

    public static Task<int> EliminarAsync(IDbConnection db, int id)
        => db.ExecuteAsync(CentrosSql.Eliminar, new { id });

    /// <summary>
    /// Binds the centre as c, while ExisteActivoAsync binds it as centro; each name must match its
    /// own statement's placeholder. A null tx runs the check outside any transaction.
    /// </summary>
    public static async Task<bool> ExisteAsync(IDbConnection db, int centro, IDbTransaction? tx = null)
        => await db.ExecuteScalarAsync<int>(CentrosSql.Existe, new { c = centro }, tx) > 0;

    public static async Task<bool> ExisteActivoAsync(IDbConnection db, IDbTransaction tx, int centro)
        => await db.ExecuteScalarAsync<int>(CentrosSql.ExisteActivo, new { centro }, tx) > 0;

    public static Task<IEnumerable<object>> HistorialAsync(IDbConnection db, int expedienteId)
        => db.QueryAsync<object>(CentrosSql.Historial, new { expedienteId });

    /// <summary>
    /// anterior and nuevo are both nullable and are sent as ant and centro, with fechaEfectiva sent
    /// as fecha.
    /// </summary>
    public static Task<int> CambiarCentroAsync(IDbConnection db, IDbTransaction tx, int id, int? anterior, int? nuevo, string usuario, string? motivo, DateTime? fechaEfectiva)
        => db.ExecuteAsync(CentrosSql.CambiarCentro, new { id, ant = anterior, centro = nuevo, u = usuario, motivo, fecha = fechaEfectiva }, tx);

    public static Task<IEnumerable<object>> ActivosAsync(IDbConnection db)
        => db.QueryAsync<object>(CentrosSql.Activos);

    /// <summary>
    /// Dapper fills the tuple by column position, so the statement must return the id first and
    /// then the name.
    /// </summary>
    public static Task<IEnumerable<(int id, string nombre)>> ActivosNombreAsync(IDbConnection db, IDbTransaction? tx = null)
        => db.QueryAsync<(int, string)>(CentrosSql.ActivosNombre, transaction: tx);

    public static Task<string?> NombreActivoAsync(IDbConnection db, IDbTransaction tx, int centro)
        => db.ExecuteScalarAsync<string?>(CentrosSql.NombreActivo, new { c = centro }, tx);

    public static Task<string?> NombreAsync(IDbConnection db, int centro)
        => db.ExecuteScalarAsync<string?>(CentrosSql.Nombre, new { centro });

    public static Task<int?> MatrizActivaAsync(IDbConnection db, IDbTransaction tx)
        => db.ExecuteScalarAsync<int?>(CentrosSql.MatrizActiva, transaction: tx);

    public static Task<int> ContarMatrizAsync(IDbConnection db, IDbTransaction tx)
        => db.ExecuteScalarAsync<int>(CentrosSql.ContarMatriz, transaction: tx);

    public static Task<int> CrearAsync(IDbConnection db, IDbTransaction tx, string nombre, string? registroPatronal, string? notas, string usuario)
        => db.ExecuteScalarAsync<int>(CentrosSql.Crear, new { n = nombre, rp = registroPatronal, notas, u = usuario }, tx);

    /// <summary>
    /// Probes the history schema and returns true only when the scalar is 1. The result fits the
    /// conFechaEfectiva flag of AsignarAltaAsync and InsertarHistorialAsync, which switch between
    /// the F and S statement variants.
    /// </summary>
    public static async Task<bool> HistorialConFechaEfectivaAsync(IDbConnection db, IDbTransaction tx)
    {
        var r = await db.ExecuteScalarAsync<int?>(CentrosSql.CapacidadHistorial, transaction: tx);

        return r == 1;
    }

    /// <summary>
    /// When conFechaEfectiva is true this runs AsignarAltaF, otherwise AsignarAltaS; both receive
    /// the same parameters id, c, u and f.
    /// </summary>
    public static Task<int> AsignarAltaAsync(IDbConnection db, IDbTransaction tx, int id, int centro, string usuario, DateTime fecha, bool conFechaEfectiva)
        => db.ExecuteAsync(conFechaEfectiva ? CentrosSql.AsignarAltaF : CentrosSql.AsignarAltaS, new { id, c = centro, u = usuario, f = fecha }, tx);

    public static Task<int> InsertarHistorialAsync(IDbConnection db, IDbTransaction tx, int id, int centro, string usuario, string motivo, DateTime fecha, bool conFechaEfectiva)
        => db.ExecuteAsync(conFechaEfectiva ? CentrosSql.HistorialF : CentrosSql.HistorialS, new { id, cid = centro, u = usuario, m = motivo, f = fecha }, tx);

    public static Task<int> ContarPeriodosAsync(IDbConnection db, IDbTransaction tx, int id)
        => db.ExecuteScalarAsync<int>(CentrosSql.ContarPeriodos, new { id }, tx);

    public static Task<int> InsertarPeriodoAutomaticoAsync(IDbConnection db, IDbTransaction tx, int id, int centro, DateTime inicio, DateTime? fin, string motivo, string usuario)
        => db.ExecuteAsync(CentrosSql.InsertarPeriodoAutomatico, new { id, cid = centro, ini = inicio, fin, m = motivo, u = usuario }, tx);
}
