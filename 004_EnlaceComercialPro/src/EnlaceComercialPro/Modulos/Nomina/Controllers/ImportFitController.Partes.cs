/*
 * ParteDe, which CalcularFitAsync (ImportFitController.BorrarImportacion.cs) calls and no piece defines, written
 * from that call: the part of one attendance close that CierresCombinados combines, read from the
 * close's summary (the Asistencia week, AsistenciaController.Semana, as JSON): its employee codes,
 * late arrivals, the dated incidents of each day and the bonuses each row earned. Also
 * FilasDelCierre (ImportFitController.Incapacidades.cs): the close's employee files and their codes, from
 * the same summary; and TiposTarjeta, the incapacity card types, which are not in the source.
 */
using System.Text.Json;
using Microsoft.AspNetCore.Mvc;
using EnlaceComercialPro.Modulos.Asistencia.Controllers;
using EnlaceComercialPro.Modulos.Nomina.Servicios;

namespace EnlaceComercialPro.Modulos.Nomina.Controllers;

public partial class ImportFitController : Controller
{
    private static CierresCombinados.Parte ParteDe(ImportacionFila cierre) => ParteDe(cierre.Id, cierre.Resumen);

    /// <summary>Tipos de tarjeta de incapacidad: no están en el código fuente.</summary>
    private static readonly string[] TiposTarjeta = [];

    private static AsistenciaController.Semana? SemanaDe(string? resumen)
    {
        try { return JsonSerializer.Deserialize<AsistenciaController.Semana>(resumen ?? ""); }
        catch (JsonException) { return null; }
    }

    /// <summary>Expediente → código de nómina de cada fila del cierre.</summary>
    internal static Dictionary<int, string> FilasDelCierre(string? resumen)
    {
        var filas = new Dictionary<int, string>();
        foreach (var f in SemanaDe(resumen)?.Filas ?? new())
        {
            var codigo = (f.Codigo ?? f.CodigoExpediente ?? "").Trim();
            if (codigo.Length > 0) filas.TryAdd(f.Id, codigo);
        }
        return filas;
    }

    internal static CierresCombinados.Parte ParteDe(int idCierre, string? resumen)
    {
        var semana = SemanaDe(resumen);
        var incs = new List<CierresCombinados.Inc>();
        var pagos = new List<CierresCombinados.Pago>();
        var codigos = new List<string>();
        var retardos = new Dictionary<string, int>(StringComparer.OrdinalIgnoreCase);
        foreach (var f in semana?.Filas ?? new())
        {
            var codigo = (f.Codigo ?? f.CodigoExpediente ?? "").Trim();
            if (codigo.Length == 0) continue;
            codigos.Add(codigo);
            if (f.Retardos > 0) retardos[codigo] = f.Retardos;
            // A day is an incident when its code is one the row counts (or an absence).
            foreach (var d in f.Dias)
                if (!string.IsNullOrEmpty(d.Codigo) && (d.Codigo == "FALTA" || f.Incidencias.ContainsKey(d.Codigo))
                    && DateTime.TryParse(d.Fecha, out var fecha))
                    incs.Add(new CierresCombinados.Inc(codigo, d.Codigo, 1m, fecha));
            void Bono(bool? gana, decimal? monto, int? concepto)
            {
                if (gana == true && monto > 0m && concepto > 0) pagos.Add(new CierresCombinados.Pago(codigo, 'P', concepto.Value, monto.Value));
            }
            Bono(f.Puntualidad, f.MontoPuntualidad, semana!.Cfg.PuntConcepto);
            Bono(f.Asistencia, f.MontoAsistencia, semana.Cfg.AsisConcepto);
            Bono(f.Despensa, f.MontoDespensa, semana.Cfg.DespConcepto);
        }
        return new CierresCombinados.Parte(idCierre, incs, pagos, codigos.Distinct(StringComparer.OrdinalIgnoreCase).ToList(), retardos);
    }
}
