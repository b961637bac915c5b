/*
 * Passes attendance calls straight through to the data, location, face and mobile services, adding
 * no logic of its own beyond one insert-or-update choice and four equality checks. A phone
 * check-in runs through these helpers in order. First the company rules and the employee's sites
 * are loaded. Then the reported position is evaluated against them and the result is turned into a
 * decision. Finally the check-in is stored and the face outcome is recorded against the id it
 * returns. Callers supply the connection and keep ownership of it, because nothing here opens,
 * closes or disposes it, and no state is held between calls.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Net.Http;
using System.Threading.Tasks;
using EnlaceComercialPro.Models;
using EnlaceComercialPro.Modulos.Asistencia.Datos;
using EnlaceComercialPro.Modulos.Asistencia.Modelos;
using EnlaceComercialPro.Modulos.Asistencia.Servicios;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using SynoBex.Modulos.Asistencia.Datos;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Logging;
namespace EnlaceComercialPro.Modulos.Asistencia.Controllers;

internal static class Reenvios {
    /// <summary>
    /// The rules returned here are one of the two inputs EvaluarUbicacion needs, so they must be
    /// loaded before evaluation.
    /// </summary>
    internal static Task<UbicacionChecada.ReglasEmpresa> ReglasUbicacionAsync(IDbConnection conexion, int selector) {
        return AsistenciaEnlace.ReglasUbicacionAsync(conexion);
    }
    /// <summary>
    /// The list returned here is the site input to EvaluarUbicacion. Coordinates are decimal here,
    /// and every argument is handed on unchanged, incluirTodos included.
    /// </summary>
    internal static Task<List<UbicacionChecada.Sitio>> SitiosAsync(IDbConnection conexion, int idEmpleado, int? idCentro, string? clave, decimal? latitud, decimal? longitud, int? radio, bool incluirTodos, int selector) {
        return EmpleadoLugaresDatos.SitiosAsync(conexion, idEmpleado, idCentro, clave, latitud, longitud, radio, incluirTodos);
    }
    /// <summary>
    /// Takes coordinates and precision as double, while site lookup and storage use decimal, so the
    /// caller converts between the two types. Rules and sites must already be loaded.
    /// </summary>
    internal static UbicacionChecada.Resultado EvaluarUbicacion(double? latitud, double? longitud, double? precision, IEnumerable<UbicacionChecada.Sitio> sitios, DateTime momento, UbicacionChecada.ReglasEmpresa reglas, string? origen, int selector) {
        return UbicacionChecada.Evaluar(latitud, longitud, precision, sitios, momento, reglas, origen);
    }
    /// <summary>
    /// Works on the Resultado produced by EvaluarUbicacion, so evaluation has to run first. The
    /// motivo text is passed along with it unchanged.
    /// </summary>
    internal static UbicacionChecada.Decision DecidirUbicacion(UbicacionChecada.Resultado resultado, string? motivo, int selector) {
        return UbicacionChecada.Decidir(resultado, motivo);
    }
    /// <summary>
    /// The employee id, photo and reference image go through unchanged, together with the logger
    /// the caller provides.
    /// </summary>
    internal static Task<RostroVerificacion.Veredicto> VerificarRostroAsync(IDbConnection conexion, RostroServicio servicio, int idEmpleado, byte[] foto, byte[] referencia, ILogger log, int selector) {
        return RostroVerificacion.VerificarAsync(conexion, servicio, idEmpleado, foto, referencia, log);
    }
    /// <summary>
    /// Returns the new check-in's id as a long. PonerRostroAsync later needs that id to attach the
    /// face outcome to the same row.
    /// </summary>
    internal static Task<long> InsertarChecadaCelularAsync(IDbConnection conexion, int idEmpleado, DateTime fecha, string? tipo, string? origen, int? idLugar, string? dispositivo, string? direccionIp, string? nota, decimal? latitud, decimal? longitud, int? precision, int? idSitio, int selector) {
        return ChecadasDatos.InsertarCelularAsync(conexion, idEmpleado, fecha, tipo, origen, idLugar, dispositivo, direccionIp, nota, latitud, longitud, precision, idSitio);
    }
    /// <summary>
    /// Must run after InsertarChecadaCelularAsync, since it writes to the check-in row named by
    /// idChecada.
    /// </summary>
    internal static Task PonerRostroAsync(IDbConnection conexion, long idChecada, string resultado, decimal? confianza, int selector) {
        return ChecadasDatos.PonerRostroAsync(conexion, idChecada, resultado, confianza);
    }
    internal static Task<(bool, string)> EnviarSolicitudRostroAsync(string url, RostroServicio servicio, string token, int idEmpleado, int idChecada, byte[] foto, byte[] referencia, int selector) {
        return RostroSolicitud.EnviarAsync(url, servicio, token, idEmpleado, idChecada, foto, referencia);
    }
    /// <summary>
    /// The tuple names are kept, so callers can read SistemaFueraDeLinea, yaTiene, estaCerca and
    /// confianza by name.
    /// </summary>
    internal static Task<(bool SistemaFueraDeLinea, bool yaTiene, bool estaCerca, double confianza)> InfoEnlaceRostroAsync(string url, int idEmpleado, int selector) {
        return RostroSolicitud.InfoEnlaceAsync(url, idEmpleado);
    }
    internal static Task<List<EmpUbicacion>> EmpleadosParaUbicacionAsync(IDbConnection conexion, int? idEmpleado, int selector) {
        return PersonalDatos.ParaUbicacionAsync(conexion, idEmpleado);
    }
    internal static Task<int> AgregarLugarEmpleadoAsync(IDbConnection conexion, int idEmpleado, int? idLugar, int? idCentro, DateTime? desde, DateTime? hasta, string usuario, int selector) {
        return EmpleadoLugaresDatos.AgregarAsync(conexion, idEmpleado, idLugar, idCentro, desde, hasta, usuario);
    }
    internal static Task AnotarBitacoraUbicacionAsync(IDbConnection conexion, int? idEmpleado, string tipo, string detalle, int selector) {
        return UbicacionBitacoraDatos.AnotarAsync(conexion, idEmpleado, tipo, detalle);
    }
    internal static Task<string> GuardarValidacionUbicacionAsync(IDbConnection conexion, int idEmpleado, string tipo, string patron, int selector) {
        return ValidacionUbicacionDatos.GuardarAsync(conexion, idEmpleado, tipo, patron);
    }
    /// <summary>
    /// The dias argument is forwarded as is to limit how far back the log entries reach.
    /// </summary>
    internal static Task<List<(string Tipo, string Patron, DateTime Fecha)>> BitacoraUbicacionAsync(IDbConnection conexion, int idEmpleado, int dias, int selector) {
        return UbicacionBitacoraDatos.DeAsync(conexion, idEmpleado, dias);
    }
    internal static Task<List<LugaresDatos.Lugar>> TodosLosLugaresAsync(IDbConnection conexion, int selector) {
        return LugaresDatos.TodosAsync(conexion);
    }
    internal static Task<LugaresDatos.Lugar?> LugarPorIdAsync(IDbConnection conexion, int idLugar, int selector) {
        return LugaresDatos.PorIdAsync(conexion, idLugar);
    }
    /// <summary>
    /// Only modo 1 inserts. Every other value, whether 0, 2 or a negative number, falls through to
    /// an update, and the int from whichever call ran is returned.
    /// </summary>
    internal static Task<int> GuardarLugarAsync(IDbConnection conexion, LugaresDatos.Lugar lugar, string usuario, int modo) {
        if (modo == 1)
            return LugaresDatos.InsertarAsync(conexion, lugar, usuario);
        return LugaresDatos.ActualizarAsync(conexion, lugar, usuario);
    }
    internal static Task<List<EmpleadoLugaresDatos.Asignacion>> AsignacionesVigentesAsync(IDbConnection conexion, DateTime fecha, int selector) {
        return EmpleadoLugaresDatos.VigentesTodosAsync(conexion, fecha);
    }
    /// <summary>
    /// The result is a set, so it holds each id at most once and callers can test membership
    /// directly.
    /// </summary>
    internal static Task<HashSet<int>> IdsDeCentrosAsync(IDbConnection conexion, IEnumerable<int> idsCentros, int selector) {
        return LugaresDatos.IdsDeCentrosAsync(conexion, idsCentros);
    }
    internal static Task<EmpleadoLugaresDatos.Asignacion?> AsignacionPorIdAsync(IDbConnection conexion, int idAsignacion, int selector) {
        return EmpleadoLugaresDatos.PorIdAsync(conexion, idAsignacion);
    }
    /// <summary>
    /// Builds the controller through AsistenciaController.ParaEmpleado from the caller's controller
    /// context and the two fixed services, so the new instance acts for idEmpleado.
    /// </summary>
    internal static AsistenciaController ControladorParaEmpleado(ControllerContext contexto, PersonalFijo personal, NominaFija nomina, int idEmpleado, int selector) {
        return AsistenciaController.ParaEmpleado(contexto, personal, nomina, idEmpleado);
    }
    internal static Task<(EstadoAsistApp Estado, string Mensaje)> EnlaceChecadaAsync(string url, string? token, int idEmpleado, string tipo, int selector) {
        return MovilAsistenciaServicio.EnlaceChecadaAsync(url, token, idEmpleado, tipo);
    }
    internal static Task<InicioAsistApp> InicioMovilAsync(string url, int idEmpleado, DateTime fecha, ILogger log, int selector) {
        return MovilAsistenciaServicio.InicioAsync(url, idEmpleado, fecha, log);
    }
    /// <summary>
    /// This helper and the next three compare with the == operator of each type. For a class with
    /// no overload, == means the two references are the same object.
    /// </summary>
    internal static bool MismaAccionLista(AccionListaReq izquierda, AccionListaReq derecha, int selector) {
        return izquierda == derecha;
    }
    internal static bool MismaFactura(FacturaMini izquierda, FacturaMini derecha, int selector) {
        return izquierda == derecha;
    }
    internal static bool MismosDatosExtraidos(ExtractedData izquierda, ExtractedData derecha, int selector) {
        return izquierda == derecha;
    }
    /// <summary>
    /// HttpMethod has its own equality operator, so two separately created instances of the same
    /// method compare equal.
    /// </summary>
    internal static bool MismoMetodoHttp(HttpMethod izquierda, HttpMethod derecha, int selector) {
        return izquierda == derecha;
    }
}
