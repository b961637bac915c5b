/*
 * Each helper normalizes the state the same way before matching it against the TicketEstados
 * constants: null becomes empty, and the value is trimmed and upper-cased invariantly. Etiqueta
 * gives a class and label pair and echoes an unknown state trimmed but in its original case.
 * TextoCliente and ClaseCliente give the customer's view, where an unknown state reads "En
 * proceso" with class cli-warn. Resuelto shows as cli-ok in Etiqueta but as "Por confirmar" with
 * cli-wait for the customer. ClientePuedeResponder decides whether a reply is allowed, and
 * ReabreAlResponder picks out the resolved state, where a reply reactivates the ticket.
 */
using System;

namespace EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk;

/// <summary>
/// Traduce el estado interno de un ticket a la etiqueta y la clase
/// que se muestran. El estado interno es la verdad del ticket; esto solo lo presenta.
/// </summary>
public static partial class TicketEstados
{
    /// <summary>
    /// Clase y etiqueta visibles de un estado; un estado desconocido se muestra
    /// tal cual, sin clase.
    /// </summary>
    public static (string Clase, string Etiqueta) Etiqueta(string? estado) => (estado ?? "").Trim().ToUpperInvariant() switch
    {
        TicketEstados.Nuevo => ("", "Nuevo"),
        TicketEstados.Asignado => ("cli-warn", "Asignado"),
        TicketEstados.EnProceso or TicketEstados.SegundoNivel => ("cli-warn", "En proceso"),
        TicketEstados.EnEspera or TicketEstados.EnEsperaCliente => ("cli-wait", "En espera"),
        TicketEstados.PendienteConfirmacion => ("cli-wait", "Pendiente de confirmación"),
        TicketEstados.Escalado => ("cli-wait", "Escalado"),
        TicketEstados.Resuelto => ("cli-ok", "Resuelto"),
        TicketEstados.Cerrado => ("cli-ok", "Finalizado"),
        TicketEstados.Cancelado => ("", "Cancelado"),
        "" => ("", "Sin estado"),
        _ => ("", (estado ?? "").Trim())
    };

    /// <summary>
    /// Texto del estado que ve el cliente en el seguimiento del ticket;
    /// un estado desconocido se presenta como en proceso.
    /// </summary>
    public static string TextoCliente(string? estado) => (estado ?? "").Trim().ToUpperInvariant() switch
    {
        TicketEstados.Nuevo => "Recibido",
        TicketEstados.Asignado => "Atendido",
        TicketEstados.EnProceso or TicketEstados.SegundoNivel or TicketEstados.Escalado => "En proceso",
        TicketEstados.EnEspera or TicketEstados.EnEsperaCliente => "Esperando tu respuesta",
        TicketEstados.PendienteConfirmacion or TicketEstados.Resuelto => "Por confirmar",
        TicketEstados.Cerrado => "Finalizado",
        TicketEstados.Cancelado => "Cancelado",
        "" => "Sin estado",
        _ => "En proceso"
    };

    /// <summary>
    /// Clase visual del estado para el cliente: en espera/por confirmar=cli-wait,
    /// finalizado=cli-ok, nuevo/cancelado/sin estado sin clase, y todo lo demás cli-warn.
    /// </summary>
    public static string ClaseCliente(string? estado) => (estado ?? "").Trim().ToUpperInvariant() switch
    {
        // En espera / por confirmar.
        TicketEstados.EnEspera or TicketEstados.EnEsperaCliente or TicketEstados.PendienteConfirmacion or TicketEstados.Resuelto => "cli-wait",
        // Finalizado.
        TicketEstados.Cerrado => "cli-ok",
        // Sin clase.
        TicketEstados.Nuevo or TicketEstados.Cancelado or "" => "",
        // Todo lo demás: atendido / trabajando.
        _ => "cli-warn"
    };

    /// <summary>Indica si el cliente puede responder al ticket en este estado.</summary>
    public static bool ClientePuedeResponder(string? estado)
    {
        // Null or blank input becomes "". That is neither Cerrado nor Cancelado, so a ticket with
        // no state still accepts replies, and so does any unknown state.
        var e = (estado ?? "").Trim().ToUpperInvariant();
        // Only Cerrado and Cancelado block a reply. Resuelto still allows one, and that is the
        // state ReabreAlResponder reports as reactivating the ticket.
        return !string.Equals(e, TicketEstados.Cerrado, StringComparison.Ordinal)
            && !string.Equals(e, TicketEstados.Cancelado, StringComparison.Ordinal);
    }

    /// <summary>Estado resuelto del que la respuesta del cliente reactiva el ticket.</summary>
    public static bool ReabreAlResponder(string? estado)
        => string.Equals((estado ?? "").Trim().ToUpperInvariant(), TicketEstados.Resuelto, StringComparison.Ordinal);
}
