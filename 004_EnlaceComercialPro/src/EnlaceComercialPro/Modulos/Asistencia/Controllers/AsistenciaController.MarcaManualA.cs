/*
 * Members of the attendance controller that the manual punch (CapturaManual, "manual") and the day filling
 * (Completar, "admin/completar") call and that stand in none of its parts, written from their callers over
 * the module's own data classes: the employee and centre of a file, the centre's current time, the
 * notice of a termination (the record check of SynoBex CambioTurnoMasivo, ValidarExpedienteAsync), the motive that
 * carries it, the closed-week refusal, the insert, the app employee's cap of pending requests and
 * whether a punch already stands.
 */
using System.Data;
using Dapper;
using EnlaceComercialPro.Modulos.Asistencia.Datos;
using EnlaceComercialPro.Modulos.Asistencia.Servicios;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using SynoBex.Modulos.Asistencia.Datos;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers;

public partial class AsistenciaController
{
    /// <summary>Id y centro del expediente; Id 0 si no existe.</summary>
    private static Task<(int Id, int? CentroId)> ExpedienteAsync(IDbConnection db, int expedienteId)
        => PersonalDatos.IdYCentroAsync(db, expedienteId);

    /// <summary>Hora actual en el huso del centro (si no, el de la empresa).</summary>
    private static async Task<DateTime> AhoraAsync(IDbConnection db, int? centroId)
        => (await RelojAsistencia.MapaAsync(db)).Ahora(centroId);

    /// <summary>Aviso de que el empleado no está vigente ese día (baja, ingreso posterior); null si lo está.</summary>
    private Task<string?> AvisoBajaAsync(SqlConnection db, int expedienteId, DateTime fecha, IDbTransaction? tx)
        => ValidarExpedienteAsync(db, expedienteId, fecha, tx);

    /// <summary>El motivo con el aviso de baja confirmado, dentro del largo de un motivo (500).</summary>
    private static string MotivoConBaja(string motivo, string aviso)
        => Limpio($"{motivo} (sobre baja: {aviso})", 500) ?? motivo;

    private static Task InsertarManualAsync(IDbConnection db, int expedienteId, DateTime cuando, string tipo, int? centroId,
        string? estado, string? motivo, string usuario, IDbTransaction? tx)
        => ChecadasDatos.InsertarManualAsync(db, expedienteId, cuando, tipo, centroId, estado, motivo, usuario, tx);

    /// <summary>Rechazo (429) si el empleado de la App ya tiene el máximo de solicitudes pendientes; null si no.</summary>
    private async Task<IActionResult?> TopePendientesAsync()
    {
        using var db = Db();
        await db.OpenAsync();
        if (!await JustificantesDatos.TablasAsync(db)) return null;
        var pendientes = await db.ExecuteScalarAsync<int>(
            "SELECT COUNT(1) FROM AS_Justificantes WHERE ExpedienteID=@exp AND Activo=1 AND Estado IN @estados",
            new { exp = _empleadoApp, estados = EstadosPendientes });
        return pendientes >= MaxPendientesApp
            ? StatusCode(429, new { ok = false, mensaje = $"Ya tienes {MaxPendientesApp} solicitudes pendientes." })
            : null;
    }

    /// <summary>Si ya hay una checada de ese tipo en ese minuto.</summary>
    private static async Task<bool> ExisteMarcaAsync(IDbConnection db, int expedienteId, DateTime fechaHora, string tipo)
    {
        var t = new DateTime(fechaHora.Year, fechaHora.Month, fechaHora.Day, fechaHora.Hour, fechaHora.Minute, 0);
        return (await ChecadasDatos.TiposEnRangoAsync(db, expedienteId, t, t.AddMinutes(1), null!)).Contains(tipo);
    }
}
