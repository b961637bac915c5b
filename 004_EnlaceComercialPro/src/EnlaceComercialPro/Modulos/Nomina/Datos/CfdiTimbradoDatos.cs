/*
 * Keeps the CFDI stamping history in Nomina.CfdiTimbrado and serializes work per resource name
 * with SQL Server application locks. The session owns each lock, so taking and releasing it must
 * run on the same open connection, with the counts and inserts done in between.
 */
using Dapper;
using System.Data;

namespace EnlaceComercialPro.Modulos.Nomina.Datos;

/// <summary>
/// Registro propio (<c>Nomina.CfdiTimbrado</c>) de los CFDI emitidos o
/// cancelados: el historial de intentos, aciertos y errores.
/// </summary>
public static class CfdiTimbradoDatos
{
    /// <summary>
    /// LockTimeout -1 waits without limit for the exclusive lock, and the trailing SELECT 1 makes
    /// the scalar always 1. A session-owned lock outlives transactions and lasts until it is
    /// released or the connection closes.
    /// </summary>
    public static Task<int> TomarCandadoSesionAsync(IDbConnection cn, string recurso)
        => cn.ExecuteScalarAsync<int>(
            "EXEC sys.sp_getapplock @Resource=@res, @LockMode='Exclusive', " +
            "     @LockOwner='Session', @LockTimeout=-1; SELECT 1", new { res = recurso });

    /// <summary>
    /// Releasing a lock the session does not hold raises an error, so APPLOCK_MODE is checked first
    /// and nothing runs when no lock is held.
    /// </summary>
    public static Task<int> LiberarCandadoSesionAsync(IDbConnection cn, string recurso)
        => cn.ExecuteAsync(
            "IF APPLOCK_MODE('public', @res, 'Session') <> 'NoLock' " +
            "EXEC sys.sp_releaseapplock @Resource=@res, @LockOwner='Session'",
            new { res = recurso });

    /// <summary>
    /// Only successful payroll stamps count, meaning Estado Timbrado with TipoRecibo Nomina; other
    /// attempts and receipt types are ignored.
    /// </summary>
    public static Task<int> TimbradosDelEmpleadoAsync(IDbConnection db, int idPeriodo,
        int idEmpleado) =>
        db.ExecuteScalarAsync<int>(
            "SELECT COUNT(1) FROM Nomina.CfdiTimbrado " +
            "WHERE IdPeriodo=@p AND IdEmpleado=@e " +
            "  AND Estado=N'Timbrado' AND TipoRecibo=N'Nomina'",
            new { p = idPeriodo, e = idEmpleado });

    public static Task<int> TimbradosDelPeriodoAsync(IDbConnection db, int idPeriodo) =>
        db.ExecuteScalarAsync<int>(
            "SELECT COUNT(1) FROM Nomina.CfdiTimbrado " +
            "WHERE IdPeriodo=@p AND Estado=N'Timbrado' AND TipoRecibo=N'Nomina'",
            new { p = idPeriodo });

    /// <summary>
    /// Guarda un registro del historial. Recibe la fila ya armada como
    /// parámetros anónimos.
    /// </summary>
    public static Task<int> RegistrarAsync(IDbConnection cn, object fila) =>
        cn.ExecuteAsync(
            "INSERT INTO Nomina.CfdiTimbrado (IdCierre, IdPeriodo, IdEmpleado, TipoRecibo, " +
            "Estado, Motivo, Modalidad, UUID, FechaTimbrado, Anio, EstadoCancelacion, " +
            "MensajeCancelacion, IdCanceladoPorUUID, FechaProximaConsulta, Reintentos, " +
            "ComplIedBorrador, ComplIedGuardadoParcial, Intento, NumeroCfdi, Certificado, " +
            "Usuario) VALUES (" +
            "@IdCierre, @IdPeriodo, @IdEmpleado, @TipoRecibo, @Estado, @Motivo, @Modalidad, " +
            "@UUID, @FechaTimbrado, @Anio, @EstadoCancelacion, @MensajeCancelacion, " +
            "@IdCanceladoPorUUID, @FechaProximaConsulta, @Reintentos, @ComplIedBorrador, " +
            "@ComplIedGuardadoParcial, @Intento, @NumeroCfdi, @Certificado, @Usuario);", fila);
}
