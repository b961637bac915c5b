/*
 * Maps one row of the clock-in table, optionally joined with employee and work-site data, for the
 * time clock, attendance exports and sign-up requests. The read-only flags are computed on each
 * read from Origen, CreadoPor and Telefono, so those fields must be loaded for the flags to be
 * meaningful. Because they are computed, setting Origen or CreadoPor changes the flags at once.
 */
namespace EnlaceComercialPro.Modulos.Asistencia.Modelos;

/// <summary>
/// Fila mínima de la tabla Enlace_Checadas (lo que el reloj, los exports de
/// asistencia y las solicitudes de alta necesitan leer).
/// </summary>
public sealed class EnlaceChecada
{
    /// <summary>Valor de la columna Origen cuando la checada viene del reconocimiento de rostro.</summary>
    public const string OrigenRostro = "ROSTRO";
    public int Id { get; set; }
    public int ExpedienteId { get; set; }
    public string Tipo { get; set; }        // "ENTRADA" | "SALIDA"
    /// <summary>
    /// EsDeRh requires this to be blank, together with a non-blank CreadoPor.
    /// </summary>
    public string? Telefono { get; set; }
    /// <summary>
    /// Expira is always set, while Usado is nullable and can stay empty.
    /// </summary>
    public DateTime Expira { get; set; }
    public DateTime? Usado { get; set; }
    public string? NombreCompleto { get; set; }   // solo en el listado cruzado con empleados
    public string? Nombre { get; set; }           // nombre de pila (Nomina_Empleados)
    public string? Estatus { get; set; }
    /// <summary>
    /// These site and shift fields are nullable and are filled only when the query joins them.
    /// </summary>
    public int? CentroTrabajoId { get; set; }
    public int? TurnoId { get; set; }
    public string? Centro { get; set; }
    /// <summary>
    /// Any of the position and radius values can be null, so distance checks must handle a missing
    /// value.
    /// </summary>
    public decimal? Latitud { get; set; }
    public decimal? Longitud { get; set; }
    public int? RadioM { get; set; }
    public bool GpsSinPrecision { get; set; }

    /// <summary>Checada que vino de la App.</summary>
    public bool EsApp => string.Equals(Origen, "APP", StringComparison.OrdinalIgnoreCase);

    /// <summary>Checada por identificación de rostro.</summary>
    public bool EsRostro => string.Equals(Origen, OrigenRostro, StringComparison.OrdinalIgnoreCase);

    /// <summary>Registrado desde el panel por RH: no vino de la App, lleva CreadoPor
    /// y no trae teléfono.</summary>
    public bool EsDeRh => !EsApp && !string.IsNullOrWhiteSpace(CreadoPor) && string.IsNullOrWhiteSpace(Telefono);

    /// <summary>'APP' o 'ROSTRO'; null si no se conoce.</summary>
    public string? Origen { get; set; }

    /// <summary>Usuario del panel que lo creó a mano; null si vino de la App.</summary>
    public string? CreadoPor { get; set; }
}
