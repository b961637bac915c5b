using System.Threading.Tasks;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Empresas;

/// <summary>
/// Hook de detalle: GARANTIZA el puente en ambos sentidos. Si la identidad ya
/// resuelve (por RFC y/o por vínculo), crea lo que falta — la tabla de vínculo o la Empresa —
/// SIN mover, fusionar ni pisar el dato del origen (mismo invariante no-destructivo que el
/// backfill). Distinto del normalizador: no corrige lo heredado.
/// </summary>
public interface IEmpresaLinkBackfiller
{
    /// <summary>
    /// Rellena, para los prospectos con RFC y vínculo confirmado (o a uno solo), el vínculo y
    /// la Empresa que falten. Devuelve cuántos prospectos tocó. SOLO agrega, nunca sobrescribe
    /// (reutiliza la Empresa idéntica si el RFC ya existe; si no, crea).
    /// </summary>
    Task<int> BackfillAsync(int? idProspecto = null);
}
