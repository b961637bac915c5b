/*
 * Classes the SUA-package pieces of the IMSS movements controller (MovimientosImssController.PaqueteSua.cs,
 * MovimientosImssController.ArchivosSua.cs, MovimientosImssController.Pendientes.cs) call, written from those callers and joined to the work already built: the SUA read
 * and the SUA/IDSE cross-check of MovimientosImssService, the movements table of
 * MovimientosImssDatos and the HR log (Bitacora). Also the "today" in Mexico City the package readme
 * is dated with (ZonasHorarias).
 */
using Dapper;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Personal.Servicios;

/// <summary>Cruce del SUA con los movimientos presentados ante el IMSS.</summary>
public static class CruceSuaServicio
{
    /// <summary>Movimientos presentados (Enviado) y rechazados (Error) de la bandeja de movimientos IMSS.</summary>
    public static async Task<(int Presentados, int Rechazados)> ContarPresentadosAsync(string connectionString)
    {
        await using var db = new SqlConnection(connectionString);
        var r = await db.QueryFirstAsync<(int, int)>(@"SELECT
                 COUNT(CASE WHEN Estatus = @enviado THEN 1 END),
                 COUNT(CASE WHEN Estatus = @error THEN 1 END)
               FROM MovimientosImss", new { enviado = "Enviado", error = "Error" });
        return r;
    }

    /// <summary>Lee el .sua (recargándolo), lo cruza con lo presentado y guarda el resultado.</summary>
    public static Task<(bool Ok, string? Error, CruceSuaResultado? Cruce, SuaDatos? Sua)> CruzarAsync(
        string connectionString, ILogger log, string usuario, CancellationToken ct = default) =>
        MovimientosImssService.CruzarSuaYGuardarAsync(connectionString, log, usuario, ct);
}

/// <summary>El único patrón (registro patronal configurado) cuyo .sua se lee para armar el paquete.</summary>
public static class EmisoraSuaValidator
{
    public static Task<(bool Ok, string? Error, SuaDatos? Configuracion)> ObtenerExactamenteUnoAsync(
        string connectionString, ILogger log, bool forzar, CancellationToken ct = default) =>
        MovimientosImssService.LeerSuaAsync(connectionString, log, forzar, ct);
}

/// <summary>Vista previa del renglón de un movimiento dentro del archivo que se le generó.</summary>
public static class GeneraSuaDeBajas2025
{
    /// <summary>
    /// Busca en el texto del archivo guardado los renglones del movimiento (<paramref name="lineaModal"/>:
    /// su NSS). Ok cuando lo encuentra; Detalle trae el número y el texto de cada renglón.
    /// </summary>
    public static Task<(bool Ok, int Renglones, string? Mensaje, string? Linea, string? Detalle, bool SoloVista)> GenerarPorLineaModalAsync(
        string connectionString, ILogger log, string lineaModal, string archivo, CancellationToken ct, bool soloVista)
    {
        ct.ThrowIfCancellationRequested();
        var renglones = archivo.Replace("\r\n", "\n").Split('\n');
        var hallados = renglones.Select((texto, i) => (Numero: i + 1, Texto: texto))
            .Where(r => r.Texto.Contains(lineaModal, StringComparison.Ordinal)).ToList();
        if (hallados.Count == 0)
        {
            log.LogInformation("[SUA] el movimiento {Clave} no aparece en su archivo", lineaModal);
            return Task.FromResult((false, 0, (string?)"El movimiento no aparece en el archivo generado.", (string?)lineaModal, (string?)null, soloVista));
        }
        var detalle = string.Join("\n", hallados.Select(r => $"Renglón {r.Numero}: {r.Texto}"));
        return Task.FromResult((true, hallados.Count, (string?)null, (string?)hallados[0].Texto, (string?)detalle, soloVista));
    }
}

/// <summary>Bitácora de acciones de Capital Humano (la tabla Bitacora de la empresa).</summary>
public static class BitacoraAvanzadaService
{
    public static Task RegistrarAsync(SqlConnection db, string usuario, string accion, string detalle, string? ip = null) =>
        Bitacora.RegistrarAsync(db, usuario, accion, detalle, ip, null);
}

/// <summary>Auditoría de acciones administrativas de Capital Humano (la tabla Bitacora de la empresa).</summary>
public static class AuditoriaAdmin
{
    public static Task RegistrarAsync(SqlConnection db, string usuario, string accion, string detalle, string? ip, System.Data.IDbTransaction? tx) =>
        Bitacora.RegistrarAsync(db, usuario, accion, detalle, ip, tx);
}

/// <summary>Diagnósticos de empleados contra el .sua leído.</summary>
public static class EmpleadosPro
{
    /// <summary>True si el NSS está entre los asegurados del .sua.</summary>
    public static bool DiagnosticoIncluidoEnArchivo(SuaDatos sua, string? nss) =>
        !string.IsNullOrWhiteSpace(nss) && sua.Asegurados.Any(a => a.Nss == nss.Trim());
}

/// <summary>Fecha de hoy en la Ciudad de México.</summary>
public static class Fechas
{
    public static DateTime MexicoCityHoy() => ZonasHorarias.Ahora("Central Standard Time (Mexico)").Date;
}

/// <summary>La lectura del .sua con la cadena de conexión de la empresa como receptor.</summary>
public static class SuaLecturaExtensiones
{
    public static Task<(bool Ok, string? Error, SuaDatos? Datos)> LeerSuaAsync(
        this string connectionString, ILogger log, bool forzar = false, CancellationToken ct = default) =>
        MovimientosImssService.LeerSuaAsync(connectionString, log, forzar, ct);
}

public static partial class MovimientosImssService
{
    /// <summary>Quita el archivo generado a un movimiento aún no enviado; 0 si ya no tenía o ya se envió.</summary>
    public static Task<int> DesvincularAsync(SqlConnection db, int id) =>
        db.ExecuteAsync(@"UPDATE MovimientosImss SET ArchivoId = NULL
               WHERE Id = @id AND ArchivoId IS NOT NULL AND Estatus <> @enviado", new { id, enviado = "Enviado" });

    /// <summary>El archivo generado de un movimiento (ruta) y la clave con la que se busca su renglón (el NSS).</summary>
    public static async Task<(string? LineaModal, string? RutaGuardada)> ObtenerPaqueteSuaAsync(SqlConnection db, int id) =>
        await db.QueryFirstOrDefaultAsync<(string?, string?)>(@"SELECT m.Nss, a.Ruta
               FROM MovimientosImss m JOIN ArchivoImss a ON a.Id = m.ArchivoId
              WHERE m.Id = @id", new { id });
}
