/*
 * Two single-row updates on attendance tables: one links an approved absence note to an attendance
 * card, the other marks an attendance closing as sent. Each returns the affected row count, so 0
 * means no row matched the Id.
 */
using System.Data;
using Dapper;

namespace EnlaceComercialPro.Modulos.Nomina.Datos;

/// <summary>
/// Escrituras de asistencia: ligar/crear una tarjeta desde un justificante aprobado.
/// </summary>
public static class AsistenciaEscrituraDatos
{
    /// <summary>
    /// Writes the card id, the payroll database name and the creation flag to the note's row
    /// together.
    /// </summary>
    public static Task<int> LigarTarjetaAsync(IDbConnection ecp, int idJustificante, int idTarjeta,
        string nominaDb, bool creada) =>
        ecp.ExecuteAsync(@"UPDATE EnlaceComercial.dbo.Asistencias
SET IdTarjetaAsistencia=@tarjeta, BaseTarjeta=@ndb, TarjetaCreada=@creada
WHERE Id=@just;",
            new { tarjeta = idTarjeta, ndb = nominaDb, creada, just = idJustificante });

    /// <summary>
    /// The closing timestamp comes from the server clock through SYSDATETIME, not from the caller.
    /// </summary>
    public static Task<int> MarcarEnviadoAsync(IDbConnection ecp, int idCierre, string usuario,
        int idPeriodo, string resumen) =>
        ecp.ExecuteAsync(@"UPDATE EnlaceComercial.dbo.AsistenciaCierres
SET Estatus='Enviado', CerradoPor=@u, CerradoFecha=SYSDATETIME(),
    IdPeriodoVinculado=@p, ResumenEnvio=@r
WHERE Id=@id;",
            new { u = usuario, p = idPeriodo, r = resumen, id = idCierre });
}
