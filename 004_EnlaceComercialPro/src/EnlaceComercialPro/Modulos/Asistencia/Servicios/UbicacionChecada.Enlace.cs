/*
 * The reads and writes the registration by link (AsistenciaRegistroController) makes around the
 * geofence decision, written from its calls and joined to the module's own code: the company rules
 * (AsistenciaEnlace.ReglasUbicacionAsync), the worker's sites (EmpleadoLugaresDatos.SitiosAsync),
 * the punches (ChecadasDatos) and the decision itself (Evaluar).
 */
using System.Data;
using EnlaceComercialPro.Modulos.Asistencia.Datos;

namespace EnlaceComercialPro.Modulos.Asistencia.Servicios;

public static partial class UbicacionChecada
{
    public static Task<ReglasEmpresa> ReglasAsync(IDbConnection db) => AsistenciaEnlace.ReglasUbicacionAsync(db);

    public static Task<List<Sitio>> SitiosAsync(IDbConnection db, int expedienteId, int? centroId, string? centro,
        decimal? lat, decimal? lng, int? radioM, bool sinPrecision) =>
        EmpleadoLugaresDatos.SitiosAsync(db, expedienteId, centroId, centro, lat, lng, radioM, sinPrecision);

    /// <summary>Regla de validación de ubicación del expediente (EMPRESA, NO_VALIDAR, BLOQUEAR); null = la de la empresa.</summary>
    public static Task<string?> ChecoEnAsync(IDbConnection db, int expedienteId) =>
        ValidacionUbicacionDatos.DeAsync(db, expedienteId);

    public static Resultado Resolver(double? lat, double? lng, double? precision, IEnumerable<Sitio> sitios,
        DateTime dia, ReglasEmpresa reglas, string? validacion) =>
        Evaluar(lat, lng, precision, sitios, dia, reglas, validacion);

    /// <summary>Eventos del trabajador en la ventana, el más reciente primero: id, hora y tipo.</summary>
    public static Task<List<(long Id, DateTime Cuando, string Tipo)>> EventosHoyAsync(IDbConnection db, int expedienteId,
        DateTime desde, DateTime hasta) => ChecadasDatos.UltimasAsync(db, expedienteId, desde, hasta);

    /// <summary>Dónde checó (sitio) el registro recién creado.</summary>
    public static Task GuardarAsync(IDbConnection db, long checadaId, string? checoEn, int? lugarId) =>
        ChecadasDatos.PonerChecoEnAsync(db, checadaId, checoEn, lugarId);
}
