/*
 * Declares cadence administration in three layers: cadences, their steps by cadence id, and
 * enrolments that attach a prospect to a cadence. BuscarProspectosAsync feeds the prospect picker
 * used before enrolling.
 */
using System.Collections.Generic;
using System.Threading.Tasks;
using EnlaceComercialPro.Modulos.Crm.Modelos;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Cadencias;

public interface ICadenciaAdminService
{
    Task<IEnumerable<CadenciaDto>> ListarCadenciasAsync(bool soloActivas = false);
    Task<int> GuardarCadenciaAsync(CadenciaDto c, string? usuario);
    Task EliminarCadenciaAsync(int idCadencia);

    Task<IEnumerable<CadenciaPasoDto>> ListarPasosAsync(int idCadencia);
    Task<int> GuardarPasoAsync(CadenciaPasoDto p);
    Task EliminarPasoAsync(int idPaso);

    Task<IEnumerable<CadenciaInscripcionDto>> ListarInscripcionesAsync(int? idCadencia = null);
    /// <summary>
    /// Reports the outcome as an Ok flag plus a message for the caller to show.
    /// </summary>
    Task<(bool ok, string? error)> InscribirAsync(int idCadencia, int idProspecto, string? soloDe = null);
    Task CambiarEstadoInscripcionAsync(int idInscripcion, string estado);

    Task<IEnumerable<CadenciaProspectoLite>> BuscarProspectosAsync(string? q, string? soloDe = null);
}
