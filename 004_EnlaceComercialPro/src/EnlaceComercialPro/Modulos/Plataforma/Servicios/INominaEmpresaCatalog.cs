/*
 * Payroll company catalogue contract: an async list that can be forced to refresh, a synchronous
 * validity check for a database key, and a cached snapshot.
 */
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Caching.Memory;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>
/// Catálogo maestro de empresas de nómina (tabla NominaEmpresa). Reemplaza
/// los 3 switches hardcodeados pre-existentes.
/// </summary>
public interface INominaEmpresaCatalog
{
    Task<IReadOnlyList<NominaEmpresa>> ListAsync(bool refresh = false);
    bool IsValid(string db);
    IReadOnlyList<NominaEmpresa> Cached { get; }
}
