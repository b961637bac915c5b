/*
 * Rules for the attendance phone page that need no database: fixed user messages and hourly caps,
 * where the history read starts, the recent-records widget, normalizing a requested record type,
 * and building check-in link URLs. LunesDe is the shared anchor, since DesdeLectura and Recientes
 * both measure from this week's Monday and from HorasSiguiente hours back. UrlEnlace relies on
 * EsLocal to decide whether the request scheme is kept or https is forced.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using EnlaceComercialPro.Modulos.Asistencia.Modelos;

namespace EnlaceComercialPro.Modulos.Asistencia.Servicios
{
    // Reglas puras de la MOVIL (page-asistencia-movil):
    // alcance del historial, lectura del widget, mensajes comunes,
    // tope de enlaces, variantes del endpoint. Sin BD.
    public static class ReglasMovilAsistencia
    {
        public const string MsgNoEmpleado =
            "Esta sección es solo para registrar tu asistencia.";
        public const string MsgNoDisponible =
            "El control de asistencia aún no está disponible.";
        public const string MsgNoActivo =
            "Tu expediente no está activo. Comunícate con RH.";
        public const string MsgSinFuncion =
            "Tu empresa no tiene activada esta opción de la app. Pregunta a tu encargado o a RH.";
        public const string MsgDemasiados =
            "Demasiados intentos. Espera unos minutos.";
        public const string MsgErrorLeer =
            "Ocurrió un error al leer tu asistencia.";
        public const string MsgError =
            "Ocurrió un error. Intenta de nuevo.";
        public const string MsgDatosNoDisponible =
            "Todavía no se pueden pedir cambios de datos desde aquí. Avisa a Recursos Humanos.";
        public const string MsgRostroNoDisponible =
            "El reconocimiento facial no está disponible. Avisa a Recursos Humanos.";

        // 12 enlaces activos por hora.
        public const int TopeEnlacesHora = 12;
        public const int MinutosEnlaceChecada = 3;
        public const int TopeEnlacesDatosHora = 10;
        /// <summary>
        /// Look-back in hours, used both for the read start in DesdeLectura and for picking the
        /// latest record in Recientes.
        /// </summary>
        public const int HorasSiguiente = 18;

        public const string RutaChecar = "/asistencia/r";
        public const string RutaRostro = "/asistencia/rostro";
        public const string RutaMisDatos = "/personal/datos";

        /// <summary>Lunes de la semana de hoy (lunes a domingo).</summary>
        public static DateTime LunesDe(DateTime hoy)
        {
            // DayOfWeek counts Sunday as 0, so adding 6 mod 7 gives the days since Monday: Sunday
            // goes 6 days back, Monday 0, Wednesday (3) 2.
            return hoy.Date.AddDays(-(((int)hoy.DayOfWeek + 6) % 7));
        }

        /// <summary>
        /// Desde de la lectura: el lunes de esta semana o las
        /// <see cref="HorasSiguiente"/> horas antes de ahora, lo que sea antes.
        /// </summary>
        public static DateTime DesdeLectura(DateTime ahora)
        {
            var lunes = LunesDe(ahora);
            var tope = ahora.AddHours(-HorasSiguiente);
            // The earlier date wins: on Monday before 18:00 the hour limit reaches into Sunday
            // (Monday 08:00 gives Sunday 14:00); at any other time the Monday is earlier.
            return new[] { lunes, tope }.Min();
        }

        /// <summary>Normaliza el tipo del pedido; "" si no es válido.</summary>
        public static string TipoPedido(string tipo)
        {
            var t = (tipo ?? "").Trim().ToUpperInvariant();
            // Null becomes empty, then the value is trimmed and upper-cased, and it is kept only
            // if AsistenciaCalculo.Tipos contains it.
            return AsistenciaCalculo.Tipos.Contains(t) ? t : "";
        }

        /// <summary>Texto del turno (nombre y horario), o null.</summary>
        public static string? TurnoTexto(AsistenciaCalculo.Turno? turno)
        {
            return turno == null
                ? null
                : $"{turno.Nombre} {turno.HoraEntrada:hh\\:mm} a {turno.HoraSalida:hh\\:mm}";
        }

        /// <summary>
        /// Widget: checadas de la semana + tipo de la última de las
        /// últimas <see cref="HorasSiguiente"/> horas.
        /// </summary>
        public static (string estado, List<ChecadaVistaApp> checadas) Recientes(
            IReadOnlyList<ChecadaApp> leidas, DateTime ahora)
        {
            // LastOrDefault takes the final record in list order, so leidas must be ordered oldest
            // first; with no record in the window it is null and TipoPedido returns the empty
            // state.
            var ultima = leidas.Where(x => x.FechaHora >= ahora.AddHours(-HorasSiguiente))
                .LastOrDefault();
            var lunes = LunesDe(ahora);
            // Only records since Monday 00:00 are listed; the flag is true only when Estado is
            // exactly NORMAL.
            var checadas = leidas
                .Where(x => x.FechaHora >= lunes)
                .Select(x => new ChecadaVistaApp(x.Tipo,
                    x.FechaHora.ToString("dd/MM/yyyy"),
                    x.FechaHora.ToString("HH:mm"),
                    x.Estado == "NORMAL"))
                .ToList();
            return (TipoPedido(ultima?.Tipo), checadas);
        }

        /// <summary>
        /// El host del request es local (enlace dentro de Wi-Fi o sitio
        /// por IP).
        /// </summary>
        public static bool EsLocal(string host)
        {
            return host.StartsWith("localhost", StringComparison.OrdinalIgnoreCase)
                   || host.StartsWith("192.168.")
                   || host.StartsWith("10.");
        }

        /// <summary>URL del enlace servidor de la movil (<c>{ruta}/{token}</c>).</summary>
        public static string UrlEnlace(string scheme, string host, string ruta, string token)
        {
            var h = host ?? "";
            return (EsLocal(h) ? scheme : "https")
                   + "://" + h + ruta + "/" + Uri.EscapeDataString(token);
        }
    }
}
