/*
 * Plain mutable records form a three-level tree: a report record holds its contracts in
 * ListaContratos, and each contract holds its workers in Trabajadores. No behaviour lives here, so
 * callers fill the properties and append to the lists themselves.
 */
using System.Text.Json;
using Microsoft.Extensions.Caching.Memory;

namespace EnlaceComercialPro.Modulos.Personal.Servicios;


public sealed class IcsoeInformativa
{
    public long Id { get; set; }
    public int Anio { get; set; }
    public int Cuatrimestre { get; set; }
    /// <summary>
    /// Tipo and Estado carry text beside the numeric TipoId and EstadoId, and nothing here keeps
    /// each pair consistent, so whoever sets one must set the other.
    /// </summary>
    public string Tipo { get; set; } = "";
    public int TipoId { get; set; }
    public string Estado { get; set; } = "";
    public int EstadoId { get; set; }
    public string? FolioDefinitivo { get; set; }
    public string? FolioProvisional { get; set; }
    public DateTime? Fecha { get; set; }
    public string? Cumplimiento { get; set; }
    /// <summary>
    /// These counts are separate nullable values and are not derived from the lists, so they can
    /// differ from ListaContratos.Count or the workers actually attached.
    /// </summary>
    public int? Contratos { get; set; }
    public int? Trabajadores { get; set; }
    public byte[]? Acuse { get; set; }
    /// <summary>
    /// Get-only and created with the object, so the list is never null; add contracts to it rather
    /// than assigning a new list.
    /// </summary>
    public List<IcsoeContrato> ListaContratos { get; } = new();
}

public sealed class IcsoeContrato
{
    public long Id { get; set; }
    public string Folio { get; set; } = "";
    public DateTime? Inicio { get; set; }
    public DateTime? Fin { get; set; }
    public string Objeto { get; set; } = "";
    public string? Servicio { get; set; }
    public string Rfc { get; set; } = "";
    public string Nombre { get; set; } = "";
    public string? Correo { get; set; }
    public string? Celular { get; set; }
    public string? TelefonoFijo { get; set; }
    public string? Calle { get; set; }
    public string? NumExterior { get; set; }
    public string? Colonia { get; set; }
    public string? Municipio { get; set; }
    public string? Entidad { get; set; }
    public string? CodigoPostal { get; set; }
    public List<IcsoeTrabajador> Trabajadores { get; } = new();
}

public sealed class IcsoeTrabajador
{
    public string Nss { get; set; } = "";
    public string Curp { get; set; } = "";
    public string Nombre { get; set; } = "";
    /// <summary>
    /// Nullable, so a missing amount stays distinct from zero.
    /// </summary>
    public decimal? Sbc { get; set; }
    public DateTime? Inicio { get; set; }
}
