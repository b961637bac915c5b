/*
 * Exercises the pure attendance calculation. Calcular turns a day, a shift, its marks and a
 * current time into a status with late, extra and worked figures. The helpers cover the capture
 * window, per-day hours, statutory holidays, the next mark type and rest rotations. Every case
 * builds its shift with Oficina and its marks with C on the same fixed Monday, so each result
 * depends only on the arguments passed.
 */
using EnlaceComercialPro.Modulos.Asistencia.Servicios;
using static EnlaceComercialPro.Modulos.Asistencia.Servicios.AsistenciaCalculo;

namespace EnlaceComercialPro.Tests.Asistencia;

public class AsistenciaCalculoTests
{
    /// <summary>
    /// A Monday; the Sunday case shows the last position of Oficina's day mask is the rest day.
    /// </summary>
    private static readonly DateTime Lunes = new(2026, 12, 14);

    private static Turno Oficina() => new()
    {
        Id = 1, Nombre = "Oficina", HoraEntrada = new TimeSpan(9, 0, 0), HoraSalida = new TimeSpan(18, 0, 0),
        ToleranciaMin = 10, ComidaMin = 60, Dias = "1111110"
    };

    /// <summary>
    /// Marks default to the fixed Monday and to VALIDA; pass dia to place a mark on another day, as
    /// the Sunday case does.
    /// </summary>
    private static Checada C(string tipo, int h, int m, DateTime? dia = null, string estado = "VALIDA")
        => new() { Tipo = tipo, FechaHora = (dia ?? Lunes).Date.AddHours(h).AddMinutes(m), Estado = estado };

    [Fact]
    public void Dia_con_retardo_y_salida_tarde_da_minutos_de_retardo_extra_y_horas_sin_comida()
    {
        // Entry 9:25 and exit 18:47. Lateness counts from 9:00, not from the end of tolerance, so
        // it is 25. Worked time is 562 minutes less the 60-minute meal, and 502/60 rounds to 8.37.
        var d = Calcular(Lunes, Oficina(), [C("ENTRADA", 9, 25), C("SALIDA", 18, 47)], Lunes.AddDays(1));

        Assert.Equal("RETARDO", d.Estado);
        Assert.Equal(25, d.RetardoMin);
        Assert.Equal(45, d.ExtraMin);
        Assert.Equal(60, d.ComidaTurnoMin);
        Assert.Equal(8.37, d.Horas);
    }

    [Fact]
    public void Sin_checadas_es_pendiente_antes_de_la_tolerancia_y_falta_al_dia_siguiente()
    {
        // Tolerance runs to 9:10, so 9:05 is still pending. By noon the entry must be captured,
        // and once the day has passed it is an absence.
        Assert.Equal("PENDIENTE", Calcular(Lunes, Oficina(), [], Lunes.AddHours(9).AddMinutes(5)).Estado);
        Assert.Equal("CAPTURAR_ENTRADA", Calcular(Lunes, Oficina(), [], Lunes.AddHours(12)).Estado);
        Assert.Equal("FALTA", Calcular(Lunes, Oficina(), [], Lunes.AddDays(1)).Estado);
        Assert.Equal("FALTA_CHECADA_ENTRADA", Calcular(Lunes, Oficina(), [C("SALIDA", 18, 0)], Lunes.AddDays(1)).Estado);
    }

    [Fact]
    public void Justificante_festivo_y_descanso_mandan_sobre_el_estado_calculado()
    {
        var manana = Lunes.AddDays(1);
        // A justification outranks having no marks, and its readable label comes back in Texto.
        var just = Calcular(Lunes, Oficina(), [], manana, "VACACIONES", null, 15, 15);
        Assert.Equal("JUSTIFICADO", just.Estado);
        Assert.Equal("Vacaciones", just.Texto);

        Assert.Equal("PERMISO", Calcular(Lunes, Oficina(), [], manana, null, "Navidad", 15, 15).Estado);
        // A holiday without marks reads as PERMISO; one entry turns it into a worked holiday.
        Assert.Equal("FESTIVO_LABORADO", Calcular(Lunes, Oficina(), [C("ENTRADA", 9, 0)], manana, null, "Navidad", 15, 15).Estado);

        var domingo = Lunes.AddDays(-1);
        Assert.Equal("DESCANSO", Calcular(domingo, Oficina(), [], Lunes).Estado);
        Assert.Equal("DESCANSO_LABORADO", Calcular(domingo, Oficina(), [C("ENTRADA", 9, 0, domingo)], Lunes).Estado);
    }

    [Fact]
    public void Checadas_no_validas_no_cuentan_y_el_extra_va_por_bloques_sobre_el_minimo()
    {
        // If the cancelled 19:00 exit counted, it would add an hour of extra. Only the valid 18:10
        // exit is used, and its 10 minutes give no extra.
        var d = Calcular(Lunes, Oficina(), [C("ENTRADA", 8, 55), C("SALIDA", 18, 10), C("SALIDA", 19, 0, estado: "CANCELADA")], Lunes.AddDays(1));
        Assert.Equal("A_TIEMPO", d.Estado);
        Assert.Equal(0, d.ExtraMin);

        // With 30 and 30 passed, 40 minutes past 18:00 come out as one 30-minute block.
        var conMinimo = Calcular(Lunes, Oficina(), [C("ENTRADA", 9, 0), C("SALIDA", 18, 40)], Lunes.AddDays(1), null, null, 30, 30);
        Assert.Equal(30, conMinimo.ExtraMin);
    }

    [Fact]
    public void Turno_nocturno_abre_la_ventana_dos_horas_antes_y_el_horario_por_dia_cambia_la_entrada()
    {
        var noche = new Turno { HoraEntrada = new TimeSpan(22, 0, 0), HoraSalida = new TimeSpan(6, 0, 0), Dias = "1111111" };
        // The window opens at 20:00, two hours before the 22:00 entry, and lasts 24 hours.
        Assert.Equal((Lunes.AddHours(20), Lunes.AddDays(1).AddHours(20)), Ventana(Lunes, noche));

        var t = Oficina();
        // Only key 0 survives; the malformed piece and key 7 are dropped. Its 10:00 entry makes
        // 10:05 on time.
        t.HorarioDias = "0=10:00-19:00;bad;7=01:00-02:00";
        Assert.Single(t.HorariosPorDia());
        var d = Calcular(Lunes, t, [C("ENTRADA", 10, 5)], Lunes.AddHours(12));
        Assert.Equal("A_TIEMPO", d.Estado);
    }

    [Fact]
    public void Festivos_de_ley_caen_en_lunes_y_el_cambio_de_poder_cada_seis_anios()
    {
        // The movable holidays land on Mondays, and the October change-of-power holiday appears in
        // 2030 but not in 2026.
        var f = FestivosLey(2026);
        Assert.Contains(new DateTime(2026, 2, 2), f.Keys);
        Assert.Contains(new DateTime(2026, 3, 16), f.Keys);
        Assert.Contains(new DateTime(2026, 11, 16), f.Keys);
        Assert.DoesNotContain(new DateTime(2026, 10, 1), f.Keys);
        Assert.Contains(new DateTime(2030, 10, 1), FestivosLey(2030).Keys);
    }

    [Fact]
    public void Tipo_siguiente_y_token_de_qr()
    {
        Assert.Equal("SALIDA", TipoSiguiente("entrada"));
        Assert.Equal("REGRESO", TipoSiguiente("COMIDA"));
        Assert.Equal("ENTRADA", TipoSiguiente(null));
        Assert.Null(TokenDeQr("ecpa1:abc"));
    }

    [Fact]
    public void Rol_anterior_rige_antes_del_cambio_y_el_actual_despues()
    {
        // Pattern letters cycle from Inicio. T days are worked and L days are not, as the three
        // asserts show.
        var rol = new RolDescanso { Patron = "TL", Inicio = new DateTime(2026, 3, 1) };
        rol.Anteriores.Add((new DateTime(2026, 3, 10), "LT", new DateTime(2026, 3, 1)));

        // The 5th is 4 days in, and index 0 of LT is L. After the change on the 10th, the 12th is
        // 11 days into TL and falls on L; the 13th, 12 days in, falls on T.
        Assert.False(rol.Labora(new DateTime(2026, 3, 5)));
        Assert.False(rol.Labora(new DateTime(2026, 3, 12)));
        Assert.True(rol.Labora(new DateTime(2026, 3, 13)));
    }
}
