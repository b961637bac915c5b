/*
 * Declares the data shapes used for weekly attendance: a per-employee week row, a week container,
 * a private payroll-period row and the closing settings. Semana gathers the FilaSemana rows
 * together with blocking and warning lists, the payroll period it maps to, and one CfgCierre.
 * CfgCierre turns a row into bonus amounts. Each bonus is active when either its fixed amount or
 * its percentage is above zero. A positive percentage replaces the fixed amount, and the
 * percentage value is computed from the row by PctSueldo.
 */
using Dapper;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Models;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.AspNetCore.Mvc;
using EnlaceComercialPro.Modulos.Plataforma;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Authorization;
using System.IO.Compression;
using System.Net.Http.Json;
using System.Text.Json;
using System.Text.Json.Serialization;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Options;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers;

/// <summary>Asistencia por empleado y semana, leida desde la nomina.</summary>
public partial class AsistenciaController : ControllerBase
{
    public sealed partial class FilaSemana
    {
        public string? Puesto { get; set; }
        public decimal SalarioDiario { get; set; }
        public string? Turno { get; set; }
        public string? CodigoExpediente { get; set; }
        /// <summary>
        /// CfgCierre.PctSueldo reads this list, so the cells placed here feed every
        /// percentage-based bonus.
        /// </summary>
        public List<Celda> Dias { get; set; } = new();
        public int Faltas { get; set; }
        public int Retardos { get; set; }
        public int RetardoMin { get; set; }
        public int He2Min { get; set; }
        public int He3Min { get; set; }
        public int SalidasAnt { get; set; }
        public int SalidaAntMin { get; set; }
        public int ExcesosComida { get; set; }
        public int ExcesoComidaMin { get; set; }
        public Dictionary<string, int> Incidencias { get; set; } = new();
        public int Domingos { get; set; }
        /// <summary>
        /// Excluded from JSON, so the Sunday dates stay server-side and only the Domingos count is
        /// serialized.
        /// </summary>
        [JsonIgnore] public List<string> DiasPrimaDom { get; set; } = new();
        /// <summary>
        /// The bonus verdicts are nullable, so a row can carry no verdict at all, which is distinct
        /// from false.
        /// </summary>
        public bool? Puntualidad { get; set; }
        public bool? Asistencia { get; set; }
        public string? MotivoPuntualidad { get; set; }
        public string? MotivoAsistencia { get; set; }
        public bool? Despensa { get; set; }
        public string? MotivoDespensa { get; set; }
        public decimal? MontoPuntualidad { get; set; }
        public decimal? MontoAsistencia { get; set; }
        public decimal? MontoDespensa { get; set; }
        public decimal DescuentoEstimado { get; set; }
        /// <summary>
        /// Unnamed tuple items, excluded from JSON like DiasPrimaDom.
        /// </summary>
        [JsonIgnore] public List<(string, decimal, DateTime)> Lineas { get; set; } = new();
    }

    public sealed partial class Semana
    {
        /// <summary>
        /// Both dates are strings that default to empty rather than null.
        /// </summary>
        public string Lunes { get; set; } = "";
        public string Domingo { get; set; } = "";
        public List<FilaSemana> Filas { get; set; } = new();
        public List<string> Bloqueos { get; set; } = new();
        public List<string> Avisos { get; set; } = new();
        public string? NominaDb { get; set; }
        public string? TipoPeriodo { get; set; }
        public int IdTipoPeriodo { get; set; }
        public int? Periodo { get; set; }
        public int? Ejercicio { get; set; }
        public string? PeriodoFechas { get; set; }
        public Dictionary<string, string> Descripciones { get; set; } = new();
        public HashSet<int> Percepciones { get; set; } = new();
        public CfgCierre Cfg { get; set; } = new();
        /// <summary>
        /// Case-insensitive, so keys differing only in letter case count as the same exclusion; not
        /// serialized.
        /// </summary>
        [JsonIgnore] public HashSet<string> Excluidas { get; set; } = new(StringComparer.OrdinalIgnoreCase);
    }

    /// <summary>
    /// Private row with period id, number, fiscal year, start and end dates and two status flags.
    /// </summary>
    private sealed class NftRow
    {
        public int IdPeriodo { get; set; }
        public int Numero { get; set; }
        public int Ejercicio { get; set; }
        public DateTime Ini { get; set; }
        public DateTime Fin { get; set; }
        public bool Calculado { get; set; }
        public bool Afectado { get; set; }
    }

    /// <summary>Criterios de asistencia/asistencia_n4 leidos de la nomina.</summary>
    public sealed class CfgCierre
    {
        public decimal PuntMonto { get; set; }
        /// <summary>
        /// Concept defaults come from Esquema.Concepto, so a configuration that leaves them unset
        /// still points at those codes.
        /// </summary>
        public int PuntConcepto { get; set; } = Esquema.Concepto.Puntualidad;
        public int PuntTolerancia { get; set; }
        public int CptFestivo { get; set; } = Esquema.Concepto.Festivo2;
        public int CptDescanso { get; set; } = Esquema.Concepto.Festivo;
        // Prima vacacional
        public int CptVac { get; set; } = Esquema.Concepto.Vacaciones;
        public int CptPrimaVac { get; set; } = Esquema.Concepto.PrimaVac;
        /// <summary>
        /// Defaults to 25, while the vacation concepts keep their Esquema.Concepto defaults.
        /// </summary>
        public decimal PrimaVacPct { get; set; } = 25;
        // Prima dominical (25% por domingo)
        public bool PrimaDomActivo { get; set; }
        public decimal PrimaDomPct { get; set; } = 25;
        public int CptPrimaDom { get; set; } = Esquema.Concepto.PrimaDom;
        public decimal AsisMonto { get; set; }
        public int? AsisConcepto { get; set; }
        /// <summary>
        /// Starts with three incidence keys and uses the default comparer, so matching is
        /// case-sensitive, unlike Semana.Excluidas.
        /// </summary>
        public HashSet<string> AsisPierde { get; set; } = new()
        {
            Incidencia.Falta, Incidencia.Incapacidad, Incidencia.DiaEconomico
        };
        public decimal AsisPct { get; set; }
        /// <summary>
        /// True if either setting is positive, so a percentage alone enables the bonus even when
        /// AsisMonto is zero.
        /// </summary>
        public bool AsisActivo => AsisMonto > 0 || AsisPct > 0;
        /// <summary>
        /// The percentage wins whenever it is positive. For example, with AsisMonto 150 and AsisPct
        /// 0 the result is 150, and with AsisPct 10 it comes from PctSueldo instead.
        /// </summary>
        public decimal MontoAsis(FilaSemana f) =>
            AsisPct <= 0 ? AsisMonto : PctSueldo(f, AsisPct);
        /// <summary>
        /// Rounds to cents with midpoints away from zero, so 12.345 becomes 12.35 and -12.345
        /// becomes -12.35.
        /// </summary>
        public static decimal PctSueldo(FilaSemana f, decimal pct) => Math.Round(
            f.SalarioDiario * f.Dias.Count * pct / 100m,
            2, MidpointRounding.AwayFromZero);
        public decimal PuntPct { get; set; }
        public bool PuntActivo => PuntMonto > 0 || PuntPct > 0;
        /// <summary>
        /// Same rule as MontoAsis: a positive PuntPct replaces PuntMonto.
        /// </summary>
        public decimal MontoPunt(FilaSemana f) => PuntPct <= 0 ? PuntMonto : PctSueldo(f, PuntPct);
        public decimal DespMonto { get; set; }
        public decimal DespPct { get; set; }
        public int DespConcepto { get; set; } = Esquema.Concepto.Despensa;
        /// <summary>
        /// Empty by default, unlike AsisPierde, so no incidence is preset to cancel the grocery
        /// bonus.
        /// </summary>
        public HashSet<string> DespPierde { get; set; } = new();
        public bool DespActivo => DespMonto > 0 || DespPct > 0;
        public decimal MontoDesp(FilaSemana f) => DespPct <= 0 ? DespMonto : PctSueldo(f, DespPct);
        /// <summary>
        /// Defaults to true.
        /// </summary>
        public bool RetDescuenta { get; set; } = true;
        public string IncompletaModo { get; set; } = Incidencia.Retardo;
        /// <summary>
        /// Early-departure and long-meal checks are both off by default, and each has its own
        /// tolerance and key.
        /// </summary>
        public bool SalAntActivo { get; set; }
        public int SalAntTol { get; set; } = Esquema.Concepto.PrimaDom;
        public string SalAntClave { get; set; } = CptClave.Falta;
        public bool ExcComActivo { get; set; }
        public int ExcComTol { get; set; } = Esquema.Concepto.PrimaDom;
        public string ExcComClave { get; set; } = CptClave.Falta;
    }
}
