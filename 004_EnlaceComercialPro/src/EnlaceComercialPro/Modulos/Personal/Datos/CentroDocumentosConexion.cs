/*
 * Written from its caller (CentrosDocumentosController): the connection-side names under which the
 * controller reaches the work-centre document repository. Each one runs the query that already
 * stands in CentroDocumentosDatos, the centre check of PersonalDatos and the audit row of
 * BritevexConfiguracionDatos; the file look-up hands back path, content type and name in the order
 * the controller reads them.
 */
using Microsoft.Data.SqlClient;
using EnlaceComercialPro.Modulos.Personal.Datos;

namespace EnlaceComercialPro.Modulos.Personal;

internal static class CentroDocumentosConexion
{
    public static Task<bool> TablaCentroDocumentoExisteAsync(this SqlConnection db) => CentroDocumentosDatos.TablaAsync(db);

    public static Task<IEnumerable<dynamic>> DocumentosCentroListarAsync(this SqlConnection db, string periodo, int centro) =>
        CentroDocumentosDatos.DelMesAsync(db, periodo, centro);

    public static Task<bool> CentroExisteAsync(this SqlConnection db, int centro) =>
        SynoBex.Modulos.Asistencia.Datos.PersonalDatos.CentroExisteAsync(db, centro);

    public static Task<int?> DocumentosCentroHashAsync(this SqlConnection db, string periodo, string sha, int? centro) =>
        CentroDocumentosDatos.DuplicadoAsync(db, periodo, sha, centro);

    public static Task<int> DocumentosCentroInsertarAsync(this SqlConnection db, string periodo, int? centro, string tipo, string? descripcion,
        string nombre, string ruta, string contentType, long tamano, string sha, string usuario) =>
        CentroDocumentosDatos.InsertarAsync(db, periodo, centro, tipo, descripcion, nombre, ruta, contentType, tamano, sha, usuario);

    public static async Task<(string? Ruta, string? ContentType, string? Nombre)> DocumentosCentroObtenerAsync(this SqlConnection db, int id)
    {
        var (ruta, nombre, tipo) = await CentroDocumentosDatos.ArchivoAsync(db, id);
        return (ruta, tipo, nombre);
    }

    public static Task<(string? Ruta, string? Origen, string? Nombre)> DocumentosCentroObtenerParaBorrarAsync(this SqlConnection db, int id) =>
        CentroDocumentosDatos.ParaQuitarAsync(db, id);

    public static Task<int> DocumentosCentroCancelarAsync(this SqlConnection db, int id, string usuario) =>
        CentroDocumentosDatos.QuitarAsync(db, id, usuario);

    public static Task BitacoraRegistrarAsync(this SqlConnection db, string usuario, string accion, string detalle, string? ip) =>
        EnlaceComercialPro.Modulos.Plataforma.Datos.BritevexConfiguracionDatos.BitacoraConIpAsync(db, usuario, accion, detalle, ip);
}
