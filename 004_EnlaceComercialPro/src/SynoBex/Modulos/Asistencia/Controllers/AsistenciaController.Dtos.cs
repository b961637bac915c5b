/*
 * Plain request-body shapes for the attendance controller, plus two internal shift types that turn
 * parsed times into text. Nullable fields let the handler tell an omitted value from a supplied
 * one, and some non-nullable fields carry preset defaults instead. TurnoDefinicion and
 * TurnoNormalizado hold TimeSpan values and render them with the same hh\:mm format, producing
 * both display text and comparison keys.
 */
using System;
using System.Collections.Generic;
using System.Net.Http;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Dapper;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.AspNetCore.StaticFiles;
using System.Net.Http.Headers;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers
{
    public partial class AsistenciaController : ControllerBase
    {
        public sealed class RevItemDto
        {
            public string Tipo { get; set; }
            public long? Id { get; set; }
            public int? ExpedienteId { get; set; }
            public DateTime? Fecha { get; set; }
            public string Clave { get; set; }
        }
        public sealed class RevLoteDto
        {
            /// <summary>
            /// Items has no initializer, so it stays null when the body omits it.
            /// </summary>
            public List<RevItemDto> Items { get; set; }
            /// <summary>
            /// A single Aprobar flag and Nota apply to every item in the batch.
            /// </summary>
            public bool Aprobar { get; set; }
            public string? Nota { get; set; }
        }

        public sealed class CfgRostroDto
        {
            public bool Activo { get; set; }
            /// <summary>
            /// Umbral defaults to 0.85 when the body omits it, and no range is enforced here.
            /// </summary>
            public double Umbral { get; set; } = 0.85;
        }
        public sealed class RostroDto
        {
            public long? ChecadaId { get; set; }
            public bool FotoExpediente { get; set; }
            public string? Foto { get; set; }
            public bool Consentimiento { get; set; }
            public DateTime? ConsentimientoFecha { get; set; }
        }
        public sealed class FacialDto { public bool Activo { get; set; } }
        public sealed class CfgAvisosDto
        {
            public bool AlertaActiva { get; set; }
            /// <summary>
            /// AlertaMin defaults to 30 when omitted, while AlertaDesde and AlertaHasta stay
            /// unparsed strings at this point.
            /// </summary>
            public int AlertaMin { get; set; } = 30;
            public string? AlertaDesde { get; set; }
            public string? AlertaHasta { get; set; }
            public string? AlertaCorreos { get; set; }
            public string? AlertaWhatsapp { get; set; }
            public int FotosDias { get; set; }
            public bool PinActivo { get; set; }
        }
        public sealed class PinDto
        {
            /// <summary>
            /// Expedientes is null when omitted.
            /// </summary>
            public List<int> Expedientes { get; set; }
            /// <summary>
            /// SoloSinPin defaults to true, so an omitted flag limits issuance to records without a
            /// PIN.
            /// </summary>
            public bool SoloSinPin { get; set; } = true;
            public bool EnviarWhatsApp { get; set; }
        }
        // --- Turnos (horarios) ---

        /// <summary>Definición de un turno: horario, minutos de comida,
        /// tolerancia y días.</summary>
        internal sealed record TurnoDefinicion(TimeSpan Ent, TimeSpan Sal, int Comida, int Tol, string Dias)
        {
            /// <summary>
            /// For Ent 08:00, Sal 17:00, Comida 60, Tol 10 and Dias "L,M,X,J,V", this yields
            /// "08:00·17:00·60·10·L,M,X,J,V". The hh part covers only the hour component, so any
            /// whole days in a TimeSpan are dropped.
            /// </summary>
            public string Texto => $"{Ent:hh\\:mm}·{Sal:hh\\:mm}·{Comida}·{Tol}·{Dias}";
            /// <summary>
            /// The anonymous object serializes with lowercase names and the same hh:mm text as
            /// Texto.
            /// </summary>
            public object Json => new { entrada = Ent.ToString(@"hh\:mm"), salida = Sal.ToString(@"hh\:mm"), comida = Comida, tolerancia = Tol, dias = Dias };
        }
        public sealed class TurnoEstandarDto
        {
            public string? Zona { get; set; }
            public string? Entrada { get; set; }
            public string? Salida { get; set; }
            public int? Comida { get; set; }
            public int? Tolerancia { get; set; }
            public string? Dias { get; set; }
            public DateTime? Desde { get; set; }
            /// <summary>
            /// Matriz is a plain bool, so it is false when the body omits it.
            /// </summary>
            public bool Matriz { get; set; }
        }
        public sealed class AsignarTurnoDto
        {
            public List<int> Expedientes { get; set; }
            public int? TurnoId { get; set; }
            public DateTime? Desde { get; set; }
            public string? Motivo { get; set; }
        }
        public sealed class TurnoCpqGrupoDto
        {
            /// <summary>
            /// CentroId and IdTurnoCpq are non-nullable, so they bind to 0 when missing.
            /// </summary>
            public int CentroId { get; set; }
            public int IdTurnoCpq { get; set; }
            public string Entrada { get; set; }
            public string Salida { get; set; }
            public int? Comida { get; set; }
            public int? Tolerancia { get; set; }
            public string? Dias { get; set; }
        }
        public sealed class TurnosCpqDto
        {
            public List<TurnoCpqGrupoDto> Grupos { get; set; }
            public bool Reasignar { get; set; }
            public DateTime? Desde { get; set; }
        }
        /// <summary>Turno normalizado.</summary>
        internal sealed class TurnoNormalizado
        {
            public string Nombre { get; set; }
            public TimeSpan Ent { get; set; }
            public TimeSpan Sal { get; set; }
            public int Comida { get; set; }
            /// <summary>
            /// Dias falls back to "L,M,X,J,V" unless it is set.
            /// </summary>
            public string Dias { get; set; } = "L,M,X,J,V";
            /// <summary>
            /// Unlike TurnoDefinicion.Texto, this key has no tolerance, giving
            /// "08:00·17:00·60·L,M,X,J,V" for the same shift. Two shifts that match on times, meal
            /// minutes and days share one key.
            /// </summary>
            public string Clave => $"{Ent:hh\\:mm}·{Sal:hh\\:mm}·{Comida}·{Dias}";
            /// <summary>
            /// Texto shows only the time range, for example "08:00–17:00".
            /// </summary>
            public string Texto => $"{Ent:hh\\:mm}–{Sal:hh\\:mm}";
        }

        public sealed class TurnoDeptoDto
        {
            /// <summary>
            /// TurnoDeptoDto has no tolerance field, which matches TurnoNormalizado.
            /// </summary>
            public string? Nombre { get; set; }
            public string? Entrada { get; set; }
            public string? Salida { get; set; }
            public int? Comida { get; set; }
            public string? Dias { get; set; }
        }
    }
}
