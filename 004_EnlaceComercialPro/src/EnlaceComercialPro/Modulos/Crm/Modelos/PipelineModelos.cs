/*
 * Plain data classes with no behaviour of their own. They cover lead records and their edit
 * requests, open counts per agent, stage-change requests and results, the board-stage and
 * closing-reason catalogs, pipeline totals, and scoring-rule rows and edits. Stages travel as
 * plain strings, not an enum, so comparing them depends on matching text: Prospecto.Estatus,
 * ProspectoReq.Estatus, CambioEtapaReq.NuevoEstatus, CambioEtapaResultado.EtapaNueva and
 * EtapaKanban.Estatus. Non-nullable strings start empty rather than null, while nullable members
 * may be absent.
 */
namespace EnlaceComercialPro.Modulos.Crm.Modelos;

// LISTA / KANBAN -----------------------------------------------------------
public class Prospecto
{
    public int IdProspecto { get; set; }
    public string Nombre { get; set; } = "";
    public string? Empresa { get; set; }
    public string? Correo { get; set; }
    public string? Telefono { get; set; }
    public string? Origen { get; set; }
    public string? Campania { get; set; }
    /// <summary>
    /// nameof yields the enum member's name as text, so a new lead starts with the status "Nuevo"
    /// and follows along if that member is renamed.
    /// </summary>
    public string Estatus { get; set; } = nameof(EstatusLead.Nuevo);
    public string? AsignadoA { get; set; }
    public string? Notas { get; set; }
    public string? RFC { get; set; }
    public string? Ciudad { get; set; }
    public decimal? ValorEstimado { get; set; }
    public DateTime FechaRegistro { get; set; }
    public DateTime? UltimoContacto { get; set; }
    public DateTime? FechaCierreEstimada { get; set; }
    public int? ScoreLead { get; set; }
    public string? ScoreCategoria { get; set; }
    public DateTime? FechaEtapa { get; set; }
    public DateTime? ProximaActividadFecha { get; set; }
    public string? ProximaActividadAsunto { get; set; }
}

public class ProspectoReq
{
    /// <summary>
    /// Every field except Nombre is nullable, so a request can omit the identifier and any optional
    /// detail.
    /// </summary>
    public int? IdProspecto { get; set; }
    public string Nombre { get; set; } = "";
    public string? Empresa { get; set; }
    public string? Correo { get; set; }
    public string? Telefono { get; set; }
    public string? Origen { get; set; }
    public string? Estatus { get; set; }
    public string? AsignadoA { get; set; }
    public string? RFC { get; set; }
    public string? Ciudad { get; set; }
    public decimal? ValorEstimado { get; set; }
    public DateTime? FechaCierreEstimada { get; set; }
}

// CARGA DE AGENTES ---------------------------------------------------------
public class AgenteCarga
{
    public string Usuario { get; set; } = "";
    public int Abiertos { get; set; }
}

public class AsignarLeadReq
{
    /// <summary>
    /// The null-forgiving initializer only silences the compiler's nullable warning. The property
    /// still holds null until a value is assigned.
    /// </summary>
    public string Usuario { get; set; } = null!;
}

// CAMBIO DE ETAPA ----------------------------------------------------------
public class CambioEtapaReq
{
    public string NuevoEstatus { get; set; } = "";
    /// <summary>
    /// Nullable, so a stage change can be sent without any closing reason.
    /// </summary>
    public int? IdMotivoCierre { get; set; }
}

public class CambioEtapaResultado
{
    /// <summary>
    /// Cambio reports whether a change took place. EtapaAnterior may be absent, while EtapaNueva
    /// starts as an empty string rather than null.
    /// </summary>
    public bool Cambio { get; set; }
    public int IdHist { get; set; }
    public string? EtapaAnterior { get; set; }
    public string EtapaNueva { get; set; } = "";
    public bool EsGanada { get; set; }
    public bool EsPerdida { get; set; }
    public string? AsignadoA { get; set; }
    public bool SugerirVincular { get; set; }
}

// CATÁLOGOS PARA PIPELINE --------------------------------------------------
public class EtapaKanban
{
    public string Estatus { get; set; } = "";
    public string Nombre { get; set; } = "";
    public string? ColorHex { get; set; }
    public int Orden { get; set; }
    public int Probabilidad { get; set; }
    /// <summary>
    /// EsGanada and EsPerdida are separate flags, so a stage row can carry either, both or neither.
    /// </summary>
    public bool EsGanada { get; set; }
    public bool EsPerdida { get; set; }
    /// <summary>
    /// Nullable, so a stage may have no SlaDias value at all.
    /// </summary>
    public int? SlaDias { get; set; }
}

public class MotivoCierreLite
{
    public int IdMotivo { get; set; }
    public string Nombre { get; set; } = "";
    public string Tipo { get; set; } = "";
}

// KPIs de pipeline ---------------------------------------------------------
public class PipelineKpis
{
    public int Total { get; set; }
    public int Nuevos { get; set; }
    public int EnContacto { get; set; }
    public int EnNegociacion { get; set; }
    public int Ganados { get; set; }
    public int Perdidos { get; set; }
    /// <summary>
    /// These use decimal, the same type as ValorEstimado on Prospecto.
    /// </summary>
    public decimal ValorTotal { get; set; }
    public decimal ValorGanado { get; set; }
}

// ADMIN DE REGLAS ----------------------------------------------------------
public class ScoringReglaEdit
{
    public int IdRegla { get; set; }
    public string? Nombre { get; set; }
    public string? Tipo { get; set; }
    public string? Parametro { get; set; }
    public int Puntos { get; set; }
    /// <summary>
    /// A freshly built edit is active with Orden 100 unless the incoming values override them. A
    /// new ScoringReglaFila instead starts at false and 0.
    /// </summary>
    public bool Activa { get; set; } = true;
    public int Orden { get; set; } = 100;
}

public class ScoringReglaFila
{
    public int IdRegla { get; set; }
    /// <summary>
    /// Codigo exists only on the row model; ScoringReglaEdit has no field for it, so edits carry no
    /// Codigo.
    /// </summary>
    public string Codigo { get; set; } = "";
    public string Nombre { get; set; } = "";
    public string? Descripcion { get; set; }
    public string Tipo { get; set; } = "";
    public string? Parametro { get; set; }
    public int Puntos { get; set; }
    public bool Activa { get; set; }
    public int Orden { get; set; }
}
