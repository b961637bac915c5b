/*
 * Read models for the driver's trip view: the trip, its operator, vehicle, destination address and
 * logged events, all with settable properties.
 */
namespace EnlaceComercialPro.Modulos.Tms.Modelos;

public sealed class MovilChViaje
{
    public int Id { get; set; }
    public string? Folio { get; set; }
    public DateTime? Fecha { get; set; }
    public string? Estado { get; set; }
    public string? Origen { get; set; }
    public string? Destino { get; set; }
    public string? Cliente { get; set; }
    public int? UnidadId { get; set; }
    /// <summary>
    /// These two references are long while the other ids are int, and either may be null.
    /// </summary>
    public long? UbicacionDestinoId { get; set; }
    public long? DocumentIdCartaPorte { get; set; }
    public string? UuidCartaPorte { get; set; }
    public decimal? DistanciaKm { get; set; }
}

public sealed class MovilChOperador
{
    public int Id { get; set; }
    public string? Nombre { get; set; }
    /// <summary>
    /// Both expiry dates are nullable, so a missing date stays distinct from any real date.
    /// </summary>
    public DateTime? LicenciaVence { get; set; }
    public DateTime? AptoMedicoVence { get; set; }
}

public sealed class MovilChUnidad
{
    public int Id { get; set; }
    public string? PlacaVM { get; set; }
    public string? Nombre { get; set; }
}

public sealed class MovilChDestino
{
    public string? UbicacionNombre { get; set; }
    public string? Street { get; set; }
    public string? ExtNumber { get; set; }
    public string? ZipCode { get; set; }
    public string? City { get; set; }
    public string? Municipality { get; set; }
    public string? StateProvince { get; set; }
}

public sealed class MovilChEvento
{
    public int Id { get; set; }
    public string? Tipo { get; set; }
    /// <summary>
    /// CreatedAt is non-nullable and reads DateTime.MinValue when never set, while
    /// FechaDispositivo, Lat and Lng may each be null.
    /// </summary>
    public DateTime CreatedAt { get; set; }
    public DateTime? FechaDispositivo { get; set; }
    public decimal? Lat { get; set; }
    public decimal? Lng { get; set; }
}
