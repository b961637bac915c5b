/*
 * Checks how stored ticket states map to agent and client labels, and whether a client reply is
 * allowed or reopens the ticket. State text is matched after trimming and regardless of case.
 */
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk;

namespace EnlaceComercialPro.Tests.Soporte;

public class TicketEstadosTests
{
    [Fact]
    public void El_estado_guardado_se_muestra_al_agente_y_al_cliente()
    {
        Assert.Equal(("cli-ok", "Finalizado"), TicketEstados.Etiqueta(" cerrado "));
        // An unknown state gets an empty CSS class and keeps its trimmed text as the label.
        Assert.Equal(("", "RARO"), TicketEstados.Etiqueta(" RARO "));
        Assert.Equal("Por confirmar", TicketEstados.TextoCliente("RESUELTO"));
        Assert.Equal("cli-wait", TicketEstados.ClaseCliente("RESUELTO"));
        Assert.Equal("En proceso", TicketEstados.TextoCliente("desconocido"));
    }

    [Fact]
    public void El_cliente_no_responde_a_un_ticket_cerrado_o_cancelado_y_responder_un_resuelto_lo_reabre()
    {
        Assert.False(TicketEstados.ClientePuedeResponder("cerrado"));
        Assert.False(TicketEstados.ClientePuedeResponder(TicketEstados.Cancelado));
        // A null state is expected to allow replies.
        Assert.True(TicketEstados.ClientePuedeResponder(null));
        Assert.True(TicketEstados.ClientePuedeResponder(TicketEstados.Resuelto));
        Assert.True(TicketEstados.ReabreAlResponder(" resuelto"));
        Assert.False(TicketEstados.ReabreAlResponder(TicketEstados.Cerrado));
    }
}
