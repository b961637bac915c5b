/*
 * Plain data classes for the CRM area: notifications and their per-user channel preferences,
 * automations and their run log, prospects, opportunities and pipeline totals, support policies
 * with hour consumption and renewal requests, SaaS licenses, tickets linked to a policy, projected
 * income, and the policy plan catalog. The classes hold no logic. Property initializers are the
 * only rules they carry. Non-nullable strings start as "" and some status, flag and count fields
 * start with fixed values. When a JSON body leaves a property out, the property keeps that
 * starting value.
 */
namespace EnlaceComercialPro.Models.Crm;

// ═══════════════════════════════════════════════════════════════
//  DTOs: Notificaciones, Automatizaciones
// ═══════════════════════════════════════════════════════════════

public class NotificacionDto
{
    public int IdNotificacion { get; set; }
    public string UsuarioDestino { get; set; } = "";
    public string Tipo { get; set; } = "";
    /// <summary>
    /// Starts as "INFO", so a notification built without a severity still has one.
    /// </summary>
    public string Severidad { get; set; } = "INFO";
    public string Titulo { get; set; } = "";
    public string? Mensaje { get; set; }
    public string? Url { get; set; }
    public string? EntidadTipo { get; set; }
    public int? EntidadId { get; set; }
    public bool Leida { get; set; }
    public DateTime FechaCreacion { get; set; }
    public DateTime? FechaLeida { get; set; }
}

public class NotificacionPreferenciaDto
{
    public string Usuario { get; set; } = "";
    public string Tipo { get; set; } = "";
    /// <summary>
    /// On a new instance only the in-app channel is on. Email and WhatsApp stay off until they are
    /// set to true.
    /// </summary>
    public bool InApp { get; set; } = true;
    public bool Email { get; set; } = false;
    public bool WhatsApp { get; set; } = false;
}

public class AutomatizacionDto
{
    public int IdAutomatizacion { get; set; }
    public string Nombre { get; set; } = "";
    public string? Descripcion { get; set; }
    public string Trigger_Tipo { get; set; } = "";
    public string? Trigger_ValorAnt { get; set; }
    public string? Trigger_ValorNuevo { get; set; }
    /// <summary>
    /// New automations start active unless Activa is set to false.
    /// </summary>
    public bool Activa { get; set; } = true;
    /// <summary>
    /// Conditions and actions are stored as free strings. Nothing here checks their format.
    /// </summary>
    public string? Condiciones { get; set; }
    public string? Acciones { get; set; }
    /// <summary>
    /// A plain run counter next to the last run time. This class does not keep the two in step.
    /// </summary>
    public int EjecucionesTotales { get; set; }
    public DateTime? UltimaEjecucion { get; set; }
    public DateTime FechaCreacion { get; set; }
}

public class AutomatizacionLogDto
{
    public int IdLog { get; set; }
    public int IdAutomatizacion { get; set; }
    public string? EntidadTipo { get; set; }
    public int? EntidadId { get; set; }
    public string Estado { get; set; } = "";
    public string? Mensaje { get; set; }
    public DateTime Fecha { get; set; }
}

// ═══════════════════════════════════════════════════════════════
//  DTOs: Prospectos & Pipeline de Ventas
// ═══════════════════════════════════════════════════════════════

public class Prospecto
{
    public int IdProspecto { get; set; }
    public string Nombre { get; set; } = "";
    public string? Empresa { get; set; }
    public string? Correo { get; set; }
    public string? Telefono { get; set; }
    public string? Origen { get; set; }
    /// <summary>
    /// A new prospect starts in "NUEVO". The same value appears in the request DTO only if the
    /// caller sends it.
    /// </summary>
    public string Estatus { get; set; } = "NUEVO";
    public string? AsignadoA { get; set; }
    public string? Notas { get; set; }
    // Campos extendidos para prospección
    public string? RFC { get; set; }
    public string? Ciudad { get; set; }
    public decimal? ValorEstimado { get; set; }
    public DateTime FechaRegistro { get; set; }
    public DateTime? UltimoContacto { get; set; }
}

public class Oportunidad
{
    public int IdOportunidad { get; set; }
    public string Titulo { get; set; } = "";
    public int IdProspecto { get; set; }
    public decimal MontoEstimado { get; set; }
    public string Etapa { get; set; } = "";
    /// <summary>
    /// A plain int with no range check here, so nothing in this class limits it to 0–100.
    /// </summary>
    public int Probabilidad { get; set; }
    public DateTime? FechaCierreEstimada { get; set; }
    public string? Notas { get; set; }
    public string? AsignadoA { get; set; }
    public DateTime FechaCreacion { get; set; }
}

// ═══ Request DTOs para CRM ═══

public class ProspectoReq
{
    /// <summary>
    /// Nullable, so a request body may leave the prospect id out entirely.
    /// </summary>
    public int? IdProspecto { get; set; }
    public string Nombre { get; set; } = "";
    public string? Empresa { get; set; }
    public string? Correo { get; set; }
    public string? Telefono { get; set; }
    public string? Origen { get; set; }
    /// <summary>
    /// Unlike the Prospecto entity, the status here has no default and stays null when omitted.
    /// </summary>
    public string? Estatus { get; set; }
    public string? AsignadoA { get; set; }
    public string? RFC { get; set; }
    public string? Ciudad { get; set; }
    public decimal? ValorEstimado { get; set; }
}

public class CambioEtapaReq
{
    public string NuevoEstatus { get; set; } = "";
}

/// <summary>
/// Counts per pipeline stage plus two money totals. Nothing in this class forces the stage counts
/// to add up to Total.
/// </summary>
public class PipelineKpis
{
    public int Total { get; set; }
    public int Nuevos { get; set; }
    public int EnContacto { get; set; }
    public int EnNegociacion { get; set; }
    public int Ganados { get; set; }
    public int Perdidos { get; set; }
    public decimal ValorTotal { get; set; }
    public decimal ValorGanado { get; set; }
}

// ═══════════════════════════════════════════════════════════════
//  DTOs: Pólizas & Consumo de Horas
// ═══════════════════════════════════════════════════════════════

public class PolizaSoporte
{
    public int IdPoliza { get; set; }
    public int IdEmpresa { get; set; }
    public string TipoPoliza { get; set; } = "";
    /// <summary>
    /// Total hours is a nullable int while consumed hours is a decimal. Consumption can be
    /// fractional, such as 1.5, and a policy may have no hour total at all.
    /// </summary>
    public int? HorasTotales { get; set; }
    public decimal HorasConsumidas { get; set; }
    public DateTime FechaInicio { get; set; }
    public DateTime FechaVencimiento { get; set; }
    /// <summary>
    /// Policies start as "VIGENTE" unless another status is given.
    /// </summary>
    public string Estatus { get; set; } = "VIGENTE";
    public string? Notas { get; set; }
    public string? Nombre { get; set; }
    public decimal? TarifaMensual { get; set; }
    public decimal? TarifaHoraExtra { get; set; }
    public string? Cobertura { get; set; }
    public string? NivelSoporte { get; set; }
    public string? CicloFacturacion { get; set; }
    public string? EmpresaRazon { get; set; }
    public string? EmpresaRfc { get; set; }
    /// <summary>
    /// Counts renewals as an int starting at 0 on a new instance.
    /// </summary>
    public int Renovaciones { get; set; }
}

public class PolizaReq
{
    /// <summary>
    /// Nullable, so the same request shape can be sent with or without an existing policy id.
    /// </summary>
    public int? IdPoliza { get; set; }
    public int IdEmpresa { get; set; }
    public string TipoPoliza { get; set; } = "";
    public string? Nombre { get; set; }
    public int? HorasTotales { get; set; }
    public DateTime FechaInicio { get; set; }
    public DateTime FechaVencimiento { get; set; }
    public string Estatus { get; set; } = "VIGENTE";
    public string? Notas { get; set; }
    public decimal? TarifaMensual { get; set; }
    public decimal? TarifaHoraExtra { get; set; }
    public string? Cobertura { get; set; }
    public string? NivelSoporte { get; set; }
    public string? CicloFacturacion { get; set; }
}

public class PolizaMovimientoDto
{
    public int IdMovimiento { get; set; }
    public int IdPoliza { get; set; }
    public string Tipo { get; set; } = "";
    /// <summary>
    /// Nullable, so a movement can be recorded without an hour amount.
    /// </summary>
    public decimal? Horas { get; set; }
    public int? IdTicket { get; set; }
    public string? Descripcion { get; set; }
    public string? Usuario { get; set; }
    public DateTime Fecha { get; set; }
}

public class ConsumirHorasReq
{
    /// <summary>
    /// Not nullable. A body without Horas binds to 0, not null.
    /// </summary>
    public decimal Horas { get; set; }
    public int? IdTicket { get; set; }
    public string? Descripcion { get; set; }
}

public class RenovarPolizaReq
{
    /// <summary>
    /// Both renewal amounts are optional. A null means the caller sent no value for that part.
    /// </summary>
    public int? MesesExtras { get; set; }
    public int? HorasAdicionales { get; set; }
    public string? Notas { get; set; }
}

public class AjustarHorasReq
{
    /// <summary>
    /// The type allows negative values, so an adjustment can lower hours as well as raise them. A
    /// reason string always comes with it and starts as "".
    /// </summary>
    public decimal HorasAjuste { get; set; }
    public string Motivo { get; set; } = "";
}

public class CambiarEstatusPolizaReq
{
    /// <summary>
    /// The status target starts as "" and the reason is optional.
    /// </summary>
    public string NuevoEstatus { get; set; } = "";
    public string? Motivo { get; set; }
}

// ═══════════════════════════════════════════════════════════════
//  Licencias SaaS
// ═══════════════════════════════════════════════════════════════

public class LicenciaReq
{
    public int? IdLicencia { get; set; }
    public int? IdEmpresa { get; set; }
    public string Producto { get; set; } = "";
    public int? IdProductoCatalogo { get; set; }
    public string? NumeroSerie { get; set; }
    public string? Version { get; set; }
    public string? Alias { get; set; }
    public string? TipoLicencia { get; set; }
    public string? Instalacion { get; set; }
    public string? AgenteAsignado { get; set; }
    /// <summary>
    /// Defaults to one user, and the status defaults to "VIGENTE", when the request omits them.
    /// </summary>
    public int Usuarios { get; set; } = 1;
    public DateTime? FechaAdquisicion { get; set; }
    public DateTime? FechaVencimiento { get; set; }
    public string Estatus { get; set; } = "VIGENTE";
    public decimal? CostoMensual { get; set; }
    public string? CicloFacturacion { get; set; }
    public decimal? ValorRenovacionEstimado { get; set; }
    /// <summary>
    /// A non-nullable bool, so an omitted value reads as false.
    /// </summary>
    public bool EsSuscripcion { get; set; }
    public string? Notas { get; set; }
}

// ═══════════════════════════════════════════════════════════════
//  DTOs: Pólizas avanzadas — Tickets vinculados & Ciclo facturación
// ═══════════════════════════════════════════════════════════════

public class TicketVinculadoDto
{
    public int IdTicket { get; set; }
    public string? Titulo { get; set; }
    public string? Estado { get; set; }
    public string? Prioridad { get; set; }
    public DateTime? FechaCreacion { get; set; }
    public DateTime? FechaCierre { get; set; }
    /// <summary>
    /// Sums hours and counts the consumption entries for one ticket. UltimoConsumo is not nullable,
    /// unlike the ticket's own dates.
    /// </summary>
    public decimal HorasConsumidas { get; set; }
    public int ConsumosCount { get; set; }
    public DateTime UltimoConsumo { get; set; }
}

public class IngresosProyectadosDto
{
    public decimal TotalMensual { get; set; }
    public decimal TotalAnual { get; set; }
    public int PolizasVigentes { get; set; }
    /// <summary>
    /// Initialized to an empty list, so reading it never gives null unless it is set to null.
    /// </summary>
    public List<IngresoPorTipoDto> PorTipo { get; set; } = new();
}

public class IngresoPorTipoDto
{
    public string TipoPoliza { get; set; } = "";
    public int Cantidad { get; set; }
    /// <summary>
    /// Monthly total for one policy type. Cantidad counts the policies of that type.
    /// </summary>
    public decimal TotalMensual { get; set; }
}

// ═══════════════════════════════════════════════════════════════
//  Catálogo Master: PolizaPlan (parametrizable)
// ═══════════════════════════════════════════════════════════════

public class PolizaPlanDto
{
    public int IdPlan { get; set; }
    public string Codigo { get; set; } = "";
    public string Nombre { get; set; } = "";
    public string TipoPoliza { get; set; } = "";
    public string? Descripcion { get; set; }
    public string? NivelSoporte { get; set; }
    public int? HorasIncluidas { get; set; }
    public decimal? TarifaMensual { get; set; }
    public decimal? TarifaHoraExtra { get; set; }
    public string? Cobertura { get; set; }
    /// <summary>
    /// Catalog defaults: "Mensual" billing, 12 months of validity, active, and sort order 100.
    /// </summary>
    public string CicloFacturacion { get; set; } = "Mensual";
    public int VigenciaMeses { get; set; } = 12;
    public int? SlaHorasRespuesta { get; set; }
    /// <summary>
    /// A hex colour string used as the default when a plan sets no colour.
    /// </summary>
    public string Color { get; set; } = "#64748b";
    public bool Activo { get; set; } = true;
    /// <summary>
    /// Starts at 100, which leaves room for smaller values to sort ahead of plans that keep the
    /// default.
    /// </summary>
    public int Orden { get; set; } = 100;
    public DateTime FechaCreacion { get; set; }
}
