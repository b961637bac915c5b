using System.Data;
using System.Threading.Tasks;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Empresas;

/// <summary>
/// Puente CRM ⇄ Empresa BriteVex. Fuente única del hecho de pertenencia: la
/// tabla ligera CRM_ProspectoEmpresa. Resuelve el "dueño" de un prospecto a un identificador
/// de Empresas estable y sobrevive a la fusión del repositorio SIN reescribir histórico.
/// </summary>
public interface IEmpresaResolver
{
    /// <summary>IdEmpresa (Empresas) del prospecto, o null si aún no resuelve a una empresa real.</summary>
    Task<int?> ResolverAsync(int idProspecto);

    /// <summary>Variante usando una conexión abierta (para bulk sin re-abrir).</summary>
    Task<int?> ResolverAsync(IDbConnection c, int idProspecto);
}
