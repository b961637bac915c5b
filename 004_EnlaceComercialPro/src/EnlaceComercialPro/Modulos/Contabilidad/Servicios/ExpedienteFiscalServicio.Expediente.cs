/*
 * The members of ExpedienteFiscalServicio that its callers (CumplimientoFiscalController, the
 * classification paths of ExpedienteFiscalServicio.cs) use and no piece declares. Written from those
 * callers as joins to the code that does each step: the file's data in ExpedienteFiscalDatos, the
 * text classification in ClasificadorOpinionFiscal, settings in ContabilidadServicio, the company's
 * fiscal database in FiscalContable.
 */
using Microsoft.Extensions.Configuration;
using EnlaceComercialPro.Services.Contabilidad;
using SynoBex.Modulos.Contabilidad.Datos;

namespace EnlaceComercialPro.Modulos.Contabilidad.Servicios;

public static partial class ExpedienteFiscalServicio
{
    /// <summary>Largo máximo de la bitácora de un documento: la columna Detalle de ExpedienteFiscal (FiscalContable).</summary>
    public const int BitacoraMaxLength = 300;

    /// <summary>
    /// Passes straight to ClasificadorOpinionFiscal.Clasificar; the tuple's elements are unnamed
    /// here, while the public wrapper below names them Conclusion, Dato and Vigencia.
    /// </summary>
    private static (string, string?, DateTime?) ClasificarTextoSinIA(string texto, string tipo, string rfc)
        => ClasificadorOpinionFiscal.Clasificar(texto, tipo, rfc);

    /// <summary>
    /// A null rfcEsperado is sent on as an empty string; the ! on ai only silences the compiler, so
    /// a null ai still reaches ValidarDocumentoAsync as null.
    /// </summary>
    public static Task<(string Conclusion, string? Dato, DateTime? Vigencia)> DetectarDocumentoYFechaVigenciaAsync(
        string rutaPdf, string tipo, string? rfcEsperado, IConfiguration config, EnlaceComercialPro.Services.IAIService? ai, ILogger logger)
        => ValidarDocumentoAsync(rutaPdf, tipo, rfcEsperado ?? "", config, ai!, logger);

    /// <summary>
    /// The fixed folder is used only when the Rutas:DocumentosLorlerel key is absent or null; a key
    /// set to an empty string returns that empty string.
    /// </summary>
    public static string GetRutaDocumentosXmlBase(IConfiguration configuration)
        => configuration.GetValue<string>("Rutas:DocumentosLorlerel") ?? @"C:\Compacw\Empresas\telteVex\Documentos\";

    /// <summary>
    /// Null becomes empty; otherwise surrounding spaces are dropped and letters upper-cased with
    /// the invariant culture, so " aB1 " gives "AB1".
    /// </summary>
    public static string NormalizarRfc(string? rfc) => (rfc ?? "").Trim().ToUpperInvariant();

    /// <summary>
    /// True only when a provider is given and it resolves IContabilidadEmpresaService; a null
    /// provider gives false rather than throwing.
    /// </summary>
    public static bool UsaContabilidadEmpresa(IServiceProvider? servicios)
        => servicios?.GetService(typeof(IContabilidadEmpresaService)) != null;

    /// <summary>
    /// Delegates to FiscalContable.ConexionAsync with the same two arguments; no check of db is
    /// made here.
    /// </summary>
    public static Task<string> ObtenerConnStrJusDeEmpresaAsync(string connectionString, string db)
        => FiscalContable.ConexionAsync(connectionString, db);

    public static Task<IEnumerable<object>> LeerExpedienteMensualAsync(string cs, int id, int anio, int mes)
        => ExpedienteFiscalDatos.ExpedienteMensualAsync(cs, id, anio, mes);

    public static Task<bool> ProveedorPerteneceAsync(string cs, int idProvee)
        => ExpedienteFiscalDatos.EntidadExisteAsync(cs, idProvee);

    public static Task<string?> ObtenerRfcProveedorAsync(string cs, int idProvee)
        => ExpedienteFiscalDatos.RfcEntidadAsync(cs, idProvee);

    /// <summary>
    /// Forwards every argument unchanged to GuardarEnExpedienteAsync; validar is handed over as is,
    /// so the caller chooses the classification it runs.
    /// </summary>
    public static Task<(string Conclusion, string Dato)> GuardarDocumentoAsync(
        string cs, string rutaDocumentos, string slugEmpresa, int idProvee, int anio, int mes, string tipo, byte[] pdf, string usuario,
        Func<string, Task<(string, string?, DateTime?)>> validar, ILogger logger)
        => GuardarEnExpedienteAsync(cs, rutaDocumentos, slugEmpresa, idProvee, anio, mes, tipo, pdf, usuario, validar, logger);

    public static Task<string?> ObtenerRutaDocumentoAsync(string cs, int id) => ExpedienteFiscalDatos.RutaArchivoAsync(cs, id);

    public static Task<IDictionary<string, object?>?> ObtenerDocumentoAsync(string cs, int idProvee, int anio, int mes, string tipo)
        => ExpedienteFiscalDatos.DocumentoDelPeriodoAsync(cs, idProvee, anio, mes, tipo);

    public static Task<int> EliminarDocumentoAsync(string cs, int idProvee, int anio, int mes, string tipo)
        => ExpedienteFiscalDatos.EliminarDocumentoAsync(cs, idProvee, anio, mes, tipo);

    public static Task<(string? Estatus, string? Detalle)> ObtenerEstatusYBitacoraAsync(string cs, int idProvee, int anio, int mes, string tipo)
        => ExpedienteFiscalDatos.EstatusGuardadoAsync(cs, idProvee, anio, mes, tipo);

    public static Task<int> ActualizarEstatusAsync(string cs, int idProvee, int anio, int mes, string tipo, string estatus, string? detalle)
        => ExpedienteFiscalDatos.ActualizarEstatusAsync(cs, idProvee, anio, mes, tipo, estatus, detalle);

    /// <summary>
    /// Same log write as BitacoraServicio.RegistrarAsync; both call
    /// ExpedienteFiscalDatos.BitacoraAsync with identical arguments.
    /// </summary>
    public static Task RegistrarNotificacionAsync(string cs, string? usuario, string accion, string detalle, string? ip)
        => ExpedienteFiscalDatos.BitacoraAsync(cs, usuario, accion, detalle, ip);

    public static Task<IEnumerable<object>> ObtenerCumplimientoProveedoresAsync(string cs, int anio, int? mes)
        => ExpedienteFiscalDatos.CumplimientoProveedoresAsync(cs, anio, mes);

    /// <summary>
    /// contabDb may be null and is passed through unchanged.
    /// </summary>
    public static Task<(bool ok, string conclusion, string msg)> ObtenerOpinionDelSatAsync(
        string cs, string rutaDocumentos, string slugEmpresa, HttpClient bridge, string usuario, ILogger logger, string? contabDb)
        => ObtenerOpinionSatYGuardarAsync(cs, rutaDocumentos, slugEmpresa, bridge, usuario, logger, contabDb);

    public static Task<(bool ok, string conclusion, string msg)> ObtenerOpinionDelImssAsync(
        string cs, string rutaDocumentos, string slugEmpresa, string usuario, ILogger logger, CancellationToken ct)
        => ObtenerOpinionImssYGuardarAsync(cs, rutaDocumentos, slugEmpresa, usuario, logger, ct);

    /// <summary>
    /// Reads through ContabilidadServicio: keys are matched case-insensitively in the returned
    /// dictionary, a null Valor comes back as empty, and a key with no row is simply absent.
    /// </summary>
    public static Task<Dictionary<string, string>> LeerConfiguracionAsync(string cs, IEnumerable<string> claves)
        => ContabilidadServicio.LeerConfigContabAsync(cs, claves);

    /// <summary>
    /// Upserts one row in ECP_Configuracion: an existing key has its value overwritten, and a new
    /// key gets an inserted row.
    /// </summary>
    public static Task GuardarConfiguracionAsync(string cs, string clave, string valor)
        => ContabilidadServicio.GuardarConfigContabAsync(cs, clave, valor);
}
