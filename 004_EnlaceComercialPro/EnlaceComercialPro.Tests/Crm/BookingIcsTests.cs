/*
 * Checks the calendar file built for booking notices, decoded from the bytes GenerarIcs returns
 * for reservation 9 with a one-hour slot.
 */
using System.Text;
using EnlaceComercialPro.Modulos.Crm.Servicios.Booking;
using EnlaceComercialPro.Tests.Marketing;

namespace EnlaceComercialPro.Tests.Crm;

/// <summary>The .ics attached to booking notices.</summary>
public class BookingIcsTests
{
    private static string Ics(string titulo, string? cliente) => Encoding.UTF8.GetString(
        Privados.Llamar<byte[]>(typeof(BookingNotificacionesService), "GenerarIcs",
            9, new DateTime(2026, 3, 2, 10, 0, 0, DateTimeKind.Utc), new DateTime(2026, 3, 2, 11, 0, 0, DateTimeKind.Utc),
            titulo, cliente, "https://citas.ejemplo.mx"));

    [Fact]
    public void Reserva_GeneraUnEventoConUidPorReservaYHost()
    {
        var ics = Ics("Demo", "Ana");

        Assert.StartsWith("BEGIN:VCALENDAR\r\n", ics);
        Assert.Contains("UID:reserva-9@citas.ejemplo.mx\r\n", ics);
        Assert.Contains("SUMMARY:Demo - Ana\r\n", ics);
        Assert.Contains("END:VCALENDAR", ics);
    }

    [Fact]
    public void TextoLargoConComasYAcentos_SeEscapaYSeDoblaA75Octetos()
    {
        // Commas and semicolons must be backslash-escaped. The escaped prefix "SUMMARY:Revisión\,
        // cierre\; y " is 31 UTF-8 bytes, so at most 22 two-byte "á" fit on the first 75-octet
        // line, and the rest go to continuation lines that start with a space.
        var ics = Ics("Revisión, cierre; y " + new string('á', 60), null);

        Assert.Contains("SUMMARY:Revisión\\, cierre\\; y ", ics);
        Assert.All(ics.Split("\r\n"), l => Assert.True(Encoding.UTF8.GetByteCount(l) <= 75, l));
        Assert.Contains("\r\n á", ics);
    }
}
