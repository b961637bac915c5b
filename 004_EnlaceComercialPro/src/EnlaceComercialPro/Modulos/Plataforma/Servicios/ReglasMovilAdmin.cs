/*
 * Holds the fixed messages and audit-log sentences that the platform writes when an administrator
 * enables or disables the mobile app, assigns or removes an agent, or revokes a device. Every
 * member is a pure string builder with no shared state.
 */
namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>
/// Textos que escribe la plataforma al administrar la app móvil.
/// </summary>
public static class ReglasMovilAdmin
{
    public const string RevocadoPorAdmin = "Revocado por un administrador";
    public const string RevocadoDeshabilitada = "App deshabilitada para el usuario";
    public const string MensajeRevocar = "Dispositivo revocado: la app de ese celular pedirá iniciar sesión.";
    public const string SinComercial = "No hay empresa de BriteVex Comercial: los agentes y la cartera de cada vendedor salen de Comercial.";
    public const string SinApk = "No hay una versión publicada de la app.";

    /// <summary>
    /// Perfil visible en la tarjeta de un colaborador. Con bool? porque a un registro sin el dato no hay que
    /// inventarle un perfil.
    /// </summary>
    public static string EsInternoPerfil(bool? esInterno) => esInterno switch
    {
        true => "Interno",
        false => "Campo",
        _ => "",
    };

    public static string MensajeHabilitar(bool habilitado) => habilitado ? "App habilitada." : "App deshabilitada.";

    /// <summary>
    /// For example, ("u1", false, 2) gives "Admin deshabilitó app móvil de u1 (y revocó 2
    /// sesiones)". Zero or fewer revocations leaves out the parenthesis.
    /// </summary>
    public static string BitacoraHabilitar(string usuario, bool habilitado, int revocados)
        => $"Admin {(habilitado ? "habilitó" : "deshabilitó")} app móvil de {usuario}"
           + (revocados > 0 ? $" (y revocó {revocados} sesiones)" : "");

    /// <summary>
    /// A null name means the agent was removed.
    /// </summary>
    public static string MensajeAgente(string? nombre) => nombre == null ? "Agente quitado." : $"Agente asignado: {nombre}.";

    /// <summary>
    /// agenteId is printed only when nombre is present. If it is null in that case, the
    /// interpolation prints empty parentheses.
    /// </summary>
    public static string BitacoraAgente(string usuario, string empresa, string? nombre, long? agenteId)
        => usuario + " (cuenta móvil) en " + empresa + ": "
           + (nombre != null
               ? $"el admin asignó el agente {nombre} ({agenteId})"
               : "el admin quitó el agente");

    public static string BitacoraRevocar(int id, string modelo, string usuario)
        => $"Admin cerró la sesión del dispositivo #{id} ({modelo}) de {usuario}.";
}
