/*
 * Pure checks that a scheduled-backup request must pass before it is programmed or logged, with no
 * file, network or clock access. ValidarRuta takes a destination path and returns the first
 * rejection message or null. The caller supplies the host check for a UNC share through
 * revisarHostRed, so DNS stays outside, and also supplies this machine's forbidden folders.
 * BasesValidas neither trims nor removes duplicates, so feeding it the output of BasesPedidas
 * keeps " ABC" from being rejected over its spaces. Retencion clamps the kept count to 2–90 (0
 * becomes 2, 120 becomes 90), and DetalleAjuste writes those values into the log line.
 */
namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>Política de respaldos de BASES del agente (rutina fija de la Consola CMD).
/// 1) Validación de la ruta de destino.
/// 2) Forma del respaldo: datos en crudo, paquete BriteVex o ambos, para ir sin el agente.
/// 3) El ajuste que se registra en la bitácora.
/// Métodos puros: sin I/O ni reloj; la prueba es determinística.</summary>
public static partial class ReglasRespaldos
{
    /// <summary>Destino por omisión: bajo C:\Compac, que el puente robótico de BriteVex
    /// ya tiene autorizada (la sonda toca C:\Compac) y que se evita la raíz de la unidad
    /// del sistema. Es conveniente a propósito — la copia escrita ahí se lee sin pedir más.</summary>
    public const string RutaPorOmision = @"C:\Compac\Respaldos";

    /// <summary>Carpeta en Google Drive que se crea sola si no existe.</summary>
    public const string CarpetaDrivePorOmision = "SynoBex Respaldos";

    /// <summary>Largo mínimo de la contraseña del respaldo cifrado. Corta no es secreta.</summary>
    public const int MinPassphrase = 12;

    /// <summary>Más bases hacen el paso del puente largo y frágil, y la política es una sola
    /// línea de la rutina. No debería rebasarse en uso normal; si alcanza, se quitan unas.</summary>
    public const int MaxBasesPolitica = 200;

    /// <summary>Pedido para programar en la Consola CMD (lo que llegó del portal). Devuelve el
    /// motivo exacto del rechazo o null si se acepta. <paramref name="revisarHostRed"/> trae la
    /// resolución de DNS, que aquí no hay (puro y sin red); <paramref name="prohibidas"/> son
    /// las carpetas de ESTE equipo: lo que no es local no se puede descartar desde otro.</summary>
    public static string? ValidarRuta(
        string ruta,
        IEnumerable<string> prohibidas,
        Func<string, string?> revisarHostRed)
    {
        // Null, empty or all-space input stops here, before Trim or any path API sees it.
        if (string.IsNullOrWhiteSpace(ruta))
            return "Indica la carpeta de destino de los respaldos.";

        ruta = ruta.Trim();
        if (ruta.Length > 260)
            return "La ruta es demasiado larga (máximo 260 caracteres).";

        // Rejects relative forms such as Respaldos or C:Respaldos, so only a rooted drive path or
        // a UNC share gets through.
        if (!Path.IsPathFullyQualified(ruta))
            return "La ruta debe ser completa, por ejemplo C:\\Compac\\Respaldos o \\\\servidor\\Respaldos.";

        if (ruta.IndexOfAny(Path.GetInvalidPathChars()) >= 0)
            return "La ruta contiene caracteres no válidos.";

        string normal;
        // GetFullPath collapses the path, and then trailing separators are trimmed and exactly one
        // is added back. C:\Compac and C:\Compac\ both become C:\Compac\, so the prefix test below
        // never confuses C:\CompacX\ with C:\Compac\. Any exception from GetFullPath becomes a
        // generic rejection.
        try { normal = Path.GetFullPath(ruta).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) + Path.DirectorySeparatorChar; }
        catch { return "La ruta no es válida."; }

        // Tested on the raw text because normal already has '..' collapsed; both separator kinds
        // are unified first, so C:/a/../b is caught as well.
        if (ruta.Replace('/', '\\').Split('\\').Any(s => s == "..")) return "No se permiten rutas relativas con '..'.";

        // Forward slashes become backslashes so //servidor/Respaldos takes the same share branch.
        var normalizada = ruta.Replace('/', '\\');
        if (normalizada.StartsWith(@"\\"))
        {
            // \\.\X y \\?\X no son un recurso compartido: apuntan al dispositivo X. `\\.\C$\...`
            // accede a C:, así que la carpeta prohibida habría que usar esto como escapatoria.
            if (normalizada.StartsWith(@"\\.\") || normalizada.StartsWith(@"\\?\"))
                return "Esa forma de ruta no es un recurso compartido.";

            // For \\servidor\Respaldos this yields ["servidor", "Respaldos"]; a non-blank host and
            // share name are both required.
            var partes = normalizada[2..].Split('\\');
            var host = partes[0].Trim();
            if (string.IsNullOrWhiteSpace(host) || partes.Length < 2 || string.IsNullOrWhiteSpace(partes[1]))
                return "Indica el servidor y la carpeta compartida, por ejemplo \\\\servidor\\Respaldos.";
            // The delegate returns a message or null; only null lets the path go on to the folder
            // checks.
            var error = revisarHostRed(host);
            if (error is not null) return error;
        }

        // Una carpeta allí la usa Enlace: un respaldo ahí se mezcla con lo que justamente intenta sacar.
        foreach (var prohibida in prohibidas)
        {
            // Blank entries are skipped instead of matching every destination.
            if (string.IsNullOrWhiteSpace(prohibida)) continue;
            string normalProhibida;
            // A forbidden entry that GetFullPath cannot resolve is ignored rather than rejecting
            // the destination.
            try { normalProhibida = Path.GetFullPath(prohibida).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) + Path.DirectorySeparatorChar; }
            catch { continue; }
            // Both sides end in a separator, so this refuses the forbidden folder and everything
            // under it, ignoring case: C:\compac\empresas\x is refused if C:\Compac\Empresas is
            // listed.
            if (normal.StartsWith(normalProhibida, StringComparison.OrdinalIgnoreCase))
                return "Ese destino está reservado para Enlace o para BriteVex: ahí se mezclaría el respaldo con lo que se intenta sacar.";
        }

        // After normalization a drive root is exactly X:\, three characters with ':' second, so
        // C:\ and D:/ are refused while C:\Respaldos passes.
        if (normal.Length <= 3 && normal.Length >= 2 && normal[1] == Path.VolumeSeparatorChar)
            return "No se respalda directo en la raíz de la unidad; indica una carpeta.";

        // Null means accepted; callers can tell success from failure only by this.
        return null;
    }

    /// <summary>Mensaje para cuando el servidor destino es una dirección de internet.</summary>
    public static string MensajeRedPublica(string host, string ip)
        => $"El servidor {host} es una dirección de internet ({ip}): no es destino de respaldos. "
         + "Usa la red local —<unidad>:\\ o \\\\equipo\\carpeta compartida.";

    /// <summary>La hora del horario local (HH:mm): estrechamente, porque la consola la acepta así. Null si no lo es.</summary>
    public static string? HoraValida(string? hora)
    {
        var h = (hora ?? "").Trim();
        // Exact hh:mm in invariant culture: "07:30" is returned trimmed as given, while "24:00",
        // "7:30 pm" or null yield null.
        return TimeSpan.TryParseExact(h, @"hh\:mm", System.Globalization.CultureInfo.InvariantCulture, out _) ? h : null;
    }

    /// <summary>Respaldos conservados por política. Desde 2: antes, un "0" se volvía "todos" río
    /// abajo y una ruta de miles de archivos era lo inverso a la decisión de guardarlos.</summary>
    public static int Retencion(int pedida) => Math.Clamp(pedida, 2, 90);

    /// <summary>Códigos exactos de las bases que se pidieron: se quitan espacios, vacíos y
    /// repetidos. El resto (que existan, que las identifiquen) lo hace el cliente.</summary>
    public static List<string> BasesPedidas(IEnumerable<string> pedidas)
        => (pedidas ?? Enumerable.Empty<string>())
            .Where(x => !string.IsNullOrWhiteSpace(x))
            .Select(x => x.Trim())
            .Distinct(StringComparer.OrdinalIgnoreCase)
            .ToList();

    /// <summary>Conserva en "validas" las bases que realmente existen, con su código exacto.
    /// Devuelve el motivo del rechazo de la primera base que no existe, o null.</summary>
    public static string? BasesValidas(IEnumerable<string> pedidas, IReadOnlyCollection<string> existentes, out List<string> validas)
    {
        // Created first so the out list is never null, even when a base is rejected.
        validas = new List<string>();
        foreach (var pedida in pedidas)
        {
            // Matching ignores case but keeps the code as written in existentes, so "empresa1"
            // becomes "EMPRESA1" if that is how it exists.
            var codigo = existentes.FirstOrDefault(e => string.Equals(e, pedida, StringComparison.OrdinalIgnoreCase));
            // Stops at the first unknown code; validas then holds only the codes before it.
            if (codigo is null)
                return $"{pedida} no es una base de datos de este equipo.";
            validas.Add(codigo);
        }
        return null;
    }

    /// <summary>Qué se pide al agente: programar/cancelar y, si se programa, hora, destino y forma. Texto plano para la bitácora.</summary>
    public static string DetalleAjuste(bool activo, string? hora, string? ruta, int retencion, int bases, bool contabilidad, bool formatoBritevex)
        => $"Respaldo automático → {(activo ? "Programado" : "Cancelado")}, {hora}, {ruta}, "
         + $"últimos {retencion}, bases {bases}, {(contabilidad ? "con contabilidad" + (formatoBritevex ? " (formato BriteVex)" : "") : "")}";

    /// <summary>¿El valor guardado indica que la opción está encendida?</summary>
    public static bool Encendido(string? valor)
        => IAgente.APremium(valor) || string.Equals(valor, IAgente.EnAutomatico, StringComparison.OrdinalIgnoreCase);

    /// <summary>Motivo legible de una falla al subir el respaldo a Google Drive, a partir del
    /// texto completo de la excepción (incluidas las internas).</summary>
    public static string MotivoFallaDrive(Exception? ex)
    {
        // ToString includes inner exceptions, so wrapped API errors are still found; null becomes
        // an empty string and falls to the generic message.
        var texto = (ex?.ToString() ?? "").ToLowerInvariant();

        // Order matters: authorization markers are tested first, so text containing both
        // invalid_grant and forbidden reports an expired connection.
        if (texto.Contains("invalid_grant") || texto.Contains("token has been expired or revoked")
            || texto.Contains("tokenresponseexception") || texto.Contains("unauthorized_client")
            || texto.Contains("invalid_client"))
            return "La autorización de Google Drive venció o fue revocada: vuelve a conectar la cuenta.";

        if (texto.Contains("insufficientpermissions") || texto.Contains("storagequotaexceeded")
            || texto.Contains("forbidden"))
            return "Google Drive rechazó el respaldo: falta permiso o espacio en la cuenta.";

        // The type test looks only at the outer exception; a wrapped network error is recognized
        // only through the text markers.
        if (ex is HttpRequestException || ex is TaskCanceledException
            || texto.Contains("unable to connect") || texto.Contains("no connection could be made"))
            return "No hubo conexión con Google Drive.";

        return "No se pudo subir el respaldo a Google Drive.";
    }
}
