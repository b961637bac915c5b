/*
 * Company 360 operations: the hierarchy below a root, candidate parents and reparenting, team
 * members, a timeline limited to 100 events by default, and extra attributes. The parent id is
 * nullable, so a company can be left without a parent.
 */
using Dapper;
using EnlaceComercialPro.Models.Crm;

namespace EnlaceComercialPro.Services.Crm.Empresas;

public interface IEmpresas360Service
{
    Task<List<EmpresaJerarquiaNodo>> GetJerarquiaCompletaAsync(int idEmpresaRaiz);
    Task<List<Empresa>> GetEmpresasDisponiblesParaPadreAsync(int idEmpresa);
    Task CambiarPadreAsync(int idEmpresa, int? idEmpresaPadre);

    Task<IEnumerable<MiembroTeamDto>> ListarTeamAsync(int idEmpresa);
    Task<int> AgregarMiembroAsync(int idEmpresa, AgregarMiembroTeamReq req);
    Task QuitarMiembroAsync(int idMiembro);

    Task<IEnumerable<EventoTimeline>> GetTimelineAsync(int idEmpresa, int limite = 100);

    Task<EmpresaExtras?> GetExtrasAsync(int idEmpresa);
    Task ActualizarExtrasAsync(int idEmpresa, ActualizarExtrasEmpresaReq req);
}
