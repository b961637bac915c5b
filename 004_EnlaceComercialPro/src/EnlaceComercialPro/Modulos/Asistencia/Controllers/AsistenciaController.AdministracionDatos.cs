/*
 * What AsistenciaController.Administracion.cs calls (rest days, kiosk devices, centre supervisors), written
 * from its calls and joined to the module's data classes: the rest pattern is written by
 * PersonalEscrituraDatos, devices by DispositivosDatos (the token is stored as the kiosk's
 * AsistenciaCalculo.Sha256Hex, so the kiosk finds it), supervisors by EncargadosDatos and the user
 * check by UsuariosDatos. The 0/1 rest pattern is stored as the T/L pattern RolDescanso reads. The
 * three rest modes' names are chosen (the source shows none).
 */
using System.Data;
using System.Security.Cryptography;
using Dapper;
using EnlaceComercialPro.Modulos.Asistencia.Datos;
using EnlaceComercialPro.Modulos.Asistencia.Servicios;
using EnlaceComercialPro.Modulos.Plataforma.Datos;
using Microsoft.AspNetCore.Mvc;
using QRCoder;
using SynoBex.Modulos.Asistencia.Datos;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers
{
    public partial class AsistenciaController : ControllerBase
    {
        private const string DescansoPatron = "PATRON";
        private const string DescansoSemanal = "SEMANAL";
        private const string DescansoMultiple = "MULTIPLE";
        private const string AlfabetoToken = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789";

        private static Task<bool> TablaExisteAsync(IDbConnection db) => AsistenciaDescanso.DisponibleAsync(db);
        private static Task<bool> TablaExisteAsync(IDbConnection db, string tabla) => db.ExisteTablaAsync(tabla);

        /// <summary>El expediente (0 si no existe) y su centro de trabajo, que rige el reloj y los cierres.</summary>
        private static async Task<(int Expediente, int? CentroId)> ExpedienteEmpleadoAsync(IDbConnection db, int expedienteId)
        {
            var e = await PersonalDatos.ChecadorPorIdAsync(db, expedienteId);
            return e == null ? (0, null) : (e.Id, e.CentroTrabajoId);
        }

        /// <summary>Hoy en el reloj del centro.</summary>
        private static async Task<DateTime> FechaLtAsync(IDbConnection db, int? centroId) => (await RelojAsistencia.AhoraAsync(db, centroId)).Date;

        private static Task<int> DescansoCapturarAsync(IDbConnection db, IDbTransaction tx, int expedienteId, string? patron, DateTime? inicio, DateTime desde, string usuario)
            => PersonalEscrituraDatos.PonerDescansoDesdeAsync(db, tx, expedienteId, Rol(patron)!, inicio, desde, usuario);

        private static Task<int> DescansoDirectoAsync(IDbConnection db, int expedienteId, string? patron, DateTime? inicio, string usuario)
            => PersonalEscrituraDatos.PonerDescansoAsync(db, expedienteId, Rol(patron)!, inicio, usuario);

        /// <summary>El patrón 0/1 de la captura (1 = descanso) en la forma que lee <see cref="RolDescanso"/>: 'T' labora, 'L' descanso.</summary>
        private static string? Rol(string? patron) => patron?.Replace('0', 'T').Replace('1', 'L');

        private bool EsMatriz(string? empresa) => string.Equals(empresa?.Trim(), CentroMatriz, StringComparison.OrdinalIgnoreCase);

        /// <summary>Token aleatorio de letras y dígitos (lo que acepta el kiosco).</summary>
        private static string Nuevo(int largo) => RandomNumberGenerator.GetString(AlfabetoToken, largo);

        /// <summary>Igual que el kiosco (<see cref="SynoBex.Modulos.Asistencia.Controllers.Q.KioscoTokenHash"/>).</summary>
        private static string HashToken(string token) => AsistenciaCalculo.Sha256Hex(token);

        /// <summary>Sin hash nuevo, el token guardado se conserva.</summary>
        private static Task<int> ActualizarDispositivoAsync(IDbConnection db, int id, string nombre, int? centroId, bool activo, string? hash)
            => hash != null
                ? DispositivosDatos.ActualizarAsync(db, id, nombre, centroId, activo, hash)
                : db.ExecuteAsync("UPDATE MIC!00_TAlmacenReloj SET C07 = @nombre, C04 = @c, C06 = @act WHERE API = @id;",
                    new { id, nombre, c = centroId, act = activo });

        private static Task<int> InsertarDispositivoAsync(IDbConnection db, string nombre, int? centroId, string hash, string usuario)
            => DispositivosDatos.InsertarAsync(db, nombre, centroId, hash, usuario);

        /// <summary>Enlace del kiosco en modo app (celular), su QR y el intent de Android que lo abre.</summary>
        private (string Enlace, string Qr, string Intent) VinculoApp(string clave)
        {
            var enlace = $"{Request.Scheme}://{Request.Host}/asistencia/kiosco/app?api-key={Uri.EscapeDataString(clave)}";
            using var generador = new QRCodeGenerator();
            using var datos = generador.CreateQrCode(enlace, QRCodeGenerator.ECCLevel.M);
            var qr = "data:image/png;base64," + Convert.ToBase64String(new PngByteQRCode(datos).GetGraphic(6, true));
            var intent = $"intent://{Request.Host}/asistencia/kiosco/app?api-key={Uri.EscapeDataString(clave)}#Intent;scheme={Request.Scheme};end";
            return (enlace, qr, intent);
        }

        private static Task GuardarEncargadosAsync(IDbConnection db, int centroId, List<string> usuarios, string usuario)
            => EncargadosDatos.ReemplazarAsync(db, centroId, usuarios, usuario);
    }

    /// <summary>Usuarios del sistema (base central).</summary>
    internal static class TX
    {
        /// <summary>Cuántos de los usuarios siguen activos para la empresa.</summary>
        public static Task<int> EmpListAsync(IDbConnection dbCentral, List<string> usuarios, string empresa)
            => UsuariosDatos.CuantosExistenAsync(dbCentral, usuarios, empresa);
    }
}
