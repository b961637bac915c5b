/*
 * Tests SLA due-time calculation with and without a business-hours calendar. Avanzar calls the
 * private static ParseDias and AvanzarAlSlotHabil by reflection. It passes 540 and 1080 as the
 * window's start and end in minutes after midnight, which is 09:00 and 18:00, as the expected
 * results confirm.
 */
using System.Reflection;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Sla;

namespace EnlaceComercialPro.Tests.Soporte;

public class SlaCalendarioTests
{
    [Fact]
    public async Task Sin_calendario_guardado_el_vencimiento_suma_minutos_de_reloj()
    {
        var sla = new SlaCalendarioService(SinBaseCrm.Crear());
        var desde = new DateTime(2026, 3, 14, 22, 0, 0);

        // With SinBaseCrm no calendar can load, so 90 minutes after Saturday 22:00 is counted as
        // plain clock time.
        Assert.Equal(desde.AddMinutes(90), await sla.VencimientoAsync(desde, 90));
    }

    private static DateTime Avanzar(DateTime t, string dias, params DateTime[] festivos)
    {
        var parse = typeof(SlaCalendarioService).GetMethod("ParseDias", BindingFlags.NonPublic | BindingFlags.Static)!;
        var avanzar = typeof(SlaCalendarioService).GetMethod("AvanzarAlSlotHabil", BindingFlags.NonPublic | BindingFlags.Static)!;
        var set = (HashSet<int>)parse.Invoke(null, new object?[] { dias })!;
        return (DateTime)avanzar.Invoke(null, new object[] { t, set, new HashSet<DateTime>(festivos), 540, 1080 })!;
    }

    [Fact]
    public void Fuera_de_horario_o_en_festivo_el_reloj_salta_al_siguiente_horario_habil()
    {
        var sabado = new DateTime(2026, 3, 14, 10, 0, 0);
        // 14 March 2026 is a Saturday. With days 1 to 5 the next slot is Monday the 16th at 09:00,
        // or Tuesday the 17th when Monday is a holiday.
        Assert.Equal(new DateTime(2026, 3, 16, 9, 0, 0), Avanzar(sabado, "1,2,3,4,5"));
        Assert.Equal(new DateTime(2026, 3, 17, 9, 0, 0), Avanzar(sabado, "1,2,3,4,5", new DateTime(2026, 3, 16)));
        // The invalid entries x and 9 are ignored; Monday at 11:00 is already inside the window,
        // so it stays as it is.
        Assert.Equal(new DateTime(2026, 3, 16, 11, 0, 0), Avanzar(new DateTime(2026, 3, 16, 11, 0, 0), "1,x,9,2"));
        // 18:00 is the window's end, so the time moves to 09:00 on the next working day.
        Assert.Equal(new DateTime(2026, 3, 17, 9, 0, 0), Avanzar(new DateTime(2026, 3, 16, 18, 0, 0), "1,2"));
    }
}
