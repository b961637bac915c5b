using Dapper;
using EnlaceComercialPro.Models.Crm;

namespace EnlaceComercialPro.Services.Crm.Empresas;

/// <summary>Resultado de la sincronización de empresas.</summary>
public class SincronizacionResultado
{
    /// <summary>
    /// Plain counters with no logic here; each stays zero until the sync sets it.
    /// </summary>
    public int Procesadas { get; set; }
    public int Nuevas { get; set; }
    /// <summary>Empresas existentes que se actualizaron.</summary>
    public int Actualizadas { get; set; }
    public int SinRFC { get; set; }
    public string? Error { get; set; }
}
