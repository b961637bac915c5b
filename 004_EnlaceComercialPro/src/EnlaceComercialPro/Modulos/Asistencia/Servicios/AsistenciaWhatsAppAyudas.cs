/*
 * Helpers of AsistenciaWhatsAppService and AsistenciaWaRelayService written from their calls: the
 * intent of a worker's message, company settings, the employee behind a phone, the schedule and
 * clock-in links (joined to AsistenciaEnlace, which creates hashed link tokens) and the relay's two
 * database checks. The settings are the module's Config values (AsistenciaEnlace.ConfigAsync).
 */
using System.Data;
using System.Globalization;
using System.Text;
using EnlaceComercialPro.Modulos.Plataforma.Datos;

namespace EnlaceComercialPro.Modulos.Asistencia.Servicios;

/// <summary>Intención de un mensaje de WhatsApp del trabajador; null si no pide nada de asistencia.</summary>
public static class AsistenciaAiIntentParser
{
    private static readonly (string Intencion, string[] Palabras)[] Reglas =
    {
        ("horario", new[] { "horario", "mi turno", "que turno", "a que hora entro" }),
        ("pausa", new[] { "pausa", "comida", "descanso" }),
        ("vuelta", new[] { "vuelta", "regreso", "regrese", "volvi" }),
        ("salida", new[] { "salida", "me voy", "sali" }),
        ("entrada", new[] { "entrada", "llegue", "llegada", "ya estoy" }),
        ("fichar", new[] { "fichar", "fichaje", "checar", "checada", "marcar", "asistencia" }),
    };

    public static string? Interpretar(string texto)
    {
        var t = Normalizar(texto);
        if (t.Length == 0) return null;
        foreach (var (intencion, palabras) in Reglas)
            if (palabras.Any(p => (" " + t + " ").Contains(" " + p + " ")))
                return intencion;
        return null;
    }

    internal static string Normalizar(string? s)
    {
        var b = new StringBuilder();
        foreach (var c in (s ?? "").Trim().ToLowerInvariant().Normalize(NormalizationForm.FormD))
            if (CharUnicodeInfo.GetUnicodeCategory(c) != UnicodeCategory.NonSpacingMark)
                b.Append(char.IsLetterOrDigit(c) ? c : ' ');
        return string.Join(' ', b.ToString().Split(' ', StringSplitOptions.RemoveEmptyEntries));
    }
}

/// <summary>Ajustes de la empresa (tabla Config del módulo).</summary>
public static partial class ConfigEmpresa
{
    public static Task<string> LeerAsync(IDbConnection db, string clave) => AsistenciaEnlace.ConfigAsync(db, clave);
}

/// <summary>El empleado que escribe por WhatsApp.</summary>
public static class EmpleadoWa
{
    /// <summary>Si la base guarda el celular de los empleados.</summary>
    public static Task<bool> TieneTelefonoMovilAsync(IDbConnection db) => db.ExisteColumnaAsync("dbo.ECP_EmpleadoExpediente", "Celular");

    public static Task<(int Id, string Nombre, int? ComercialId)?> ResolverAsync(IDbConnection db, string telefono) =>
        AsistenciaEnlace.EmpleadoPorTelefonoAsync(db, telefono).ContinueWith(t => t.Result is { } r ? ((int, string, int?)?)(r.expedienteId, r.nombre, r.empleadoId) : null);
}

/// <summary>Horarios publicados para el portal del trabajador.</summary>
public static class HorarioPortal
{
    public static async Task<bool> HayHorariosAsync(IDbConnection db) => (await SynoBex.Modulos.Asistencia.Datos.TurnosDatos.ActivosAsync(db)).Count > 0;
}

/// <summary>Enlaces del portal del trabajador: el de su horario y el de fichaje.</summary>
public static class PortalEnlaces
{
    public static Task<string> CrearAsync(IDbConnection db, string empresa, int expedienteId, string tipo, int dias, string? creadoPor) =>
        AsistenciaEnlace.CrearAsync(db, empresa, expedienteId, tipo, null!, dias * 24 * 60, "whatsapp", creadoPor);

    public static Task<string> CrearFichajeAsync(IDbConnection db, string empresa, int expedienteId, string? accion, string telefono, int dias, string? origen, string? creadoPor) =>
        AsistenciaEnlace.CrearAsync(db, empresa, expedienteId, accion ?? "fichar", telefono, dias * 24 * 60, origen ?? "whatsapp", creadoPor);
}

/// <summary>Lecturas del relé sobre una base de personal.</summary>
public static class RelayDatos
{
    public static Task<bool> TieneTelefonosEmpleadosAsync(this IDbConnection db) => db.ExisteColumnaAsync("dbo.Empleados", "Telefono");

    public static Task<string> LeerAjusteAsync(this IDbConnection db, string clave) => AsistenciaEnlace.ConfigAsync(db, clave);
}
