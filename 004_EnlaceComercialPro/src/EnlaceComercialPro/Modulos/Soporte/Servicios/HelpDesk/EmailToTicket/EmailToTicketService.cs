using Microsoft.Extensions.Hosting;

namespace EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.EmailToTicket;

/// <summary>
/// Written from its one caller (AddSoporteModule registers it as a hosted service); the source holds
/// no mailbox reading for it, so it starts and ends without work.
/// </summary>
public sealed class EmailToTicketService : BackgroundService
{
    protected override Task ExecuteAsync(CancellationToken stoppingToken) => Task.CompletedTask;
}
