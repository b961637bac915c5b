/*
 * Decides how much of the license banner each user sees, when the stored validation is stale and
 * when an update must be forced. Revalidation is due when the last time is default or more than
 * five minutes old, so exactly five minutes is not yet due. Versions compare numerically by
 * component, so 1.2 against a minimum of 1.10 is behind. If either version fails to parse, nothing
 * is behind and only the forced flag can trigger an update. A machine name needs a hyphen, under
 * 40 characters and a change when upper-cased: caja-01 passes, CAJA-01 and 12-34 fail.
 */
namespace EnlaceComercialPro.Modulos.Licencia.Servicios;

/// <summary>
/// Reglas PURAS del banner de licencia (testeables sin DB/HTTP/SignalR).
///
/// Jerarquía de 3 niveles para el banner —
///   Completo   = admin licencia → detalle
///   Identidad  = rol "Mostrador" o admin → solo datos de identidad
///   Insuficiente = cualquier otro rol efectivo → "Licencia insuficiente"
/// </summary>
public static class ReglasLicenciaEstado
{
    public const string MensajeRegistrar = "Registra la licencia con el RFC y los datos de contacto.";
    public const string ClaveRequerida = "Clave de licencia requerida.";
    public const string ProductoPorOmision = "EnlaceComercialPro";
    public const string SinLicencia = "(sin licencia)";

    /// <summary>
    /// Built only by Ver. Detalles and Identidad open parts of the banner, Admin mirrors the admin
    /// input, and Hwid is true for admins, setup mode or an invalid license.
    /// </summary>
    public sealed record Visibilidad(bool Detalles, bool Identidad, bool Admin, bool Hwid);

    // ---- Throttle ---------------------------------------------------------

    /// <summary>
    /// True cuando la ultima validacion persistida es default (nunca validado) o tiene
    /// mas de 5 minutos respecto de <paramref name="ahoraUtc"/>.
    /// </summary>
    public static bool RequiereValidar(DateTime ultimaValidacionUtc, DateTime ahoraUtc)
        => ultimaValidacionUtc == default
           || (ahoraUtc - ultimaValidacionUtc).TotalMinutes > 5;

    // ---- AWS force-update -------------------------------------------------

    public static bool VersionAtrasada(string actual, string minima)
        => Version.TryParse(actual, out var a)
           && Version.TryParse(minima, out var m)
           && a < m;

    /// <summary>
    /// ForzarActualizar (bandera AWS) es verdad aunque no se defina version minima;
    /// si no, se fuerza cuando <see cref="VersionAtrasada"/>.
    /// </summary>
    public static bool DebeForzarActualizacion(bool forzadaPorAws, string actual, string minima)
        => forzadaPorAws || VersionAtrasada(actual, minima);

    // ---- Nombre de maquina ------------------------------------------------

    /// <summary>
    /// True cuando <paramref name="nombre"/> parece un nombre de equipo: no vacio,
    /// de menos de 40 caracteres, con guion y no todo en mayusculas.
    /// </summary>
    public static bool PareceNombreDeEquipo(string nombre)
        => !string.IsNullOrEmpty(nombre)
           && nombre.Length < 40
           && nombre.Contains('-')
           && nombre != nombre.ToUpperInvariant();

    // ---- Roles ------------------------------------------------------------

    public static bool EsAdminLicencia(Func<string, bool> tieneRol)
        => tieneRol("Administrador") || tieneRol("Admin") || tieneRol("AdminLicencia");

    /// <summary>
    /// Any admin role also grants identity, and Mostrador alone grants identity without
    /// EsAdminLicencia.
    /// </summary>
    public static bool VeIdentidadLicencia(Func<string, bool> tieneRol)
        => EsAdminLicencia(tieneRol) || tieneRol("Mostrador");

    // ---- Visibilidad almacenada en VM (copiada una vez en Home/Index) ------

    /// <summary>
    /// Visibilidad del banner segun rol, modo setup y validez de la licencia.
    /// </summary>
    public static Visibilidad Ver(bool autenticado, bool admin, bool identidad, bool modoSetup, bool licenciaValida)
        => new Visibilidad(
            Detalles: autenticado || modoSetup,
            Identidad: admin || identidad || modoSetup,
            Admin: admin,
            Hwid: admin || modoSetup || !licenciaValida);

    /// <summary>
    /// An invalid license always shows the message. Example: an anonymous user, no setup and an
    /// invalid license give Detalles false and Hwid true, and this still returns true.
    /// </summary>
    public static bool MostrarMensaje(Visibilidad v, bool licenciaValida)
        => v.Detalles || !licenciaValida;

    // ---- Respaldo (fallback) del banner para el rol identidad -------------

    public static bool TieneRespaldo(string? modulo, bool hayBridgeKey) =>
        modulo == "pdv" && hayBridgeKey;

    /// <summary>
    /// Matching is exact and case-sensitive; null or any other module gives an empty array. Only
    /// pdv also has a fallback through TieneRespaldo, and then only with a bridge key.
    /// </summary>
    public static string[] FuncionesAfectadas(string? modulo)
    {
        if (modulo == "pdv")
            return new[] { "Punto de venta" };
        if (modulo == "predict")
            return new[] { "Predicción" };
        return Array.Empty<string>();
    }
}
