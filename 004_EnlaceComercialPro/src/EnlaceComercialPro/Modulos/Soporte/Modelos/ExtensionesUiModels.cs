/*
 * Defines the shapes the support UI uses for ticket attachments, links between tickets, reply
 * templates, categories, tags, and the admin catalogues of activity types, teams and skills. Item
 * classes describe rows that are read back. The Request classes carry what the UI sends to create
 * a link or to save a ticket's classification. Non-nullable strings default to empty text, colours
 * to a fixed hex value, and the Activa/Activo flags to true, so a freshly built object has no
 * nulls in those members.
 */
using System;
using System.Collections.Generic;

namespace EnlaceComercialPro.Modulos.Soporte.Modelos
{
    // ---------------------------------------------------------------
    // Adjuntos
    // ---------------------------------------------------------------

    public class AdjuntoItem
    {
        public int IdAdjunto { get; set; }
        public int IdTicket { get; set; }
        /// <summary>
        /// Nullable, unlike IdTicket, so an attachment can belong to a ticket without naming a
        /// message.
        /// </summary>
        public int? IdMensaje { get; set; }
        public string NombreOriginal { get; set; } = "";
        public string ContentType { get; set; } = "";
        public long TamanoBytes { get; set; }
        public string? SubidoPor { get; set; }
        public DateTime FechaSubida { get; set; }
    }

    // ---------------------------------------------------------------
    // Vínculos entre tickets
    // ---------------------------------------------------------------

    public class VinculoItem
    {
        public int IdVinculo { get; set; }
        public int IdTicket { get; set; }
        public int IdTicketRelacionado { get; set; }
        /// <summary>
        /// Defaults to "related" when no type is given, the same default that CrearVinculoRequest
        /// uses.
        /// </summary>
        public string Tipo { get; set; } = "related";
        public string? TituloRelacionado { get; set; }
        public string? EstadoRelacionado { get; set; }
        public DateTime FechaCreacion { get; set; }
    }

    public class CrearVinculoRequest
    {
        /// <summary>
        /// Names only the other ticket, and has no counterpart to VinculoItem's IdTicket.
        /// </summary>
        public int IdTicketOtro { get; set; }
        public string Tipo { get; set; } = "related";
    }

    // ---------------------------------------------------------------
    // Plantillas
    // ---------------------------------------------------------------

    public class PlantillaItem
    {
        public int IdPlantilla { get; set; }
        public string Nombre { get; set; } = "";
        public string Cuerpo { get; set; } = "";
        public string? Categoria { get; set; }
    }

    // ---------------------------------------------------------------
    // Categorías / Tags
    // ---------------------------------------------------------------

    public class CategoriaItem
    {
        public int IdCategoria { get; set; }
        /// <summary>
        /// IdPadre links categories into a tree and is null for a category with no parent.
        /// </summary>
        public int? IdPadre { get; set; }
        public string Nombre { get; set; } = "";
        public int Orden { get; set; }
        public string? RutaCompleta { get; set; }
    }

    public class TagItem
    {
        public int IdTag { get; set; }
        public string Nombre { get; set; } = "";
        public string Color { get; set; } = "#6c757d";
    }

    /// <summary>
    /// La categoría + tags actualmente aplicadas al ticket.
    /// </summary>
    public class ClasificacionTicket
    {
        public int? IdCategoria { get; set; }
        public string? CategoriaRuta { get; set; }
        /// <summary>
        /// Starts as an empty list, so a ticket with no tags reads as empty rather than null.
        /// </summary>
        public List<TagItem> Tags { get; set; } = new();
    }

    public class GuardarClasificacionRequest
    {
        public int? IdCategoria { get; set; }
        /// <summary>
        /// Defaults to an empty array, so omitting the tag list means no tags rather than null.
        /// </summary>
        public int[] IdsTags { get; set; } = Array.Empty<int>();
    }

    public class HdCategoriaDto
    {
        public int IdCategoria { get; set; }
        public int? IdPadre { get; set; }
        public string Nombre { get; set; } = "";
        public int Orden { get; set; }
        public bool Activa { get; set; } = true;
    }

    public class HdTipoActividadDto
    {
        public string Codigo { get; set; } = "";
        public string Nombre { get; set; } = "";
        public string? Icono { get; set; }
        public string Color { get; set; } = "#6c757d";
        /// <summary>
        /// The explicit 0 matches the int default, so an unset Orden gives the same value.
        /// </summary>
        public int Orden { get; set; } = 0;
        public bool Activa { get; set; } = true;
    }

    public class HdEquipoDto
    {
        public int IdEquipo { get; set; }
        public string Nombre { get; set; } = "";
        public string? Descripcion { get; set; }
        public bool Activo { get; set; } = true;
    }

    public class HdSkillDto
    {
        public int IdSkill { get; set; }
        public string Nombre { get; set; } = "";
        public bool Activa { get; set; } = true;
    }
}
