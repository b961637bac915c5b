/*
 * Extends the shared connection-string accessor with the company and slug resolved for the current
 * request.
 */
namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>
/// Cableado scoped por request por <c>CompanyConnectionMiddleware</c> (expone la cadena resuelta).
/// Reemplaza el Scoped de Identity.EmpresaContext.
/// </summary>
public interface IPersonalConnectionAccessor : EnlaceComercialPro.Services.IConnectionStringAccessor
{
    string Empresa { get; }
    string Slug { get; }
}
