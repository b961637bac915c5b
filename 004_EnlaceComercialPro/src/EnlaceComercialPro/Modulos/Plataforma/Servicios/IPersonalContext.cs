/*
 * Per-request view of the resolved personnel database: whether it resolved, plus the company, its
 * name and connection string.
 */
namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>
/// Scoped per-request — reemplaza el N_EMPLEADO_PRIM_SISTEMAS (priming SINGLETON) del
/// DAL Personal. Se popula desde el claim BDEmpleado y/o <c>PersonalDbKey</c> en sesión.
/// </summary>
public interface IPersonalContext
{
    bool Resuelta { get; }
    string Empresa { get; }
    string Nombre { get; }
    string ConnectionString { get; }
}
