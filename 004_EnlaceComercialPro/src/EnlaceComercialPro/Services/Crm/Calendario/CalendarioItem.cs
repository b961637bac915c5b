namespace EnlaceComercialPro.Services.Crm.Calendario;

/// <summary>
/// Representa un evento del calendario CRM.
/// </summary>
public class CalendarioEvento
{
    /// <summary>
    /// Start and End are plain strings, so whoever fills them decides the date format. A null End
    /// means no end time is sent.
    /// </summary>
    public string Id { get; set; } = "";
    public string Title { get; set; } = "";
    public string Start { get; set; } = "";
    public string? End { get; set; }
    public string? Color { get; set; }
    public string? TextColor { get; set; }
    public bool AllDay { get; set; }
    /// <summary>
    /// Initialized so that a new event never has null extended properties.
    /// </summary>
    public CalendarioExtendedProps ExtendedProps { get; set; } = new();
}

/// <summary>
/// Extra data carried with each event besides the display fields.
/// </summary>
public class CalendarioExtendedProps
{
    /// <summary>Tipo de evento</summary>
    public string Tipo { get; set; } = "";
    
    /// <summary>Subtipo del evento</summary>
    public string? Subtipo { get; set; }
    
    /// <summary>Detalles adicionales (ej. notas)</summary>
    public string? Notas { get; set; }
    
    /// <summary>Verdadero si el evento está completado</summary>
    public bool Completado { get; set; }
    
    /// <summary>Nombre del cliente relacionado</summary>
    public string? Cliente { get; set; }

    /// <summary>Id original del registro para enlace</summary>
    public int? IdSource { get; set; }
}
