/*
 * Static data-access helpers, each wrapping one Dapper call on a connection the caller supplies,
 * for change requests on an expediente's phone, e-mail and emergency contact. Schema probes let
 * callers check whether the request table and the access-code column exist before using them.
 * Access links are stored by hash, counted over a time window, looked up while valid and marked as
 * used. Requests are inserted with duplicate keys turned into 0, read by record, field or id, and
 * updated by the resolve, cancel, capture and reopen statements. Methods that take a transaction
 * let the caller put reading a request, inserting its document, writing the value and resolving it
 * into one commit or rollback.
 */
using System.Data;
using Dapper;
using EnlaceComercialPro.Modulos.Personal.Modelos;

namespace EnlaceComercialPro.Modulos.Personal.Datos;

/// <summary>Solicitudes de cambio de datos (propuesto por el enlace, aplica el admin).
/// Tablas dceluser.ENLACE_SOLICITUD_CAMBIO y dceluser.ENLACE_TOKEN.</summary>
public static class SolicitudesCambioDatos
{
    /// <summary>
    /// Only dceluser.ENLACE_SOLICITUD_CAMBIO is probed, so a true result says nothing about
    /// dceluser.ENLACE_TOKEN.
    /// </summary>
    public static async Task<bool> TablasAsync(IDbConnection db)
    {
        // OBJECT_ID yields NULL when no object has that name, which the CASE turns into 0.
        var t = await db.ExecuteScalarAsync<int?>(
            "SELECT CASE WHEN OBJECT_ID(N'dceluser.ENLACE_SOLICITUD_CAMBIO') IS NULL THEN 0 ELSE 1 END");
        // A null scalar becomes 0 through GetValueOrDefault, so any answer other than 1 gives
        // false.
        return t.GetValueOrDefault() == 1;
    }

    /// <summary>Si existe la columna de contraseña del expediente.</summary>
    public static async Task<bool> TieneCodigoAsync(IDbConnection db)
    {
        // COL_LENGTH yields NULL when either the table or the column is missing, and the CASE maps
        // that to 0.
        var c = await db.ExecuteScalarAsync<int?>(
            "SELECT CASE WHEN COL_LENGTH('dceluser.EXPEDIENTE_ELECTRONICO','CODIGO_ACCESO_T2') IS NULL THEN 0 ELSE 1 END");
        return c.GetValueOrDefault() == 1;
    }

    /// <summary>Contraseña de portal del expediente (la clave que da el asesor
    /// al enlace junto con el número). Null si no tiene.</summary>
    public static Task<string?> CodigoDeAsync(IDbConnection db, int expedienteId)
        => db.ExecuteScalarAsync<string?>(
            "SELECT CODIGO_ACCESO_T2 FROM dceluser.EXPEDIENTE_ELECTRONICO WHERE ID_EXPEDIENTE=@expedienteId", new { expedienteId });

    /// <summary>Estatus de conversión del expediente. Null si no se conoce.</summary>
    public static Task<string?> EstatusAsync(IDbConnection db, int expedienteId)
        => db.ExecuteScalarAsync<string?>(
            "SELECT ESTATUS_SISTEMA FROM dceluser.EXPEDIENTE_ELECTRONICO WHERE ID_EXPEDIENTE=@expedienteId", new { expedienteId });

    /// <summary>
    /// Returns the count produced by Sql.SolCambio_EnlacesRecientes for this record, origin and
    /// window in minutes; the time filtering lives in that SQL.
    /// </summary>
    public static Task<int> EnlacesRecientesAsync(IDbConnection db, int expedienteId, string origen, int minutos)
        => db.ExecuteScalarAsync<int>(Sql.SolCambio_EnlacesRecientes, new { expedienteId, origen, minutos });

    /// <summary>
    /// Only the hash is passed to the database, so EnlaceVigenteAsync can find this link later only
    /// when given the same hash value.
    /// </summary>
    public static Task InsertarEnlaceAsync(IDbConnection db, string hash, int expedienteId, string origen, int minutos, string creadoPor)
        => db.ExecuteAsync(Sql.SolCambio_EnlaceInsertar, new { hash, expedienteId, origen, minutos, creadoPor });

    /// <summary>
    /// conCodigo chooses which SQL text Sql.SolCambio_EnlaceVigente builds; null comes back when no
    /// row matches the hash under that query.
    /// </summary>
    public static Task<EnlaceDatosFila?> EnlaceVigenteAsync(IDbConnection db, string hash, bool conCodigo)
        => db.QueryFirstOrDefaultAsync<EnlaceDatosFila>(Sql.SolCambio_EnlaceVigente(conCodigo), new { hash });

    /// <summary>
    /// Takes the link's row id rather than its hash, so the caller must already hold the row it
    /// looked up.
    /// </summary>
    public static Task MarcarUsoAsync(IDbConnection db, int id)
        => db.ExecuteAsync(Sql.SolCambio_EnlaceMarcarUso, new { id });



    /// <summary>Áreas WorkCore (staging) del expediente: cartera comercial y
    /// domicilio → alimentan la tableta del Enlace sin tocar OfferProcess.</summary>
    public static async Task<DatosCpq?> DatosCpqAsync(IDbConnection db, string codigo)
    {
        // Null, empty or whitespace codes return null without touching the database.
        if (string.IsNullOrWhiteSpace(codigo)) return null;
        // Continues only when this parameterless scalar is exactly 1; null or any other value
        // makes the method return null.
        var idWC = await db.ExecuteScalarAsync<int?>(Sql.SolCambio_WorkCoreExpedienteId);
        if (idWC != 1) return null;
        // The code is trimmed before binding, so surrounding spaces don't prevent a match; if
        // several rows match, the first one is returned.
        return await db.QueryFirstOrDefaultAsync<DatosCpq>(
            Sql.SolCambio_WorkCoreDatos, new { codigo = codigo.Trim() });
    }

    /// <summary>Bloque "contacto de emergencia" del expediente (o null).</summary>
    public static Task<ContactoEmergencia?> EmergenciaAsync(IDbConnection db, int expedienteId)
        => db.QueryFirstOrDefaultAsync<ContactoEmergencia>(
            Sql.SolCambio_Emergencia, new { expedienteId });

    /// <summary>Registra una solicitud de cambio (dentro de la transacción tx, si la hay).
    /// Devuelve 0 si la solicitud ya existía (llave duplicada).</summary>
    public static async Task<int> InsertarAsync(IDbConnection db, SolicitudCambioFila s, IDbTransaction? tx = null)
    {
        // SQL Server error numbers 2601 and 2627 are the duplicate-key errors for unique indexes
        // and unique constraints; every other SqlException, and any other exception, still reaches
        // the caller.
        try { return await db.ExecuteScalarAsync<int>(Sql.SolCambio_Insertar, s, tx); }
        catch (Microsoft.Data.SqlClient.SqlException ex) when (ex.Number == 2601 || ex.Number == 2627)
        {
            // A 0 result means nothing was inserted; when a transaction was passed, committing or
            // rolling it back stays with the caller.
            return 0; // anti doble-clic
        }
    }

    /// <summary>Si ya hay una solicitud PENDIENTE para ese campo del expediente.</summary>
    public static Task<bool> HayPendienteAsync(IDbConnection db, int expedienteId, string campo)
        => db.ExecuteScalarAsync<bool>(Sql.SolCambio_HayPendiente, new { expedienteId, campo });

    /// <summary>Solicitudes de cambio del expediente (más recientes primero).</summary>
    public static async Task<List<SolicitudCambioFila>> DeExpedienteAsync(IDbConnection db, int expedienteId, int max)
        => (await db.QueryAsync<SolicitudCambioFila>(Sql.SolCambio_PorExpediente, new { expedienteId, max })).ToList();

    /// <summary>
    /// Passing tx lets this read run inside the same transaction as the later updates, so it sees
    /// rows that transaction has already changed.
    /// </summary>
    public static Task<SolicitudCambioFila?> PorIdAsync(IDbConnection db, int id, IDbTransaction? tx = null)
        => db.QueryFirstOrDefaultAsync<SolicitudCambioFila>(Sql.SolCambio_PorId, new { id }, tx);

    /// <summary>Atómico: marca el estado solo si seguía pendiente (evita doble aplicación).</summary>
    public static Task<int> ResolverAsync(IDbConnection db, int id, string estado, string nota, string usuario, int? documentoId, IDbTransaction? tx = null)
        => db.ExecuteAsync(Sql.SolCambio_Resolver, new { id, estado, nota, usuario, documentoId }, tx);

    /// <summary>Cancelar una solicitud (por el enlace, sin aplicar).</summary>
    public static Task<int> CancelarAsync(IDbConnection db, int id, int expedienteId)
        => db.ExecuteAsync(Sql.SolCambio_CancelarPorEnlace, new { id, expedienteId });

    /// <summary>Marca una solicitud como capturada por el usuario.</summary>
    public static Task<int> MarcarCapturadoAsync(IDbConnection db, int id, string usuario)
        => db.ExecuteAsync(Sql.SolCambio_MarcarCapturado, new { id, usuario });




    /// <summary>Solicitud PENDIENTE del expediente para un campo dado (o null).</summary>
    public static Task<SolicitudCambioFila?> PendienteDeCampoAsync(IDbConnection db, int expedienteId, string campo, IDbTransaction? tx = null)
        => db.QueryFirstOrDefaultAsync<SolicitudCambioFila>(Sql.SolCambio_PendientePorCampo, new { expedienteId, campo }, tx);

    /// <summary>Última solicitud del expediente para un campo (cualquier estado) o null.</summary>
    public static Task<SolicitudCambioFila?> UltimaDeCampoAsync(IDbConnection db, int expedienteId, string campo)
        => db.QueryFirstOrDefaultAsync<SolicitudCambioFila>(Sql.SolCambio_UltimaPorCampo, new { expedienteId, campo });

    /// <summary>Reabrir una solicitud (PENDIENTE) tras un error al aplicarla.</summary>
    public static Task<int> ReabrirAsync(IDbConnection db, int id)
        => db.ExecuteAsync(Sql.SolCambio_Reabrir, new { id });

    /// <summary>Cancelar con nota (motivo del error), dentro de la transacción.</summary>
    public static Task<int> CancelarConNotaAsync(IDbConnection db, int id, string nota, IDbTransaction? tx = null)
        => db.ExecuteAsync(Sql.SolCambio_CancelarConNota, new { id, nota }, tx);

    /// <summary>¿El celular pertenece a OTRO expediente? Compara por los ÚLTIMOS
    /// 10 dígitos (evita falsos repetido por 52 / lada).</summary>
    public static async Task<bool> CelularDeOtroAsync(IDbConnection db, int expedienteId, string diez, IDbTransaction? tx = null)
    {
        // Compara en C#.NET (número a número), NO con SQL: así el anti-repetido no depende
        // del collation de la base. Trae candidatos que contienen los últimos 4 dígitos
        // (el SQL solo acota) y limpia cada uno aquí.
        var candidatos = await db.QueryAsync<string>(Sql.SolCambio_CandidatosCelOtro,
            new { expedienteId, like = "%" + diez[^4..] + "%" }, tx);
        // The candidate query above needs diez to have at least four characters, or diez[^4..]
        // throws; a match is possible only when diez is exactly ten characters, since it is
        // compared with a ten-character slice.
        return candidatos.Any(t =>
        {
            // Null candidates become empty strings, and every non-digit character, such as spaces,
            // dashes, plus signs or parentheses, is dropped before comparing.
            var d = new string((t ?? "").Where(char.IsDigit).ToArray());
            // Example: stored "+52 (55) 1234-5678" yields digits 525512345678, whose last ten are
            // 5512345678, which equals diez "5512345678"; a stored value with fewer than ten
            // digits never matches.
            return d.Length >= 10 && d[^10..] == diez;
        });
    }

    /// <summary>Escribe el teléfono propuesto al expediente (solo al ACEPTAR),
    /// dentro de la transacción.</summary>
    public static Task PonerTelefonoAsync(IDbConnection db, int expedienteId, string telefono, string usuario, IDbTransaction tx)
        => db.ExecuteAsync(Sql.SolCambio_AplicarTelefono,
            new { expedienteId, telefono, usuario }, tx);

    // Escribe el correo propuesto al expediente, dentro de la transacción.
    public static Task PonerCorreoAsync(IDbConnection db, int expedienteId, string correo, string usuario, IDbTransaction tx)
        => db.ExecuteAsync(Sql.SolCambio_AplicarCorreo,
            new { expedienteId, correo, usuario }, tx);

    /// <summary>
    /// Like the phone and e-mail writers, this requires tx, so it only runs inside the caller's
    /// open transaction, and a failure here can roll back the document inserted by
    /// InsertarDocumentoAsync as well.
    /// </summary>
    public static Task PonerEmergenciaAsync(IDbConnection db, int expedienteId, string nombre, string parentesco, string telefono, string usuario, IDbTransaction tx)
        => db.ExecuteAsync(Sql.SolCambio_AplicarEmergencia, new { expedienteId, nombre, parentesco, telefono, usuario }, tx);

    /// <summary>INSERT ... RETURNING_ID del documento, dentro de la transacción
    /// (si luego falla aplicar el dato, hace rollback también el documento).</summary>
    public static Task<int> InsertarDocumentoAsync(IDbConnection db, int expedienteId, string tipo, string descripcion,
        string nombre, string ruta, string contentType, long tamano, string sha, string usuario, IDbTransaction tx)
        => db.ExecuteScalarAsync<int>(Sql.SolCambio_InsertarDocumento,
            new { expedienteId, tipo, descripcion, nombre, ruta, contentType, tamano, sha, usuario }, tx);
}
