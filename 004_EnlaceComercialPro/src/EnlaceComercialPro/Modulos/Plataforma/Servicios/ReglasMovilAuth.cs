/*
 * Checks mobile login input, works out how long a failed attempt must wait, trims client text
 * before it is logged, builds audit detail strings and decides which app modules an account sees.
 * The caller measures the elapsed time and supplies the random extra, so EsperaFalla gives the
 * same result for the same input. Modulos applies its cases in order: driver first, then employee,
 * then permission checks through the cumple callback, which an admin skips.
 */
using System.Text.RegularExpressions;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>
/// Reglas puras del acceso de la app móvil y de qué módulos ve cada cuenta. Sin BD para poder probarlo sin
/// levantar nada.
/// </summary>
public static class ReglasMovilAuth
{
    public const string MsgCredenciales = "Usuario o contraseña incorrectos.";

    /// <summary>Pausa mínima cuando la contraseña falla, para no dar la velocidad de un error a un adivinador.</summary>
    public const int TiempoMinimoFallaMs = 900;

    /// <summary>Límite del código que se captura en el celular.</summary>
    public const int MaxCodigo2fa = 12;

    /// <summary>Motivos con que la API revoca un dispositivo.</summary>
    public const string RevocadoCerroSesion = "Cerró sesión en la app";

    /// <summary>El mismo teléfono se reingresó a la misma app.</summary>
    public const string RevocadoMismoDispositivo = "Nuevo inicio de sesión en el mismo dispositivo";

    /// <summary>Se rebasó el límite de teléfonos de la app.</summary>
    public const string RevocadoLimite = "Límite de dispositivos";

    /// <summary>Usuario y contraseña llenos y en rango.</summary>
    public static bool EntradaValida(string usuario, string password)
        => usuario.Length != 0 && password.Length >= 6 && usuario.Length <= 60 && password.Length <= 200;

    /// <summary>
    /// Cuánto falta para llegar al tiempo mínimo de una falla; cero si ya pasó.
    /// <paramref name="azar"/> lo da el llamador, así la prueba no depende del azar.
    /// </summary>
    public static int EsperaFalla(long transcurridoMs, int azar)
    {
        // For example, 300 ms elapsed gives 600 plus azar. At 900 ms or more the result is 0, and
        // azar is not added.
        var falta = TiempoMinimoFallaMs - (int)transcurridoMs;
        return falta > 0 ? falta + azar : 0;
    }

    /// <summary>El usuario parece teléfono (8 dígitos o más).</summary>
    public static bool PareceTelefono(string usuario) => Regex.IsMatch(usuario, @"^\d{8,}$");

    /// <summary>Campo de texto que llega del cliente, recortado al máximo; la API no le mete un valor del tamaño que quiera a la columna.</summary>
    public static string Recortar(string? s, int max) => (s ?? "").Replace("\r", "").Replace("\n", "").Trim() is var l && l.Length <= max ? l : l[..max];

    /// <summary>
    /// Cuts at the same 60-character ceiling that EntradaValida allows for usuario.
    /// </summary>
    public static string UsuarioBitacora(string usuario) => usuario.Length > 60 ? usuario[..60] : usuario;

    /// <summary>
    /// For example, ("Contraseña", 3, true) gives "Contraseña, fallo 3 — cuenta bloqueada".
    /// </summary>
    public static string DetalleFallo(string motivo, int fallos, bool bloqueada)
        => $"{motivo}, fallo {fallos}" + (bloqueada ? " — cuenta bloqueada" : "");

    /// <summary>
    /// Model and version have their line breaks removed and are cut to 30 and 10 characters, so
    /// client text cannot stretch the log line.
    /// </summary>
    public static string DetalleExito(int dispositivoId, string modelo, string appVersion)
        => $"Acceso móvil, dispositivo #{dispositivoId}, {Recortar(modelo, 30)}, versión {Recortar(appVersion, 10)}";

    /// <summary>El código capturado no rebasa el largo máximo.</summary>
    public static bool CodigoConLargoValido(string codigo) => codigo.Length <= MaxCodigo2fa;

    /// <summary>
    /// Módulos de la app que ve una cuenta. El chofer solo ve el suyo y el empleado solo la asistencia; al resto
    /// se le consultan sus permisos, y el admin los tiene todos.
    /// </summary>
    /// <returns>Un objeto con un bool por módulo.</returns>
    public static object Modulos(bool esChofer, bool esEmpleado, bool esAdmin, string? rol, Func<string, bool> cumple)
    {
        // A driver gets only the driver module even if esEmpleado or esAdmin is also true. Both
        // early objects have the same properties as the general one, with only their own module
        // set to true.
        if (esChofer)
            return new { ventas = false, pedidos = false, buzonOC = false, facturar = false, admin = false, chofer = true, personal = false, asistencia = false };
        if (esEmpleado)
            return new { ventas = false, pedidos = false, buzonOC = false, facturar = false, admin = false, chofer = false, personal = false, asistencia = true };
        // Ventas and pedidos share one flag, and any of the three permissions grants both.
        var comportamiento = Puede("soporte_comportamiento") || Puede("usuarios_menu") || Puede("facturacion_menu");
        return new
        {
            ventas = comportamiento,
            pedidos = comportamiento,
            buzonOC = Puede("rutas_menu") || Puede("facturacion_menu"),
            facturar = Puede("facturacion_menu"),
            admin = esAdmin,
            chofer = false,
            asistencia = false,
            personal = Puede("soporte_mi_equipo") || Puede("personal_menu")
                || string.Equals(rol, "Administrador", StringComparison.OrdinalIgnoreCase),
        };

        // Local function used above. An admin passes every check without cumple being called, so
        // cumple is consulted only for non-admin accounts.
        bool Puede(string permiso) => esAdmin || cumple(permiso);
    }
}
