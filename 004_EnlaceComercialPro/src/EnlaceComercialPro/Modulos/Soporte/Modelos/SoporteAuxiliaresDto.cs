/*
 * Plain data carriers for the support area: an SLA rule with response and resolution limits in
 * minutes, a global search hit, ticket counts by state, and per-client summaries. No member
 * computes anything, so counts, lists and money totals hold values already worked out when the
 * objects are filled. The cockpit object bundles counters with matching detail lists of licences,
 * contracts and urgent tickets.
 */
namespace EnlaceComercialPro.Modulos.Soporte.Modelos;

// --- SLA ---
public class SlaReglaDto
{
    public int IdRegla { get; set; }
    public string Nombre { get; set; } = "";
    /// <summary>
    /// Defaults to "GLOBAL", with Prioridad defaulting to "MEDIA", so a newly created rule has a
    /// scope and priority before either is set; IdEmpresa and NivelSoporte stay null until
    /// assigned.
    /// </summary>
    public string Alcance { get; set; } = "GLOBAL";
    public int? IdEmpresa { get; set; }
    public string? NivelSoporte { get; set; }
    public string Prioridad { get; set; } = "MEDIA";
    /// <summary>
    /// Both limits are whole minutes; for example, 240 means four hours.
    /// </summary>
    public int MinutosRespuesta { get; set; }
    public int MinutosResolucion { get; set; }
    public bool SoloHorasLaborales { get; set; }
    /// <summary>
    /// New rules start active unless this is set to false.
    /// </summary>
    public bool Activa { get; set; } = true;
    public int Orden { get; set; }
}

// --- Búsqueda global ---
public sealed class SoporteResultadoBusqueda
{
    /// <summary>
    /// Non-nullable strings start empty rather than null, so they can be read without a null check;
    /// the nullable ones below may be absent.
    /// </summary>
    public string Tipo { get; set; } = "";
    public int Id { get; set; }
    public string Titulo { get; set; } = "";
    public string? Subtitulo { get; set; }
    public string? Url { get; set; }
    public string? Icono { get; set; }
    public string? Color { get; set; }
}

// --- Resúmenes ---
public sealed class SoporteResumenTickets
{
    public int Abiertos { get; set; }
    public int ResueltosHoy { get; set; }
}

public sealed class SoporteConteoEstado
{
    /// <summary>
    /// Each instance pairs one state name with its ticket count.
    /// </summary>
    public string Estado { get; set; } = "";
    public int Conteo { get; set; }
}

public sealed class SoporteResumenEmpresa
{
    public int LicenciasVigentes { get; set; }
    public int PolizasActivas { get; set; }
    public int TicketsAbiertos { get; set; }
}

public sealed class SoporteCockpitEmpresa
{
    /// <summary>
    /// Counters and detail lists are separate values; nothing here keeps, say, TicketsUrgentes
    /// equal to the number of items in TicketsUrgentesAbiertos.
    /// </summary>
    public int LicenciasActivas { get; set; }
    public int LicenciasPorVencer30 { get; set; }
    public int PolizasActivas { get; set; }
    public int PolizasPorVencer30 { get; set; }
    public int TicketsAbiertos { get; set; }
    public int TicketsUrgentes { get; set; }
    /// <summary>
    /// Lists start empty, never null, so a client with nothing due yields empty collections.
    /// </summary>
    public List<SoporteLicenciaPorRenovar> LicenciasPorRenovar { get; set; } = new();
    public List<SoportePolizaPorRenovar> PolizasPorRenovar { get; set; } = new();
    public List<SoporteTicketUrgente> TicketsUrgentesAbiertos { get; set; } = new();
}

public sealed class SoporteLicenciaPorRenovar
{
    public int IdLicencia { get; set; }
    public string? Producto { get; set; }
    /// <summary>
    /// Nullable, so an item may carry no expiry date or amounts.
    /// </summary>
    public DateTime? FechaVencimiento { get; set; }
    public decimal? ValorRenovacionEstimado { get; set; }
    public decimal? CostoMensual { get; set; }
}

public sealed class SoportePolizaPorRenovar
{
    public int IdPoliza { get; set; }
    public string? Nombre { get; set; }
    public DateTime? FechaVencimiento { get; set; }
}

public sealed class SoporteTicketUrgente
{
    public int IdTicket { get; set; }
    public string? Titulo { get; set; }
    public string? Prioridad { get; set; }
    public DateTime? FechaCreacion { get; set; }
}

public sealed class SoporteValorEmpresa
{
    /// <summary>
    /// Money totals use decimal, which holds currency amounts without binary rounding.
    /// </summary>
    public decimal MrrLicencias { get; set; }
    public int LicenciasVigentes { get; set; }
    public decimal RenovacionLicencias90 { get; set; }
    public decimal MrrPolizas { get; set; }
    public int PolizasVigentes { get; set; }
    public decimal RenovacionPolizas90 { get; set; }
}
