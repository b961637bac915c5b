/*
 * Defines plain data shapes for licensing and support contracts: license requests, links from
 * licenses to invoices, contract hour movements and the requests that consume, renew, adjust or
 * change the status of a contract, tickets tied to a contract with hour totals, revenue
 * projections broken down by contract type, and contract plans. None of the types hold logic.
 * Property initializers supply the defaults used whenever a value is not set.
 */
using System;
using System.Collections.Generic;

namespace EnlaceComercialPro.Modulos.Soporte.Modelos;

// =====================================================================
// DTOs para Licenciamiento
// =====================================================================

public class LicenciaReq
{
    /// <summary>
    /// Every identifier here is nullable, so a request can leave any of them out.
    /// </summary>
    public int? IdLicencia { get; set; }
    public int? IdEmpresa { get; set; }
    public int? IdProductoCatalogo { get; set; }
    public string Producto { get; set; } = "";
    public string? NumeroSerie { get; set; }
    public string? Version { get; set; }
    public string? Alias { get; set; }
    public string? TipoLicencia { get; set; }
    public string? Instalacion { get; set; }
    /// <summary>
    /// Starts at 1 rather than 0 when no count is supplied.
    /// </summary>
    public int Usuarios { get; set; } = 1;
    public string? AgenteAsignado { get; set; }
    public DateTime? FechaAdquisicion { get; set; }
    public DateTime? FechaVencimiento { get; set; }
    public decimal? CostoMensual { get; set; }
    public string? CicloFacturacion { get; set; }
    public decimal? ValorRenovacionEstimado { get; set; }
    public bool EsSuscripcion { get; set; }
    /// <summary>
    /// Holds "Activa" unless the caller sets another status.
    /// </summary>
    public string Estatus { get; set; } = "Activa";
    public string? Notas { get; set; }
    public string? Modalidad { get; set; }
    public bool EsMultiempresa { get; set; }
}

public class LicenciaFacturaDto
{
    public int IdRel { get; set; }
    public int? IdCotizacion { get; set; }
    public string? FolioCotizacion { get; set; }
    public int LorlerelDocumentID { get; set; }
    public string? FolioFactura { get; set; }
    public string? EmpresaLorlerel { get; set; }
    /// <summary>
    /// Non-nullable, so an unset value reads as DateTime.MinValue rather than null.
    /// </summary>
    public DateTime FechaFacturado { get; set; }
}

public class PolizaMovimientoDto
{
    public int IdMovimiento { get; set; }
    public int IdPoliza { get; set; }
    public string Tipo { get; set; } = "";
    /// <summary>
    /// Nullable here, while ConsumirHorasReq.Horas is not, so a movement can be recorded without an
    /// hour amount.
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
    /// Non-nullable, so an omitted amount reads as 0.
    /// </summary>
    public decimal Horas { get; set; }
    public int? IdTicket { get; set; }
    public string? Descripcion { get; set; }
}

public class RenovarPolizaReq
{
    /// <summary>
    /// Both extensions are nullable, so a renewal can carry either one, both or neither.
    /// </summary>
    public int? MesesExtras { get; set; }
    public int? HorasAdicionales { get; set; }
    public string? Notas { get; set; }
}

public class AjustarHorasReq
{
    /// <summary>
    /// This type puts no bound on the value, so negative or zero adjustments pass through as given.
    /// </summary>
    public decimal HorasAjuste { get; set; }
    public string Motivo { get; set; } = "";
}

public class CambiarEstatusPolizaReq
{
    public string NuevoEstatus { get; set; } = "";
    public string Motivo { get; set; } = "";
}

public class TicketVinculadoDto
{
    public int IdTicket { get; set; }
    public string? Titulo { get; set; }
    public string? Estado { get; set; }
    public string? Prioridad { get; set; }
    public DateTime? FechaCreacion { get; set; }
    public DateTime? FechaCierre { get; set; }
    public decimal HorasConsumidas { get; set; }
    public int ConsumosCount { get; set; }
    /// <summary>
    /// Non-nullable, so a ticket with no consumption carries DateTime.MinValue here.
    /// </summary>
    public DateTime UltimoConsumo { get; set; }
}

public class IngresosProyectadosDto
{
    /// <summary>
    /// The monthly and annual totals are stored separately, and nothing in this type keeps them
    /// consistent with each other.
    /// </summary>
    public decimal TotalMensual { get; set; }
    public decimal TotalAnual { get; set; }
    public int PolizasVigentes { get; set; }
    /// <summary>
    /// Starts as an empty list, so the breakdown is never null on a newly built object.
    /// </summary>
    public List<IngresoPorTipoDto> PorTipo { get; set; } = new();
}

public class IngresoPorTipoDto
{
    public string TipoPoliza { get; set; } = "";
    public int Cantidad { get; set; }
    public decimal TotalMensual { get; set; }
}

// =====================================================================
// DTOs para Catálogo de Planes de Póliza
// =====================================================================

public class PolizaPlanDto
{
    public int IdPlan { get; set; }
    public string Codigo { get; set; } = "";
    public string Nombre { get; set; } = "";
    public string? Descripcion { get; set; }
    public string TipoPoliza { get; set; } = "";
    public string? NivelSoporte { get; set; }
    public int? HorasIncluidas { get; set; }
    public decimal? TarifaMensual { get; set; }
    public decimal? TarifaHoraExtra { get; set; }
    public string? Cobertura { get; set; }
    /// <summary>
    /// A plan with no explicit values bills "Mensual", lasts 12 months, is active and sorts at
    /// position 0.
    /// </summary>
    public string CicloFacturacion { get; set; } = "Mensual";
    public int VigenciaMeses { get; set; } = 12;
    public int? SlaHorasRespuesta { get; set; }
    /// <summary>
    /// Stored as a hex colour string, with "#0d6efd" as the fallback.
    /// </summary>
    public string Color { get; set; } = "#0d6efd";
    public bool Activo { get; set; } = true;
    public int Orden { get; set; } = 0;
    public DateTime FechaCreacion { get; set; }
}
