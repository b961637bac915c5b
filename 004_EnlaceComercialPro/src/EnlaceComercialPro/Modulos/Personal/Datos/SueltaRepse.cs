/*
 * Compile-only stand-in for the statements of the REPSE data (SueltaRepse, read by RepseDatos). Their
 * text is not in the source: every member answers "", so the REPSE/SISUB queries don't run here.
 */
namespace EnlaceComercialPro.Modulos.Personal.Datos;

/// <summary>
/// Holds no field or state: each member is a get-only property whose body runs on every read, so
/// members can be read in any order without affecting one another.
/// </summary>
internal static class SueltaRepse
{
    internal static string TablasRepse => "";
    internal static string ClientesRepse => "";
    internal static string ContratosRepse => "";
    internal static string CentrosConActivosRepse => "";
    internal static string CentroExisteRepse01 => "";
    internal static string ClienteConRegistroPatronalRepse => "";
    internal static string InsertarClienteRepse => "";
    internal static string ActualizarClienteRepse => "";
    internal static string GuardarRegistroPatronalClienteRepse => "";
    internal static string ClienteExisteRepse => "";
    internal static string ContratoDuplicadoRepse => "";
    internal static string InsertarContratoRepse => "";
    internal static string EstadoContratoRepse => "";
    internal static string ActualizarContratoPresentadoRepse => "";
    internal static string ActualizarContratoRepse => "";
    internal static string EliminarContratoRepse => "";
    /// <summary>
    /// TrabajadoresRepse and TrabajadoresGuardadosRepse are distinct names with no link between
    /// them, and reading one never reads the other.
    /// </summary>
    internal static string TrabajadoresRepse => "";
    internal static string ContratoParaValidarRepse => "";
    /// <summary>
    /// PersonasEnCentroConPeriodosRepse and PersonasEnCentroRepse are separate members, yet both
    /// give the same text, so a caller that picks between them gets the same statement either way.
    /// </summary>
    internal static string PersonasEnCentroConPeriodosRepse => "";
    internal static string PersonasEnCentroRepse => "";
    internal static string AnteriorPresentadoRepse => "";
    internal static string PresentadosRepse => "";
    internal static string DeclaradosRepse => "";
    internal static string CentrosDelCuatrimestreRepse => "";
    internal static string PlantaPorNssRepse => "";
    internal static string BorradoresDelCuatrimestreRepse => "";
    /// <summary>
    /// ReemplazarListaEnlaceAsyncRepse and ReemplazarListaEnlaceRepse likewise yield identical
    /// text, and renaming or removing either stops only the code that names it from compiling.
    /// </summary>
    internal static string ReemplazarListaEnlaceAsyncRepse => "";
    internal static string ReemplazarListaEnlaceRepse => "";
    internal static string ContratosSisubRepse => "";
    internal static string TrabajadoresGuardadosRepse => "";
    internal static string NombrePorNssRepse => "";
    internal static string ClientePorRfcRepse => "";
    internal static string InsertarClienteIcsoeRepse => "";
    internal static string CompletarClienteIcsoeRepse => "";
    internal static string ContratoPorIcsoeIdRepse => "";
    internal static string BorradorDelClienteRepse => "";
    internal static string InsertarContratoIcsoeRepse => "";
    internal static string MarcarPresentadoRepse => "";
    /// <summary>
    /// The same holds for ReemplazarPresentadosAsyncRepse0 and ReemplazarPresentadosRepse: the
    /// Async and 0 parts belong only to the names, and the text read does not change with them.
    /// </summary>
    internal static string ReemplazarPresentadosAsyncRepse0 => "";
    internal static string ReemplazarPresentadosRepse => "";
}
