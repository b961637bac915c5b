/*
 * Pieces of Despacho written from their callers (EnlaceStudioReportService.GuardarYRecomendar.cs), which call these
 * members without the selector argument: each takes the default arm of the member with a selector.
 */
internal static partial class Despacho
{
    internal static string UnirTextos(string a, System.Collections.Generic.IEnumerable<string> b) => string.Join(a, b);

    internal static string TextoDeTresTextos(string a, string b, string c) => a + b + c;

    internal static string ConcatenarTexto(string a, string? b) => a + b;

    internal static System.Threading.Tasks.Task<int> EjecutarSqlAsync(System.Data.IDbConnection a, string b) => Dapper.SqlMapper.ExecuteAsync(a, b);

    internal static void RegistrarLog(Microsoft.Extensions.Logging.ILogger a, string b, object[] c) => Microsoft.Extensions.Logging.LoggerExtensions.LogWarning(a, b, c);

    internal static void RegistrarLogExcepcion(Microsoft.Extensions.Logging.ILogger a, System.Exception b, string c, object[] d) => Microsoft.Extensions.Logging.LoggerExtensions.LogWarning(a, b, c, d);
}
