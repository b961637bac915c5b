/*
 * Contract rows and requests, written from what ContratosService, ContratoPdfService,
 * ContratoFirmaService and ContratosController read and bind.
 */
namespace EnlaceComercialPro.Modulos.Crm.Modelos;

/// <summary>
/// A stored contract as read back. Every field except IdContrato is nullable. It carries TipoNombre
/// and RutaDocumento, which the request type has no place for.
/// </summary>
public class Contrato
{
    public int IdContrato { get; set; }
    public string? NumeroContrato { get; set; }
    public int? IdTipo { get; set; }
    public string? TipoNombre { get; set; }
    public string? Objeto { get; set; }
    public int? IdEmpresa { get; set; }
    public string? ClienteRazonSocial { get; set; }
    public string? ClienteRFC { get; set; }
    public string? ClienteDomicilio { get; set; }
    public string? ClienteRepresentante { get; set; }
    public string? EmisorRazonSocial { get; set; }
    public string? EmisorRFC { get; set; }
    public string? EmisorDomicilio { get; set; }
    public string? EmisorRepresentante { get; set; }
    public DateTime? FechaInicio { get; set; }
    public DateTime? FechaFin { get; set; }
    public string? Estatus { get; set; }
    public decimal? Valor { get; set; }
    public string? Moneda { get; set; }
    public string? CicloFacturacion { get; set; }
    public string? AlcanceLegal { get; set; }
    public string? RutaDocumento { get; set; }
    public string? AsignadoA { get; set; }
}

/// <summary>
/// Body for saving a contract. Unlike in Contrato, RenovacionAuto and DiasAvisoRenovacion are not
/// nullable, so a body that omits them binds false and 0.
/// </summary>
public class ContratoReq
{
    public int? IdContrato { get; set; }
    public string? NumeroContrato { get; set; }
    public int? IdTipo { get; set; }
    public string? Objeto { get; set; }
    public int? IdEmpresa { get; set; }
    public string? ClienteRazonSocial { get; set; }
    public string? ClienteRFC { get; set; }
    public string? ClienteDomicilio { get; set; }
    public string? ClienteRepresentante { get; set; }
    public string? EmisorRazonSocial { get; set; }
    public string? EmisorRFC { get; set; }
    public string? EmisorDomicilio { get; set; }
    public string? EmisorRepresentante { get; set; }
    public DateTime? FechaInicio { get; set; }
    public DateTime? FechaFin { get; set; }
    public bool RenovacionAuto { get; set; }
    /// <summary>
    /// A plain int with no range check in this type, so a negative value binds as given.
    /// </summary>
    public int DiasAvisoRenovacion { get; set; }
    public string? Estatus { get; set; }
    public decimal? Valor { get; set; }
    public string? Moneda { get; set; }
    public string? CicloFacturacion { get; set; }
    public string? AlcanceLegal { get; set; }
    public string? Notas { get; set; }
    public string? AsignadoA { get; set; }
    /// <summary>
    /// Null when the body has no clauses array, which is different from an empty list.
    /// </summary>
    public List<ClausulaReq>? Clausulas { get; set; }
}

/// <summary>
/// Has the same three members as ContratoClausula. An omitted Orden binds as 0, so several clauses
/// can share one order value.
/// </summary>
public class ClausulaReq
{
    public int Orden { get; set; }
    public string? Titulo { get; set; }
    public string? Contenido { get; set; }
}

public class ContratoClausula
{
    public int Orden { get; set; }
    public string? Titulo { get; set; }
    public string? Contenido { get; set; }
}

public class ContratoDetalle
{
    /// <summary>
    /// This is nullable, while Clausulas starts as an empty list, so the clause list is never null
    /// unless one is assigned.
    /// </summary>
    public Contrato? Contrato { get; set; }
    public List<ContratoClausula> Clausulas { get; set; } = new();
}

public class ContratoTipoDto
{
    public int IdTipo { get; set; }
    public string? Nombre { get; set; }
}

/// <summary>
/// One party's four fields, matching the Cliente* and Emisor* groups of Contrato and ContratoReq.
/// </summary>
public class ContratoParteDto
{
    public string? RazonSocial { get; set; }
    public string? RFC { get; set; }
    public string? Domicilio { get; set; }
    public string? Representante { get; set; }
}

public class ContratoPlantilla
{
    public int IdPlantilla { get; set; }
    public string? Nombre { get; set; }
    public int? IdTipo { get; set; }
    public string? Descripcion { get; set; }
    public string? AlcanceLegalDefault { get; set; }
}

public class ContratoPlantillaDetalle
{
    /// <summary>
    /// Mirrors ContratoDetalle: the template may be null, and its clause list starts empty.
    /// </summary>
    public ContratoPlantilla? Plantilla { get; set; }
    public List<ContratoClausula> Clausulas { get; set; } = new();
}
