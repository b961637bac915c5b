/*
 * Written from its caller (ExpedientesPersonalController): the data calls it makes on its
 * connection, joined to the module's data classes (ExpedientesDatos, DocumentosDatos,
 * RecibosNominaDatos, TurnosAsignacionDatos, Bitacora) and to the platform's audit log. The
 * "commercial link" is the receipt cache of the commercial company with the same RFC. The worker-app
 * account table of the central database is not in the source, so TieneAccesoAppAsync answers false.
 */
using Dapper;
using EnlaceComercialPro.Modulos.Personal.Datos;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Personal;

/// <summary>
/// Every member is an extension on SqlConnection, so the controller calls them as db.Method(...).
/// Most of them forward to a data class unchanged, and the ones with bodies only reshape what comes
/// back.
/// </summary>
internal static class ExpedientesPersonalConexion
{
    /// <summary>
    /// The answer is true when the receipt cache table is present.
    /// </summary>
    public static Task<bool> TieneVinculoComercialAsync(this SqlConnection db) => RecibosNominaDatos.ExisteTablaAsync(db);

    /// <summary>
    /// Returns the count that RecibosNominaDatos.SincronizarAsync reports. comercialDb is forwarded
    /// even when it is null.
    /// </summary>
    public static Task<int> SincronizarComercialAsync(this SqlConnection db, string? comercialDb) =>
        RecibosNominaDatos.SincronizarAsync(db, comercialDb);

    /// <summary>
    /// This and TieneCodigoNominaAsync call the same method with the same arguments, so they always
    /// agree. Both pass the caller's transaction through.
    /// </summary>
    public static Task<bool> TieneVinculoNominaAsync(this SqlConnection db, SqlTransaction? tx) => ExpedientesDatos.ConCodigoNominaAsync(db, tx);

    public static Task<bool> TieneCodigoNominaAsync(this SqlConnection db, SqlTransaction? tx) => ExpedientesDatos.ConCodigoNominaAsync(db, tx);

    /// <summary>Sin estatus se listan todos; la marca de recibo sólo si su tabla está.</summary>
    public static async Task<IEnumerable<object>> ListExpedientesAsync(this SqlConnection db, string? q, string? estatus, int? centro,
        bool conComercial, bool conNomina) =>
        await ExpedientesDatos.ListaAsync(db, q, estatus ?? "todos", centro,
            conComercial && await db.TablaExisteAsync("ExpedientesRecibos", null), await ExpedientesDatos.ConCentrosAsync(db));

    /// <summary>
    /// Dapper maps the tuple by column position. NombreCompleto fills Nombre and CodigoNomina fills
    /// Codigo, so reordering the SELECT shifts the values into the wrong elements. Rows come back
    /// in ascending Id order.
    /// </summary>
    public static Task<IEnumerable<(int Id, string? Nombre, string? Curp, string? Rfc, string? Nss, string? Codigo, string? Estatus)>> ListExpedientesIdentidadAsync(this SqlConnection db) =>
        db.QueryAsync<(int Id, string? Nombre, string? Curp, string? Rfc, string? Nss, string? Codigo, string? Estatus)>(
            "SELECT Id, NombreCompleto, Curp, Rfc, Nss, CodigoNomina, Estatus FROM dbo.ExpedientesEmpleados ORDER BY Id");

    public static Task<int> VincularCodigoNominaAsync(this SqlConnection db, SqlTransaction tx, int id, string codigo) =>
        ExpedientesDatos.VincularCodigoAsync(db, tx, id, codigo);

    /// <summary>
    /// The name is sent as a parameter and prefixed with dbo. inside SQL. For example,
    /// "ExpedientesRecibos" is checked as OBJECT_ID(N'dbo.ExpedientesRecibos','U'). Only user
    /// tables in dbo count.
    /// </summary>
    public static async Task<bool> TablaExisteAsync(this SqlConnection db, string tabla, SqlTransaction? tx) =>
        await db.ExecuteScalarAsync<int>("SELECT CASE WHEN OBJECT_ID(N'dbo.' + @tabla, 'U') IS NULL THEN 0 ELSE 1 END",
            new { tabla }, tx) == 1;

    /// <summary>
    /// Rows come back as Dapper row objects ordered by Nombre, not by Id.
    /// </summary>
    public static Task<IEnumerable<object>> ListCentrosAsync(this SqlConnection db) =>
        db.QueryAsync<object>("SELECT Id, Nombre FROM dbo.CentrosTrabajo ORDER BY Nombre");

    public static Task<IEnumerable<dynamic>> ListTurnosAsync(this SqlConnection db) => TurnosAsignacionDatos.ActivosAsync(db);

    public static Task<dynamic?> GetExpedienteAsync(this SqlConnection db, int id) => ExpedientesDatos.ObtenerAsync(db, id);

    public static Task<IEnumerable<object>> ListExpedienteDocsAsync(this SqlConnection db, int id) => DocumentosDatos.DeExpedienteAsync(db, id);

    public static Task<bool> ExpedienteExisteAsync(this SqlConnection db, int id) => ExpedientesDatos.ExisteAsync(db, id);

    public static Task<(int id, string ruta)> GetExpDocIgualAsync(this SqlConnection db, int id, string sha256) =>
        DocumentosDatos.DuplicadoAsync(db, id, sha256);

    /// <summary>
    /// mime may be null here; GetExpedienteDocPathAsync later substitutes a default when reading
    /// the file back.
    /// </summary>
    public static Task<int> InsertExpedienteDocAsync(this SqlConnection db, int id, string tipo, string? descripcion, string nombre,
        string ruta, string? mime, long tamano, string sha256, string usuario) =>
        DocumentosDatos.InsertarAsync(db, id, tipo, descripcion, nombre, ruta, mime, tamano, sha256, usuario);

    public static Task<int> MarcarExpedienteModificadoAsync(this SqlConnection db, int id, string usuario) =>
        ExpedientesDatos.MarcarModificadoAsync(db, id, usuario);

    /// <summary>
    /// Writes to the module's Bitacora, with its last argument always null. RegistrarAuditoriaAsync
    /// below writes to the platform audit instead, and a caller wanting both must call both.
    /// </summary>
    public static Task RegistrarActividadAsync(this SqlConnection db, string usuario, string accion, string detalle, string? ip) =>
        EnlaceComercialPro.Modulos.Personal.Servicios.Bitacora.RegistrarAsync(db, usuario, accion, detalle, ip, null);

    public static Task RegistrarAuditoriaAsync(this SqlConnection db, string usuario, string accion, string detalle, string? ip) =>
        EnlaceComercialPro.Modulos.Plataforma.Servicios.RepositorioParametrosEng.RegistrarAuditoriaAsync(db, usuario, accion, detalle, ip);

    public static async Task<(string? Ruta, string? Mime, string? Nombre, int Tamano)> GetExpedienteDocPathAsync(this SqlConnection db, int docId)
    {
        // Tuple deconstruction is positional, so these names must follow the order
        // DocumentosDatos.ArchivoAsync returns: name, path, type, size.
        var (nombre, ruta, contentType, tamano) = await DocumentosDatos.ArchivoAsync(db, docId);
        // The result is reordered and the type is given a default. For example, ("a.pdf",
        // "docs/a.pdf", null, 1200) becomes ("docs/a.pdf", "application/octet-stream", "a.pdf",
        // 1200).
        return (ruta, contentType ?? "application/octet-stream", nombre, tamano);
    }

    public static async Task<(int ExpedienteId, string? Tipo, string? Nombre)> GetExpedienteDocInfoAsync(this SqlConnection db, int docId)
    {
        var (expedienteId, tipo, ruta) = await DocumentosDatos.ParaQuitarAsync(db, docId);
        // Only the last segment of the stored path is returned. For example,
        // "docs/12/contrato.pdf" gives "contrato.pdf", and a null path gives null.
        return (expedienteId, tipo, Path.GetFileName(ruta));
    }

    public static Task<int> EliminarExpedienteDocAsync(this SqlConnection db, int docId, string usuario) =>
        DocumentosDatos.QuitarAsync(db, docId, usuario);

    /// <summary>La tabla central de cuentas de la app no está en el fuente: sin ella no hay acceso que quitar.</summary>
    public static Task<bool> TieneAccesoAppAsync(this SqlConnection db) => Task.FromResult(false);

    /// <summary>
    /// Completes at once with 0 and uses none of its arguments, which matches TieneAccesoAppAsync
    /// always answering false.
    /// </summary>
    public static Task<int> QuitarAccesoAppAsync(this SqlConnection db, string empresa, int expedienteId, string motivo) => Task.FromResult(0);
}
