/*
 * Declares the data that passes through a freight quote: a request goes in, a result with cost
 * lines, per-leg fuel and totals comes out, and a saved record keeps the figures for the client
 * email. The request's override fields are nullable, so an absent value can be told apart from
 * zero. Clave builds the key for a saved record from an identifier such as the result's
 * CotizacionId.
 */
using EnlaceComercialPro.Modulos.Integraciones.Modelos;
using EnlaceComercialPro.Modulos.Tms.Modelos;

namespace EnlaceComercialPro.Modulos.Tms.Servicios;

/// <summary>Insumos de la cotización: origen, destino, unidad y ajustes manuales.</summary>
public sealed class CotizacionFleteRequest
{
    /// <summary>
    /// State and city are separate strings, and all four default to empty rather than null.
    /// </summary>
    public string EstadoOrigen { get; set; } = "";
    public string CiudadOrigen { get; set; } = "";
    public string EstadoDestino { get; set; } = "";
    public string CiudadDestino { get; set; } = "";
    /// <summary>
    /// The unit type is an integer code that defaults to the TractorSencillo constant, while the
    /// result carries the unit as text.
    /// </summary>
    public int Vehiculo { get; set; } = ClavesTipoUnidadTms.TractorSencillo;
    /// <summary>Ida y vuelta: duplica distancia, combustible, máquina y casetas.</summary>
    public bool IdaYVuelta { get; set; }
    /// <summary>Búsqueda detallada de las casetas del trayecto.</summary>
    public bool Detallada { get; set; }
    /// <summary>Margen de ganancia deseado sobre el costo (% — 100 ≈ duplicar).</summary>
    public decimal? MargenPct { get; set; }
    /// <summary>Rendimiento manual del tractor (Km/L) — reemplaza el consumo medido.</summary>
    public decimal? RendimientoKmL { get; set; }
    /// <summary>Distancia real manual editable (Km) — reemplaza la estimada. Un tramo = solo ida.</summary>
    public decimal? DistanciaKmManual { get; set; }
    /// <summary>Peaje real ingresado a mano (MXN) — prevalece sobre el estimado.</summary>
    public decimal? PeajeManual { get; set; }
}

/// <summary>Un renglón del desglose del costo.</summary>
public sealed class ConceptoFleteDto
{
    public string Concepto { get; set; } = "";
    public decimal Importe { get; set; }
    public string Detalle { get; set; } = "";
}

/// <summary>
/// The result is returned on success and on failure, and Ok says which. Error is its only text
/// property without an initializer, so it stays null unless set.
/// </summary>
public sealed class CotizacionFleteResult
{
    public bool Ok { get; set; }
    public string Error { get; set; }
    public string Origen { get; set; } = "";
    public string Destino { get; set; } = "";
    public string Vehiculo { get; set; } = "";
    public decimal DistanciaKm { get; set; }
    public string Tiempo { get; set; } = "";
    /// <summary>Costo de combustible desglosado por tramo.</summary>
    public List<TramoFleteDto> Tramos { get; set; } = new();
    /// <summary>Desglose completo del costo.</summary>
    public List<ConceptoFleteDto> Conceptos { get; set; } = new();
    /// <summary>
    /// These are plain settable values with no computed link between them, so the code that fills
    /// them must keep them consistent.
    /// </summary>
    public decimal Subtotal { get; set; }
    public decimal Margen { get; set; }
    public decimal Total { get; set; }
    /// <summary>Costo por kilómetro.</summary>
    public decimal CostoPorKm { get; set; }
    /// <summary>Cómo se calculó la distancia.</summary>
    public string FuenteRuta { get; set; } = "";
    /// <summary>Tasa de IVA de los costos (0.16 = 16 %, 0 = exento).</summary>
    public decimal TasaIvaCostos { get; set; }
    /// <summary>Identificador de la cotización guardada (para el correo).</summary>
    public string CotizacionId { get; set; } = "";
    public decimal PeajeTotal { get; set; }
    public bool IdaYVuelta { get; set; }
}

/// <summary>Cotización guardada del cotizador — se envía por correo al cliente.</summary>
public sealed class CotizacionGuardada
{
    public string Usuario { get; set; } = "";
    public string Origen { get; set; } = "";
    public string Destino { get; set; } = "";
    public string Vehiculo { get; set; } = "";
    /// <summary>
    /// The unit is kept both as display text and as its integer code.
    /// </summary>
    public int VehiculoCodigo { get; set; }
    public decimal DistanciaKm { get; set; }
    public bool IdaYVuelta { get; set; }
    public string Tiempo { get; set; } = "";
    public decimal Peajes { get; set; }
    public decimal Combustible { get; set; }
    /// <summary>
    /// The key is the prefix followed by the id, so "abc" gives "tms:cotizacion:abc". A null id
    /// concatenates as empty and leaves only the prefix.
    /// </summary>
    public static string Clave(string id) => "tms:cotizacion:" + id;
    public string Fuente { get; set; } = "";
    public string EstadoOrigen { get; set; } = "";
    public string EstadoDestino { get; set; } = "";
}
