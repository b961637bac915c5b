/*
 * Names the location save and statistics (CartaPorteController.Ubicaciones) call, written from those callers
 * over CartaPorteCatalogosDatos, which holds the same statements.
 */
using System.Data;
using EnlaceComercialPro.Modulos.Tms.Datos;
using EnlaceComercialPro.Modulos.Tms.Modelos;

namespace EnlaceComercialPro.Modulos.Tms.Servicios;

/// <summary>
/// Each member forwards its arguments unchanged to CartaPorteCatalogosDatos or CartaPorteCandados
/// and returns that call's task, so results and errors are those of the data class. The names here
/// are the ones the location actions call.
/// </summary>
public static class MirrorRepositorio
{
    public static Task<(long eid, string? addrId)> VerificarRfcColonoTmsAsync(IDbConnection db, string rfc)
        => CartaPorteCatalogosDatos.EmpresaPorRfcAsync(db, rfc);

    public static Task<CpNombresCpRow?> ResolverNombresCpAsync(IDbConnection db, string cp, string colonia)
        => CartaPorteCatalogosDatos.NombresCpAsync(db, cp, colonia);

    /// <summary>
    /// The lock is taken on the caller's transaction tx, waiting up to esperaMs milliseconds. The
    /// duplicate check and the writes below also take a transaction, so they run under this lock
    /// when given the same tx.
    /// </summary>
    public static Task AdquirirLockAplicacionAsync(IDbConnection db, IDbTransaction tx, string recurso, int esperaMs)
        => CartaPorteCandados.TomarTransaccionAsync(db, tx, recurso, esperaMs);

    /// <summary>
    /// Maps to the duplicate-location query and passes nombre and id through as given.
    /// </summary>
    public static Task<long> GetIdByNombreAsync(IDbConnection db, IDbTransaction tx, string nombre, long id)
        => CartaPorteCatalogosDatos.UbicacionDuplicadaAsync(db, tx, nombre, id);

    public static Task<CpUbicRowDb?> GetDomicilioInfoPorIdAsync(IDbConnection db, IDbTransaction tx, long id)
        => CartaPorteCatalogosDatos.UbicacionParaActualizarAsync(db, tx, id);

    public static Task<bool> ExisteDomicilioDetalleAsync(IDbConnection db, IDbTransaction tx, long addressDetailId, long ubicacionId)
        => CartaPorteCatalogosDatos.DomicilioUsadoAsync(db, tx, addressDetailId, ubicacionId);

    /// <summary>
    /// Forwards the untyped parameter object p to the address insert and returns the id that insert
    /// yields.
    /// </summary>
    public static Task<long> ObtenerOCrearDetalleParaCpUbicAsync(IDbConnection db, IDbTransaction tx, object p)
        => CartaPorteCatalogosDatos.InsertarDomicilioAsync(db, tx, p);

    public static Task ActualizarDetalleParaCpUbicAsync(IDbConnection db, IDbTransaction tx, object p)
        => CartaPorteCatalogosDatos.ActualizarDomicilioAsync(db, tx, p);

    /// <summary>
    /// Updates the location row for id with its name, entity and address detail.
    /// InsertarDomicilioInfoAsync takes the same values without an id and returns the new one.
    /// </summary>
    public static Task ActualizarDomicilioInfoAsync(IDbConnection db, IDbTransaction tx, long id, string nombre, long beId, long addressDetailId)
        => CartaPorteCatalogosDatos.ActualizarUbicacionAsync(db, tx, id, nombre, beId, addressDetailId);

    public static Task<long> InsertarDomicilioInfoAsync(IDbConnection db, IDbTransaction tx, string nombre, long beId, long addressDetailId)
        => CartaPorteCatalogosDatos.InsertarUbicacionAsync(db, tx, nombre, beId, addressDetailId);

    public static Task<List<object>> ListarUbicacionesEstadisticasCartaPorteAsync(IDbConnection db)
        => CartaPorteCatalogosDatos.UbicacionesAsync(db);
}

/// <summary>Vehicle writes of CartaPorteController.Vehiculo over CartaPorteCatalogosDatos.</summary>
public static class CpVehSql
{
    /// <summary>
    /// Uses the same lock helper as the location save, under the vehicle names.
    /// </summary>
    public static Task BloquearAsync(IDbConnection db, IDbTransaction tx, string recurso, int esperaMs)
        => CartaPorteCandados.TomarTransaccionAsync(db, tx, recurso, esperaMs);

    /// <summary>
    /// esRemolque tells the duplicate-plate query which kind of vehicle plate to check.
    /// </summary>
    public static Task<long> TomarSiExisteAsync(IDbConnection db, IDbTransaction tx, bool esRemolque, string placa, long id)
        => CartaPorteCatalogosDatos.PlacaDuplicadaAsync(db, tx, esRemolque, placa, id);

    public static Task<int> ActualizarAsync(IDbConnection db, IDbTransaction tx, bool esRemolque, object p)
        => CartaPorteCatalogosDatos.ActualizarVehiculoAsync(db, tx, esRemolque, p);

    public static Task<long> InsertarAsync(IDbConnection db, IDbTransaction tx, object p)
        => CartaPorteCatalogosDatos.InsertarVehiculoAsync(db, tx, p);
}
