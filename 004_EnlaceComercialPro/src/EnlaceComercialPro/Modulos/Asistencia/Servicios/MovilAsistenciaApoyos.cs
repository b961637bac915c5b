/*
 * Helpers of MovilAsistenciaServicio written from its calls and joined to the module's built data
 * classes and rules: the employee (MovilAsistenciaDatos), the shift with its rest roster
 * (TurnosDatos, AsistenciaDescanso), the day's punches and the widget (ReglasMovilAsistencia), the
 * app functions the company turns off in the module settings (ECP_AsistConfig, key "app_<función>",
 * value "0"), and the clock-in link (AsistenciaEnlace).
 */
using System.Data;
using EnlaceComercialPro.Modulos.Asistencia.Datos;
using EnlaceComercialPro.Modulos.Asistencia.Modelos;
using SynoBex.Modulos.Asistencia.Datos;

namespace EnlaceComercialPro.Modulos.Asistencia.Servicios;

/// <summary>Funciones del módulo que pide la app.</summary>
public static class MSTSConstantesModulo
{
    public const string MSTS3045502040_CONTROL_DE_ASISTENCIA_CONSULTA_MENSAJEROS = "asistencia";
}

/// <summary>Lecturas de la pantalla de asistencia de la app.</summary>
public static partial class AsistenciaData
{
    public const string FuncionChecar = "checar";
    public const string FuncionConsulta = "consulta";
    public const string FuncionPermiso = "permiso";
    public const string FuncionOlvido = "olvido";
    public const string FuncionDatos = "datos";
    public static readonly string[] Funciones = { FuncionChecar, FuncionConsulta, FuncionPermiso, FuncionOlvido, FuncionDatos };

    public const string IdModulo = MSTSConstantesModulo.MSTS3045502040_CONTROL_DE_ASISTENCIA_CONSULTA_MENSAJEROS;
    /// <summary>Checadas del día a partir de las cuales la app ya no da enlace.</summary>
    public const int TopeMensajesAyuda = ReglasMovilAsistencia.TopeEnlacesHora;

    /// <summary>Si la función está disponible: las tablas de checadas existen y la empresa no la apagó.</summary>
    public static async Task<bool> FuncionDisponibleAsync(IDbConnection db, string funcion) =>
        await ChecadasDatos.TablasAsync(db) && await AsistConfigDatos.ValorAsync(db, "app_" + funcion) != "0";

    /// <summary>Funciones de la app y si están activas (las que la empresa no apagó).</summary>
    public static async Task<Dictionary<string, bool>> ObtenerFuncionesAsync(IDbConnection db)
    {
        var r = new Dictionary<string, bool>();
        foreach (var f in Funciones)
            r[f] = await AsistConfigDatos.ValorAsync(db, "app_" + f) != "0";
        return r;
    }

    public static Task<EmpleadoInicioApp?> ObtenerEmpleadoAsync(IDbConnection db, int expedienteId) =>
        MovilAsistenciaDatos.EmpleadoInicioAsync(db, expedienteId);

    public static Task<EmpleadoEnlaceApp?> ObtenerEmpleadoEnlaceAsync(IDbConnection db, int expedienteId) =>
        MovilAsistenciaDatos.EmpleadoEnlaceAsync(db, expedienteId);

    /// <summary>El turno del empleado o, si no tiene, el primero de su centro (o sin centro).</summary>
    public static async Task<AsistenciaCalculo.Turno?> ObtenerTurnoAsync(IDbConnection db, int? turnoId, int? centroId, DateTime? fecha, int expedienteId) =>
        (turnoId is int id ? await TurnosDatos.ActivoPorIdAsync(db, id) : null)
        ?? await TurnosDatos.PrimeroDelCentroOSinCentroAsync(db, centroId);

    /// <summary>El turno con el rol de descanso del empleado en el rango.</summary>
    public static Task<AsistenciaCalculo.Turno?> AjustarTurnoAsync(IDbConnection db, AsistenciaCalculo.Turno? turno, int expedienteId, DateTime desde, DateTime hasta) =>
        Cajeros.JornadaConCalendarioAsync(db, turno, expedienteId, desde, hasta);

    public static async Task<List<ChecadaApp>> ChecadasDelDiaAsync(IDbConnection db, int expedienteId, DateOnly dia)
    {
        var desde = dia.ToDateTime(TimeOnly.MinValue);
        return (await MovilAsistenciaDatos.ChecadasDesdeAsync(db, expedienteId, desde)).Where(c => c.FechaHora < desde.AddDays(1)).ToList();
    }

    /// <summary>Tipo de la checada que sigue y la lista para pintar.</summary>
    public static (string Siguiente, IReadOnlyList<ChecadaVistaApp> Vista) ArmarChecadas(IReadOnlyList<ChecadaApp> checadas, DateTime ahora)
    {
        var (estado, vista) = ReglasMovilAsistencia.Recientes(checadas, ahora);
        return (estado, vista);
    }

    public static string? DescribirTurno(AsistenciaCalculo.Turno? turno) => ReglasMovilAsistencia.TurnoTexto(turno);

    /// <summary>Checadas del empleado hoy.</summary>
    public static async Task<int> AyudaAvisosHoyAsync(IDbConnection db, int expedienteId, string modulo)
    {
        var hoy = (await RelojAsistencia.AhoraAsync(db)).Date;
        return (await ChecadasDatos.UltimasAsync(db, expedienteId, hoy, hoy)).Count;
    }
}

/// <summary>Tipo de checada pedido por la app.</summary>
public static class AsistenciaEnfoque
{
    /// <summary>El tipo normalizado; "" si no es uno de los tipos de checada.</summary>
    public static string Limpio(string? tipo) => ReglasMovilAsistencia.TipoPedido(tipo!);
}

/// <summary>Enlace de checada de la app.</summary>
public static class AsistenciaBodyData
{
    /// <summary>Crea el enlace de checada (token) del empleado para el tipo pedido.</summary>
    public static Task<string> BioSSiguienteAsistenciaAsync(IDbConnection db, string? empresa, int expedienteId, string? tipo,
        string? telefono, int minutos, string origen, string? creadoPor) =>
        AsistenciaEnlace.CrearAsync(db, empresa!, expedienteId, tipo!, telefono!, minutos, origen, creadoPor!);
}
