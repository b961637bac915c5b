/*
 * Stateless rules for choosing which company database a portal session works against, plus the
 * upload check for a company logo. PuedeElegir decides whether a user may pick a company, and
 * RechazoCambioFisico decides whether the main database itself may be switched. ExisteDescubierta
 * tells whether a requested database and server pair is among the discovered ones. Each rule
 * returns a decision, and the message constants and builders give the matching response text. The
 * logo check combines extension, size and file-header tests in one call.
 */
namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>
/// Reglas de la empresa ACTIVA del portal. No tocan sesión, pool ni HttpContext: reciben lo que
/// necesitan y devuelven la decisión, así que se pueden probar de forma aislada.
/// </summary>
public static class ReglasEmpresaActiva
{
    public const int    HorasCookie     = 8;
    /// <summary>
    /// 5 × 1024 × 1024 = 5,242,880 bytes. A file of exactly this size is still accepted, because
    /// the check rejects only sizes above it.
    /// </summary>
    public const long   MaxLogoBytes    = 5 * 1024 * 1024;
    public const string NombreSinEmpresa = "SISTEMA ZALSAZO";   // encabezado cuando la sesión no tiene empresa

    // Mensajes de respuesta (contrato JSON/Html):
    public const string MsgError           = "Error interno del servidor.";
    public const string MsgFaltaEmpresaId  = "empresaId requerido";
    public const string MsgFaltaDb         = "dbName es requerido";
    public const string MsgSoloSuper       = "Cambiar la base de datos principal del portal solo lo puede hacer un SuperAdmin o la cuenta maestra.";
    public const string MsgEnCurso         = "Otro switch de empresa está en progreso. Espere unos segundos y reintente.";
    public const string MsgPoolElegida     = "Empresa activa cambiada para esta sesion. Recarga la pagina.";
    public const string MsgPoolSwitch      = "Empresa activa cambiada (pool). Recarga la pagina.";

    public static string MsgSinAutorizacion(string id) => $"No autorizado para '{id}'.";
    public static string MsgNoDisponible(string id) => $"La base '{id}' no disponible entre las configuradas por app.config (cadenas/slots). Agregue datasource+bd al comercial:ConnectionStringsExtra y recicle, o corrija cadena/pool.";
    public static string MsgFueraDelPool(string db) => $"La base '{db}' está fuera del pool permitido (comercial:DatabaseNames) o no existe en el instalador (DbMapToEmpresaId/DatabaseNames).";
    public static string MsgNoExiste(string db) => $"La base '{db}' no existe en este SQL Server (tablas admEmpresas).";

    /// <summary>Empresa.EmpresasPermitidas como lista limpia (coma separada).</summary>
    public static List<string> Permitidas(string? claim)
        => (claim ?? "").Split(',').Select(x => x.Trim()).ToList();

    // El admin puede elegir cualquier empresa. Los demás solo pueden elegir las de su lista de
    // empresas permitidas.
    public static bool PuedeElegir(bool esAdmin, string claimPermitidas, string empresaId)
        => esAdmin || Permitidas(claimPermitidas).Contains(empresaId, StringComparer.Ordinal);

    /// <summary>Decide si se rechaza el cambio físico de la base principal. Si el pool tiene más de una
    /// empresa, se rechaza siempre. Si no, solo lo pueden hacer un SuperAdmin o la cuenta maestra. La
    /// regla es pura: devuelve el mensaje de rechazo, o null si el cambio se permite.</summary>
    public static string? RechazoCambioFisico(int empresasEnPool, bool esSuperAdmin, string? usuario)
    {
        // A pool holding more than one company is refused before roles are looked at, so even a
        // SuperAdmin gets MsgSoloSuper here. Example: (2, true, any user) gives the message, (1,
        // true, any user) gives null, and (1, false, the master user in any casing) gives null.
        if (empresasEnPool > 1) return MsgSoloSuper;
        if (esSuperAdmin) return null;
        // The user name is compared case-insensitively with ReglasClaveMaestra.UsuarioMaestro, and
        // a null user is compared as empty text.
        var maestra = string.Equals(usuario ?? "", ReglasClaveMaestra.UsuarioMaestro, StringComparison.OrdinalIgnoreCase);
        return maestra ? null : MsgSoloSuper;
    }

    /// <summary>¿La empresa (db, dataSource) está entre las descubiertas? La base tiene que coincidir. El
    /// servidor solo se compara si viene informado. Las dos comparaciones ignoran mayúsculas.</summary>
    public static bool ExisteDescubierta(
        IEnumerable<(string db, string dataSource)> descubiertas, string db, string dataSource)
        => descubiertas.Any(e =>
            string.Equals(e.db, db, StringComparison.OrdinalIgnoreCase) &&
            (string.IsNullOrEmpty(dataSource) ||
             string.Equals(e.dataSource, dataSource, StringComparison.OrdinalIgnoreCase)));

    // ---- Logo -------------------------------------------------------------

    /// <summary>Solo se acepta un archivo que cumpla tres cosas: una extensión permitida, un tamaño dentro
    /// del límite y una cabecera de imagen reconocida (PNG, JPEG, GIF, BMP, WEBP o AVIF).</summary>
    public static bool EsImagenPermitida(string? extension, long bytes, ReadOnlySpan<byte> cabecera)
    {
        // A null extension is treated as empty and the extension is lowercased first, so ".PNG"
        // passes the same as ".png".
        var ext = (extension ?? "").ToLowerInvariant();
        if (ext is not (".jpg" or ".jpeg" or ".png" or ".webp" or ".avif")) return false;
        // Zero or negative sizes and anything over MaxLogoBytes fail. Fewer than four header bytes
        // also fail here, before any index is read, since the PNG test reads index 3.
        if (bytes <= 0 || bytes > MaxLogoBytes || cabecera.Length < 4) return false;

        // Each flag tests the leading signature bytes of one format, and a single match is enough.
        // The extension and the header are checked independently, so the header may match a
        // different format than the one the extension names.
        var png  = cabecera[0] == 0x89 && cabecera[1] == 0x50 && cabecera[2] == 0x4E && cabecera[3] == 0x47;
        var jpg  = cabecera[0] == 0xFF && cabecera[1] == 0xD8 && cabecera[2] == 0xFF;
        // GIF
        var gif  = cabecera[0] == 0x47 && cabecera[1] == 0x49 && cabecera[2] == 0x46;
        // BM
        var bmp  = cabecera[0] == 0x42 && cabecera[1] == 0x4D;
        // RIFF....WEBP, and an ftyp box of brand avif or avis; both need twelve header bytes.
        var webp = cabecera.Length >= 12 && cabecera[..4].SequenceEqual("RIFF"u8) && cabecera[8..12].SequenceEqual("WEBP"u8);
        var avif = cabecera.Length >= 12 && cabecera[4..8].SequenceEqual("ftyp"u8)
                   && (cabecera[8..12].SequenceEqual("avif"u8) || cabecera[8..12].SequenceEqual("avis"u8));

        // The non-short-circuit | on bools gives the same result as ||, since all the flags are
        // already computed.
        return png | jpg | gif | bmp | webp | avif;
    }
}
