/*
 * Declares the contracts module: a listing filtered by status, text, soloDe and empOrigen, detail
 * reads, and save, delete and cancel taking the acting user. It also covers a clause-type
 * catalogue with an active-only view and an admin view, helpers that prefill the client and issuer
 * parties, and contract templates. DuenoDeAsync returns the saved login, so a caller can scope an
 * operator before detail, save or delete, which take no soloDe.
 */
using EnlaceComercialPro.Modulos.Crm.Modelos;
using System.Collections.Generic;
using System.Threading.Tasks;
using EnlaceComercialPro.Modulos.Crm.Modelos;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Contratos;

/// <summary>Contratos CRM: expediente totalmente separado de la cotización (las originales
/// no se tocan). Folio propio y fuente de datos todo-CRM vía los lookups existentes.</summary>
public interface IContratosService
{
    Task<IEnumerable<Contrato>> ListarAsync(string estatus, string texto, string? soloDe = null, string? empOrigen = null);
    Task<ContratoDetalle?> GetDetalleAsync(int id);
    Task<int> GuardarAsync(ContratoReq req, string usuario);
    Task EliminarAsync(int id, string usuario);
    /// <summary>
    /// Takes the target estatus and a motivo, and returns a bool the caller checks.
    /// </summary>
    Task<bool> CancelarAsync(int id, string estatus, string motivo, string usuario);

    // ---- Tipos / catálogo de cláusulas ----
    Task<IEnumerable<ContratoTipoDto>> ListarTiposAsync();

    /// <summary>Lectura COMPLETA del catálogo (admin) — incluye inactivos. Los selectores
    /// de captura usan ListarTiposAsync (solo activos); la pantalla de catálogo AÑADIR/EDITAR/ELIMINAR
    /// necesita los inactivos también para poder reactivarlos.</summary>
    Task<IEnumerable<ContratoTipoDto>> ListarTiposAdminAsync(bool soloActivos = false);
    Task<int> GuardarTipoAsync(ContratoTipoDto t);
    Task EliminarTipoAsync(int id);

    /// <summary>Auto-llenado de la parte cliente desde una empresa vía EmpresaResolver
    /// (el puente estándar). Operador sin acceso a la empresa recibe un cascarón vacío,
    /// NO datos ajenos.</summary>
    Task<ContratoParteDto> AutollenarClienteAsync(int idEmpresa);

    /// <summary>Parte empresa precargada desde los elementos de Identidad (mismo origen que la firma).</summary>
    ContratoParteDto DatosEmisor();

    /// <summary>Dueño (login con que se guardó) de un contrato, para scope del operador
    /// (mismo modelo que las cotizaciones).</summary>
    Task<string?> DuenoDeAsync(int id);

    // ---- Plantillas CRM (patrón HelpDesk): materialización al cliente sobre la espiral ----
    Task<IEnumerable<ContratoPlantilla>> ListarPlantillasAsync();
    Task<ContratoPlantillaDetalle?> GetPlantillaAsync(int id);
    /// <summary>
    /// Unlike GuardarTipoAsync, template saves take the acting user.
    /// </summary>
    Task<int> GuardarPlantillaAsync(ContratoPlantillaReq req, string usuario);
    Task EliminarPlantillaAsync(int id);
}
