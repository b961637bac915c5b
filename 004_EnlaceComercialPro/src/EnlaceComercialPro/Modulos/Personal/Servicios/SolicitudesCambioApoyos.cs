/*
 * Written from the callers of SolicitudesCambioService: the names it uses for the data calls of
 * the self-service data change, joined to the built data class SolicitudesCambioDatos (same SQL,
 * other names), and the proof-file check.
 */
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;
using EnlaceComercialPro.Modulos.Personal.Datos;
using EnlaceComercialPro.Modulos.Personal.Modelos;
using D = EnlaceComercialPro.Modulos.Personal.Datos.SolicitudesCambioDatos;

namespace EnlaceComercialPro.Modulos.Personal.Servicios
{
    /// <summary>
    /// Each member forwards to SolicitudesCambioDatos under the name its callers use, passing the
    /// arguments in the same order; a transaction is passed on only where the member takes one.
    /// </summary>
    internal static class SolicitudesDb
    {
        public static Task<bool> DisponibleAsync(SqlConnection db) => D.TablasAsync(db);
        public static Task<SolicitudCambioFila?> FilaAsync(SqlConnection db, int id, SqlTransaction? tx) => D.PorIdAsync(db, id, tx);
        /// <summary>
        /// Unlike CancelarAsync, this takes the expediente id instead of a note and passes no
        /// transaction, so it runs on its own outside any caller's transaction.
        /// </summary>
        public static Task<int> CancelarDelTrabajadorAsync(SqlConnection db, int id, int expedienteId) => D.CancelarAsync(db, id, expedienteId);
        /// <summary>
        /// The null-forgiving operator only silences the compiler, so a null nota still reaches
        /// ResolverAsync as null.
        /// </summary>
        public static Task<int> MarcarResueltoAsync(SqlConnection db, int id, string estado, string? nota, string usuario, int? documentoId, SqlTransaction? tx)
            => D.ResolverAsync(db, id, estado, nota!, usuario, documentoId, tx);
        public static Task<SolicitudCambioFila?> PendienteDeAsync(SqlConnection db, int expedienteId, string campo, SqlTransaction? tx)
            => D.PendienteDeCampoAsync(db, expedienteId, campo, tx);
        /// <summary>
        /// This is the cancel with a note; it can join the caller's transaction, whereas
        /// CancelarDelTrabajadorAsync cannot.
        /// </summary>
        public static Task<int> CancelarAsync(SqlConnection db, int id, string nota, SqlTransaction? tx) => D.CancelarConNotaAsync(db, id, nota, tx);
        public static Task<SolicitudCambioFila?> UltimaAsync(SqlConnection db, int expedienteId, string campo) => D.UltimaDeCampoAsync(db, expedienteId, campo);
        public static Task<int> InsertarAsync(SqlConnection db, SolicitudCambioFila s, SqlTransaction? tx) => D.InsertarAsync(db, s, tx);
        public static Task<bool> HayPendienteAsync(SqlConnection db, int expedienteId, string campo) => D.HayPendienteAsync(db, expedienteId, campo);
        public static Task<List<SolicitudCambioFila>> DeExpedienteAsync(SqlConnection db, int expedienteId, int max) => D.DeExpedienteAsync(db, expedienteId, max);
        public static Task<int> MarcarCapturadoAsync(SqlConnection db, int id, string usuario) => D.MarcarCapturadoAsync(db, id, usuario);
        public static Task<int> ReabrirAsync(SqlConnection db, int id) => D.ReabrirAsync(db, id);
    }

    /// <summary>
    /// These methods forward the expediente data calls to SolicitudesCambioDatos, except
    /// RaizArchivos, which reads configuration.
    /// </summary>
    internal static class ExpedienteService
    {
        /// <summary>Tipo documental del contrato en el expediente (ExpedientesPersonalController.TiposDocumento).</summary>
        public const string TipoContrato = "CONTRATO";

        /// <summary>Raíz de los archivos del programa: Rutas:Archivos, o %ProgramData%/EnlaceComercialPro_Data.</summary>
        public static string RaizArchivos(IConfiguration config) =>
            config["Rutas:Archivos"] is { Length: > 0 } r ? r
            : Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "EnlaceComercialPro_Data");

        /// <summary>
        /// This asks SolicitudesCambioDatos whether the expediente code is available
        /// (TieneCodigoAsync) before the code is looked up with CodigoAsync.
        /// </summary>
        public static Task<bool> CodigoDisponibleAsync(SqlConnection db) => D.TieneCodigoAsync(db);
        public static Task<string?> CodigoAsync(SqlConnection db, int expedienteId) => D.CodigoDeAsync(db, expedienteId);
        public static Task<string?> EstatusAsync(SqlConnection db, int expedienteId) => D.EstatusAsync(db, expedienteId);
        /// <summary>
        /// A null codigo is passed through unchanged; the `!` has no effect at run time.
        /// </summary>
        public static Task<DatosCpq?> DatosCpqAsync(SqlConnection db, string? codigo) => D.DatosCpqAsync(db, codigo!);
        /// <summary>
        /// The transaction here is required, not optional, so the phone check and the
        /// ActualizarTelefonoAsync that follows can run inside one transaction.
        /// </summary>
        public static Task<bool> TelefonoEnUsoAsync(SqlConnection db, int expedienteId, string telefono, SqlTransaction tx) => D.CelularDeOtroAsync(db, expedienteId, telefono, tx);
        public static Task ActualizarTelefonoAsync(SqlConnection db, int expedienteId, string telefono, string usuario, SqlTransaction tx) => D.PonerTelefonoAsync(db, expedienteId, telefono, usuario, tx);
        public static Task ActualizarCorreoAsync(SqlConnection db, int expedienteId, string correo, string usuario, SqlTransaction tx) => D.PonerCorreoAsync(db, expedienteId, correo, usuario, tx);
        /// <summary>
        /// This returns the int that InsertarDocumentoAsync yields; every argument is passed in the
        /// same order, including the hash in sha.
        /// </summary>
        public static Task<int> RegistrarDocumentoAsync(SqlConnection db, int expedienteId, string tipo, string descripcion, string nombre, string ruta,
            string contentType, long tamano, string sha, string usuario, SqlTransaction tx)
            => D.InsertarDocumentoAsync(db, expedienteId, tipo, descripcion, nombre, ruta, contentType, tamano, sha, usuario, tx);
    }

    /// <summary>Reconoce el comprobante por sus primeros bytes: (extensión, tipo) o null.</summary>
    internal static class Comprobantes
    {
        /// <summary>
        /// The signatures are tested in order: JPEG, PNG, PDF, then HEIC. Each test first checks
        /// the length, so an empty or short array returns null instead of throwing. A null array
        /// throws when b.Length is read.
        /// </summary>
        public static (string, string)? Por(byte[] b)
        {
            if (b.Length >= 3 && b[0] == 0xFF && b[1] == 0xD8 && b[2] == 0xFF) return (".jpg", "image/jpeg");
            // This needs at least 8 bytes but compares only the first four.
            if (b.Length >= 8 && b[0] == 0x89 && b[1] == 0x50 && b[2] == 0x4E && b[3] == 0x47) return (".png", "image/png");
            if (b.Length >= 5 && b[0] == 0x25 && b[1] == 0x50 && b[2] == 0x44 && b[3] == 0x46 && b[4] == 0x2D) return (".pdf", "application/pdf");
            // The HEIC test needs 12 bytes so that both 4-byte reads fit. For example, bytes 4 to
            // 7 reading "ftyp" and bytes 8 to 11 reading "mif1" yield (".heic", "image/heic").
            if (b.Length >= 12 && System.Text.Encoding.ASCII.GetString(b, 4, 4) == "ftyp"
                && System.Text.Encoding.ASCII.GetString(b, 8, 4) is "heic" or "heix" or "heif" or "mif1" or "msf1")
                return (".heic", "image/heic");
            return null;
        }
    }
}

namespace EnlaceComercialPro.Consumos
{
    /// <summary>
    /// This sits in another namespace but uses the same file-level alias D, so link records go to
    /// SolicitudesCambioDatos too.
    /// </summary>
    internal static class EnlaceConsumosService
    {
        public static Task InsertarAsync(SqlConnection db, string hash, int expedienteId, string origen, int minutos, string creadoPor)
            => D.InsertarEnlaceAsync(db, hash, expedienteId, origen, minutos, creadoPor);
        /// <summary>
        /// conCodigo is passed straight to EnlaceVigenteAsync, and the result is the row that
        /// method returns, or null.
        /// </summary>
        public static Task<EnlaceDatosFila?> ResumenCodigoAsync(SqlConnection db, string hash, bool conCodigo) => D.EnlaceVigenteAsync(db, hash, conCodigo);
        public static Task MarcarAbiertoAsync(SqlConnection db, int id) => D.MarcarUsoAsync(db, id);
    }
}

namespace EnlaceComercialPro.Modulos.Identidad.Servicios
{
    /// <summary>
    /// These two methods read and write the worker's emergency contact through
    /// SolicitudesCambioDatos; the save requires a transaction.
    /// </summary>
    internal static class ClienteWeb
    {
        public static Task<ContactoEmergencia?> EmergenciaAsync(SqlConnection db, int expedienteId) => D.EmergenciaAsync(db, expedienteId);
        /// <summary>
        /// A null parentesco is forwarded as null despite the `!`.
        /// </summary>
        public static Task GuardarEmergenciaAsync(SqlConnection db, int expedienteId, string nombre, string? parentesco, string telefono, string usuario, SqlTransaction tx)
            => D.PonerEmergenciaAsync(db, expedienteId, nombre, parentesco!, telefono, usuario, tx);
    }
}
