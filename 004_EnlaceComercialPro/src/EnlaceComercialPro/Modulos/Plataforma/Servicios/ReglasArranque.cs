// Reglas puras del arranque del servidor: estado de SQL Server, primer error
// de las migraciones, cadena de conexión guardada, sondeo y reconexión,
// mensaje de licencia y diagnóstico de empresa contable inexistente.
namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public static class ReglasArranque
{
    /// <summary>
    /// The values run from no data to passing, and in this class EvaluarSqlServer is the only
    /// method that produces them.
    /// </summary>
    public enum EstadoSql { SinDato, NoSoportada, SubirCompatibilidad, Ok }

    // Decisión por valores, sin conexión: sin versión no hay dato; una
    // versión menor a la mínima no se soporta; con versión soportada, una
    // compatibilidad conocida y baja pide subirla, y en otro caso pasa.
    public static EstadoSql EvaluarSqlServer(int mayor, int compatibilidad)
    {
        // The checks run in order, so a missing version wins over everything: mayor 0 gives
        // SinDato whatever the compatibility.
        if (mayor <= 0)                 return EstadoSql.SinDato;
        if (mayor < 12)                 return EstadoSql.NoSoportada;
        // A compatibility of zero or less is treated as unknown, and the check passes.
        if (compatibilidad <= 0)        return EstadoSql.Ok;
        if (compatibilidad >= 100)      return EstadoSql.Ok;
        // Only compatibilities from 1 to 99 reach this line. Mayor 15 with compatibility 90 gives
        // SubirCompatibilidad, while 15 with 110 gives Ok.
        return EstadoSql.SubirCompatibilidad;
    }

    // Primera línea de error en el log acumulado de DbUp (se mira el inicio
    // de la línea).
    public static string? PrimerErrorDbUp(IEnumerable<string> logs) =>
        logs.FirstOrDefault(l =>
            l is not null &&
            (l.StartsWith("Error al leer registro") ||
             l.StartsWith("Error al ejecutar una migración")));

    // La cadena de conexión guardada es usable si no está vacía y no trae
    // el marcador de pendiente.
    public static bool CadenaGuardada(string? cadena) =>
        !string.IsNullOrEmpty(cadena) && !cadena.Contains('?');

    // El sondeo termina al llegar al máximo de segundos.
    public static bool SondeoAgotado(double segundosTranscurridos, int maxSegundos) =>
        segundosTranscurridos >= maxSegundos;

    // Pausa entre intentos, con un mínimo de tres segundos.
    public static TimeSpan PausaReconexion(int intervaloSeg) =>
        TimeSpan.FromSeconds(Math.Max(3, intervaloSeg));

    // Solo en modo setup se sigue reconectando, hasta el tope de minutos.
    public static bool SigueReconectando(bool modoSetup, double minutosTranscurridos, int maxMinutos) =>
        modoSetup && minutosTranscurridos < maxMinutos;

    /// <summary>
    /// Returns null only when the licence is valid and needs no registration. A valid licence that
    /// is pending registration still produces a message.
    /// </summary>
    public static string? MensajeLicencia(bool valida, bool necesitaRegistro, string? mensaje)
    {
        // The caller's message is used whenever it is not null, even if it is empty.
        if (!valida) return mensaje ?? "Licencia local inválida.";
        return necesitaRegistro ? "Licencia local válida, pendiente de registro." : null;
    }

    // Diagnóstico cuando la empresa contable buscada no existe: apunta a la
    // estructura de la base y al log del arranque.
    public static string EmpresaContableInexistente(long empresaId) =>
        $"El programa está buscando la empresa contable {empresaId} aquí en 'nico', y no aparece: " +
        "la base no tiene la estructura esperada (falta una migración, o el catálogo que sigue " +
        "tiene otro nombre). Revise la bandera del arranque de la transferencia " +
        "(EnlaceComercial.App-YYYY-MM-DD.log) — ahí aparece el error exacto; siga a ese 'si'.";
}
