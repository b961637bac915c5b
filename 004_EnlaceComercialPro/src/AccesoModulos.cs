/*
 * Gathers static pass-through methods that hand each call, with its arguments in the same order,
 * to a data, service or controller method elsewhere in the application and return that method's
 * result unchanged. Most take an int selector as the last argument. Where a method switches on it,
 * each numbered case names one target, and the discard arm takes every other value, so the switch
 * never throws for an unmatched number. None of the wrappers is async: each returns the callee's
 * Task or value itself, so exceptions and awaiting behave as if the caller had called the target
 * directly. Connections, transactions, loggers and cancellation tokens are passed on untouched,
 * and their lifetime stays with the caller.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Net.Http;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Xml.Linq;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;

internal static partial class AccesoModulos
{
    /// <summary>
    /// cn and tx are handed on as given, and nothing here opens, commits or disposes them, so
    /// committing or rolling back stays with the caller after awaiting.
    /// </summary>
    internal static Task<int?> MatrizActivaCentroAsync(IDbConnection cn, IDbTransaction tx, int selector)
        => EnlaceComercialPro.Modulos.Personal.Datos.CentrosDatos.MatrizActivaAsync(cn, tx);

    /// <summary>
    /// Arguments go across in the order clave, nombre, domicilio, usuario. All four are strings, so
    /// swapping two at a call site still compiles but sends the wrong values.
    /// </summary>
    internal static Task<int> CrearCentroAsync(IDbConnection cn, IDbTransaction tx, string clave, string nombre, string domicilio, string usuario, int selector)
        => EnlaceComercialPro.Modulos.Personal.Datos.CentrosDatos.CrearAsync(cn, tx, clave, nombre, domicilio, usuario);

    /// <summary>
    /// The target receives empleadoId, centroId, usuario, motivo, fecha and vigente in that order.
    /// The two int ids share a type, so only position tells them apart.
    /// </summary>
    internal static Task<int> InsertarHistorialCentroAsync(IDbConnection cn, IDbTransaction tx, int empleadoId, int centroId, string motivo, string usuario, DateTime fecha, bool vigente, int selector)
        => EnlaceComercialPro.Modulos.Personal.Datos.CentrosDatos.InsertarHistorialAsync(cn, tx, empleadoId, centroId, usuario, motivo, fecha, vigente);

    /// <summary>
    /// ExpedienteLigado is a type nested in the controller, and a null date from FechaBajaLiga comes back
    /// unchanged.
    /// </summary>
    internal static DateTime? FechaDeFilaBritevex(EnlaceComercialPro.Modulos.Personal.Controllers.ExpedientesImportarBritevexController.ExpedienteLigado fila, int selector)
        => EnlaceComercialPro.Modulos.Personal.Controllers.ExpedientesImportarBritevexController.FechaBajaLiga(fila);

    /// <summary>
    /// dias, tolerancia, entrada and salida are not range-checked here, so any limits on them lie
    /// with TurnosAsignacionDatos.CrearAsync.
    /// </summary>
    internal static Task<int> CrearTurnoAsignacionAsync(IDbConnection cn, IDbTransaction tx, string nombre, int dias, TimeSpan entrada, TimeSpan salida, int tolerancia, string descripcion, string usuario, int selector)
        => EnlaceComercialPro.Modulos.Personal.Datos.TurnosAsignacionDatos.CrearAsync(cn, tx, nombre, dias, entrada, salida, tolerancia, descripcion, usuario);

    /// <summary>
    /// hasta is nullable and is forwarded as given, so a null end date reaches
    /// InsertarPeriodoBritevexAsync unchanged.
    /// </summary>
    internal static Task<int> InsertarPeriodoBritevexAsync(IDbConnection cn, IDbTransaction tx, int empleadoId, int turnoId, DateTime desde, DateTime? hasta, string usuario, int selector)
        => EnlaceComercialPro.Modulos.Personal.Datos.TurnosAsignacionDatos.InsertarPeriodoBritevexAsync(cn, tx, empleadoId, turnoId, desde, hasta, usuario);

    /// <summary>
    /// The three-part tuple has no element names, so callers read it as Item1 to Item3 or
    /// deconstruct it.
    /// </summary>
    internal static Task<(string, string, long)> ArchivosLoteImssAsync(IDbConnection cn, int loteId, int selector)
        => EnlaceComercialPro.Modulos.Personal.Datos.ImssDatos.ArchivosLoteAsync(cn, loteId);

    /// <summary>
    /// Selector 1 goes to RecibosNominaDatos.UltimaFechaPagoAsync, 2 to
    /// RepseInformativasDatos.UltimaActualizacionAsync, 3 to PrestacionesDatos.UltimaDescargaAsync
    /// and 4 to ChecadasDatos.PrimeraAsync. Any other value, for example 0, 5 or -1, goes to
    /// ImssDatos.UltimaDescargaLotesAsync.
    /// </summary>
    internal static Task<DateTime?> UltimaFechaAsync(IDbConnection cn, int selector) => selector switch
    {
        1 => EnlaceComercialPro.Modulos.Personal.Datos.RecibosNominaDatos.UltimaFechaPagoAsync(cn),
        2 => EnlaceComercialPro.Modulos.Personal.Datos.RepseInformativasDatos.UltimaActualizacionAsync(cn),
        3 => EnlaceComercialPro.Modulos.Nomina.Datos.PrestacionesDatos.UltimaDescargaAsync(cn),
        4 => EnlaceComercialPro.Modulos.Asistencia.Datos.ChecadasDatos.PrimeraAsync(cn),
        _ => EnlaceComercialPro.Modulos.Personal.Datos.ImssDatos.UltimaDescargaLotesAsync(cn),
    };

    /// <summary>
    /// The unnamed (int, string, string) triple comes straight from ParaQuitarAsync. documentoId is
    /// not checked here.
    /// </summary>
    internal static Task<(int, string, string)> DocumentoParaQuitarAsync(IDbConnection cn, int documentoId, int selector)
        => EnlaceComercialPro.Modulos.Personal.Datos.DocumentosDatos.ParaQuitarAsync(cn, documentoId);

    /// <summary>
    /// Both arms take the same ExpedienteDto and return a list of strings. Selector 1 uses
    /// ReglasMovilPersonal.FaltanParaAlta, and every other value uses the controller's Normalizar.
    /// A wrong selector silently yields the other routine's list, because the discard arm accepts
    /// any number.
    /// </summary>
    internal static List<string> ListaDeExpediente(EnlaceComercialPro.Modulos.Personal.Modelos.ExpedienteDto expediente, int selector) => selector switch
    {
        1 => SynoBex.Modulos.Personal.Servicios.ReglasMovilPersonal.FaltanParaAlta(expediente),
        _ => EnlaceComercialPro.Modulos.Personal.Controllers.ExpedientesPersonalController.Normalizar(expediente),
    };

    /// <summary>
    /// excluirId is nullable and is forwarded as given, null included, together with the caller's
    /// transaction.
    /// </summary>
    internal static Task<int?> OtroConCurpAsync(IDbConnection cn, IDbTransaction tx, string curp, int? excluirId, int selector)
        => EnlaceComercialPro.Modulos.Personal.Datos.ExpedientesDatos.OtroConCurpAsync(cn, tx, curp, excluirId);

    /// <summary>
    /// Only the selector decides between update and insert: 1 calls ActualizarAsync, and any other
    /// value, including 0, calls InsertarAsync. The expediente itself is never inspected here, so
    /// GuardarExpedienteAsync(cn, tx, e, u, 0) inserts whatever e contains.
    /// </summary>
    internal static Task<int> GuardarExpedienteAsync(IDbConnection cn, IDbTransaction tx, EnlaceComercialPro.Modulos.Personal.Modelos.ExpedienteDto expediente, string usuario, int selector) => selector switch
    {
        1 => EnlaceComercialPro.Modulos.Personal.Datos.ExpedientesDatos.ActualizarAsync(cn, tx, expediente, usuario),
        _ => EnlaceComercialPro.Modulos.Personal.Datos.ExpedientesDatos.InsertarAsync(cn, tx, expediente, usuario),
    };

    /// <summary>
    /// Selector 1 calls ConciliacionDatos.ConciliacionDelMovimientoAsync, 2 calls
    /// ConciliacionDatos.MovimientoDelPagoAsync, and any other value calls
    /// ExpedientesDatos.CentroAsync. The meaning of id changes with the arm, so the same number,
    /// such as 42, names a different kind of record in each.
    /// </summary>
    internal static Task<int?> IdRelacionadoAsync(IDbConnection cn, IDbTransaction tx, int id, int selector) => selector switch
    {
        1 => EnlaceComercialPro.Modulos.Finanzas.Datos.ConciliacionDatos.ConciliacionDelMovimientoAsync(cn, tx, id),
        2 => EnlaceComercialPro.Modulos.Finanzas.Datos.ConciliacionDatos.MovimientoDelPagoAsync(cn, tx, id),
        _ => EnlaceComercialPro.Modulos.Personal.Datos.ExpedientesDatos.CentroAsync(cn, tx, id),
    };

    /// <summary>
    /// Unlike OtroConCurpAsync, excluirId here is a plain int, so a value must always be supplied.
    /// </summary>
    internal static Task<(int, string)> OtroConCodigoAsync(IDbConnection cn, IDbTransaction tx, string codigo, int excluirId, int selector)
        => EnlaceComercialPro.Modulos.Personal.Datos.ExpedientesDatos.OtroConCodigoAsync(cn, tx, codigo, excluirId);

    /// <summary>
    /// centroId may be null. The rows arrive as untyped objects, so their shape is set by
    /// ListaAsync alone.
    /// </summary>
    internal static Task<IEnumerable<object>> ListaExpedientesAsync(IDbConnection cn, string buscar, string estatus, int? centroId, bool incluirBajas, bool soloIncompletos, int selector)
        => EnlaceComercialPro.Modulos.Personal.Datos.ExpedientesDatos.ListaAsync(cn, buscar, estatus, centroId, incluirBajas, soloIncompletos);

    /// <summary>
    /// The hash is not normalized here, so any format DuplicadoAsync expects must already be
    /// applied by the caller.
    /// </summary>
    internal static Task<(int, string)> DocumentoDuplicadoAsync(IDbConnection cn, int empleadoId, string hash, int selector)
        => EnlaceComercialPro.Modulos.Personal.Datos.DocumentosDatos.DuplicadoAsync(cn, empleadoId, hash);

    /// <summary>
    /// Ten arguments are forwarded by position. tipo, nombre, ruta, contentType and hash are
    /// adjacent strings, so their order is not checked by the compiler.
    /// </summary>
    internal static Task<int> InsertarDocumentoAsync(IDbConnection cn, int empleadoId, string tipo, string nombre, string ruta, string contentType, string hash, long tamano, string notas, string usuario, int selector)
        => EnlaceComercialPro.Modulos.Personal.Datos.DocumentosDatos.InsertarAsync(cn, empleadoId, tipo, nombre, ruta, contentType, hash, tamano, notas, usuario);

    internal static Task<(string, string, string, int)> ArchivoDocumentoAsync(IDbConnection cn, int documentoId, int selector)
        => EnlaceComercialPro.Modulos.Personal.Datos.DocumentosDatos.ArchivoAsync(cn, documentoId);

    /// <summary>
    /// Only the connection is passed to NominaVinculo.CargarAsync to build the IndiceNomina.
    /// </summary>
    internal static Task<EnlaceComercialPro.Modulos.Personal.Servicios.IndiceNomina> CargarIndiceNominaAsync(IDbConnection cn, int selector)
        => EnlaceComercialPro.Modulos.Personal.Servicios.NominaVinculo.CargarAsync(cn);

    internal static Task<IEnumerable<(int, string, string, string, string, string, string)>> ExpedientesParaVincularAsync(IDbConnection cn, int selector)
        => EnlaceComercialPro.Modulos.Personal.Datos.ExpedientesDatos.ParaVincularAsync(cn);

    /// <summary>
    /// Selector 1 reads through CfdiCadenaOriginal.Valor, 2 through
    /// ComprasFlujoController.LeerAtributo, 3 through LeerAtributoNodo, 4 through
    /// LeerAtributoXml and 5 through PortalProveedorController.ObtenerAtributoStr. Any other value uses
    /// ExpedientesRecibosNominaController.Attr. All six take the same element and name, so the
    /// selector alone decides whose handling of a missing or empty attribute applies.
    /// </summary>
    internal static string LeerAtributo(XElement elemento, string nombre, int selector) => selector switch
    {
        1 => EnlaceComercialPro.Modulos.Finanzas.Servicios.CfdiCadenaOriginal.Valor(elemento, nombre),
        2 => EnlaceComercialPro.Modulos.Compras.Controllers.ComprasFlujoController.LeerAtributo(elemento, nombre),
        3 => EnlaceComercialPro.Modulos.Compras.Controllers.ComprasFlujoController.LeerAtributoNodo(elemento, nombre),
        4 => EnlaceComercialPro.Modulos.Compras.Controllers.ComprasFlujoController.LeerAtributoXml(elemento, nombre),
        5 => EnlaceComercialPro.Modulos.Compras.Controllers.PortalProveedorController.ObtenerAtributoStr(elemento, nombre),
        _ => EnlaceComercialPro.Modulos.Personal.Controllers.ExpedientesRecibosNominaController.Attr(elemento, nombre),
    };

    /// <summary>
    /// Selector 1 reads through CompraDesdeCfdi.DecAttr, and every other value uses
    /// ExpedientesRecibosNominaController.Dec. What a missing or unparsable attribute
    /// yields therefore depends on the arm that runs.
    /// </summary>
    internal static decimal LeerDecimal(XElement elemento, string nombre, int selector) => selector switch
    {
        1 => SynoBex.Modulos.Contabilidad.Servicios.CompraDesdeCfdi.DecAttr(elemento, nombre),
        _ => EnlaceComercialPro.Modulos.Personal.Controllers.ExpedientesRecibosNominaController.Dec(elemento, nombre),
    };

    /// <summary>
    /// Hijo returns one XElement and Hijos below returns a sequence, both from
    /// ExpedientesRecibosNominaController. How a missing child is reported is decided there.
    /// </summary>
    internal static XElement Hijo(XElement elemento, string nombre, int selector)
        => EnlaceComercialPro.Modulos.Personal.Controllers.ExpedientesRecibosNominaController.E(elemento, nombre);

    internal static IEnumerable<XElement> Hijos(XElement elemento, string nombre, int selector)
        => EnlaceComercialPro.Modulos.Personal.Controllers.ExpedientesRecibosNominaController.Es(elemento, nombre);

    /// <summary>
    /// Selector 1 calls MovimientosImssDatos.ArchivoAsync, 2 RepseInformativasDatos.AcuseAsync, 3
    /// SisubDatos.FolioYAcuseAsync, 4 PersonalDatos.FotoExpedienteAsync and 5
    /// PersonalDatos.FotoJpgPngAsync. Any other value calls ExpedientesDatos.CurpRfcAsync. The pair
    /// is unnamed, so what Item1 and Item2 hold, and what id refers to, changes with the selector.
    /// </summary>
    internal static Task<(string, string)> ParDeTextosAsync(IDbConnection cn, int id, int selector) => selector switch
    {
        1 => EnlaceComercialPro.Modulos.Personal.Datos.MovimientosImssDatos.ArchivoAsync(cn, id),
        2 => EnlaceComercialPro.Modulos.Personal.Datos.RepseInformativasDatos.AcuseAsync(cn, id),
        3 => EnlaceComercialPro.Modulos.Personal.Datos.SisubDatos.FolioYAcuseAsync(cn, id),
        4 => SynoBex.Modulos.Asistencia.Datos.PersonalDatos.FotoExpedienteAsync(cn, id),
        5 => SynoBex.Modulos.Asistencia.Datos.PersonalDatos.FotoJpgPngAsync(cn, id),
        _ => EnlaceComercialPro.Modulos.Personal.Datos.ExpedientesDatos.CurpRfcAsync(cn, id),
    };

    /// <summary>
    /// rfc and curp are sent together, and which of them the lookup matches on is left to
    /// DeEmpleadoAsync.
    /// </summary>
    internal static Task<IEnumerable<object>> RecibosDeEmpleadoAsync(IDbConnection cn, string rfc, string curp, bool todos, int selector)
        => EnlaceComercialPro.Modulos.Personal.Datos.RecibosNominaDatos.DeEmpleadoAsync(cn, rfc, curp, todos);

    /// <summary>
    /// This wrapper needs a concrete SqlConnection rather than IDbConnection. The token ct is
    /// handed on, not replaced, so cancelling it reaches DescargarRecibosAsync.
    /// </summary>
    internal static Task<int> DescargarRecibosSatAsync(SqlConnection cn, HttpClient http, IEnumerable<EnlaceComercialPro.Modulos.Nomina.Servicios.NominaRecibosSatMonitor.ReciboPendiente> pendientes, int maximo, ILogger log, CancellationToken ct, int selector)
        => EnlaceComercialPro.Modulos.Nomina.Servicios.NominaRecibosSatMonitor.DescargarRecibosAsync(cn, http, pendientes, maximo, log, ct);

    /// <summary>
    /// These service wrappers take a connection string and database name instead of an open
    /// connection, so no connection is shared with the caller.
    /// </summary>
    internal static Task<(bool, object)> FichaExpedienteAsync(string cadenaConexion, string baseDatos, string usuario, int empleadoId, ILogger log, int selector)
        => EnlaceComercialPro.Modulos.Personal.Servicios.ExpedientesTableroService.FichaAsync(cadenaConexion, baseDatos, usuario, empleadoId, log);

    internal static Task<object> TableroExpedientesAsync(string cadenaConexion, string baseDatos, string usuario, DateTime fecha, ILogger log, int selector)
        => EnlaceComercialPro.Modulos.Personal.Servicios.ExpedientesTableroService.TableroAsync(cadenaConexion, baseDatos, usuario, fecha, log);

    /// <summary>
    /// The nullable bool is returned as is, so callers must tell null apart from false.
    /// </summary>
    internal static Task<bool?> CancelarSolicitudCambioAsync(string cadenaConexion, string usuario, int solicitudId, int selector)
        => EnlaceComercialPro.Modulos.Personal.Servicios.SolicitudesCambioService.CancelarAsync(cadenaConexion, usuario, solicitudId);

    internal static Task<object> InfoSolicitudesCambioAsync(string cadenaConexion, string usuario, int selector)
        => EnlaceComercialPro.Modulos.Personal.Servicios.SolicitudesCambioService.InfoAsync(cadenaConexion, usuario);

    /// <summary>
    /// The result is a nullable tuple, so callers check HasValue before reading its parts. campos
    /// and archivo are passed as the same objects, not copies.
    /// </summary>
    internal static Task<(bool, string)?> SolicitarCambioAsync(string cadenaConexion, IConfiguration config, string usuario, string tipo, string motivo, IDictionary<string, string> campos, byte[] archivo, string nombreArchivo, int selector)
        => EnlaceComercialPro.Modulos.Personal.Servicios.SolicitudesCambioService.SolicitarAsync(cadenaConexion, config, usuario, tipo, motivo, campos, archivo, nombreArchivo);

    /// <summary>
    /// hoy is supplied by the caller rather than read from the clock here, so ValidarBaja can be
    /// driven with a fixed date.
    /// </summary>
    internal static string ValidarBajaMovil(EnlaceComercialPro.Modulos.Personal.Modelos.MovilBajaReq solicitud, DateTime hoy, int selector)
        => SynoBex.Modulos.Personal.Servicios.ReglasMovilPersonal.ValidarBaja(solicitud, hoy);

    internal static string NotasConBaja(string notas, DateTime fecha, string motivo, string usuario, int selector)
        => SynoBex.Modulos.Personal.Servicios.ReglasMovilPersonal.NotasConBaja(notas, fecha, motivo, usuario);

    /// <summary>
    /// origen is typed object, so the compiler accepts any argument, and which shapes can be read
    /// is decided by LeerBool.
    /// </summary>
    internal static bool LeerBool(object origen, string nombre, int selector)
        => SynoBex.Modulos.Personal.Servicios.ReglasMovilPersonal.LeerBool(origen, nombre);

    internal static int? LeerIdExistente(object origen, int selector)
        => SynoBex.Modulos.Personal.Servicios.ReglasMovilPersonal.LeerIdExistente(origen);

    /// <summary>
    /// Selector 1 reads texto through ReglasMovilPersonal.DesdeRespuestaIa, and any other value
    /// uses Parsear. Both return DocumentoEmpleadoTexto, so nothing in the result shows which
    /// parser ran.
    /// </summary>
    internal static EnlaceComercialPro.Modulos.Personal.Modelos.DocumentoEmpleadoTexto DocumentoEmpleadoDesdeTexto(string texto, int selector) => selector switch
    {
        1 => SynoBex.Modulos.Personal.Servicios.ReglasMovilPersonal.DesdeRespuestaIa(texto),
        _ => SynoBex.Modulos.Personal.Servicios.ReglasMovilPersonal.Parsear(texto),
    };

    /// <summary>
    /// Encoding.GetEncoding throws for a code page number it does not know. On .NET 8, code pages
    /// outside the built-in set are found only after a provider such as CodePagesEncodingProvider
    /// has been registered.
    /// </summary>
    internal static Encoding ObtenerCodificacion(int paginaCodigos, int selector)
        => Encoding.GetEncoding(paginaCodigos);

    internal static bool EstaEnSua(EnlaceComercialPro.Modulos.Personal.Servicios.SuaDatos sua, string nss, string registroPatronal, DateTime fecha, int selector)
        => EnlaceComercialPro.Modulos.Personal.Servicios.MovimientosImssService.EstaEnSua(sua, nss, registroPatronal, fecha);

    /// <summary>
    /// The messages come from DispmagFormato.Validar, the same class that ArchivoDispmag below uses
    /// to build the file. Each movement can therefore be checked here before the file is produced.
    /// </summary>
    internal static List<string> ValidarMovimientoDispmag(SynoBex.Modulos.Personal.Servicios.MovimientoImss movimiento, int selector)
        => EnlaceComercialPro.Modulos.Personal.Servicios.DispmagFormato.Validar(movimiento);

    /// <summary>
    /// The pendientes and presentados flags go to MovimientosImssDatos.ArchivosAsync in that order,
    /// and the rows come back untyped.
    /// </summary>
    internal static Task<IEnumerable<object>> ArchivosMovimientosImssAsync(IDbConnection cn, bool pendientes, bool presentados, int selector)
        => EnlaceComercialPro.Modulos.Personal.Datos.MovimientosImssDatos.ArchivosAsync(cn, pendientes, presentados);

    /// <summary>
    /// Selector 1 builds SuaImportFormato.RenglonAfiliatorio, and any other value builds
    /// RenglonTrabajador, both from the same SuaTrabajadorNuevo. One trabajador can yield either
    /// line depending only on the selector.
    /// </summary>
    internal static string RenglonSua(EnlaceComercialPro.Modulos.Personal.Servicios.SuaTrabajadorNuevo trabajador, int selector) => selector switch
    {
        1 => EnlaceComercialPro.Modulos.Personal.Servicios.SuaImportFormato.RenglonAfiliatorio(trabajador),
        _ => EnlaceComercialPro.Modulos.Personal.Servicios.SuaImportFormato.RenglonTrabajador(trabajador),
    };

    /// <summary>
    /// Turning salario and fecha into text is done by SuaImportFormato.RenglonMovimiento, not here.
    /// </summary>
    internal static string RenglonMovimientoSua(string registroPatronal, string nss, string tipo, DateTime fecha, decimal salario, int selector)
        => EnlaceComercialPro.Modulos.Personal.Servicios.SuaImportFormato.RenglonMovimiento(registroPatronal, nss, tipo, fecha, salario);

    /// <summary>
    /// Arguments go in the order archivo, log, rfc, usuario, ct, pruebas, and the pruebas flag is
    /// passed straight through. The six-part result is unnamed.
    /// </summary>
    internal static Task<(bool, bool, string, string, string, string)> PresentarDispmagAsync(string archivo, ILogger log, string rfc, string usuario, CancellationToken ct, bool pruebas, int selector)
        => EnlaceComercialPro.Modulos.Personal.Servicios.IdseEmisionService.PresentarDispmagAsync(archivo, log, rfc, usuario, ct, pruebas);

    internal static string ArchivoDispmag(IEnumerable<SynoBex.Modulos.Personal.Servicios.MovimientoImss> movimientos, int selector)
        => EnlaceComercialPro.Modulos.Personal.Servicios.DispmagFormato.Archivo(movimientos);

    /// <summary>
    /// movimientoIds is passed as the same array reference, together with the caller's transaction.
    /// </summary>
    internal static Task<int> RegistrarArchivoMovimientosAsync(IDbConnection cn, IDbTransaction tx, string nombre, string contenido, string registroPatronal, string tipo, int[] movimientoIds, string usuario, int selector)
        => EnlaceComercialPro.Modulos.Personal.Datos.MovimientosImssDatos.RegistrarArchivoAsync(cn, tx, nombre, contenido, registroPatronal, tipo, movimientoIds, usuario);

    /// <summary>
    /// The last part of the tuple is a nullable DateTime and is returned without change.
    /// </summary>
    internal static Task<(string, string, byte[], DateTime?)> FielPropiaAsync(IDbConnection cn, int selector)
        => EnlaceComercialPro.Modulos.Personal.Datos.FielDatos.PropiaAsync(cn);

    internal static Task<(string, string, byte[])> FielPorRfcAsync(IDbConnection cn, string rfc, int selector)
        => EnlaceComercialPro.Modulos.Personal.Datos.FielDatos.PorRfcAsync(cn, rfc);

    /// <summary>
    /// excluirId is nullable here, as in OtroConCurpAsync. nss, tipo and fecha are forwarded
    /// unchanged.
    /// </summary>
    internal static Task<int?> MovimientoDuplicadoAsync(IDbConnection cn, string nss, string tipo, DateTime fecha, int? excluirId, int selector)
        => EnlaceComercialPro.Modulos.Personal.Datos.MovimientosImssDatos.DuplicadoAsync(cn, nss, tipo, fecha, excluirId);

    internal static Task<(string, string, string, long?)> MovimientoParaPresentarAsync(IDbConnection cn, int archivoId, int selector)
        => EnlaceComercialPro.Modulos.Personal.Datos.MovimientosImssDatos.ParaPresentarAsync(cn, archivoId);

    /// <summary>
    /// lote is a nullable long, so a result can be stored without a lot number.
    /// </summary>
    internal static Task<int> GuardarResultadoEnvioAsync(IDbConnection cn, int archivoId, string estatus, long? lote, string mensaje, int selector)
        => EnlaceComercialPro.Modulos.Personal.Datos.MovimientosImssDatos.GuardarResultadoEnvioAsync(cn, archivoId, estatus, lote, mensaje);

    internal static EnlaceComercialPro.Modulos.Personal.Servicios.FielPatron.Resultado ValidarFiel(byte[] certificado, byte[] llave, string contrasena, int selector)
        => EnlaceComercialPro.Modulos.Personal.Servicios.FielPatron.Validar(certificado, llave, contrasena);

    /// <summary>
    /// Here contrasena is a byte array, while ValidarFiel takes it as a string, so the two forms
    /// differ between validating and saving.
    /// </summary>
    internal static Task GuardarFielAsync(IDbConnection cn, IDbTransaction tx, string rfc, byte[] certificado, byte[] llave, byte[] contrasena, string nombre, string usuario, int selector)
        => EnlaceComercialPro.Modulos.Personal.Datos.FielDatos.GuardarAsync(cn, tx, rfc, certificado, llave, contrasena, nombre, usuario);

    /// <summary>
    /// lote is a long, matching the long? carried by MovimientoParaPresentarAsync and
    /// GuardarResultadoEnvioAsync.
    /// </summary>
    internal static Task<(bool, string, string)> AcuseLoteIdseAsync(string rfc, ILogger log, long lote, CancellationToken ct, int selector)
        => EnlaceComercialPro.Modulos.Personal.Servicios.IdseEmisionService.AcuseLoteAsync(rfc, log, lote, ct);

    /// <summary>
    /// numero is not range-checked here. The four dates come back in the order
    /// RepseController.Cuatrimestre returns them.
    /// </summary>
    internal static (DateTime, DateTime, DateTime, DateTime) Cuatrimestre(int anio, int numero, int selector)
        => EnlaceComercialPro.Modulos.Personal.Controllers.RepseController.Cuatrimestre(anio, numero);

    internal static Task<IEnumerable<(long, string)>> InformativasConAcuseAsync(IDbConnection cn, int selector)
        => EnlaceComercialPro.Modulos.Personal.Datos.RepseInformativasDatos.ConAcuseAsync(cn);

    /// <summary>
    /// conocidos is handed on as the same set object, not a copy.
    /// </summary>
    internal static Task<(bool, string, List<EnlaceComercialPro.Modulos.Personal.Servicios.IcsoeInformativa>)> ConsultarIcsoeAsync(string rfc, ILogger log, ISet<long> conocidos, CancellationToken ct, int selector)
        => EnlaceComercialPro.Modulos.Personal.Servicios.IcsoeService.ConsultarAsync(rfc, log, conocidos, ct);

    /// <summary>
    /// Selector 1 calls ComprasPrecioSubmitDatos.TomarLockAsync, and any other value calls
    /// RepseInformativasDatos.ExisteAsync. Both run with the caller's transaction, and the meaning
    /// of id depends on the arm.
    /// </summary>
    internal static Task<bool> ComprobarAsync(IDbConnection cn, IDbTransaction tx, long id, int selector) => selector switch
    {
        1 => EnlaceComercialPro.Modulos.Compras.Datos.ComprasPrecioSubmitDatos.TomarLockAsync(cn, tx, id),
        _ => EnlaceComercialPro.Modulos.Personal.Datos.RepseInformativasDatos.ExisteAsync(cn, tx, id),
    };

    /// <summary>
    /// datos is typed object and reaches RepseDatos.BorradorDelClienteAsync (selector 1) or
    /// ContratoPorIcsoeIdAsync (any other value) unchecked. The nullable int is passed back as is.
    /// </summary>
    internal static Task<int?> ContratoRepseAsync(IDbConnection cn, IDbTransaction tx, object datos, int selector) => selector switch
    {
        1 => EnlaceComercialPro.Modulos.Personal.Datos.RepseDatos.BorradorDelClienteAsync(cn, tx, datos),
        _ => EnlaceComercialPro.Modulos.Personal.Datos.RepseDatos.ContratoPorIcsoeIdAsync(cn, tx, datos),
    };

    /// <summary>
    /// Selector 1 calls ReemplazarListaEnlaceAsync, and any other value calls
    /// ReemplazarPresentadosAsync, each with the same contratoId and renglones. The Task carries no
    /// result, so completion is the only signal, and an empty renglones is forwarded like any
    /// other.
    /// </summary>
    internal static Task ReemplazarRenglonesRepseAsync(IDbConnection cn, IDbTransaction tx, int contratoId, IEnumerable<(string, string, string, decimal?, DateTime?)> renglones, int selector) => selector switch
    {
        1 => EnlaceComercialPro.Modulos.Personal.Datos.RepseDatos.ReemplazarListaEnlaceAsync(cn, tx, contratoId, renglones),
        _ => EnlaceComercialPro.Modulos.Personal.Datos.RepseDatos.ReemplazarPresentadosAsync(cn, tx, contratoId, renglones),
    };

    /// <summary>
    /// SisubPorFolioAsync and both pegado writers take the caller's transaction, so a lookup by
    /// folio followed by an insert or update can run inside one transaction the caller controls.
    /// </summary>
    internal static Task<(int, string, DateTime, string)> SisubPorFolioAsync(IDbConnection cn, IDbTransaction tx, string folio, int selector)
        => EnlaceComercialPro.Modulos.Personal.Datos.SisubDatos.PorFolioAsync(cn, tx, folio);

    /// <summary>
    /// Only the insert carries rfc and presentado. ActualizarPegadoSisubAsync below takes id
    /// instead and passes neither.
    /// </summary>
    internal static Task<int> InsertarPegadoSisubAsync(IDbConnection cn, IDbTransaction tx, int anio, int cuatrimestre, string folio, string rfc, bool presentado, DateTime fecha, string texto, string usuario, int selector)
        => EnlaceComercialPro.Modulos.Personal.Datos.SisubDatos.InsertarPegadoAsync(cn, tx, anio, cuatrimestre, folio, rfc, presentado, fecha, texto, usuario);

    internal static Task<int> ActualizarPegadoSisubAsync(IDbConnection cn, IDbTransaction tx, int id, int anio, int cuatrimestre, string folio, DateTime fecha, string texto, string usuario, int selector)
        => EnlaceComercialPro.Modulos.Personal.Datos.SisubDatos.ActualizarPegadoAsync(cn, tx, id, anio, cuatrimestre, folio, fecha, texto, usuario);

    internal static Task<bool> ConstanciaInfonavitGuardadaAsync(IDbConnection cn, DateTime fecha, int selector)
        => EnlaceComercialPro.Modulos.Personal.Datos.CumplimientoFiscalLecturaDatos.ConstanciaInfonavitGuardadaAsync(cn, fecha);

    /// <summary>
    /// leerVigencia is a caller-supplied delegate handed to GuardarEnExpedienteAsync without being
    /// invoked here, so any work it does happens only if the target calls it.
    /// </summary>
    internal static Task<(string, string)> GuardarEnExpedienteFiscalAsync(string cadenaConexion, string rfc, string tipo, int anio, int mes, int periodo, string nombre, byte[] contenido, string usuario, Func<string, Task<(string, string, DateTime?)>> leerVigencia, ILogger log, int selector)
        => EnlaceComercialPro.Modulos.Contabilidad.Servicios.ExpedienteFiscalServicio.GuardarEnExpedienteAsync(cadenaConexion, rfc, tipo, anio, mes, periodo, nombre, contenido, usuario, leerVigencia, log);

    /// <summary>
    /// The row type in the returned list is exactly the one AplicarFoliosAsync below accepts, so
    /// that list can be passed straight in.
    /// </summary>
    internal static (List<(int, int, string, DateTime, string, string)>, int, bool) ParsearTablaFolios(string texto, int selector)
        => EnlaceComercialPro.Modulos.Personal.Controllers.RepseController.ParsearTablaFolios(texto);

    /// <summary>
    /// This wrapper takes a concrete SqlConnection and no transaction. The three ints and the
    /// message list come back unchanged.
    /// </summary>
    internal static Task<(int, int, int, List<string>)> AplicarFoliosAsync(SqlConnection cn, List<(int, int, string, DateTime, string, string)> folios, string usuario, int selector)
        => EnlaceComercialPro.Modulos.Personal.Controllers.RepseController.AplicarFoliosAsync(cn, folios, usuario);

    /// <summary>
    /// The returned list has the same element type as the meses argument of EvaluarRepse below.
    /// </summary>
    internal static List<string> MesesRepse(DateTime desde, DateTime hasta, int selector) => EnlaceComercialPro.Modulos.Personal.Servicios.RepseValidacion.Meses(desde, hasta);

    /// <summary>
    /// Selector 1 asks MotorPrenominaDatos.PeriodoAnteriorAsync, and any other value asks
    /// RepseDatos.AnteriorPresentadoAsync. The same id, anio and numero go to both.
    /// </summary>
    internal static Task<int?> PeriodoAnteriorAsync(IDbConnection cn, int id, int anio, int numero, int selector) => selector switch
    {
        1 => EnlaceComercialPro.Modulos.Nomina.Datos.MotorPrenominaDatos.PeriodoAnteriorAsync(cn, id, anio, numero),
        _ => EnlaceComercialPro.Modulos.Personal.Datos.RepseDatos.AnteriorPresentadoAsync(cn, id, anio, numero),
    };

    /// <summary>
    /// These rows are pairs and DeclaradosRepseAsync yields triples, while EvaluarRepse takes
    /// dictionaries. Callers therefore reshape both sequences before evaluating.
    /// </summary>
    internal static Task<IEnumerable<(string, string)>> PresentadosRepseAsync(IDbConnection cn, int contratoId, int selector)
        => EnlaceComercialPro.Modulos.Personal.Datos.RepseDatos.PresentadosAsync(cn, contratoId);

    internal static Task<IEnumerable<(string, decimal?, string)>> DeclaradosRepseAsync(IDbConnection cn, int contratoId, int selector)
        => EnlaceComercialPro.Modulos.Personal.Datos.RepseDatos.DeclaradosAsync(cn, contratoId);

    /// <summary>
    /// Nine inputs go to RepseValidacion.Evaluar in the same order. dias maps each key to a
    /// dictionary of double pairs. All collections are typed as read-only interfaces, so this
    /// signature offers no way to modify them.
    /// </summary>
    internal static EnlaceComercialPro.Modulos.Personal.Servicios.RepseResultado EvaluarRepse(
        IReadOnlyList<EnlaceComercialPro.Modulos.Personal.Servicios.RepsePersona> personas,
        DateTime desde,
        DateTime hasta,
        DateTime corte,
        EnlaceComercialPro.Modulos.Personal.Servicios.SuaDatos sua,
        IReadOnlyDictionary<string, Dictionary<string, (double, double)>> dias,
        IReadOnlyList<string> meses,
        IReadOnlyDictionary<string, string> presentados,
        IReadOnlyDictionary<string, decimal?> declarados,
        int selector)
        => EnlaceComercialPro.Modulos.Personal.Servicios.RepseValidacion.Evaluar(personas, desde, hasta, corte, sua, dias, meses, presentados, declarados);

    /// <summary>
    /// Selector 1 returns ids from RepseDatos.BorradoresDelCuatrimestreAsync, and any other value
    /// returns ids from CentrosDelCuatrimestreAsync, for the same anio and cuatrimestre. Both are
    /// plain ints, so the result does not show which kind of id it holds.
    /// </summary>
    internal static Task<IEnumerable<int>> IdsDelCuatrimestreAsync(IDbConnection cn, int anio, int cuatrimestre, int selector) => selector switch
    {
        1 => EnlaceComercialPro.Modulos.Personal.Datos.RepseDatos.BorradoresDelCuatrimestreAsync(cn, anio, cuatrimestre),
        _ => EnlaceComercialPro.Modulos.Personal.Datos.RepseDatos.CentrosDelCuatrimestreAsync(cn, anio, cuatrimestre),
    };
}
