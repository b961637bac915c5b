/*
 * The summary of SynoBex's ExportarYHorasExtra piece's export (GET exportar), written from its use there over the
 * module's own summary: the week blocks of the range go through CalcularRangoAsync and Acumular, as
 * ResumenRangoAsync does, and the rows (ResumenFila) also keep the range, the hours worked and the
 * hours to pay (worked hours less overtime still awaiting approval). The export's payroll column is
 * the worker's code; absences covered by a justification type (AsistenciaCalculo.TiposJustificante)
 * are counted from the incidences. What "CAT NOM" holds is not in the source: the name is chosen.
 */
using System.Data;
using System.Text.Json.Serialization;
using EnlaceComercialPro.Modulos.Asistencia.Servicios;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers;

public partial class AsistenciaController
{
    public sealed partial class ResumenFila
    {
        [JsonIgnore(Condition = JsonIgnoreCondition.WhenWritingNull)] public string? PeriodoInicial { get; set; }
        [JsonIgnore(Condition = JsonIgnoreCondition.WhenWritingNull)] public string? PeriodoFinal { get; set; }
        [JsonIgnore(Condition = JsonIgnoreCondition.WhenWritingNull)] public double? HorasLabor { get; set; }
        [JsonIgnore(Condition = JsonIgnoreCondition.WhenWritingNull)] public double? HorasPagar { get; set; }
        [JsonIgnore] public string? Nomina => Codigo;
        [JsonIgnore] public string? CatNom => Nombre;
        [JsonIgnore] public int FaltasOtros => Incidencias.Where(k => AsistenciaCalculo.TiposJustificante.ContainsKey(k.Key)).Sum(k => k.Value);
    }

    private async Task<(List<ResumenFila> Filas, List<string> Pendientes)> ResumenAsync(IDbConnection db, DateTime inicio, DateTime fin, int? centro)
    {
        var porClave = new Dictionary<int, ResumenFila>();
        var horas = new Dictionary<int, (double Trabajadas, int PendienteMin)>();
        var bloqueos = new List<string>();
        foreach (var (r0, r1) in BloquesSemana(inicio, fin))
        {
            var s = await CalcularRangoAsync(db, r0, r1, centro);
            Acumular(porClave, s.Filas);
            foreach (var f in s.Filas)
            {
                var h = horas.GetValueOrDefault(f.Id);
                horas[f.Id] = (h.Trabajadas + f.Dias.Sum(c => c.Horas ?? 0), h.PendienteMin + f.Dias.Sum(c => c.HePendienteMin));
            }
            bloqueos.AddRange(s.Bloqueos);
        }
        foreach (var r in porClave.Values)
        {
            var h = horas.GetValueOrDefault(r.Id);
            r.PeriodoInicial = inicio.ToString("yyyy-MM-dd");
            r.PeriodoFinal = fin.ToString("yyyy-MM-dd");
            r.HorasLabor = Math.Round(h.Trabajadas, 2);
            r.HorasPagar = Math.Round(Math.Max(0, h.Trabajadas - h.PendienteMin / 60d), 2);
        }
        return (porClave.Values.OrderBy(x => x.Centro).ThenBy(x => x.Nombre).ToList(), bloqueos.Distinct().ToList());
    }
}
