/*
 * Plain data holders that put one employee's data from four sources side by side, so that values
 * can be compared key by key. SincExpediente, SincContalink and SincImss each carry one source's
 * view. SincFila gathers the compared values for a key together with its SincHallazgo findings,
 * and works out its overall priority from them each time it is read. Every string property starts
 * as an empty string, not null.
 */
using System.Security.Cryptography;
using Dapper;

namespace EnlaceComercialPro.Modulos.Personal.Servicios;

/// <summary>Datos de un expediente interno, listos para cruzar.</summary>
public sealed class SincExpediente
{
    public int Id { get; set; }
    public string Nombre { get; set; } = "";
    public string Nss { get; set; } = "";
    public string Curp { get; set; } = "";
    public string Estatus { get; set; } = "";
    /// <summary>
    /// Ingreso and Baja stay null when there is no date, so code that reads them must check for
    /// null.
    /// </summary>
    public DateTime? Ingreso { get; set; }
    public DateTime? Baja { get; set; }
    public decimal Sdi { get; set; }
    public string Planta { get; set; } = "";
    public string Turno { get; set; } = "";
    public bool TurnoNocturno { get; set; }
    public bool TurnoOtroCentro { get; set; }
    public string CodigoNomina { get; set; } = "";

    // Cuenta de empresa
    public bool CpqHay { get; set; }
    public bool CpqLigado { get; set; }
    public string CpqEstado { get; set; } = "";
    public string CpqDepto { get; set; } = "";
    public string CpqTurno { get; set; } = "";
    public string CpqJornada { get; set; } = "";
    public string Departamento { get; set; } = "";
    public string RegPatCentro { get; set; } = "";
    public string CpqRegPat { get; set; } = "";
}

/// <summary>Datos que supo Contalink de una clave.</summary>
public sealed class SincContalink
{
    public string NumEmpleado { get; set; } = "";
    /// <summary>
    /// Nombre, Nss and Curp are nullable here even though they start empty, so a comparison may
    /// find either null or an empty string.
    /// </summary>
    public string? Nombre { get; set; } = "";
    public string? Nss { get; set; } = "";
    public string? Curp { get; set; } = "";
    public string Departamento { get; set; } = "";
    public bool Activo { get; set; }
    public DateTime? FechaTermino { get; set; }
}

/// <summary>Lo que dice el IMSS de un NSS.</summary>
public sealed class SincImss
{
    public string Nss { get; set; } = "";
    public string Nombre { get; set; } = "";
    public bool Vigente { get; set; }
    public DateTime? UltimaAlta { get; set; }
    public DateTime? UltimaBaja { get; set; }
    public string CausaBaja { get; set; } = "";
    public decimal? SalarioEmision { get; set; }   // sueldo de base de cotización
    public List<string> RechazosPendientes { get; set; } = new(); // "alta/baja: motivo"
}

/// <summary>Un hallazgo de la fila.</summary>
public sealed class SincHallazgo
{
    /// <summary>
    /// SincFila.Prioridad only looks for "A" and "M". Any other value, even an empty one, counts as
    /// "B".
    /// </summary>
    public string Prioridad { get; set; } = "";
    public string Codigo { get; set; } = "";
    public string Texto { get; set; } = "";
    public string Accion { get; set; } = "";
}

/// <summary>Resultado del cruce de una clave.</summary>
public sealed class SincFila
{
    public string Clave { get; set; } = "";
    /// <summary>
    /// This can be null, so a row does not need an internal record id.
    /// </summary>
    public int? ExpedienteId { get; set; }
    public string Nombre { get; set; } = "";          // el más completo que se encontró
    public string Nss { get; set; } = "";
    public string Planta { get; set; } = "";
    public string? Portal { get; set; } = "";          // estatus en el portal
    public string? Imss { get; set; } = "";            // V / C
    public string? ImssFecha { get; set; } = "";       // fecha del evento vigente
    public string? Contalink { get; set; } = "";       // ACTIVO / INACTIVO / NO ESTÁ
    public string? ContalinkDepto { get; set; } = "";  // con qué departamento debe ir
    public string? UltimoPago { get; set; } = "";      // último recibo de nómina
    public decimal Sdi { get; set; }                  // en el portal
    /// <summary>
    /// SalarioImss is nullable while Sdi is not. An Sdi that was never set reads as 0, but a
    /// missing IMSS salary stays null.
    /// </summary>
    public decimal? SalarioImss { get; set; }         // lo que el IMSS registró
    public string Turno { get; set; } = "";           // el que dice el portal (parseado)
    public string Departamento { get; set; } = "";     // depto del expediente (catálogo)
    public string CpqDepto { get; set; } = "";        // depto de la cuenta de empresa
    public string CpqTurno { get; set; } = "";        // turno de la cuenta de empresa
    public string? Cpq { get; set; } = "";             // OK / aplicar / dar de alta
    public List<SincHallazgo> Hallazgos { get; set; } = new();

    /// <summary>
    /// The highest level found wins. Findings marked "M" and "B" give "M", and no findings give
    /// "—".
    /// </summary>
    public string Prioridad => Hallazgos.Any(h => h.Prioridad == "A") ? "A"
        : Hallazgos.Any(h => h.Prioridad == "M") ? "M"
        : Hallazgos.Count > 0 ? "B" : "—";
}
