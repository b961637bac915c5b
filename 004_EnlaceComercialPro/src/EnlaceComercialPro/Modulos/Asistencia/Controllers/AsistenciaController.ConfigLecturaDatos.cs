/*
 * Members of the attendance controller that the ConfigLectura piece (settings readers) calls and that stand in
 * none of its parts, written from their callers. The settings are the Clave/Valor rows of
 * ECP_AsistConfig (AsistConfigDatos); their keys are the ones part .30 writes, which stand only in
 * the hidden string table, so they are compile-only and answer "". The counts are the module's own
 * employee-file readers (SynoBex PersonalDatos). For the AgregarJustificante piece: the working-day test of the day context
 * and the payroll incidences step, which is the ActaYRelay piece's.
 */
using System.Data;
using Microsoft.Data.SqlClient;
using EnlaceComercialPro.Modulos.Asistencia.Datos;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers;

public partial class AsistenciaController
{
    // Claves de alertas / PIN / fotos (las que guarda .30; tabla oculta).
    private static string CfgAlertaActiva => nsj.dltz(31708);
    private static string CfgAlertaMin => nsj.dltz(31709);
    private static string CfgAlertaDesde => nsj.dltz(31710);
    private static string CfgAlertaHasta => nsj.dltz(31711);
    private static string CfgAlertaCorreos => nsj.dltz(31721);
    private static string CfgAlertaWhatsapp => nsj.dltz(31726);
    private static string CfgFotosDias => nsj.dltz(31734);
    private static string CfgPinActivo => nsj.dltz(32826);
    /// <summary>Clave del relay de WhatsApp activo: su texto no está en la fuente (compile-only).</summary>
    private static string CfgWhatsappActivo => "";
    /// <summary>El valor "sí" con que .30 guarda los interruptores.</summary>
    private static string CfgValorSi => nsj.dltz(2638);
    // Ventana de alerta por omisión (los mismos valores que .30 toma cuando faltan).
    private static string AlertaDesdePorDefecto => nsj.dltz(32824);
    private static string AlertaHastaPorDefecto => nsj.dltz(32825);
    /// <summary>Minutos de alerta por omisión: el valor inicial de CfgAvisosDto.AlertaMin.</summary>
    private const int AlertaMinPorDefecto = 30;
    // Quién y cuándo validó los conceptos por rol (las claves que .30 guarda con ellos).
    private static string CfgRolesValidadoEl => nsj.dltz(32821);
    private static string CfgRolesValidadoPor => nsj.dltz(32822);
    /// <summary>Rol editable que aún falta resolver: su concepto no existe en la nómina.</summary>
    private const string EstadoRolPendiente = "Incompleto";

    /// <summary>Un valor de configuración de asistencia; null si la clave no tiene fila.</summary>
    private static Task<string?> CfgValAsync(IDbConnection db, string clave) => AsistConfigDatos.ValorAsync(db, clave);

    /// <summary>Varias claves a la vez; las que no tienen fila no aparecen.</summary>
    private static Task<Dictionary<string, string>> CfgValoresAsync(IDbConnection db, string[] claves) => AsistConfigDatos.LeerAsync(db, claves);

    /// <summary>Las tablas de checadas y tabletas del reloj están creadas.</summary>
    private static Task<bool> TablasAsistenciaListasAsync(IDbConnection db) => ChecadasDatos.TablasAsync(db);

    private static Task<int> ContarConPinAsync(IDbConnection db) => SynoBex.Modulos.Asistencia.Datos.PersonalDatos.ActivosConPinAsync(db);

    private static Task<int> ContarActivosAsync(IDbConnection db) => SynoBex.Modulos.Asistencia.Datos.PersonalDatos.ActivosAsync(db);
}

public partial class AsistenciaController
{
    private sealed partial class ContextoGestion
    {
        /// <summary>
        /// El día del contexto se labora: no es festivo (de ley o de la empresa). El festivo rige
        /// para todos los centros, así que el centro no lo cambia.
        /// </summary>
        public bool EsLaborable(int? centroId) => Festivos.Count == 0;
    }

    /// <summary>
    /// Antepone a los justificantes del contexto las incidencias de la nómina (Comercial) del rango
    /// cuyo tipo es un justificante conocido (Id -1): el paso de la pieza ActaYRelay.
    /// </summary>
    private Task AgregarDeBritevexAsync(SqlConnection db, ContextoGestion ctx, DateTime desde, DateTime hasta)
        => InsertarArtefactosIncidenciasAsync(desde, hasta, db, ctx);
}

public partial class AsistenciaController
{
    private sealed partial class ContextoGestion
    {
        /// <summary>
        /// Cómo lee la semana un justificante en un día con checadas, según la decisión guardada del
        /// día: Sin pago → "incidencia" (el día se lee sin justificar), Justificar → "omitir" (se
        /// queda justificado); sin decisión, null (por revisar).
        /// </summary>
        public string? VerJustificacion(int expedienteId, DateTime fecha) => DecisionDe(expedienteId, fecha) switch
        {
            "SIN_PAGO" => "incidencia",
            "JUSTIFICAR" => "omitir",
            _ => null,
        };
    }
}

internal static class CfgCierreReglas
{
    /// <summary>El concepto hace perder el bono de asistencia.</summary>
    public static bool QuitaAsistencia(this AsistenciaController.CfgCierre c, string concepto) => c.AsisPierde.Contains(concepto);

    /// <summary>El concepto hace perder la despensa.</summary>
    public static bool QuitaDespensa(this AsistenciaController.CfgCierre c, string concepto) => c.DespPierde.Contains(concepto);
}
