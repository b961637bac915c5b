/*
 * The supplier portal's calls as PortalProveedorController names them, joined to the module's data
 * classes (PortalProveedorDatos, PortalProveedorPreciosDatos, PortalProveedorCuentasDatos,
 * ComprasPreciosDatos). Written from its callers; the two rows the controller reads by other
 * column names (the header and the owned order) are handed on under those names.
 */
using System.Data;
using EnlaceComercialPro.Modulos.Compras.Datos;

namespace Enlace.Compras.Services;

/// <summary>
/// Each member forwards to a module data class under a different name, so the mapping here is the
/// one to follow. Only ObtenerProEnlAsync and ObtenerCompradoDeOcAsync reshape the row they get
/// back.
/// </summary>
public static class PortalProveedorServices
{
    public static Task<string> ObtenerRfcAsync(IDbConnection db, long be) => PortalProveedorDatos.RfcProveedorAsync(db, be);

    public static Task<IEnumerable<(string RFC, string Nombre)>> ObtenerRfcsEmpresaActivaAsync(IDbConnection db) => PortalProveedorDatos.RfcsEmpresaPropiaAsync(db);

    /// <summary>
    /// Reads the supplier header for be and returns RazonSocial as CPROVAR and Email as DCORREO. A
    /// missing header yields null, so callers must test for it before reading fields.
    /// </summary>
    public static async Task<dynamic?> ObtenerProEnlAsync(IDbConnection db, long be)
    {
        var c = await PortalProveedorDatos.CabeceraAsync(db, be);
        return c == null ? null : new { CPROVAR = (string?)c.RazonSocial, DCORREO = (string?)c.Email };
    }

    public static Task<List<dynamic>> ObtenerMisOrdenesAsync(IDbConnection db, long be, string? search) => PortalProveedorDatos.MisOrdenesAsync(db, be, search);

    /// <summary>
    /// Returns the id of the supplier that owns the order, or null when the data class returns
    /// none.
    /// </summary>
    public static Task<long?> ObtenerSupplierIdDeOcAsync(IDbConnection db, long ocId) => PortalProveedorDatos.DuenoOcAsync(db, ocId);

    public static Task<List<dynamic>> ObtenerOcRenglonesAsync(IDbConnection db, long ocId) => PortalProveedorDatos.RenglonesOcAsync(db, ocId);

    public static Task<List<dynamic>> ObtenerMisCargasAsync(IDbConnection db, long be) => PortalProveedorDatos.MisCargasAsync(db, be);

    /// <summary>
    /// Returns the order only when OcPropiaAsync finds it for this be. ID_OrdenCompra is converted
    /// to long as Id and OC_Folio is passed on as Folio; a null row gives null.
    /// </summary>
    public static async Task<dynamic?> ObtenerCompradoDeOcAsync(IDbConnection db, long ocId, long be)
    {
        var oc = await PortalProveedorDatos.OcPropiaAsync(db, ocId, be);
        return oc == null ? null : new { Id = Convert.ToInt64(oc.ID_OrdenCompra), Folio = (string?)oc.OC_Folio };
    }

    public static Task<int> ContarCargasPorUuidAsync(IDbConnection db, long be, string uuid) => PortalProveedorDatos.CargasConUuidAsync(db, be, uuid);

    /// <summary>
    /// The ! only silences the nullable warning, so a null uuid still reaches InsertarCargaAsync as
    /// null.
    /// </summary>
    public static Task<int> CargarCfdiAsync(IDbConnection db, long be, string rfcEmisor, string? uuid, string serie, string folio, decimal total,
        DateTime? fecha, string xmlNombre, byte[] xmlBytes, string? pdfNombre, byte[]? pdfBytes, string user, string tipo, long? ocId, string? ocFolio) =>
        PortalProveedorDatos.InsertarCargaAsync(db, be, rfcEmisor, uuid!, serie, folio, total, fecha, xmlNombre, xmlBytes, pdfNombre, pdfBytes, user, tipo, ocId, ocFolio);

    public static Task<dynamic?> ObtenerCargaDeProveedorAsync(IDbConnection db, long id, long be) => PortalProveedorDatos.ArchivosCargaAsync(db, id, be);

    public static Task<dynamic?> ObtenerAccesoAsync(IDbConnection db, string rol, long be, string empresa) => PortalProveedorCuentasDatos.CuentaDeEmpresaAsync(db, rol, be, empresa);

    public static Task<string?> ObtenerEmisoraDelAgenteAsync(IDbConnection db, long be, bool esAdmin) => PortalProveedorDatos.NombreEntidadPortalAsync(db, be, esAdmin);

    public static Task<int?> ObtenerIdUsuarioAccesoAsync(IDbConnection db, string rol, long be, string empresa) => PortalProveedorCuentasDatos.IdCuentaDeEmpresaAsync(db, rol, be, empresa);

    public static Task<int> ContarUsuariosConNombreAsync(IDbConnection db, string usuario, int idPropio) => PortalProveedorCuentasDatos.UsuarioOcupadoAsync(db, usuario, idPropio);

    public static Task<int> AdminInsertarAccesoAsync(IDbConnection db, string usuario, string hash, string nombre, string rol, string permisos, long be, string? email, string empresa) =>
        PortalProveedorCuentasDatos.CrearCuentaAsync(db, usuario, hash, nombre, rol, permisos, be, email, empresa);

    /// <summary>
    /// Linking an account forwards to ExigirCambioPasswordAsync for the given user name; the portal
    /// name and the data method name differ.
    /// </summary>
    public static Task<int> VincularUsuarioAsync(IDbConnection db, string usuario) => PortalProveedorCuentasDatos.ExigirCambioPasswordAsync(db, usuario);

    public static Task<int> ObtenerIdUsuarioPorNombreAsync(IDbConnection db, string usuario) => PortalProveedorCuentasDatos.IdPorUsuarioAsync(db, usuario);

    /// <summary>
    /// Forwards the account id and company to MapearEmpresaAsync.
    /// </summary>
    public static Task<int> HabilitarModoPortalAsync(IDbConnection db, int idUsuario, string empresa) => PortalProveedorCuentasDatos.MapearEmpresaAsync(db, idUsuario, empresa);

    /// <summary>
    /// This update sends a new password hash, while AdminActualizarDatosAsync below sends none, so
    /// the caller picks one of the two.
    /// </summary>
    public static Task<int> AdminActualizarAccesoAsync(IDbConnection db, int idUsuario, string usuario, string hash, string? email) =>
        PortalProveedorCuentasDatos.ActualizarConPasswordAsync(db, idUsuario, usuario, hash, email);

    public static Task<int> AdminActualizarDatosAsync(IDbConnection db, int idUsuario, string usuario, string? email) =>
        PortalProveedorCuentasDatos.ActualizarSinPasswordAsync(db, idUsuario, usuario, email);

    public static Task<int> AdminToggleAccesoAsync(IDbConnection db, int idUsuario, bool activo) => PortalProveedorCuentasDatos.CambiarActivoAsync(db, idUsuario, activo);

    /// <summary>
    /// The supplier id comes from ComprasPreciosDatos, not from the portal data classes.
    /// </summary>
    public static Task<long> ObtenerSupplierIdDeBeAsync(IDbConnection db, long be) => ComprasPreciosDatos.SupplierIdAsync(db, be);

    public static Task<List<dynamic>> ObtenerMisPreciosAsync(IDbConnection db, long supplierId, string? q) => PortalProveedorPreciosDatos.MisPreciosAsync(db, supplierId, q);

    public static Task<HashSet<long>> ObtenerProductosSuyosAsync(IDbConnection db, long supplierId) => PortalProveedorPreciosDatos.ProductosDelProveedorAsync(db, supplierId);

    /// <summary>
    /// The submission header and its lines (InsertarRenglonPrecioAsync) take the caller's
    /// transaction, so both can be committed or rolled back together.
    /// </summary>
    public static Task<long> CrearEnvioPreciosAsync(IDbConnection db, IDbTransaction tx, long be, string? nota, string? usuario) => PortalProveedorPreciosDatos.CrearEnvioAsync(db, tx, be, nota, usuario);

    /// <summary>
    /// The transaction is optional here, so the current price can be read inside the same
    /// submission's transaction.
    /// </summary>
    public static Task<double?> ObtenerPrecioVigenteAsync(IDbConnection db, long productoId, long supplierId, IDbTransaction? tx) => ComprasPreciosDatos.CostoActualAsync(db, productoId, supplierId, tx);

    /// <summary>
    /// nuevo is the submitted price and prev the earlier one, if any; both are passed on unchanged.
    /// </summary>
    public static Task<int> InsertarRenglonPrecioAsync(IDbConnection db, IDbTransaction tx, long submitId, long pid, double nuevo, double? prev, string? vig,
        string? unidad, double? minimo, string? moneda, string? refProv) =>
        PortalProveedorPreciosDatos.AgregarRenglonEnvioAsync(db, tx, submitId, pid, nuevo, prev, vig, unidad, minimo, moneda, refProv);
}
