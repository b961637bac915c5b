/*
 * Shapes the data for workflow automations with their per-run log entries, and for public booking
 * pages with their blocked periods and free slots per day. AutomatizacionDto holds a trigger type
 * with optional old and new values, and keeps its conditions and actions as raw strings.
 * AutomatizacionLogDto rows point back to it through IdAutomatizacion. BookingPagina and
 * BookingPaginaReq carry identical defaults, so a field changed on one should change on the other.
 */
using System;
using System.Collections.Generic;

namespace EnlaceComercialPro.Modulos.Crm.Modelos;

public class AutomatizacionDto
{
    public int IdAutomatizacion { get; set; }
    public string Nombre { get; set; } = "";
    public string? Descripcion { get; set; }
    public string Trigger_Tipo { get; set; } = "";
    public string? Trigger_ValorAnt { get; set; }
    public string? Trigger_ValorNuevo { get; set; }
    /// <summary>
    /// Conditions and actions are kept as opaque text; nothing here parses or checks them.
    /// </summary>
    public string? Condiciones { get; set; }
    public string? Acciones { get; set; }
    public bool Activa { get; set; } = true;
    public int EjecucionesTotales { get; set; }
    public DateTime? UltimaEjecucion { get; set; }
    public DateTime FechaCreacion { get; set; }
}

public class AutomatizacionLogDto
{
    public int IdLog { get; set; }
    public int IdAutomatizacion { get; set; }
    public string? EntidadTipo { get; set; }
    public int? EntidadId { get; set; }
    public string Estado { get; set; } = "";
    public string? Mensaje { get; set; }
    public DateTime Fecha { get; set; }
}

public class SlotDisponibleDto
{
    public DateTime Inicio { get; set; }
    public DateTime Fin { get; set; }
    public string Etiqueta { get; set; } = "";
}

public class DisponibilidadDiaDto
{
    public DateTime Fecha { get; set; }
    public bool DiaHabilitado { get; set; }
    /// <summary>
    /// Starts as an empty list, so a new day object never has a null Slots, even when DiaHabilitado
    /// is false.
    /// </summary>
    public List<SlotDisponibleDto> Slots { get; set; } = new();
}

public class BookingBloqueoDto
{
    public int IdBloqueo { get; set; }
    /// <summary>
    /// IdPagina and Usuario are both nullable, so a block need not name either of them.
    /// </summary>
    public int? IdPagina { get; set; }
    public string? Usuario { get; set; }
    public DateTime FechaInicio { get; set; }
    public DateTime FechaFin { get; set; }
    public string? Motivo { get; set; }
}

public class BookingBloqueoReq
{
    public int? IdPagina { get; set; }
    public string? Usuario { get; set; }
    public DateTime FechaInicio { get; set; }
    public DateTime FechaFin { get; set; }
    public string? Motivo { get; set; }
}

public class BookingPagina
{
    public int IdPagina { get; set; }
    public string Usuario { get; set; } = "";
    public string Slug { get; set; } = "";
    public string Titulo { get; set; } = "";
    public string? Descripcion { get; set; }
    public int DuracionMinutos { get; set; } = 30;
    public int BufferMinutos { get; set; } = 0;
    /// <summary>
    /// Times of day are plain "HH:mm" strings rather than TimeSpan, so callers must parse them.
    /// </summary>
    public string HorarioInicio { get; set; } = "09:00";
    public string HorarioFin { get; set; } = "18:00";
    /// <summary>
    /// A comma-separated list of day numbers stored as text; the default holds five entries.
    /// </summary>
    public string DiasSemana { get; set; } = "1,2,3,4,5";
    public bool Activa { get; set; } = true;
    public string Color { get; set; } = "#FCCD04";
}

public class BookingPaginaReq
{
    /// <summary>
    /// Nullable, so the payload can arrive without a page id.
    /// </summary>
    public int? IdPagina { get; set; }
    public string Usuario { get; set; } = "";
    public string Slug { get; set; } = "";
    public string Titulo { get; set; } = "";
    public string? Descripcion { get; set; }
    public int DuracionMinutos { get; set; } = 30;
    public int BufferMinutos { get; set; } = 0;
    public string HorarioInicio { get; set; } = "09:00";
    public string HorarioFin { get; set; } = "18:00";
    public string DiasSemana { get; set; } = "1,2,3,4,5";
    public bool Activa { get; set; } = true;
    public string Color { get; set; } = "#FCCD04";
}
