using static EnlaceComercialPro.Modulos.Asistencia.Servicios.AsistenciaCalculo;

namespace EnlaceComercialPro.Modulos.Asistencia.Servicios;

/// <summary>
/// Tipo de evento automático del checador: el siguiente a registrar según el
/// último evento y el turno del trabajador.
/// </summary>
public static class TipoAutomatico
{
    /// <summary>
    /// Siguiente tipo de evento. Sin hora del último evento o sin turno se
    /// conserva el último tipo. Con turno, el ciclo reinicia (vuelve a E) una vez
    /// pasada la mitad del descanso entre la salida de la jornada y la siguiente
    /// entrada.
    /// </summary>
    public static string Siguiente(string? ultimo, DateTime? ultimaHora, DateTime ahora,
        Turno? turno)
    {
        var t = (ultimo ?? "").Trim();
        if (t == "E") return t;
        if (ultimaHora != null && turno != null)
        {
            var (inicio, fin) = JornadaAbierta(ultimaHora.Value, turno);
            if (fin > inicio)
            {
                var mitad = inicio.AddTicks((fin - inicio).Ticks / 2);
                if (ahora >= mitad) return "E";
            }
        }
        return t;
    }

    /// <summary>
    /// La salida de la jornada más reciente ya iniciada en la marca, entre ayer, hoy
    /// y mañana (la marca misma si la salida ya pasó, o si no hay jornada) y la
    /// primera entrada del turno posterior a ese momento.
    /// </summary>
    public static (DateTime Entrada, DateTime Salida) JornadaAbierta(DateTime tL, Turno turno)
    {
        DateTime? entrada = null, salida = null;
        for (int off = -1; off <= 1; off++)
        {
            var f = tL.Date.AddDays(off);
            var tt = turno.EnFecha(f, null);
            var ent = f.Date + tt.HoraEntrada;
            if (ent > tL) continue;
            if (entrada is null || ent > entrada.Value)
            {
                entrada = ent;
                salida = f.Date + tt.HoraSalida + (tt.CruzaMedianoche ? TimeSpan.FromHours(24) : TimeSpan.Zero);
            }
        }
        var ent2 = salida ?? tL;
        if (ent2 < tL) ent2 = tL;
        var sal2 = ent2;
        for (int off = 0; off <= 2; off++)
        {
            var f = ent2.Date.AddDays(off);
            var s = f.Date + turno.EnFecha(f, null).HoraEntrada;
            if (s > ent2) { sal2 = s; break; }
        }
        return (ent2, sal2);
    }

}
