/*
 * Groups the request and internal shapes the attendance controller binds or fills. The public
 * classes come from request bodies, and any field left out keeps its declared default. The private
 * ResultadoEnvio and ContextoGestion stay inside the controller. ContextoGestion carries
 * per-request state for later steps: the caller's name and role flags, which Gestiona combines to
 * decide whether the caller manages a work centre, and the decisions looked up by employee and
 * day.
 */
namespace EnlaceComercialPro.Modulos.Asistencia.Controllers;

using EnlaceComercialPro.Modulos.Asistencia.Modelos;
using Microsoft.AspNetCore.Mvc;
using System;
using System.Collections.Generic;
using System.Linq;

public partial class AsistenciaController : ControllerBase
{
    public sealed class ConceptosNominaDto
    {
        /// <summary>
        /// Nullable, so a body without this property binds to null rather than an empty dictionary,
        /// and callers must check before iterating.
        /// </summary>
        public Dictionary<string, int>? Asignaciones { get; set; }
    }

    /// <summary>Configuración por inserto: la puntualidad y la asistencia de la
    /// nómina son independientes y cada una aporta un CONCEPTO al INSERTO FIJO del
    /// empleado (ésa es la manera de sumar nueva percepción sin tocar el cálculo).</summary>
    public sealed class CfgCierreDto
    {
        public decimal PuntMonto { get; set; }
        public int PuntConcepto { get; set; } = Esquema.Concepto.Puntualidad;
        public int PuntTolerancia { get; set; }
        public decimal AsisMonto { get; set; }
        /// <summary>
        /// Unlike PuntConcepto and DespConcepto, this has no default and stays null when omitted.
        /// </summary>
        public int? AsisConcepto { get; set; }
        public List<string>? AsisPierde { get; set; }
        /// <summary>
        /// Starts true, so leaving the field out keeps the discount on; only an explicit false
        /// turns it off.
        /// </summary>
        public bool RetDescuenta { get; set; } = true;
        public decimal AsisPct { get; set; }
        public decimal PuntPct { get; set; }
        public decimal DespMonto { get; set; }
        public decimal DespPct { get; set; }
        public int DespConcepto { get; set; } = Esquema.Concepto.Despensa;
        public List<string>? DespPierde { get; set; }
        public string? IncompletaModo { get; set; }
        public bool PrimaDomActivo { get; set; }
        public decimal PrimaDomPct { get; set; } = 58m;
        public bool SalAntActivo { get; set; }
        public int SalAntTol { get; set; } = 18;
        public string? SalAntClave { get; set; }
        public bool ExcComActivo { get; set; }
        public int ExcComTol { get; set; } = 18;
        public string? ExcComClave { get; set; }
    }

    /// <summary>
    /// Every string starts empty, so readers never meet null even when a step never sets them; only
    /// IdPer can be null.
    /// </summary>
    private sealed class ResultadoEnvio
    {
        public int? IdPer { get; set; }
        public string EnvRes { get; set; } = "";
        public string Resumen { get; set; } = "";
        public string PD { get; set; } = "";
    }

    /// <summary>
    /// All collections start empty, so a context built without loading some data answers lookups
    /// with misses instead of throwing on null.
    /// </summary>
    private sealed partial class ContextoGestion
    {
        public List<JustRow> Justificantes { get; set; } = [];
        public Dictionary<DateTime, string> Festivos { get; set; } = [];
        public List<HeRow> HorasExtra { get; set; } = [];
        public int HeMinimo { get; set; } = 365;
        public int HeBloque { get; set; } = 365;
        public Dictionary<int, HashSet<string>> Encargados { get; set; } = [];
        public bool Admin { get; set; }
        public bool Rh { get; set; }
        public Dictionary<(int Exp, DateTime Fecha), string> Decisiones { get; set; } = [];
        /// <summary>
        /// Looks up with f.Date, so any time of day on the same date hits the same entry, and an
        /// entry stored with a time part would never match. Returns null when no decision exists
        /// for that employee and day.
        /// </summary>
        public string? DecisionDe(int exp, DateTime f)
            => Decisiones.TryGetValue((exp, f.Date), out var d) ? d : null;
        public string Usuario { get; set; } = "";
        /// <summary>
        /// Admin always wins. Otherwise, if the centre has a non-empty set of managers, only
        /// membership counts, compared ignoring case: with centre 4 listing "ana", user "ANA"
        /// passes and Rh is ignored. With no centre, no entry or an empty set, the result falls
        /// back to Rh.
        /// </summary>
        public bool Gestiona(int? centroId)
            => Admin || (centroId.HasValue && Encargados.TryGetValue(centroId.Value, out var s) && s.Count > 0
                         ? Encargados[centroId.Value].Contains(Usuario, StringComparer.OrdinalIgnoreCase)
                         : Rh);
    }

    public sealed class JustificanteForm
    {
        public int ExpedienteId { get; set; }
        public string? Tipo { get; set; }
        public DateTime? Inicio { get; set; }
        public DateTime? Fin { get; set; }
        public string? Folio { get; set; }
        public string? Motivo { get; set; }
    }

    public sealed class ResolverDto
    {
        public bool Aprobar { get; set; }
        public string? Nota { get; set; }
    }

    /// <summary>Autorización de horas extra.</summary>
    public sealed class HoraExtraDto
    {
        public int ExpedienteId { get; set; }
        public DateTime? Fecha { get; set; }
        public bool Autorizar { get; set; }
        public int? Minutos { get; set; }
        public string? Nota { get; set; }
    }

    /// <summary>Turno con su equipo y su contenido: días/horario POR TURNO y
    /// rotación de N turnos.</summary>
    public sealed class TurnoDto
    {
        public int? Id { get; set; }
        public string? Nombre { get; set; }
        public int? CentroId { get; set; }
        public string? Entrada { get; set; }
        public string? Salida { get; set; }
        public int Tolerancia { get; set; } = 18;
        public int Comida { get; set; } = 365;
        public string? Dias { get; set; }
        public bool Activo { get; set; } = true;
        public string? HorarioDias { get; set; }
        /// <summary>
        /// Null when not sent, and read together with RotacionInicio as the anchor date of the
        /// rotation.
        /// </summary>
        public List<int>? Rotacion { get; set; }
        public DateTime? RotacionInicio { get; set; }
    }

    public sealed class RevisarDto
    {
        public long Id { get; set; }
        public bool Aceptar { get; set; }
        public string? Nota { get; set; }
    }

    public sealed class ManualDto
    {
        public int ExpedienteId { get; set; }
        public string? Tipo { get; set; }
        public DateTime? FechaHora { get; set; }
        public string? Motivo { get; set; }
        /// <summary>
        /// A plain bool, so it is false unless the body sets it explicitly.
        /// </summary>
        public bool ConfirmarBaja { get; set; }
    }

    /// <summary>Dispositivos biométricos (bio-reloj).</summary>
    public sealed class DispositivoDto
    {
        public int? Id { get; set; }
        public string? Nombre { get; set; }
        public int? CentroId { get; set; }
        public bool Activo { get; set; } = true;
        /// <summary>
        /// Defaults to false, so a new token is only requested when the body asks for one.
        /// </summary>
        public bool NuevoToken { get; set; }
    }

    /// <summary>Descanso del turno: modo y patrón anclado a una fecha.</summary>
    public sealed class DescansoDto
    {
        public string? Modo { get; set; }
        public string? Patron { get; set; }
        public DateTime? Inicio { get; set; }
        public DateTime? Desde { get; set; }
    }

    /// <summary>Excepción puntual: un día del calendario de descanso deja de serlo
    /// o pasa a serlo.</summary>
    public sealed class CambioDescansoDto
    {
        public DateTime? Fecha { get; set; }
        /// <summary>
        /// A plain bool, so an omitted value binds as false rather than failing binding.
        /// </summary>
        public bool Labora { get; set; }
        public string? Motivo { get; set; }
    }
}
