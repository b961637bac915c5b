/*
 * Declares two admin contracts. IConfiguracionCrmService manages four catalogues (pipeline stages,
 * close reasons, activity templates and quote approval rules), each with the same list, save and
 * delete trio, where save returns an int and delete takes an id. ICrmConfigService is a key-value
 * store read as text or as a bool with a fallback.
 */
using EnlaceComercialPro.Modulos.Crm.Modelos;
using System.Collections.Generic;
using System.Threading.Tasks;
using EnlaceComercialPro.Modulos.Crm.Modelos;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Configuracion;

public interface IConfiguracionCrmService
{
    // ---- Pipeline (etapas) ----
    Task<IEnumerable<EtapaCrmDto>> ListarEtapasAsync(bool soloActivas = true);
    Task<int> GuardarEtapaAsync(EtapaCrmDto e);
    Task EliminarEtapaAsync(int id);

    // ---- Motivos de cierre (ganado/perdido/cancelado) ----
    Task<IEnumerable<MotivoCierreDto>> ListarMotivosAsync(string? tipo = null, bool soloActivos = true);
    Task<int> GuardarMotivoAsync(MotivoCierreDto m);
    Task EliminarMotivoAsync(int id);

    // ---- Plantillas de actividades ----
    Task<IEnumerable<PlantillaActividadDto>> ListarPlantillasActividadAsync(bool soloActivas = true);
    Task<int> GuardarPlantillaActividadAsync(PlantillaActividadDto p);
    Task EliminarPlantillaActividadAsync(int id);

    // ---- Reglas de aprobación de cotizaciones ----
    Task<IEnumerable<AprobacionReglaDto>> ListarReglasAprobacionAsync(bool soloActivas = false);
    Task<int> GuardarReglaAprobacionAsync(AprobacionReglaDto r);
    Task EliminarReglaAprobacionAsync(int id);
}

/// <summary>Cache rapida clave-valor del CRM (hoy: el sender del newsletter).</summary>
public interface ICrmConfigService
{
    /// <summary>
    /// The return is nullable, so a key with no value comes back as null.
    /// </summary>
    Task<string?> GetAsync(string clave);
    Task<bool> GetBoolAsync(string clave, bool porDefecto = false);
    Task SetAsync(string clave, string? valor, string? usuario);
}
