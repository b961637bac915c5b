/*
 * Declares the automation engine and its admin screen. CRM code reports an event by trigger type
 * with a context dictionary. The UI lists, saves and deletes automations and reads their run log.
 */
using System.Collections.Generic;
using System.Threading.Tasks;
using EnlaceComercialPro.Modulos.Crm.Modelos;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Automatizacion;

/// <summary>
/// HIGIENE §7.5 (rediseño visual + triggers reales): engine que evalúa las
/// automatizaciones activas ante eventos del CRM (etapa cambia, actividad
/// completa, negocio ganado/perdido, cotización aceptada) y ejecuta
/// acciones que NO requieren motor de email.
///
/// Importante (estado heredado): la tabla
/// <c>dbo.NuevaSolucion_CRM_Automatizaciones</c> tiene el schema neutro
/// EAV del antiguo bot de WhatsApp. Esta interfaz IGNORA las columnas legacy
/// (Telefono/TipoEvento/Mensaje).
///
/// Acciones reales (mapeadas a la BD existente):
///   - <c>crear_tarea</c>            → inserta fila en NuevaSolucion_Actividades
///   - <c>crear_oportunidad</c>      → inserta NuevaSolucion_Negocios_Propuestos
///   - <c>mover_etapa</c>            → UPDATE Prospecto + INSERT historico
///
/// Acciones decoradas (UI las lista pero el engine no las ejecuta):
///   - <c>enviar_email</c>           → requiere motor de envío transaccional
///   - <c>asignar_responsable</c>    → ya existe la conducta equivalente
///                                      vía Team/Dueño
/// </summary>
public interface IAutomationEngineService
{
    /// <summary>
    /// contexto carries the event data as name/value pairs with nullable values. valorAnterior and
    /// valorNuevo are optional and serve triggers that describe a change, such as a stage move.
    /// </summary>
    Task<int> EvaluarTriggerAsync(string triggerTipo, Dictionary<string, object?> contexto,
        string? valorAnterior = null, string? valorNuevo = null);

    // CRUD para UI.
    Task<IEnumerable<AutomatizacionDto>> ListarAsync();
    Task<int> GuardarAsync(AutomatizacionDto req);
    Task EliminarAsync(int id);
    /// <summary>
    /// limit caps how many log entries come back for one automation.
    /// </summary>
    Task<IEnumerable<AutomatizacionLogDto>> LogAsync(int idAutomatizacion, int limit);
}
