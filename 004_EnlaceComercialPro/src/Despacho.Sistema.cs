/*
 * Routes calls through small static methods that each take a trailing int selector and use it to
 * pick one of several library or app-level operations, returning that operation's result
 * unchanged. No method keeps state; each is a single switch that forwards its other arguments, in
 * the same order, to the chosen target. In many methods every arm calls the same target, so the
 * selector has no effect there. In others an unlisted selector falls back to a named arm, usually
 * arm 0 but not always. Callers must pass the exact number for the operation they want, since a
 * wrong number silently runs a different operation rather than failing.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Security.Cryptography;
using System.Text;

/// <summary>
/// Every member is a single expression or switch with no try or catch, so exceptions from a target
/// reach the caller unwrapped and with no retry.
/// </summary>
internal static partial class Despacho
{
    /// <summary>
    /// Rounding differs on negatives and halves: for -2.5, selector 1 (Truncate) gives -2, 2
    /// (Floor) gives -3 and 6 (Ceiling) gives -2, while 3 (Round) rounds halves to the even
    /// neighbour, so 2.5 gives 2 and 3.5 gives 4. Selectors 0 and 5 return the value as is, and 9
    /// returns one more without touching the caller's variable. Any selector outside 0 to 13
    /// negates, so 7 with selector 14 yields -7.
    /// </summary>
    internal static decimal DecimalDeDecimal(decimal a, int b) => b switch { 0 => a, 1 => System.Math.Truncate(a), 2 => System.Math.Floor(a), 3 => System.Math.Round(a), 4 => System.Math.Abs(a), 5 => System.Convert.ToDecimal(a), 6 => System.Math.Ceiling(a), 7 => EnlaceComercialPro.Modulos.Tms.Servicios.TmsService.TasaIvaValida(a), 8 => QuareNo.Motor.Fiscal.HorasExtraCalculator.HmmADecimal(a), 9 => ++a, 10 => EnlaceComercialPro.Modulos.Nomina.Servicios.PeriodoNomina.Redondear(a), 11 => EnlaceComercialPro.Modulos.Nomina.Servicios.MotorPrenomina.HorasMinutosADecimal(a), 12 => SynoBex.Modulos.Facturacion.Servicios.FacturasEdicionReglas.TasaProductoComoFraccion(a), 13 => EnlaceComercialPro.Modulos.Crm.Controllers.CotizacionesController.FraccionDescuento(a), _ => -a };

    /// <summary>
    /// Uses the type's own operators; selector 0 and any unlisted value test inequality and only 1
    /// tests equality, so a stray number reports "different".
    /// </summary>
    internal static bool IgualVerificacionPoliza(EnlaceComercialPro.Modulos.Soporte.Modelos.PolizaVerificacion a, EnlaceComercialPro.Modulos.Soporte.Modelos.PolizaVerificacion b, int c) => c switch { 0 => a != b, 1 => a == b, _ => a != b };

    /// <summary>
    /// Both arms forward the metrics and the four flags in the same order, so the selector never
    /// changes the result.
    /// </summary>
    internal static System.Collections.Generic.IReadOnlyList<EnlaceComercialPro.Modulos.Ventas.Servicios.TableroClienteAnalisis.Recomendacion> RecomendacionesCliente(EnlaceComercialPro.Models.DashboardMetrics a, bool b, bool c, bool d, bool e, int f) => f switch { 0 => EnlaceComercialPro.Modulos.Ventas.Servicios.TableroClienteAnalisis.Recomendaciones(a, b, c, d, e), _ => EnlaceComercialPro.Modulos.Ventas.Servicios.TableroClienteAnalisis.Recomendaciones(a, b, c, d, e) };

    /// <summary>
    /// Returns the assembly that holds this helper, because GetExecutingAssembly reports the
    /// assembly of the method that makes the call, not of callers further up.
    /// </summary>
    internal static System.Reflection.Assembly EnsambladoEnEjecucion(int a) => a switch { 0 => System.Reflection.Assembly.GetExecutingAssembly(), _ => System.Reflection.Assembly.GetExecutingAssembly() };

    /// <summary>
    /// For 0, 1, 2 and unlisted values the string is a path: local last-write time, the same in
    /// UTC, or local creation time, and a missing file yields a fixed earliest file time rather
    /// than an exception. Selector 3 instead parses the string as a date with the current culture
    /// and throws FormatException when it cannot.
    /// </summary>
    internal static System.DateTime FechaDeArchivo(string a, int b) => b switch { 0 => System.IO.File.GetLastWriteTime(a), 1 => System.IO.File.GetLastWriteTimeUtc(a), 2 => System.IO.File.GetCreationTime(a), 3 => System.DateTime.Parse(a), _ => System.IO.File.GetLastWriteTime(a) };

    /// <summary>
    /// Every arm returns the same static Instancia, so all callers share one object.
    /// </summary>
    internal static EnlaceComercialPro.Services.Maestra.CentroEmpresas CentroEmpresasInstancia(int a) => a switch { 0 => EnlaceComercialPro.Services.Maestra.CentroEmpresas.Instancia, _ => EnlaceComercialPro.Services.Maestra.CentroEmpresas.Instancia };

    internal static bool ConfinadoSinComercial(Microsoft.AspNetCore.Http.HttpContext a, EnlaceComercialPro.Services.BridgePoolRegistry b, int c) => c switch { 0 => EnlaceComercialPro.Modulos.Plataforma.Servicios.ConfinamientoEmpresa.SinComercial(a, b), _ => EnlaceComercialPro.Modulos.Plataforma.Servicios.ConfinamientoEmpresa.SinComercial(a, b) };

    /// <summary>
    /// The task must be awaited to obtain the AddStore; the selector does not alter the call.
    /// </summary>
    internal static System.Threading.Tasks.Task<EnlaceComercialPro.AddStoreResolver.AddStore> ResolverAddStoreAsync(Microsoft.Data.SqlClient.SqlConnection a, string b, int c) => c switch { 0 => EnlaceComercialPro.AddStoreResolver.ResolverAsync(a, b), _ => EnlaceComercialPro.AddStoreResolver.ResolverAsync(a, b) };

    /// <summary>
    /// Selectors 1 and 2 ask the runtime whether a debugger is attached or logging, 0 and 3 call
    /// DepuradorSonda, and 6 reports whether the process runs on Windows. The rest return app
    /// flags, and any value past 9 repeats arm 0.
    /// </summary>
    internal static bool BanderaSistema(int a) => a switch { 0 => DepuradorSonda.Detectar(), 1 => System.Diagnostics.Debugger.IsAttached, 2 => System.Diagnostics.Debugger.IsLogging(), 3 => DepuradorSonda.DetectarAlterno(), 4 => EnlaceComercialPro.Services.PlaywrightSupport.DriverPresente, 5 => EnlaceComercialPro.Services.ScheduledBackupService.IsBackingUp, 6 => System.OperatingSystem.IsWindows(), 7 => EnlaceComercialPro.Services.ScheduledBackupService.LastBackupFailed, 8 => EnlaceComercialPro.Services.EvidenciasVault.HayVariasEmpresasEnBoveda(), 9 => EnlaceComercialPro.Modulos.Asistencia.Servicios.RostroServicio.ModelosPresentes, _ => DepuradorSonda.Detectar() };

    /// <summary>
    /// The Process wraps an OS handle that the caller should dispose when done.
    /// </summary>
    internal static System.Diagnostics.Process ProcesoActual(int a) => a switch { 0 => System.Diagnostics.Process.GetCurrentProcess(), _ => System.Diagnostics.Process.GetCurrentProcess() };

    /// <summary>
    /// Selector 0 and unlisted values give the pointer size, 8 in a 64-bit process and 4 in a
    /// 32-bit one. Selector 3 varies with the calling thread and 4 with the machine, while the
    /// others return app values.
    /// </summary>
    internal static int ConstanteEntera(int a) => a switch { 0 => System.IntPtr.Size, 1 => MaestraReglas.ExpectedToken, 2 => EnlaceComercialPro.Modulos.Plataforma.Servicios.LicenciaReglas.TtlSegundos, 3 => System.Environment.CurrentManagedThreadId, 4 => System.Environment.ProcessorCount, 5 => NoncesLoginPendientes.MinutosVida, 6 => NoncesLoginPendientes.MaxFallos, 7 => NoncesLoginPendientes.MinutosVentanaCuenta, 8 => EnlaceComercialPro.Modulos.Personal.Servicios.ExpedienteReglas.TotalRequeridos, 9 => EnlaceComercialPro.Modulos.Crm.Servicios.CrmCache.TtlMetadataMinutos, 10 => EnlaceComercialPro.Modulos.Crm.Servicios.CrmCache.TtlCatalogoMinutos, _ => System.IntPtr.Size };

    /// <summary>
    /// Reads 8 bytes from index b in the machine's byte order, little-endian on x86 and x64, and
    /// throws when fewer than 8 bytes remain after b.
    /// </summary>
    internal static long LeerInt64(byte[] a, int b, int c) => c switch { 0 => System.BitConverter.ToInt64(a, b), _ => System.BitConverter.ToInt64(a, b) };

    /// <summary>
    /// Reads one byte at address a plus offset b in unmanaged memory; nothing here checks the
    /// address, so the caller must keep that memory valid and readable.
    /// </summary>
    internal static byte LeerByteNativo(nint a, int b, int c) => c switch { 0 => System.Runtime.InteropServices.Marshal.ReadByte(a, b), _ => System.Runtime.InteropServices.Marshal.ReadByte(a, b) };

    /// <summary>
    /// Like the byte read above but takes 4 bytes at a plus b, in native byte order.
    /// </summary>
    internal static int LeerInt32Nativo(nint a, int b, int c) => c switch { 0 => System.Runtime.InteropServices.Marshal.ReadInt32(a, b), _ => System.Runtime.InteropServices.Marshal.ReadInt32(a, b) };

    /// <summary>
    /// Each Process in the array holds its own handle, so a caller that keeps the array should
    /// dispose every element.
    /// </summary>
    internal static System.Diagnostics.Process[] ProcesosDelSistema(int a) => a switch { 0 => System.Diagnostics.Process.GetProcesses(), _ => System.Diagnostics.Process.GetProcesses() };

    /// <summary>
    /// Also creates any missing parent directories, and when the directory already exists it only
    /// returns its info.
    /// </summary>
    internal static System.IO.DirectoryInfo CrearCarpeta(string a, int b) => b switch { 0 => System.IO.Directory.CreateDirectory(a), _ => System.IO.Directory.CreateDirectory(a) };

    /// <summary>
    /// Encodings of the same bytes differ: for {0x0A, 0xFF}, selector 1 gives "Cv8=", 2 gives
    /// "0AFF" in uppercase with no separators, and 3 gives "0A-FF" with dashes. Selector 6 gives
    /// Base32 text, the remaining selectors pass the bytes to app routines, and unlisted values
    /// fall back to arm 0.
    /// </summary>
    internal static string TextoDeBytes(byte[] a, int b) => b switch { 0 => BytesTexto.Convertir(a), 1 => System.Convert.ToBase64String(a), 2 => System.Convert.ToHexString(a), 3 => System.BitConverter.ToString(a), 4 => EnlaceComercialPro.Services.LogoAssetService.MimeDe(a), 5 => EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasEscritorioRemoto.Base64Url(a), 6 => OtpNet.Base32Encoding.ToString(a), 7 => EnlaceComercialPro.Modulos.Personal.ReglasDocumentoAlta.TipoImagenReal(a), 8 => EnlaceComercialPro.Modulos.Personal.Servicios.MovilPersonalServicio.TextoPdf(a), _ => BytesTexto.Convertir(a) };

    /// <summary>
    /// Reads the whole file as lines, detecting the encoding from any byte order mark; cancelling
    /// the token cancels the returned task.
    /// </summary>
    internal static System.Threading.Tasks.Task<string[]> LeerLineasArchivoAsync(string a, System.Threading.CancellationToken b, int c) => c switch { 0 => System.IO.File.ReadAllLinesAsync(a, b), _ => System.IO.File.ReadAllLinesAsync(a, b) };

    /// <summary>
    /// Task.Run with a function returning a Task unwraps the inner task, so the returned task ends
    /// when the async work finishes, not when it merely starts.
    /// </summary>
    internal static System.Threading.Tasks.Task EjecutarEnSegundoPlano(System.Func<System.Threading.Tasks.Task> a, int b) => b switch { 0 => System.Threading.Tasks.Task.Run(a), _ => System.Threading.Tasks.Task.Run(a) };

    /// <summary>
    /// Waits in milliseconds; -1 waits forever and any other negative value throws
    /// ArgumentOutOfRangeException.
    /// </summary>
    internal static System.Threading.Tasks.Task EsperarMilisegundos(int a, int b) => b switch { 0 => System.Threading.Tasks.Task.Delay(a), _ => System.Threading.Tasks.Task.Delay(a) };

    /// <summary>
    /// Wraps one string as a single-valued StringValues; a null string gives a StringValues with no
    /// entries.
    /// </summary>
    internal static Microsoft.Extensions.Primitives.StringValues StringValuesDeTexto(string a, int b) => b switch { 0 => (Microsoft.Extensions.Primitives.StringValues)a, _ => (Microsoft.Extensions.Primitives.StringValues)a };

    /// <summary>
    /// Selector 0 and unlisted values join the four strings with no separator, so "a" and "b" give
    /// "ab". Selector 1 uses Path.Combine, which inserts separators and restarts at any rooted
    /// part, so a third part "/c" drops the first two. Selectors 2 to 5 pass the four strings, in
    /// order, to app builders.
    /// </summary>
    internal static string TextoDeCuatroTextos(string a, string b, string c, string d, int e) => e switch { 0 => a + b + c + d, 1 => System.IO.Path.Combine(a, b, c, d), 2 => EnlaceComercialPro.Modulos.Soporte.Servicios.ReglasExtensionCotizador.ScriptInstalacion(a, b, c, d), 3 => EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasOAuthCorreo.UrlMicrosoft(a, b, c, d), 4 => EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasOAuthCorreo.UrlGoogle(a, b, c, d), 5 => EnlaceComercialPro.Modulos.Asistencia.Servicios.ReglasMovilAsistencia.UrlEnlace(a, b, c, d), _ => a + b + c + d };

    internal static System.Threading.Tasks.Task ProcesarTareaArchivoAsync(string a, int b) => b switch { 0 => TareaArchivo.ProcesarAsync(a), _ => TareaArchivo.ProcesarAsync(a) };

    /// <summary>
    /// Selector 0 and unlisted values use only the library loopback test, which accepts 127.x.x.x
    /// and ::1; selectors 1 and 2 send the address to app checks instead.
    /// </summary>
    internal static bool ReglaDireccionIp(System.Net.IPAddress a, int b) => b switch { 0 => System.Net.IPAddress.IsLoopback(a), 1 => EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasCanalizacion.EsRedPrivadaOLoopback(a), 2 => EnlaceComercialPro.Modulos.Crm.Servicios.Webhooks.WebhookSsrfGuard.IsBlockedIp(a), _ => System.Net.IPAddress.IsLoopback(a) };

    internal static System.Net.IPNetwork ParsearRedIp(string a, int b) => b switch { 0 => System.Net.IPNetwork.Parse(a), _ => System.Net.IPNetwork.Parse(a) };

    /// <summary>
    /// Always returns OSPlatform.Windows, which the next method can test against the running OS.
    /// </summary>
    internal static System.Runtime.InteropServices.OSPlatform PlataformaWindows(int a) => a switch { 0 => System.Runtime.InteropServices.OSPlatform.Windows, _ => System.Runtime.InteropServices.OSPlatform.Windows };

    /// <summary>
    /// True only when the running OS matches the platform passed in.
    /// </summary>
    internal static bool EsPlataforma(System.Runtime.InteropServices.OSPlatform a, int b) => b switch { 0 => System.Runtime.InteropServices.RuntimeInformation.IsOSPlatform(a), _ => System.Runtime.InteropServices.RuntimeInformation.IsOSPlatform(a) };

    /// <summary>
    /// Creates a new hash object on each call, which the caller owns and must dispose.
    /// </summary>
    internal static System.Security.Cryptography.SHA512 CrearSha512(int a) => a switch { 0 => System.Security.Cryptography.SHA512.Create(), _ => System.Security.Cryptography.SHA512.Create() };

    /// <summary>
    /// Selector 1 counts offsets and length in elements; 0 and unlisted count bytes and accept only
    /// primitive arrays. Copying four ints from index 2 therefore takes 2 and 4 for Array.Copy but
    /// 8 and 16 for BlockCopy.
    /// </summary>
    internal static void CopiarArreglo(System.Array a, int b, System.Array c, int d, int e, int f) { switch (f) { case 0: System.Buffer.BlockCopy(a, b, c, d, e); break; case 1: System.Array.Copy(a, b, c, d, e); break; default: System.Buffer.BlockCopy(a, b, c, d, e); break; } }

    /// <summary>
    /// Sets the range to each element's default value, zero for numbers and null for references;
    /// the range must lie inside the array.
    /// </summary>
    internal static void LimpiarArreglo(System.Array a, int b, int c, int d) { switch (d) { case 0: System.Array.Clear(a, b, c); break; default: System.Array.Clear(a, b, c); break; } }

    /// <summary>
    /// Like the SHA-512 factory above, each call creates a new object that the caller disposes.
    /// </summary>
    internal static System.Security.Cryptography.SHA256 CrearSha256(int a) => a switch { 0 => System.Security.Cryptography.SHA256.Create(), _ => System.Security.Cryptography.SHA256.Create() };

    /// <summary>
    /// Reads 4 bytes at index b in machine byte order; bytes 01 00 00 00 on a little-endian machine
    /// give 1.
    /// </summary>
    internal static int LeerInt32(byte[] a, int b, int c) => c switch { 0 => System.BitConverter.ToInt32(a, b), _ => System.BitConverter.ToInt32(a, b) };

    /// <summary>
    /// Selector 1 encrypts, while 0 and any other value decrypt, so a mistyped number runs
    /// decryption. All three arrays reach ReglasRespaldoCifrado in the order given.
    /// </summary>
    internal static byte[] CifradoRespaldo(byte[] a, byte[] b, byte[] c, int d) => d switch { 0 => ReglasRespaldoCifrado.Decifrar(a, b, c), 1 => ReglasRespaldoCifrado.Cifrar(a, b, c), _ => ReglasRespaldoCifrado.Decifrar(a, b, c) };

    /// <summary>
    /// Each call yields a new random version-4 Guid.
    /// </summary>
    internal static System.Guid NuevoGuid(int a) => a switch { 0 => System.Guid.NewGuid(), _ => System.Guid.NewGuid() };

    /// <summary>
    /// Selector 0 and unlisted values return a 32-byte SHA-256 digest and 1 a 64-byte SHA-512
    /// digest; 2 and 3 pass the bytes to app routines instead of hashing them.
    /// </summary>
    internal static byte[] BytesDeBytes(byte[] a, int b) => b switch { 0 => System.Security.Cryptography.SHA256.HashData(a), 1 => System.Security.Cryptography.SHA512.HashData(a), 2 => EnlaceComercialPro.Modulos.Personal.Controllers.ExpedientesRecibosNominaController.Descomprimir(a), 3 => EnlaceComercialPro.Modulos.Personal.Servicios.FielPatron.Cifrar(a), _ => System.Security.Cryptography.SHA256.HashData(a) };

    /// <summary>
    /// What the string means depends on the selector: Base64 for 0 and unlisted values, a file path
    /// for 1, hex for 2 (which needs an even length) and Base32 for 3. Bad Base64 or hex throws
    /// FormatException, and a missing file throws FileNotFoundException.
    /// </summary>
    internal static byte[] BytesDeTexto(string a, int b) => b switch { 0 => System.Convert.FromBase64String(a), 1 => System.IO.File.ReadAllBytes(a), 2 => System.Convert.FromHexString(a), 3 => OtpNet.Base32Encoding.ToBytes(a), 4 => SynoBex.Modulos.Asistencia.Controllers.AsistenciaKioscoController.CuadroGuia(a), 5 => EnlaceComercialPro.Modulos.Asistencia.Servicios.RostroVerificacion.Jpeg(a), _ => System.Convert.FromBase64String(a) };

    /// <summary>
    /// Selector 1 zeroes the span in a way the JIT will not optimise away, while 0 and unlisted
    /// values fill it with random bytes. Swapping them either leaves the old contents in memory or
    /// wipes data meant to be random.
    /// </summary>
    internal static void RellenarBytes(System.Span<byte> a, int b) { switch (b) { case 0: System.Security.Cryptography.RandomNumberGenerator.Fill(a); break; case 1: System.Security.Cryptography.CryptographicOperations.ZeroMemory(a); break; default: System.Security.Cryptography.RandomNumberGenerator.Fill(a); break; } }

    /// <summary>
    /// Reads 2 bytes at index b in machine byte order, giving 0 to 65535.
    /// </summary>
    internal static ushort LeerUInt16(byte[] a, int b, int c) => c switch { 0 => System.BitConverter.ToUInt16(a, b), _ => System.BitConverter.ToUInt16(a, b) };

    internal static System.ConsoleColor ColorConsola(int a) => a switch { 0 => System.Console.ForegroundColor, _ => System.Console.ForegroundColor };

    /// <summary>
    /// Runs the SQL through Dapper with c as the parameter object and d as the transaction, and the
    /// task yields the row count the provider reports. A null timeout or command type keeps the
    /// provider's defaults.
    /// </summary>
    internal static System.Threading.Tasks.Task<int> EjecutarSqlAsync(System.Data.IDbConnection a, string b, object c, System.Data.IDbTransaction d, System.Nullable<int> e, System.Nullable<System.Data.CommandType> f, int g) => g switch { 0 => Dapper.SqlMapper.ExecuteAsync(a, b, c, d, e, f), _ => Dapper.SqlMapper.ExecuteAsync(a, b, c, d, e, f) };

    /// <summary>
    /// Returns a new array of a random bytes; selector 1 goes through Otp.NET key generation
    /// instead of the runtime generator.
    /// </summary>
    internal static byte[] BytesAleatorios(int a, int b) => b switch { 0 => System.Security.Cryptography.RandomNumberGenerator.GetBytes(a), 1 => OtpNet.KeyGeneration.GenerateRandomKey(a), _ => System.Security.Cryptography.RandomNumberGenerator.GetBytes(a) };

    /// <summary>
    /// Writes b into the first 4 bytes of the span, most significant byte first, so 0x01020304
    /// becomes 01 02 03 04; a span shorter than 4 bytes throws.
    /// </summary>
    internal static void EscribirInt32BigEndian(System.Span<byte> a, int b, int c) { switch (c) { case 0: System.Buffers.Binary.BinaryPrimitives.WriteInt32BigEndian(a, b); break; default: System.Buffers.Binary.BinaryPrimitives.WriteInt32BigEndian(a, b); break; } }

    /// <summary>
    /// Returns a new Aes object that the caller disposes; its key and IV are random until set.
    /// </summary>
    internal static System.Security.Cryptography.Aes CrearAes(int a) => a switch { 0 => System.Security.Cryptography.Aes.Create(), _ => System.Security.Cryptography.Aes.Create() };

    /// <summary>
    /// Reads the first 4 bytes as big-endian, the inverse of the writer above.
    /// </summary>
    internal static int LeerInt32BigEndian(System.ReadOnlySpan<byte> a, int b) => b switch { 0 => System.Buffers.Binary.BinaryPrimitives.ReadInt32BigEndian(a), _ => System.Buffers.Binary.BinaryPrimitives.ReadInt32BigEndian(a) };

    /// <summary>
    /// The comparison time depends only on the length, not on where the bytes differ; spans of
    /// different lengths return false at once.
    /// </summary>
    internal static bool BytesIgualesTiempoFijo(System.ReadOnlySpan<byte> a, System.ReadOnlySpan<byte> b, int c) => c switch { 0 => System.Security.Cryptography.CryptographicOperations.FixedTimeEquals(a, b), _ => System.Security.Cryptography.CryptographicOperations.FixedTimeEquals(a, b) };

    /// <summary>
    /// Always SHA256, the algorithm name the HMAC factory below takes.
    /// </summary>
    internal static System.Security.Cryptography.HashAlgorithmName AlgoritmoSha256(int a) => a switch { 0 => System.Security.Cryptography.HashAlgorithmName.SHA256, _ => System.Security.Cryptography.HashAlgorithmName.SHA256 };

    /// <summary>
    /// Creates an HMAC keyed with b; the caller appends data, reads the hash and disposes the
    /// object.
    /// </summary>
    internal static System.Security.Cryptography.IncrementalHash CrearHmac(System.Security.Cryptography.HashAlgorithmName a, byte[] b, int c) => c switch { 0 => System.Security.Cryptography.IncrementalHash.CreateHMAC(a, b), _ => System.Security.Cryptography.IncrementalHash.CreateHMAC(a, b) };

    /// <summary>
    /// Returns the smaller value; 5 and 3 give 3.
    /// </summary>
    internal static long MinimoLargo(long a, long b, int c) => c switch { 0 => System.Math.Min(a, b), _ => System.Math.Min(a, b) };

    /// <summary>
    /// The task ends after the span, or is cancelled as soon as the token fires, and awaiting a
    /// cancelled task throws TaskCanceledException.
    /// </summary>
    internal static System.Threading.Tasks.Task EsperarLapsoCancelable(System.TimeSpan a, System.Threading.CancellationToken b, int c) => c switch { 0 => System.Threading.Tasks.Task.Delay(a, b), _ => System.Threading.Tasks.Task.Delay(a, b) };

    /// <summary>
    /// Logs like the plain overload but attaches the exception to the entry. Here 0 and unlisted
    /// are Warning, 1 Critical, 2 Debug and 3 Error, and no selector gives Information.
    /// </summary>
    internal static void RegistrarLogExcepcion(Microsoft.Extensions.Logging.ILogger a, System.Exception b, string c, object[] d, int e) { switch (e) { case 0: Microsoft.Extensions.Logging.LoggerExtensions.LogWarning(a, b, c, d); break; case 1: Microsoft.Extensions.Logging.LoggerExtensions.LogCritical(a, b, c, d); break; case 2: Microsoft.Extensions.Logging.LoggerExtensions.LogDebug(a, b, c, d); break; case 3: Microsoft.Extensions.Logging.LoggerExtensions.LogError(a, b, c, d); break; default: Microsoft.Extensions.Logging.LoggerExtensions.LogWarning(a, b, c, d); break; } }

    /// <summary>
    /// Selector 0 and unlisted values go to GetTenantId, 1 and 4 to ClientIp, and 2 and 3 to
    /// CrmTenantScope.
    /// </summary>
    internal static string TextoDePeticion(Microsoft.AspNetCore.Http.HttpContext a, int b) => b switch { 0 => EnlaceComercialPro.Middleware.EmpresaCookieMiddlewareExtensions.GetTenantId(a), 1 => EnlaceComercialPro.Services.ClientIp.Resolve(a), 2 => EnlaceComercialPro.Modulos.Crm.Servicios.Auth.CrmTenantScope.FiltroEmpresaCrm(a), 3 => EnlaceComercialPro.Modulos.Crm.Servicios.Auth.CrmTenantScope.EmpresaActivaCrm(a), 4 => EnlaceComercialPro.Services.ClientIp.LlaveLimite(a), _ => EnlaceComercialPro.Middleware.EmpresaCookieMiddlewareExtensions.GetTenantId(a) };

    internal static bool ReglaPeticion(Microsoft.AspNetCore.Http.HttpContext a, int b) => b switch { 0 => EnlaceComercialPro.Modulos.Plataforma.Servicios.ConfinamientoEmpresa.SinComercialEnPeticion(a), 1 => EnlaceComercialPro.Modulos.Plataforma.Servicios.PeticionLocal.EsDirecta(a), 2 => EnlaceComercialPro.Modulos.Plataforma.Servicios.LicenciaAcceso.PuedeVerSugerencias(a), _ => EnlaceComercialPro.Modulos.Plataforma.Servicios.ConfinamientoEmpresa.SinComercialEnPeticion(a) };

    /// <summary>
    /// Selector 2 is the built-in lookup of key b under the ConnectionStrings section; the others
    /// go to app helpers, and unlisted values fall back to GetSecureValue.
    /// </summary>
    internal static string ValorConfiguracion(Microsoft.Extensions.Configuration.IConfiguration a, string b, int c) => c switch { 0 => EnlaceComercialPro.Services.ConfigurationExtensions.GetSecureValue(a, b), 1 => EnlaceComercialPro.Services.ConfigurationExtensions.GetSecureConnectionString(a, b), 2 => Microsoft.Extensions.Configuration.ConfigurationExtensions.GetConnectionString(a, b), 3 => ConsultasPermitidas.CadenaRegistrada(a, b), 4 => EnlaceComercialPro.Services.Maestra.BaseMaestra.NombreParaSetup(a, b), 5 => EnlaceComercialPro.Modulos.Personal.Servicios.SolicitudesCambioService.Raiz(a, b), 6 => EnlaceComercialPro.Modulos.Personal.Controllers.CentrosDocumentosController.Raiz(a, b), 7 => EnlaceComercialPro.Modulos.Asistencia.Servicios.AsistenciaCalculo.RaizFotos(a, b), _ => EnlaceComercialPro.Services.ConfigurationExtensions.GetSecureValue(a, b) };

    /// <summary>
    /// Disposing the scope releases the disposable scoped and transient services it created.
    /// </summary>
    internal static Microsoft.Extensions.DependencyInjection.IServiceScope CrearAmbitoServicios(System.IServiceProvider a, int b) => b switch { 0 => Microsoft.Extensions.DependencyInjection.ServiceProviderServiceExtensions.CreateScope(a), _ => Microsoft.Extensions.DependencyInjection.ServiceProviderServiceExtensions.CreateScope(a) };

    /// <summary>
    /// Lists the local machine's services; this API works only on Windows and throws elsewhere.
    /// </summary>
    internal static System.ServiceProcess.ServiceController[] ServiciosWindows(int a) => a switch { 0 => System.ServiceProcess.ServiceController.GetServices(), _ => System.ServiceProcess.ServiceController.GetServices() };

    /// <summary>
    /// Millisecond form of the cancellable delay, with the same rules for -1 and for cancellation.
    /// </summary>
    internal static System.Threading.Tasks.Task EsperarMsCancelable(int a, System.Threading.CancellationToken b, int c) => c switch { 0 => System.Threading.Tasks.Task.Delay(a, b), _ => System.Threading.Tasks.Task.Delay(a, b) };

    /// <summary>
    /// Completes with whichever task finishes first and returns that task itself; the other keeps
    /// running and is neither cancelled nor observed here.
    /// </summary>
    internal static System.Threading.Tasks.Task<System.Threading.Tasks.Task> PrimeraTareaTerminada(System.Threading.Tasks.Task a, System.Threading.Tasks.Task b, int c) => c switch { 0 => System.Threading.Tasks.Task.WhenAny(a, b), _ => System.Threading.Tasks.Task.WhenAny(a, b) };

    /// <summary>
    /// True when the section has a value or any child keys.
    /// </summary>
    internal static bool SeccionConfigExiste(Microsoft.Extensions.Configuration.IConfigurationSection a, int b) => b switch { 0 => Microsoft.Extensions.Configuration.ConfigurationExtensions.Exists(a), _ => Microsoft.Extensions.Configuration.ConfigurationExtensions.Exists(a) };

    /// <summary>
    /// The JSON literal null yields a null node, and malformed input throws JsonException.
    /// </summary>
    internal static System.Text.Json.Nodes.JsonNode ParsearJsonNodo(string a, System.Nullable<System.Text.Json.Nodes.JsonNodeOptions> b, System.Text.Json.JsonDocumentOptions c, int d) => d switch { 0 => System.Text.Json.Nodes.JsonNode.Parse(a, b, c), _ => System.Text.Json.Nodes.JsonNode.Parse(a, b, c) };

    internal static System.Threading.Tasks.Task<System.IDisposable> AdquirirCandadoJsonAsync(int a, int b) => b switch { 0 => EnlaceComercialPro.Services.PersistentJsonLock.AdquirirAsync(a), _ => EnlaceComercialPro.Services.PersistentJsonLock.AdquirirAsync(a) };

    /// <summary>
    /// Selector 1 tests inequality, while 0 and unlisted values test equality, both with the type's
    /// own operators.
    /// </summary>
    internal static bool IgualEntradaBridgePool(EnlaceComercialPro.Services.BridgePoolStore.BridgePoolEntry a, EnlaceComercialPro.Services.BridgePoolStore.BridgePoolEntry b, int c) => c switch { 0 => a == b, 1 => a != b, _ => a == b };

    /// <summary>
    /// Type equality is exact, so a derived type compared with its base gives false.
    /// </summary>
    internal static bool IgualTipo(System.Type a, System.Type b, int c) => c switch { 0 => a == b, _ => a == b };

    internal static bool IgualResultadoAltaPool(EnlaceComercialPro.Services.BridgePoolStore.AddResult a, EnlaceComercialPro.Services.BridgePoolStore.AddResult b, int c) => c switch { 0 => a == b, _ => a == b };

    internal static bool IgualResultadoBajaPool(EnlaceComercialPro.Services.BridgePoolStore.RemoveResult a, EnlaceComercialPro.Services.BridgePoolStore.RemoveResult b, int c) => c switch { 0 => a == b, _ => a == b };

    /// <summary>
    /// Reads the whole file with b as the encoding, which a byte order mark in the file overrides.
    /// </summary>
    internal static System.Threading.Tasks.Task<string> LeerTextoArchivoAsync(string a, System.Text.Encoding b, System.Threading.CancellationToken c, int d) => d switch { 0 => System.IO.File.ReadAllTextAsync(a, b, c), _ => System.IO.File.ReadAllTextAsync(a, b, c) };

    /// <summary>
    /// Selector 1 writes through ArchivoAtomico.Escribir; 0 and unlisted values use WriteAllText,
    /// which creates or truncates the file and writes in place.
    /// </summary>
    internal static void EscribirTextoCodificado(string a, string b, System.Text.Encoding c, int d) { switch (d) { case 0: System.IO.File.WriteAllText(a, b, c); break; case 1: EnlaceComercialPro.Modulos.Plataforma.Servicios.ArchivoAtomico.Escribir(a, b, c); break; default: System.IO.File.WriteAllText(a, b, c); break; } }

    /// <summary>
    /// The implicit conversion wraps the string as a JSON value node, and a null string gives a
    /// null node.
    /// </summary>
    internal static System.Text.Json.Nodes.JsonNode JsonNodoDeTexto(string a, int b) => b switch { 0 => (System.Text.Json.Nodes.JsonNode)a, _ => (System.Text.Json.Nodes.JsonNode)a };

    internal static System.Text.Json.Nodes.JsonNode JsonNodoDeEntero(int a, int b) => b switch { 0 => (System.Text.Json.Nodes.JsonNode)a, _ => (System.Text.Json.Nodes.JsonNode)a };

    internal static System.Text.Json.Nodes.JsonNode JsonNodoDeBool(bool a, int b) => b switch { 0 => (System.Text.Json.Nodes.JsonNode)a, _ => (System.Text.Json.Nodes.JsonNode)a };

    /// <summary>
    /// Works only on Windows and returns a disposable identity for the current user token.
    /// </summary>
    internal static System.Security.Principal.WindowsIdentity IdentidadWindowsActual(int a) => a switch { 0 => System.Security.Principal.WindowsIdentity.GetCurrent(), _ => System.Security.Principal.WindowsIdentity.GetCurrent() };

    /// <summary>
    /// Returns the host-wide network properties, such as host and domain name.
    /// </summary>
    internal static System.Net.NetworkInformation.IPGlobalProperties PropiedadesRedGlobales(int a) => a switch { 0 => System.Net.NetworkInformation.IPGlobalProperties.GetIPGlobalProperties(), _ => System.Net.NetworkInformation.IPGlobalProperties.GetIPGlobalProperties() };

    internal static bool IgualOpcionesServicioBridge(EnlaceComercialPro.Services.BridgeServiceManager.CreateServiceOptions a, EnlaceComercialPro.Services.BridgeServiceManager.CreateServiceOptions b, int c) => c switch { 0 => a == b, _ => a == b };

    internal static bool IgualResultadoServicioBridge(EnlaceComercialPro.Services.BridgeServiceManager.CreateServiceResult a, EnlaceComercialPro.Services.BridgeServiceManager.CreateServiceResult b, int c) => c switch { 0 => a == b, _ => a == b };

    /// <summary>
    /// Throws ArgumentException when no process has that id; the returned Process holds a handle to
    /// dispose.
    /// </summary>
    internal static System.Diagnostics.Process ProcesoPorId(int a, int b) => b switch { 0 => System.Diagnostics.Process.GetProcessById(a), _ => System.Diagnostics.Process.GetProcessById(a) };

    /// <summary>
    /// Can return null when no new process is started, for example when shell execution hands the
    /// request to an existing process.
    /// </summary>
    internal static System.Diagnostics.Process IniciarProceso(System.Diagnostics.ProcessStartInfo a, int b) => b switch { 0 => System.Diagnostics.Process.Start(a), _ => System.Diagnostics.Process.Start(a) };

    internal static System.Threading.Tasks.Task EsperarLapso(System.TimeSpan a, int b) => b switch { 0 => System.Threading.Tasks.Task.Delay(a), _ => System.Threading.Tasks.Task.Delay(a) };

    /// <summary>
    /// Synchronous read that uses b unless the file starts with a byte order mark.
    /// </summary>
    internal static string LeerTextoArchivo(string a, System.Text.Encoding b, int c) => c switch { 0 => System.IO.File.ReadAllText(a, b), _ => System.IO.File.ReadAllText(a, b) };

    /// <summary>
    /// Synchronous form of the earlier lock call; it returns the object from
    /// PersistentJsonLock.Adquirir unchanged.
    /// </summary>
    internal static System.IDisposable AdquirirCandadoJson(int a, int b) => b switch { 0 => EnlaceComercialPro.Services.PersistentJsonLock.Adquirir(a), _ => EnlaceComercialPro.Services.PersistentJsonLock.Adquirir(a) };

    /// <summary>
    /// Selector 1 enumerates local IPv4 addresses, while 0 and unlisted values return the
    /// detector's local defaults.
    /// </summary>
    internal static System.Collections.Generic.IEnumerable<string> DireccionesLocales(int a) => a switch { 0 => EnlaceComercialPro.Services.CloudflareTunnelDetector.GetSafeLocalDefaults(), 1 => EnlaceComercialPro.Services.CloudflareTunnelDetector.EnumerateLocalIPv4(), _ => EnlaceComercialPro.Services.CloudflareTunnelDetector.GetSafeLocalDefaults() };

    /// <summary>
    /// Returns every interface on the machine, including loopback and inactive ones, so callers
    /// filter by status and type.
    /// </summary>
    internal static System.Net.NetworkInformation.NetworkInterface[] InterfacesRed(int a) => a switch { 0 => System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces(), _ => System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces() };

    /// <summary>
    /// The name is given without the ".exe" extension, and no match returns an empty array.
    /// </summary>
    internal static System.Diagnostics.Process[] ProcesosPorNombre(string a, int b) => b switch { 0 => System.Diagnostics.Process.GetProcessesByName(a), _ => System.Diagnostics.Process.GetProcessesByName(a) };

    /// <summary>
    /// a is the input and b the pattern, in that order; no match returns a Match whose Success is
    /// false rather than null.
    /// </summary>
    internal static System.Text.RegularExpressions.Match CoincidenciaRegex(string a, string b, int c) => c switch { 0 => System.Text.RegularExpressions.Regex.Match(a, b), _ => System.Text.RegularExpressions.Regex.Match(a, b) };

    /// <summary>
    /// Matches are found lazily as the collection is read, and options such as IgnoreCase apply to
    /// every match.
    /// </summary>
    internal static System.Text.RegularExpressions.MatchCollection CoincidenciasRegexConOpciones(string a, string b, System.Text.RegularExpressions.RegexOptions c, int d) => d switch { 0 => System.Text.RegularExpressions.Regex.Matches(a, b, c), _ => System.Text.RegularExpressions.Regex.Matches(a, b, c) };
}
