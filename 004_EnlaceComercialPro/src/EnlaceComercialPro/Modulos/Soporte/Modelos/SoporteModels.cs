/*
 * Plain data holders with no behaviour of their own: support contracts and the requests that
 * create or change them, a contract check result, plan templates, and license catalog entries with
 * their default terms. Every type is a mutable property bag except PolizaVerificacion, a
 * positional record whose values are fixed at construction. Defaults set in property initializers
 * apply whenever a value is not supplied, so a new instance already carries a status, cycle, term
 * and sort order.
 */
namespace EnlaceComercialPro.Modulos.Soporte.Modelos;

public class PolizaSoporte
{
    public int IdPoliza { get; set; }
    public int IdEmpresa { get; set; }
    public string TipoPoliza { get; set; } = "";
    /// <summary>
    /// HorasTotales is nullable, so a contract can have no hour total. HorasConsumidas is a decimal
    /// so consumption can be fractional, such as 2.5 hours.
    /// </summary>
    public int? HorasTotales { get; set; }
    public decimal HorasConsumidas { get; set; }
    public DateTime FechaInicio { get; set; }
    public DateTime FechaVencimiento { get; set; }
    /// <summary>
    /// A contract built without an explicit status starts as ACTIVA.
    /// </summary>
    public string Estatus { get; set; } = "ACTIVA";
    public string? Notas { get; set; }
    public string? Nombre { get; set; }
    public decimal? TarifaMensual { get; set; }
    public decimal? TarifaHoraExtra { get; set; }
    public string? Cobertura { get; set; }
    public string? NivelSoporte { get; set; }
    public string? CicloFacturacion { get; set; }
    // Campos enriquecidos vía JOIN (no obligatorios para el SP que los provea)
    public string? EmpresaRazon { get; set; }
    public string? EmpresaRfc { get; set; }
    /// <summary>
    /// Renovaciones is a non-nullable int, so it reads 0 when no value is supplied.
    /// </summary>
    public int Renovaciones { get; set; }
}

/// <summary>
/// Carries the same editable contract fields as PolizaSoporte but has no consumed hours and no
/// joined company fields. IdPoliza is nullable, so a request can carry no contract id at all.
/// </summary>
public class PolizaReq
{
    public int? IdPoliza { get; set; }
    public int IdEmpresa { get; set; }
    public string TipoPoliza { get; set; } = "";
    public string? Nombre { get; set; }
    public int? HorasTotales { get; set; }
    public DateTime FechaInicio { get; set; }
    public DateTime FechaVencimiento { get; set; }
    public string Estatus { get; set; } = "ACTIVA";
    public string? Notas { get; set; }
    public decimal? TarifaMensual { get; set; }
    public decimal? TarifaHoraExtra { get; set; }
    public string? Cobertura { get; set; }
    public string? NivelSoporte { get; set; }
    public string? CicloFacturacion { get; set; }
}

/// <summary>
/// Resultado enriquecido de VerificarServicioEnlace para mostrar en el dashboard del cliente
/// (tooltip del badge).
/// </summary>
public record PolizaVerificacion(
    int IdPoliza,
    string Empresa,
    string Rfc,
    string Nivel,
    DateTime FechaInicio,
    DateTime FechaVencimiento,
    int? HorasTotales,
    string Estatus);

/// <summary>Plantilla del catálogo de tipos de póliza.</summary>
public class TipoPolizaDto
{
    public int IdPlan { get; set; }
    public string Codigo { get; set; } = "";
    public string Nombre { get; set; } = "";
    public string? Descripcion { get; set; }
    /// <summary>
    /// Unless set otherwise, a template has type PAQUETE_HORAS, a MENSUAL cycle, a 12-month term,
    /// and is active with sort order 100.
    /// </summary>
    public string TipoPoliza { get; set; } = "PAQUETE_HORAS";
    public string? NivelSoporte { get; set; }
    public int? HorasIncluidas { get; set; }
    public decimal? TarifaMensual { get; set; }
    public decimal? TarifaHoraExtra { get; set; }
    public string? Cobertura { get; set; }
    public string CicloFacturacion { get; set; } = "MENSUAL";
    public int VigenciaMeses { get; set; } = 12;
    public int? SlaHorasRespuesta { get; set; }
    public string? Color { get; set; } = "#2E86AB";
    public bool Activo { get; set; } = true;
    public int Orden { get; set; } = 100;
}

/// <summary>
/// Pairs a product name with a quantity; Cantidad is 0 until set.
/// </summary>
public class ProductoLicenciaItem
{
    public string Producto { get; set; } = "";
    public int Cantidad { get; set; }
}
/// <summary>Plantilla de licencia del catálogo.</summary>
public class LicenciaCatalogoDto
{
    public int IdProducto { get; set; }
    public string Codigo { get; set; } = "";
    public string Nombre { get; set; } = "";
    public string? Fabricante { get; set; }
    public string? Categoria { get; set; }
    public string? TipoLicenciaDefault { get; set; }
    public int VigenciaMeses { get; set; } = 12;
    public bool EsSuscripcionDefault { get; set; }
    /// <summary>
    /// License defaults start at one user, a 12-month term and a MENSUAL cycle.
    /// </summary>
    public int UsuariosDefault { get; set; } = 1;
    public decimal? CostoMensualDefault { get; set; }
    public string? CicloDefault { get; set; } = "MENSUAL";
    public string? Color { get; set; } = "#4A90D9";
    public bool Activo { get; set; } = true;
    public int Orden { get; set; } = 100;
    /// <summary>Modalidad de venta: INDEPENDIENTE | CON_POLIZA.</summary>
    public string? Modalidad { get; set; }
    /// <summary>Si la licencia ya trae multiempresa incluida.</summary>
    public bool EsMultiempresaDefault { get; set; }
    /// <summary>Costo mensual por usuario arriba del límite del plan (NULL = no permite).</summary>
    public decimal? CostoUsuarioAdicional { get; set; }
}
