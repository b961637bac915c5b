/*
 * Carries activity data between callers and queries. ActividadFull is the read shape: it holds the
 * activity's own columns plus the linked prospect's name and company. ActividadReq,
 * CompletarActividadReq and AplicarPlantillaActividadReq are the inputs for saving an activity,
 * completing one and applying a template. No behaviour lives here; only the property defaults
 * decide what a partly filled payload means.
 */
using System;

namespace EnlaceComercialPro.Modulos.Crm.Modelos;

/// <summary>
/// Vista completa de una actividad para listados / detalle (incluye JOIN con prospecto).
/// </summary>
public class ActividadFull
{
    public int IdActividad { get; set; }
    public int IdProspecto { get; set; }
    public int? IdOportunidad { get; set; }
    /// <summary>
    /// Defaults to "Llamada" when the type is not set. ActividadReq.Tipo has the same default, so
    /// the two should change together.
    /// </summary>
    public string Tipo { get; set; } = "Llamada";
    public DateTime FechaProgramada { get; set; }
    public string? Asunto { get; set; }
    public string? Notas { get; set; }
    public bool Completado { get; set; }
    public string? CreadoPor { get; set; }
    public DateTime? FechaCreacion { get; set; }
    public DateTime? FechaCompletado { get; set; }
    /// <summary>
    /// Nullable with no default, unlike ActividadReq.DuracionMinutos, which starts at 30. A read
    /// row can therefore report no duration at all.
    /// </summary>
    public int? DuracionMinutos { get; set; }
    public string? Resultado { get; set; }

    // Info del prospecto vinculado (JOIN)
    public string? ProspectoNombre { get; set; }
    public string? ProspectoEmpresa { get; set; }

    public int? IdEmpresa { get; set; }
}

/// <summary>
/// Payload para completar una actividad y opcionalmente agendar la siguiente.
/// </summary>
public class CompletarActividadReq
{
    /// <summary>Resultado corto: "Contestó, interesado", "Buzón de voz", etc.</summary>
    public string? Resultado { get; set; }
    public string? Notas { get; set; }
    /// <summary>Si true, se crea automáticamente una nueva actividad en N días.</summary>
    public bool AgendarSiguiente { get; set; } = false;
    public string? TipoSiguiente { get; set; }
    /// <summary>
    /// Used together with AgendarSiguiente. If the payload leaves it out, the value is 3 days.
    /// </summary>
    public int DiasSiguiente { get; set; } = 3;
    public string? AsuntoSiguiente { get; set; }
}

/// <summary>
/// Payload para crear una actividad (upsert).
/// </summary>
public class ActividadReq
{
    /// <summary>
    /// Nullable, so the same upsert payload can come with or without an existing id.
    /// </summary>
    public int? IdActividad { get; set; }
    public int IdProspecto { get; set; }
    public int? IdOportunidad { get; set; }
    public string Tipo { get; set; } = "Llamada";
    public DateTime FechaProgramada { get; set; }
    public string? Asunto { get; set; }
    public string? Notas { get; set; }
    public bool Completado { get; set; }
    /// <summary>Duración planeada/real de la actividad en minutos.</summary>
    public int? DuracionMinutos { get; set; } = 30;
}

/// <summary>
/// Payload para aplicar una plantilla de actividad.
/// </summary>
public class AplicarPlantillaActividadReq
{
    public int IdProspecto { get; set; }
    public int IdPlantilla { get; set; }
}
