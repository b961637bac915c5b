/*
 * Declares the activity operations: filtered listing, single reads, save, delete, complete with an
 * optional follow-up, reopen, postpone and template application. Two permission checks are
 * separate so a caller can gate an action first.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using EnlaceComercialPro.Modulos.Crm.Modelos;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Actividades;

public interface IActividadesService
{
    /// <summary>
    /// Every filter is nullable and soloDe defaults to null, so a caller can omit any dimension it
    /// does not need.
    /// </summary>
    Task<IEnumerable<ActividadFull>> ListarAsync(
        string? estado, string? tipo, int? idProspecto, DateTime? desde, DateTime? hasta,
        string? soloDe = null);
    Task<ActividadFull?> GetAsync(int id);
    Task<int> GuardarAsync(ActividadReq req, string usuario);
    Task EliminarAsync(int id);
    /// <summary>Completa la actividad y, si se indica, crea en el acto la siguiente
    /// (los gaps más abandonados). Devuelve el id de la actividad creada (o null).</summary>
    Task<int?> CompletarAsync(int id, CompletarActividadReq req, string usuario);
    Task ReabrirAsync(int id);
    Task PosponerAsync(int id, int dias);
    /// <summary>
    /// HIGIENE §7.9.B: aplica una plantilla de actividades a un prospecto.
    /// Crea las actividades derivadas de la plantilla. Devuelve el número de
    /// actividades creadas.
    /// </summary>
    Task<int> AplicarPlantillaAsync(int idProspecto, int idPlantilla, string usuario);
    /// <summary>
    /// Checks an existing activity by id, while PuedeSobreProspectoAsync checks the prospect a new
    /// activity would attach to; both return a bool the caller must enforce.
    /// </summary>
    Task<bool> TieneAccesoAsync(int idActividad, string usuario);
    // Alta de una actividad sobre un registro: debe poder verlo (A→B→A).
    Task<bool> PuedeSobreProspectoAsync(int idProspecto, string usuario);
}
