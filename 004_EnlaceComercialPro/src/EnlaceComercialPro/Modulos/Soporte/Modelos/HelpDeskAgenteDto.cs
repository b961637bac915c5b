/*
 * Request and response shapes for ticket handling: an agent listing, a body for assigning a team
 * and skills, rows for similar tickets and merge candidates, bodies for merging, splitting and
 * emailing a ticket summary, and the AI classification result. The types hold data only and share
 * no state. Defaults give a split request a priority of "media", and give a classification result
 * a priority of "media", level 1 and an empty skill list when those fields are not set.
 */
using System;

namespace EnlaceComercialPro.Modulos.Soporte.Modelos;

public class HelpDeskAgenteDto
{
    public int IdUsuario { get; set; }
    public string Usuario { get; set; } = "";
    public string Nombre { get; set; } = "";
}

public class AsignarEquipoReq
{
    /// <summary>
    /// Nullable, so an assignment request can leave the team unset.
    /// </summary>
    public int? IdEquipo { get; set; }
    /// <summary>
    /// The required skills arrive as a single string rather than as a list.
    /// </summary>
    public string? SkillsRequeridos { get; set; }
}

/// <summary>Ticket similar detectado por IA.</summary>
public class HelpDeskTicketSimilar
{
    public int IdTicket { get; set; }
    public string Titulo { get; set; } = "";
    public string Estado { get; set; } = "";
    public string Prioridad { get; set; } = "";
    public DateTime FechaCreacion { get; set; }
    public DateTime? FechaCierre { get; set; }
    public int? Nivel { get; set; }
}

/// <summary>Body para POST /tickets/{id}/merge.</summary>
public class MergeTicketReq
{
    public int IdTicketDestino { get; set; }
    public string Razon { get; set; }
}

/// <summary>Body para POST /tickets/{id}/split.</summary>
public class SplitTicketReq
{
    public string TituloNuevo { get; set; } = "";
    public string? Descripcion { get; set; }
    public string Prioridad { get; set; } = "media";
}

/// <summary>Body para POST /tickets/{id}/enviar-resumen.</summary>
public class EnviarResumenReq
{
    public string Destinatario { get; set; }
    public string? MensajeAdicional { get; set; }
    public bool IncluirNotasInternas { get; set; }
}

/// <summary>Respuesta de POST /tickets/ia/sugerir-clasificacion.</summary>
public class IaClasificacionResp
{
    public string Categoria { get; set; } = "";
    public string Prioridad { get; set; } = "media";
    public int NivelSugerido { get; set; } = 1;
    /// <summary>
    /// Starts as an empty array, so code reading it on a freshly constructed instance gets no null.
    /// </summary>
    public string[] Skills { get; set; } = System.Array.Empty<string>();
    public string Razonamiento { get; set; }
}

/// <summary>Ticket candidato para merge sugerido por IA.</summary>
public class MergeSugerenciaTicket
{
    public int IdTicket { get; set; }
    public string Titulo { get; set; } = "";
    public string Estado { get; set; } = "";
    public string Prioridad { get; set; } = "";
    public DateTime FechaCreacion { get; set; }
    public DateTime? FechaCierre { get; set; }
    public string? Categoria { get; set; }
    public int? Nivel { get; set; }
    /// <summary>
    /// Gives each merge candidate its message count alongside the ticket's own fields.
    /// </summary>
    public int MensajesCount { get; set; }
}
