/*
 * Exposes the current company and its connection string, and looks up another company's connection
 * string by id.
 */
namespace EnlaceComercialPro.Services
{
    public interface ICompanyContext
    {
        string ConnectionString { get; }
        string EmpresaActual { get; }
        string GetConnectionStringFor(string empresaId);
    }
}
