/*
 * Members of AccesoModulos moved out of AccesoModulos.cs: their targets are not in the build yet (see README).
 * This file stays on the exclusion list until they are.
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
    /// FilaBritevex is a type nested in the controller, and a null date from FechaDeFila comes back
    /// unchanged.
    /// </summary>
    internal static DateTime? FechaDeFilaBritevex(EnlaceComercialPro.Modulos.Personal.Controllers.ExpedientesImportarBritevexController.FilaBritevex fila, int selector)
        => EnlaceComercialPro.Modulos.Personal.Controllers.ExpedientesImportarBritevexController.FechaDeFila(fila);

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
    /// The target receives empleadoId, centroId, motivo, usuario, fecha and vigente in that order.
    /// The two int ids share a type, so only position tells them apart.
    /// </summary>
    internal static Task<int> InsertarHistorialCentroAsync(IDbConnection cn, IDbTransaction tx, int empleadoId, int centroId, string motivo, string usuario, DateTime fecha, bool vigente, int selector)
        => EnlaceComercialPro.Modulos.Personal.Datos.CentrosDatos.InsertarHistorialAsync(cn, tx, empleadoId, centroId, motivo, usuario, fecha, vigente);

    /// <summary>
    /// Selector 1 reads through CfdiCadenaOriginal.Valor, 2 through
    /// ComprasFlujoController.AtributoTexto, 3 through AtributoNormalizado, 4 through
    /// AtributoRecortado and 5 through PortalProveedorController.Atributo. Any other value uses
    /// ExpedientesRecibosNominaController.Attr. All six take the same element and name, so the
    /// selector alone decides whose handling of a missing or empty attribute applies.
    /// </summary>
    internal static string LeerAtributo(XElement elemento, string nombre, int selector) => selector switch
    {
        1 => EnlaceComercialPro.Modulos.Finanzas.Servicios.CfdiCadenaOriginal.Valor(elemento, nombre),
        2 => EnlaceComercialPro.Modulos.Compras.Controllers.ComprasFlujoController.AtributoTexto(elemento, nombre),
        3 => EnlaceComercialPro.Modulos.Compras.Controllers.ComprasFlujoController.AtributoNormalizado(elemento, nombre),
        4 => EnlaceComercialPro.Modulos.Compras.Controllers.ComprasFlujoController.AtributoRecortado(elemento, nombre),
        5 => EnlaceComercialPro.Modulos.Compras.Controllers.PortalProveedorController.Atributo(elemento, nombre),
        _ => EnlaceComercialPro.Modulos.Personal.Controllers.ExpedientesRecibosNominaController.Attr(elemento, nombre),
    };

    /// <summary>
    /// Arguments go in the order archivo, log, rfc, usuario, ct, pruebas, and the pruebas flag is
    /// passed straight through. The six-part result is unnamed.
    /// </summary>
    internal static Task<(bool, bool, string, string, string, string)> PresentarDispmagAsync(string archivo, ILogger log, string rfc, string usuario, CancellationToken ct, bool pruebas, int selector)
        => EnlaceComercialPro.Modulos.Personal.Servicios.IdseEmisionService.PresentarDispmagAsync(archivo, log, rfc, usuario, ct, pruebas);

    internal static DateTime? VigenciaCertificado(byte[] certificado, int selector)
        => EnlaceComercialPro.Modulos.Personal.Controllers.MovimientosImssController.VigenciaCertificado(certificado);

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

    internal static (string, string, object) LeerYValidarAcuse(byte[] bytes, string nombre, int selector)
        => EnlaceComercialPro.Modulos.Personal.Controllers.RepseController.LeerYValidarAcuse(bytes, nombre);

    /// <summary>
    /// This block body returns the controller's task directly, with no await, so it behaves like
    /// the expression-bodied wrappers. d has the same static type, object, as the third part of
    /// LeerYValidarAcuse's result.
    /// </summary>
    internal static Task<bool> GuardarAcuseAsistenteAsync(SqlConnection cn, object d, byte[] bytes, string nombre, string msg, int selector)
    {
        return EnlaceComercialPro.Modulos.Personal.Controllers.RepseController.GuardarAcuseAsistenteAsync(cn, d, bytes, nombre, msg);
    }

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
