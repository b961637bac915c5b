/*
 * Tests the public ticket chat reached through a token link. Crear puts a Grabadora
 * ITicketChatService behind the controller. ValidarTokenAsync returns the given context, or null
 * for an unknown link. The message list holds one client message and one agent message, and adding
 * a client message returns id 31. The tests check the shape of the JSON and that refused sends
 * never reach AgregarMensajeClienteAsync.
 */
using EnlaceComercialPro.Modulos.Soporte.Controllers;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.TicketChat;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Tests.Soporte;

public class TicketChatTests
{
    private static (TicketChatController Chat, Grabadora Servicio) Crear(TicketChatContexto? ctx)
    {
        var (servicio, g) = Grabadora.Crear<ITicketChatService>();
        g.Respuestas["ValidarTokenAsync"] = ctx;
        g.Respuestas["MensajesPublicosAsync"] = new List<ChatMensajeDto>
        {
            new() { IdMensaje = 4, Remitente = "Ana Cliente", Cuerpo = "hola" },
            new() { IdMensaje = 9, Remitente = "Agente", Cuerpo = "respuesta" },
        };
        g.Respuestas["AgregarMensajeClienteAsync"] = (int?)31;
        return (new TicketChatController(servicio), g);
    }

    /// <summary>
    /// Reads a property of an anonymous payload by name; a missing property throws, which fails the
    /// test.
    /// </summary>
    private static object? Prop(object o, string nombre) => o.GetType().GetProperty(nombre)!.GetValue(o);

    [Fact]
    public async Task El_cliente_lee_los_mensajes_de_su_ticket_por_el_enlace()
    {
        var (chat, _) = Crear(new TicketChatContexto { IdTicket = 5, Titulo = "Sin red", Estado = "Abierto", ClienteNombre = "Ana Cliente" });

        var json = Assert.IsType<JsonResult>(await chat.Mensajes("tk", 0));

        // maxId is the highest message id returned, 9 for messages 4 and 9.
        Assert.Equal(9, Prop(json.Value!, "maxId"));
        var mensajes = ((IEnumerable<object>)Prop(json.Value!, "mensajes")!).ToList();
        // The first message's sender matches the context's ClienteNombre, Ana Cliente, so only
        // that message is flagged esCliente.
        Assert.Equal(new object?[] { true, false }, mensajes.Select(m => Prop(m, "esCliente")));
    }

    [Fact]
    public async Task Un_enlace_desconocido_responde_404_sin_guardar()
    {
        var (chat, servicio) = Crear(null);

        Assert.IsType<NotFoundResult>(await chat.Chat("x"));
        Assert.IsType<NotFoundResult>(await chat.Enviar("x", new TicketChatController.EnviarReq { Cuerpo = "hola" }));
        Assert.DoesNotContain(servicio.Llamadas, l => l.Metodo == "AgregarMensajeClienteAsync");
    }

    [Fact]
    public async Task Un_ticket_cerrado_o_un_mensaje_vacio_no_se_guardan()
    {
        var (cerrado, g1) = Crear(new TicketChatContexto { IdTicket = 5, Titulo = "t", Estado = "Cerrado" });
        var (abierto, g2) = Crear(new TicketChatContexto { IdTicket = 5, Titulo = "t", Estado = "Abierto" });

        var r1 = Assert.IsType<ObjectResult>(await cerrado.Enviar("tk", new TicketChatController.EnviarReq { Cuerpo = "hola" }));
        // Sending to a closed ticket answers 409.
        Assert.Equal(409, r1.StatusCode);
        Assert.IsType<BadRequestObjectResult>(await abierto.Enviar("tk", new TicketChatController.EnviarReq { Cuerpo = "   " }));
        Assert.IsType<JsonResult>(await abierto.Enviar("tk", new TicketChatController.EnviarReq { Cuerpo = " hola " }));

        Assert.DoesNotContain(g1.Llamadas, l => l.Metodo == "AgregarMensajeClienteAsync");
        // The body is trimmed before it is stored, so " hola " is saved as "hola", while a
        // whitespace-only body gets a 400.
        Assert.Equal("hola", Assert.Single(g2.Llamadas, l => l.Metodo == "AgregarMensajeClienteAsync").Args[1]);
    }
}
