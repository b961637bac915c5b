/*
 * Piece of TmsService that joins what ITmsService and the other pieces call to the code that
 * already does each step under another name: the members of the other pieces and the static Datos
 * classes (TmsGastosDatos, TmsCobroViajeDatos, TmsTarifasDatos, TmsViajesDatos), which hold the
 * SQL.
 */
using EnlaceComercialPro.Modulos.Tms.Datos;
using EnlaceComercialPro.Modulos.Tms.Modelos;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Tms.Servicios;

public sealed partial class TmsService
{
    /// <summary>
    /// Logging through _log reaches the same logger as _logger, because the property reads the
    /// field on every access and holds no state of its own.
    /// </summary>
    private ILogger _log => _logger;

    // ---------------------------------------------------------------- ITmsService

    public Task<int> GuardarViajeAsync(TmsViaje v, string usuario) => CrearViajeAsync(v, usuario);

    /// <summary>
    /// The phone text is passed through unchanged, and the tuple is returned as is, with Importado
    /// beside the trip.
    /// </summary>
    public async Task<(TmsViaje? Viaje, bool Importado)> ResolverViajeChoferAsync(string telefono)
        => await ObtenerViajeActivoDelTelefonoAsync(telefono);

    /// <summary>
    /// Opens its own connection for this single read and returns the list from
    /// TmsGastosDatos.GastosDeViajeAsync, with no filtering or sorting here.
    /// </summary>
    public async Task<List<TmsGastoReal>> GastosDeViajeAsync(int viajeId)
    {
        using var cn = new SqlConnection(Conn);
        return await TmsGastosDatos.GastosDeViajeAsync(cn, viajeId);
    }

    public Task<int> AgregarGastoAsync(TmsGastoReal g, string usuario) => GuardarGastoRealAsync(g, usuario);

    public async Task<(bool ok, string mensaje)> AprobarGastoAsync(int gastoId, bool aprobado, string usuario)
    {
        var (ok, msg) = await CambiarEstadoAprobacionAsync(gastoId, aprobado, usuario);
        // A null message from CambiarEstadoAprobacionAsync becomes "", so callers of this method
        // never get a null mensaje, even on success.
        return (ok, msg ?? "");
    }

    /// <summary>
    /// A null name from NombreClienteAsync becomes "", so a client with no name and a missing
    /// client look the same to the caller.
    /// </summary>
    public async Task<string> NombreClienteVivoAsync(long beid) => await NombreClienteAsync(beid) ?? "";

    public async Task<(bool ok, string mensaje)> EditarGastoAsync(int gastoId, string concepto, string descripcion,
                                                                  decimal importe, DateTime? fecha, string usuario)
    {
        using var cn = new SqlConnection(Conn);
        // The description is made non-null and trimmed before Recortar limits it to 500, and the
        // user is limited to 50. The concept goes through NormalizarConcepto, and importe is
        // passed unchanged, including zero.
        var filas = await TmsGastosDatos.EditarAsync(cn, gastoId, NormalizarConcepto(concepto), Recortar((descripcion ?? "").Trim(), 500),
                                                     fecha, importe, Recortar(usuario, 50));
        // Only exactly one changed row counts as success. Zero rows, as for an unknown id, gives
        // the error message, and success carries "" rather than null.
        return filas == 1 ? (true, "") : (false, "No se pudo actualizar el gasto.");
    }

    /// <summary>
    /// Returns nothing, so whether a row existed is not reported. Database errors reach the caller
    /// because nothing is caught here.
    /// </summary>
    public async Task EliminarGastoAsync(int gastoId)
    {
        using var cn = new SqlConnection(Conn);
        await TmsGastosDatos.EliminarAsync(cn, gastoId);
    }

    public async Task<(bool Ok, string Mensaje, decimal MontoRemesa, bool YaEstabaOperado)>
        VincularCartaPorteAsync(int viajeId, string uuid, string folio, decimal monto,
            bool permitirMontoManual = true, bool permitirCerrado = false)
    {
        var r = await PrepararYMontoGastoAsync(viajeId, uuid, folio, monto, permitirMontoManual, permitirCerrado);
        // The result fields are renamed for the interface: err becomes Mensaje with null mapped to
        // "", montoOptimo becomes MontoRemesa, and usadoCfdi becomes YaEstabaOperado.
        return (r.ok, r.err ?? "", r.montoOptimo, r.usadoCfdi);
    }

    public async Task<(bool ok, string mensaje)> LigarDocumentoCartaPorteAsync(int viajeId, long documentId)
    {
        var (ok, error) = await EnlazarCartaPorteAsync(viajeId, documentId);
        return (ok, error ?? "");
    }

    /// <summary>
    /// The task is returned without being awaited here, so any exception it carries surfaces at the
    /// caller's await.
    /// </summary>
    public Task<CartaPorteDocInfo?> SincronizarCartaPorteDocumentoAsync(TmsViaje v) => ExpirarOrdenSiCartaPorteCanceladaAsync(v);

    public Task<int?> ViajeDeGastoAsync(int gastoId) => ObtenerViajeIdDeGastoAsync(gastoId);

    public async Task<(int Id, string Placa)?> UltimaUnidadDeOperadorAsync(int operadorId)
        => await ObtenerUnidadDelOperadorAsync(operadorId);

    public async Task<(int Id, string Placa)?> UnidadPorPlacaEnTextoAsync(string? texto)
        => await BuscarUnidadDesdeTextoAsync(texto);

    /// <summary>
    /// The operator and unit ids are forwarded in the same order, and the int result is returned as
    /// is.
    /// </summary>
    public Task<int> ReasignarUnidadUltimoGastoAsync(int operadorId, int unidadId) => BuscarUnidadPorPlacaAsync(operadorId, unidadId);

    public async Task<List<TmsGastoReal>> GastosDeUnidadPendientesAsync(int operadorId)
    {
        using var cn = new SqlConnection(Conn);
        return await TmsGastosDatos.GastosDeUnidadPendientesAsync(cn, operadorId);
    }

    /// <summary>
    /// Does the same kind of check as TelefonoRegistradoAsync, but goes through NormalizarTelefono
    /// and the active-operator phone list. There is no try/catch, so database errors reach the
    /// caller instead of becoming false.
    /// </summary>
    public async Task<bool> EsOperadorActivoAsync(string telefono)
    {
        var ult = NormalizarTelefono(telefono);
        // A phone that normalizes to null is reported as not active, and no connection is opened.
        if (ult == null) return false;
        using var cn = new SqlConnection(Conn);
        // Stored numbers are normalized in memory with the same function, so a match needs equal
        // normalized forms, and Any stops at the first match.
        return (await TmsGastosDatos.TelefonosOperadoresActivosAsync(cn)).Any(t => NormalizarTelefono(t) == ult);
    }

    public async Task<int> GuardarTarifaCompletaAsync(TmsTarifaRuta t, string usuario)
    {
        using var cn = new SqlConnection(Conn);
        // Null states become "" here rather than null. The last argument joins the trimmed,
        // invariant-upper-cased ends: origin " qro" and destination "mty" give
        // "TmsTarifaRuta_QRO_MTY".
        return await TmsTarifasDatos.GuardarManualAsync(cn, t, t.EstadoOrigen ?? "", t.EstadoDestino ?? "", usuario,
                                                        $"TmsTarifaRuta_{(t.Origen ?? "").Trim().ToUpperInvariant()}_{(t.Destino ?? "").Trim().ToUpperInvariant()}");
    }

    public Task<TmsDashboard> DashboardAsync() => GetDashboardAsync();

    // ---------------------------------------------------------------- static names other services call

    /// <summary>Origen con que se registran los gastos capturados en la app del chofer.</summary>
    public const string OrigenGastoApp = "App";

    /// <summary>Concepto al que cae NormalizarConcepto cuando no reconoce el texto.</summary>
    public const string ConceptoSinReconocer = "Otros";

    /// <summary>Concepto que se guarda cuando la app no trae uno reconocible.</summary>
    public const string ConceptoNoIdentificado = "Otros";

    /// <summary>
    /// The nullable amount and the ambiguo flag from ParsearImporte are passed through unchanged.
    /// </summary>
    public static (decimal? impt, bool ambiguo) ExtraerImporte(string? texto) => TmsChoferGastoService.ParsearImporte(texto);

    /// <summary>
    /// These static forwarders take the caller's SqlConnection and neither create nor dispose it,
    /// so the caller owns its lifetime and any transaction on it.
    /// </summary>
    public static Task<MovilChViaje?> ViajeDelOperadorAsync(SqlConnection cn, int operadorId, int viajeId) => TmsChoferMovilDatos.ViajeDelOperadorAsync(cn, operadorId, viajeId);

    public static Task<int> RegistrarEventoAsync(SqlConnection cn, int viajeId, int operadorId, string tipo, decimal? lat, decimal? lng, decimal? precisionM, DateTime? fechaDispositivo)
        => TmsChoferMovilDatos.InsertarEventoAsync(cn, viajeId, operadorId, tipo, lat, lng, precisionM, fechaDispositivo);

    public static Task<int> GastoPorClaveAsync(SqlConnection cn, int operadorId, string clave) => TmsChoferMovilDatos.GastoPorClaveAsync(cn, operadorId, clave);

    public static Task<bool> UnidadActivaAsync(SqlConnection cn, int unidadId) => TmsChoferMovilDatos.UnidadActivaAsync(cn, unidadId);

    public static Task AjustarGastoDeAppAsync(SqlConnection cn, int gastoId, decimal? monto, string? concepto, string? descripcion, string? clave)
        => TmsChoferMovilDatos.AjustarGastoDeAppAsync(cn, gastoId, monto, concepto, descripcion, clave);

    /// <summary>
    /// Returns the decimal from TmsChoferMovilDatos.ImporteAsync unchanged under this name.
    /// </summary>
    public static Task<decimal> MontoPermitidoDeAppAsync(SqlConnection cn, int gastoId) => TmsChoferMovilDatos.ImporteAsync(cn, gastoId);

    public static Task<List<MovilChGasto>> GastosRecientesAsync(SqlConnection cn, int operadorId, int dias) => TmsChoferMovilDatos.GastosRecientesAsync(cn, operadorId, dias);

    public static Task<string?> ImportadaPdfBase64Async(SqlConnection cn, long documentId) => TmsChoferMovilDatos.PdfDocumentoAsync(cn, documentId);

    // ---------------------------------------------------------------- names the other pieces call

    private static HashSet<string> Toks(string? s) => Tokens(s ?? "");

    /// <summary>Últimos diez dígitos del teléfono, o null si no trae ninguno.</summary>
    private static string? NormalizarTelefono(string? telefono)
    {
        // A null phone is passed as "", so UltimosDiezDigitos always receives a string.
        var ult = UltimosDiezDigitos(telefono ?? "");
        // An empty result becomes null, which EsOperadorActivoAsync treats as no phone and answers
        // false without a query.
        return string.IsNullOrEmpty(ult) ? null : ult;
    }

    private static string MascaraTelefono(string ult10) => EnmascararTelefono(ult10);

    private async Task<int?> ObtenerViajeIdDeGastoAsync(SqlConnection cn, int gastoId) => await TmsGastosDatos.ViajeDeGastoAsync(cn, gastoId);

    private static Task<List<TmsOperadorTel>> CargarOperadoresTelefonosAsync(SqlConnection cn) => TmsGastosDatos.OperadoresConTelefonoAsync(cn);

    private static Task<int> ContarUsoUuidGastoEnOtroViajeAsync(SqlConnection cn, string uuid, int viajeId) => TmsCobroViajeDatos.ViajesConUuidAsync(cn, uuid, viajeId);

    private static Task<TmsCfdiEmitido?> ObtenerCfdiEmitidoPorUuidAsync(SqlConnection cn, string uuid) => TmsCobroViajeDatos.CfdiEmitidoAsync(cn, uuid);

    private static Task<long> ObtenerClienteViajeAsync(SqlConnection cn, int viajeId) => TmsCobroViajeDatos.ClienteDelViajeAsync(cn, viajeId);

    /// <summary>
    /// All six values, lockres included, are forwarded to VincularAsync in the same order.
    /// </summary>
    private static Task<int> InsertarGastoViajeAsync(SqlConnection cn, int viajeId, string uuid, string? folio, decimal monto, bool permitirCerrado, string lockres)
        => TmsCobroViajeDatos.VincularAsync(cn, viajeId, uuid, folio, monto, permitirCerrado, lockres);

    /// <summary>
    /// These private aliases hold the same text as the TmsEstados constants, so comparing against
    /// either gives the same result.
    /// </summary>
    private const string EstEnRuta = TmsEstados.EnRuta;
    private const string EstProgramado = TmsEstados.Programado;
    /// <summary>
    /// It is static readonly rather than const, so the value is read from
    /// TmsChoferGastoService.TOPE_GASTO_WHATSAPP once, when the class initializes.
    /// </summary>
    private static readonly decimal MontoMaximoCfdiGasto = TmsChoferGastoService.TOPE_GASTO_WHATSAPP;
    /// <summary>
    /// The pattern matches only upper-case hexadecimal in the 8-4-4-4-12 layout, with nothing
    /// before or after. Lower-case input therefore matches only after being upper-cased, as
    /// CFDIManager does.
    /// </summary>
    private static readonly System.Text.RegularExpressions.Regex UuidGastoRegex =
        new(@"^[0-9A-F]{8}-[0-9A-F]{4}-[0-9A-F]{4}-[0-9A-F]{4}-[0-9A-F]{12}$", System.Text.RegularExpressions.RegexOptions.Compiled);

    /// <summary>
    /// A null folio becomes "", is trimmed and cut to maxLen, and a null from Recortar turns into
    /// "", so the result is never null.
    /// </summary>
    private static string NormalizarFolioGasto(string folio, int maxLen) => Recortar((folio ?? "").Trim(), maxLen) ?? "";

    /// <summary>
    /// Only trims, with no length limit, unlike NormalizarFolioGasto.
    /// </summary>
    private static string FolioParaSitio(string? folio) => (folio ?? "").Trim();

    /// <summary>Folio de la Carta Porte que el panel muestra como vigente, o null si no hay.</summary>
    private static string? VigenteEnPanel(TmsViaje v) => string.IsNullOrWhiteSpace(v.FolioCartaPorte) ? null : v.FolioCartaPorte;

    /// <summary>Importe proyectado del viaje para un concepto del catálogo <see cref="Conceptos"/>.</summary>
    private static decimal ProyectadoDeConcepto(TmsViaje v, string concepto) => concepto switch
    {
        "Flete/Proyectado" => v.ProyCostoFijo,
        "Peajes" => v.ProyPeajes,
        "Combustible" => v.ProyCombustible,
        "Operador" => v.ProyOperador,
        "Viáticos" => v.ProyViaticos,
        "Otros" => v.ProyOtros,
        _ => 0m,
    };

    /// <summary>
    /// Each forwarder passes its parameters in the same order to the Datos method it wraps;
    /// precioFuente, for example, goes last to InsertarAsync.
    /// </summary>
    private static Task<int> InsertarViajeAsync(SqlConnection cn, TmsViaje v, string usuario, string precioFuente) => TmsViajesDatos.InsertarAsync(cn, v, usuario, precioFuente);
    private static Task HidratarClienteAsync(SqlConnection cn, int viajeId, long beid) => TmsViajesDatos.LigarClienteAsync(cn, viajeId, beid);
    private static Task ActualizarPagoOperadorAsync(SqlConnection cn, int viajeId, decimal pct) => TmsViajesDatos.GuardarPagoOperadorPctAsync(cn, viajeId, pct);
    private static Task<List<TmsViaje>> ListarViajesAsync(SqlConnection cn, string? estado, int top) => TmsViajesDatos.ListarAsync(cn, estado, top);
    private static Task<CartaPorteDocInfo?> GetInfoDocumentoCartaPorteAsync(SqlConnection cn, long documentId) => TmsCobroViajeDatos.InfoDocumentoAsync(cn, documentId);
    private static Task<int> ViajeConDocumentoAsync(SqlConnection cn, long documentId, int viajeId) => TmsCobroViajeDatos.OtroViajeConDocumentoAsync(cn, documentId, viajeId);
    private static Task<int> EnlazarCartaPorteAsync(SqlConnection cn, int viajeId, long documentId) => TmsCobroViajeDatos.LigarDocumentoAsync(cn, viajeId, documentId);
    private static Task<string?> ObtenerNombreClienteAsync(SqlConnection cn, long beid) => TmsTarifasDatos.NombreClienteVivoAsync(cn, beid);

    private static class SqlConnectionFactory
    {
        /// <summary>
        /// Returns a new connection that is not yet open; the caller opens and disposes it.
        /// </summary>
        public static SqlConnection Create(string cs) => new(cs);
    }

    private static class TmsRutasRepository
    {
        public static Task<List<TmsTarifaRuta>> ListarRutasAsync(SqlConnection cn) => TmsTarifasDatos.ListarAsync(cn);
    }

    private static class CFDIManager
    {
        /// <summary>
        /// Null becomes "", and padding is trimmed and letters upper-cased before matching. Case
        /// and surrounding spaces do not affect the result, but an inner space or a missing hyphen
        /// fails.
        /// </summary>
        public static bool VerificarValidezUUID(string? uuid) => UuidGastoRegex.IsMatch((uuid ?? "").Trim().ToUpperInvariant());
    }

    /// <summary>Estados del viaje que usan las reglas de cambio de estado.</summary>
    private static class TmsEstados
    {
        /// <summary>
        /// CambiarEstadoAsync compares these strings with ==, which is ordinal and case-sensitive,
        /// so a stored "enruta" would not match EnRuta.
        /// </summary>
        public const string Programado = "Programado";
        public const string EnRuta = "EnRuta";
        public const string Cerrado = "Cerrado";
        public const string Cancelado = "Cancelado";
    }

    private static class TmsRepositorio
    {
        /// <summary>
        /// Returns the affected-row count. CambiarEstadoAsync treats only 1 as success; for any
        /// other count it reads the trip back through ObtenerViajeAsync to choose a message.
        /// </summary>
        public static Task<int> CambiarEstadoViajeAsync(SqlConnection cn, int viajeId, string estado, bool puedeCerrar)
            => TmsViajesDatos.CambiarEstadoAsync(cn, viajeId, estado, puedeCerrar);

        public static Task<TmsViaje?> ObtenerViajeAsync(SqlConnection cn, int viajeId) => TmsViajesDatos.ObtenerAsync(cn, viajeId);
    }

    private static class TmsOperadorDb
    {
        /// <summary>
        /// Forwards the operator and unit ids to TmsGastosDatos.ReasignarUnidadUltimoGastoAsync and
        /// returns its nullable int.
        /// </summary>
        public static Task<int?> ObtenerUnidadOperadorPorIdAsync(SqlConnection cn, int operadorId, int unidadId)
            => TmsGastosDatos.ReasignarUnidadUltimoGastoAsync(cn, operadorId, unidadId);

        public static Task<TmsUnidadPlaca?> ObtenerUnidadOperadorAsync(SqlConnection cn, int operadorId)
            => TmsGastosDatos.UltimaUnidadDeOperadorAsync(cn, operadorId);

        public static Task<List<TmsUnidadPlaca>> ListarUnidadesActivasAsync(SqlConnection cn) => TmsGastosDatos.UnidadesConPlacaAsync(cn);

        public static Task<List<TmsViaje>> ListarViajesActivosAsync(SqlConnection cn) => TmsViajesDatos.ActivosConTelefonoAsync(cn);

        /// <summary>
        /// Returns the int from CfdiCanceladoAsync for the uuid, unchanged.
        /// </summary>
        public static Task<int> ContarCartaPorteCanceladaAsync(SqlConnection cn, string uuid) => TmsCobroViajeDatos.CfdiCanceladoAsync(cn, uuid);

        public static Task<int> DesvincularCartaPorteAsync(SqlConnection cn, int viajeId, string uuid) => TmsCobroViajeDatos.LimpiarCobroAsync(cn, viajeId, uuid);
    }

    /// <summary>Helpers de conexión y texto que usan las piezas de la clase.</summary>
    private static class Db
    {
        /// <summary>
        /// Null stays null, and only strings longer than max are cut, keeping their first max
        /// characters: "ABCDEF" with 4 gives "ABCD". A negative max makes Substring throw.
        /// </summary>
        public static string? Txt(string? s, int max) => s == null ? null : (s.Length <= max ? s : s.Substring(0, max));

        public static async Task<SqlConnection> AbrirAsync(string cs)
        {
            var cn = new SqlConnection(cs);
            // The open is awaited before returning, so the caller gets either an open connection
            // or the exception from OpenAsync. The caller owns the connection and must dispose it.
            await cn.OpenAsync();
            return cn;
        }
    }
}

/// <summary>Extensiones que llaman las piezas de TmsService, unidas a los Datos del módulo.</summary>
internal static class TmsServiceConexionExtensions
{
    /// <summary>
    /// These extensions carry stored-procedure-style names, but each one only forwards its
    /// arguments to the matching Datos method.
    /// </summary>
    public static Task<List<TmsClienteLite>> SpTmsClienteBuscar(this SqlConnection cn, string texto, string patron, int max)
        => TmsTarifasDatos.BuscarClientesAsync(cn, texto, patron, max);

    public static Task<int> SpTmsGastoAprobacion(this SqlConnection cn, int gastoId, bool aprobado, string? usuario)
        => TmsGastosDatos.AprobarAsync(cn, gastoId, aprobado, usuario);

    /// <summary>
    /// The nullable int from InsertarAsync is returned unchanged, so callers must handle null.
    /// </summary>
    public static Task<int?> SpTmsGastoRealUpsert(this SqlConnection cn, TmsGastoReal g, string? usuario)
        => TmsGastosDatos.InsertarAsync(cn, g, usuario);

    /// <summary>La conexión misma: las lecturas del tablero no se guardan en caché aquí.</summary>
    public static System.Data.IDbConnection CacheSegundosAsync(this System.Data.IDbConnection cn, int segundos) => cn;

    /// <summary>
    /// Ordinal comparison that ignores case: two nulls are equal, null never equals a non-null
    /// string, and "enruta".EqualsIC("EnRuta") is true.
    /// </summary>
    public static bool EqualsIC(this string? a, string? b) => string.Equals(a, b, StringComparison.OrdinalIgnoreCase);
}
