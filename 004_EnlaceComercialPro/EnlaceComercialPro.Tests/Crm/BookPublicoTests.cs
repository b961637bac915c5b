/*
 * Checks that the public booking endpoint answers with DiaHabilitado false, and never asks the
 * availability service, for a day before today or more than PoliticasBooking.DiasMaxAntelacion
 * days ahead.
 */
using EnlaceComercialPro.Modulos.Crm.Controllers;
using EnlaceComercialPro.Modulos.Crm.Modelos;
using EnlaceComercialPro.Modulos.Crm.Servicios.Booking;
using EnlaceComercialPro.Services.Crm;
using EnlaceComercialPro.Tests.Soporte;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.DependencyInjection;

namespace EnlaceComercialPro.Tests.Crm;

/// <summary>The public booking page offers no slots outside the booking window.</summary>
public class BookPublicoTests
{
    [Theory]
    [InlineData(-1)]
    [InlineData(PoliticasBooking.DiasMaxAntelacion + 1)]
    public async Task DiaFueraDeLaVentana_SeMuestraSinHorarios_SinConsultarDisponibilidad(int dias)
    {
        var (repo, gRepo) = Grabadora.Crear<IBookingRepository>();
        // The repository returns a page, so the slug resolves and the date check is what decides
        // the answer.
        gRepo.Respuestas["GetPaginaPorSlugAsync"] = new BookingPagina { IdPagina = 3 };
        var (disp, gDisp) = Grabadora.Crear<IBookingDisponibilidadService>();
        var ctl = new BookPublicoController(repo, disp, Grabadora.Crear<IBookingNotificacionesService>().Falso,
            new ServiceCollection().BuildServiceProvider().GetRequiredService<IServiceScopeFactory>(), Grabadora.Crear<ICrmDbContext>().Falso);

        var r = Assert.IsType<JsonResult>(await ctl.Disponibilidad("demo", DateTime.Today.AddDays(dias)));

        Assert.Contains("\"DiaHabilitado\":false", System.Text.Json.JsonSerializer.Serialize(r.Value));
        // The availability service has no recorded calls, which shows the date window is checked
        // before any slot lookup.
        Assert.Empty(gDisp.Llamadas);
    }
}
