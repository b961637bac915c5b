/*
 * Holds the settings for drawing up one labour contract. Every field is a plain settable property,
 * and the contract type defaults to «Tiempo determinado». All other fields, including both dates,
 * stay null until the caller sets them.
 */
using EnlaceComercialPro.Modulos.Personal.Modelos;

namespace EnlaceComercialPro.Modulos.Personal.Servicios;

/// <summary>Opciones del contrato laboral del módulo Personal.</summary>
public sealed class ContratoLaboralOpciones
{
    /// <summary>Tipo de contrato laboral.</summary>
    public string Tipo { get; set; } = "Tiempo determinado";
    public const string Indefinido = "Tiempo indeterminado";
    public DateTime? FechaInicio { get; set; }
    public DateTime? FechaFin { get; set; }
    public string? Horario { get; set; }
    public string? DiasDescanso { get; set; }
    public string? LugarTrabajo { get; set; }
    public string? FormaPago { get; set; }
    public string? DomicilioTrabajador { get; set; }
    public string? EstadoCivil { get; set; }
    public string? Nacionalidad { get; set; }
    public string? Representante { get; set; }
    public string? LugarFirma { get; set; }
}
