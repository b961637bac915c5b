/*
 * A lightweight row for a recently created ticket, with its status, priority and optional level,
 * and the linked prospect's name and company, both nullable.
 */
using System;

namespace EnlaceComercialPro.Modulos.Soporte.Modelos;

public class HelpDeskTicketReciente
{
    public int IdTicket { get; set; }
    public string Titulo { get; set; } = "";
    public string Estado { get; set; } = "";
    public string Prioridad { get; set; } = "";
    public int? Nivel { get; set; }
    public DateTime FechaCreacion { get; set; }
    public string? ProspectoNombre { get; set; }
    public string? ProspectoEmpresa { get; set; }
}
