/*
 * Describes one client booking reservation on a page, starting in Estado PENDIENTE, with the page
 * title and website carried alongside it.
 */
namespace EnlaceComercialPro.Modulos.Crm.Modelos;

public class BookingReserva
{
    public int IdReserva { get; set; }
    public int IdPagina { get; set; }
    /// <summary>
    /// Start and end are non-nullable, so if they are never set they read as DateTime.MinValue.
    /// </summary>
    public DateTime FechaInicio { get; set; }
    public DateTime FechaFin { get; set; }
    public string ClienteNombre { get; set; } = "";
    public string ClienteEmail { get; set; } = "";
    public string? ClienteTelefono { get; set; }
    public string? Notas { get; set; }
    public string Estado { get; set; } = "PENDIENTE";
    public DateTime FechaCreacion { get; set; }

    public string? PaginaTitulo { get; set; }
    public string? Website { get; set; }
}
