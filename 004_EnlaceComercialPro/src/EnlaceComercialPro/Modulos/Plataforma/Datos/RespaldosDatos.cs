/*
 * Raw data access for the backup module, where each method runs one SQL text read by number from
 * TextosCifrados. Every method uses a connection that the caller supplies and keeps. Most calls
 * let Dapper open and close that connection. BaseActualAsync and GuardarPoliticaAsync open it
 * themselves when it is closed and then leave it open. GuardarPoliticaAsync writes every key/value
 * pair and a log entry inside one transaction, so either all of those rows are stored or none are.
 */
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Dapper;
using Microsoft.Data.SqlClient;
using EnlaceComercialPro.Modulos.Plataforma.Modelos;

namespace EnlaceComercialPro.Modulos.Plataforma.Datos;

/// <summary>
/// Consultas crudas de respaldos. Sin lógica de negocio: arma y lee datos.
/// </summary>
public static class RespaldosDatos
{
    /// <summary>Configuración de la política de respaldo.</summary>
    public static Task<IEnumerable<ClaveValor>> PoliticaAsync(SqlConnection db) =>
        db.QueryAsync<ClaveValor>(TextosCifrados.Leer(18523));

    /// <summary>Base de datos de la sesión.</summary>
    public static async Task<string> BaseActualAsync(SqlConnection db)
    {
        // Only a closed connection is opened here, and one the caller already opened is used as it
        // is.
        if (db.State is System.Data.ConnectionState.Closed)
        {
            await db.OpenAsync();
        }
        // When the query gives no row or a null value, the text from TextosCifrados.Leer(10319) is
        // returned instead.
        return await db.QueryFirstOrDefaultAsync<string>(TextosCifrados.Leer(10318)) ?? TextosCifrados.Leer(10319);
    }

    /// <summary>Bitácora de respaldos.</summary>
    public static Task<IEnumerable<object>> HistorialAsync(SqlConnection db) =>
        db.QueryAsync<object>(TextosCifrados.Leer(18524));

    /// <summary>Configuración guardada del tablero.</summary>
    public static Task<IEnumerable<ClaveValor>> ConfigTableroAsync(SqlConnection db) =>
        db.QueryAsync<ClaveValor>(TextosCifrados.Leer(18525));

    /// <summary>¿Ya hay historial cargado?</summary>
    public static async Task<bool> HistorialMigradoAsync(SqlConnection db) =>
        await db.ExecuteScalarAsync<int>(TextosCifrados.Leer(18534)) == 1;

    /// <summary>Totales agregados del historial.</summary>
    public static Task<object> ResumenAsync(SqlConnection db) =>
        db.QueryFirstAsync<object>(TextosCifrados.Leer(18526));

    /// <summary>Lo más reciente de la bitácora para el panel de la vista.</summary>
    public static Task<IEnumerable<object>> RecientesAsync(SqlConnection db) =>
        db.QueryAsync<object>(TextosCifrados.Leer(18527));

    /// <summary>Ruta donde se guardan los respaldos.</summary>
    public static Task<string> RutaAsync(SqlConnection db) =>
        db.QueryFirstOrDefaultAsync<string>(TextosCifrados.Leer(18528));

    /// <summary>Bases que hay en el servidor.</summary>
    public static async Task<List<string>> BasesDelServidorAsync(SqlConnection db)
    {
        // Dapper opens and closes the connection for this call if it arrives closed.
        var bases = await db.QueryAsync<string>(TextosCifrados.Leer(18531));
        // The names are put into a List so that callers can count them and index them.
        return bases.ToList();
    }

    /// <summary>Guarda la configuración y deja constancia en la bitácora.</summary>
    public static async Task GuardarPoliticaAsync(SqlConnection db, IEnumerable<(string clave, string valor)> valores, string? usuario, string detalle)
    {
        // A transaction needs an open connection, so a closed one is opened here and stays open
        // for the caller afterwards.
        if (db.State is System.Data.ConnectionState.Closed)
        {
            await db.OpenAsync();
        }
        // Every command below must pass txn, because SqlClient rejects commands without it while a
        // transaction is pending on the connection.
        using var txn = db.BeginTransaction();
        foreach (var (clave, valor) in valores)
        {
            // One statement runs per pair, so an empty sequence stores no settings but still
            // writes the log entry.
            await db.ExecuteAsync(TextosCifrados.Leer(18532), new { Clave = clave, Valor = valor }, txn);
        }
        // The log entry is part of the same transaction, so a failure here also discards the
        // settings already written.
        await db.ExecuteAsync(TextosCifrados.Leer(18533), new { u = usuario, d = detalle }, txn);
        // If an exception stops the method before this line, disposing txn rolls everything back.
        txn.Commit();
    }

    /// <summary>Lee un valor de configuración (null si no existe la clave).</summary>
    public static Task<string?> LeerAsync(SqlConnection db, string clave) =>
        db.QueryFirstOrDefaultAsync<string?>(TextosCifrados.Leer(18529), new { c = clave });

    /// <summary>Guarda un valor de configuración por clave.</summary>
    public static Task GuardarAsync(SqlConnection db, string clave, string valor) =>
        db.ExecuteAsync(TextosCifrados.Leer(18530), new { c = clave, v = valor });
}
