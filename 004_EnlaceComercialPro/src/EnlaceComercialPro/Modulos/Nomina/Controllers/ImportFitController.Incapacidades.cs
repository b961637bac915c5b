/*
 * Checks an imported attendance close before it is saved, then turns sick-leave certificates that
 * carry folios into absence records. ValidarCierreAsync returns either the close or the HTTP
 * result to send. AplicarIncapacidadesAsync runs on the caller's connection and transaction. It
 * reads certificates on its own connection and maps each one to an employee and a folio type. It
 * skips folios already stored, checks every day of the range, and only then inserts one header
 * plus one row per day.
 */
using EnlaceComercialPro.Modulos.Nomina.Datos;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Nomina.Controllers;

public partial class ImportFitController : Controller
{
    /// <summary>
    /// Returns the (ExtRef, Fecha) pairs read for idPer after all inserts, per-row error messages,
    /// and for each certificate its id, the payroll record id and whether it was newly created.
    /// </summary>
    private async Task<(HashSet<(int ExtRef, DateTime Fecha)> Existentes, List<string> Errores, List<(int Id, int NominaReg, bool Aplicado)>)> AplicarIncapacidadesAsync(
        ImportacionFila c,
        SqlConnection db,
        SqlTransaction tx,
        Dictionary<string, int> empMap,
        int idPer
    )
    {
        List<string> errores = new List<string>();
        List<(int Id, int NominaReg, bool Aplicado)> aplicados = new List<(int, int, bool)>();
        Dictionary<int, string> filas = FilasDelCierre(c.Resumen);
        List<AusenciaFila> incaps = new List<AusenciaFila>();
        // With no rows in the close, nothing is read and the loop is skipped, but the final query
        // still runs.
        if (filas.Count > 0)
        {
            using SqlConnection dbLectura = Ecp();
            if (await Despacho.ExisteTablaAsync(dbLectura, (int)nsh.dltr(1291))) incaps = (await AsistenciaLecturaDatos.IncapacidadesConFolioAsync<AusenciaFila>(dbLectura, TiposTarjeta, c.FechaInicio, c.FechaFin, filas.Keys.ToList())).ToList();
        }
        // When several entries share a type name, the first id wins, so duplicates cannot make
        // ToDictionary throw.
        Dictionary<string, int> tiposFolio = (await Despacho.TiposTarjetaPorMnemonicoAsync(db, tx, 2)).GroupBy(x => x.Item2).ToDictionary(g => g.Key, g => g.First().Item1);
        foreach (AusenciaFila i in incaps)
        {
            // A certificate whose file, employee or type cannot be mapped is skipped without any
            // error entry.
            if (!filas.TryGetValue(i.ExpedienteId, out string filaExp) || !empMap.TryGetValue(filaExp, out int idEmp) || !tiposFolio.TryGetValue(i.Tipo, out int tipoFolio))
            {
                continue;
            }
            // Null becomes empty, then the folio is trimmed and upper-cased, so " ab1 " and "AB1"
            // look up the same record.
            string text = (i.Folio ?? "").Trim().ToUpperInvariant();
            if (text.Length > (int)nsh.dltr(46))
            {
                errores.Add(Despacho.TextoDeCuatroTextos(filaExp, nsj.dltz(23060), text, nsj.dltz(23061), 0));
                continue;
            }
            int? registroExistente = await Despacho.TarjetaPorFolioAsync(db, tx, idEmp, text, 0);
            // A folio already stored for this employee is listed with Aplicado false and writes
            // nothing.
            if (registroExistente.HasValue)
            {
                aplicados.Add((i.Id, registroExistente.Value, false));
                continue;
            }
            // Nothing is inserted until every day passes, so a rejected certificate leaves no
            // partial rows.
            List<(DateTime Fecha, int Vigente)> dias = new List<(DateTime, int)>();
            string text2 = null;
            for (DateTime dt = i.FechaInicio.Date; Despacho.CompararFechas(dt, i.FechaFin.Date, 0); dt = dt.AddDays(System.BitConverter.Int64BitsToDouble(nsh.dltr(3764))))
            {
                var (num2, flag) = await Despacho.PeriodoDelDiaAsync(db, tx, idEmp, dt, 0);
                if (num2 == 0)
                {
                    text2 = $"{nsj.dltz(23062)}{dt:dd/MM}";
                    break;
                }
                if (flag)
                {
                    text2 = $"{nsj.dltz(23063)}{dt:dd/MM}{nsj.dltz(23064)}";
                    break;
                }
                dias.Add((dt, num2));
            }
            if (text2 != null)
            {
                errores.Add($"{filaExp} ({text}): {text2}{nsj.dltz(23067)}");
                continue;
            }
            // The continuation check feeds RamoRiesgoControlTarjeta, whose three values are stored on the header.
            bool esContinuacion = await Despacho.TarjetaEsSubsecuenteAsync(db, tx, idEmp, tipoFolio, i.FechaInicio.Date, 0);
            var (text3, text4, c2) = Despacho.RamoRiesgoControlTarjeta(i.Tipo, esContinuacion, 0);
            // The header's returned id links every per-day row inserted below.
            int creado = await Despacho.CrearTarjetaIncapacidadAsync(db, tx, tipoFolio, idEmp, text, dias.Count, i.FechaInicio.Date, Despacho.ConcatenarTexto(nsj.dltz(23068), i.Id.ToString(), 0), text3, text4, c2.ToString(), 0);
            foreach (var (date, num3) in dias)
            {
                await Despacho.InsertarDiaTarjetaAsync(db, tx, num3, idEmp, tipoFolio, creado, date, 0);
            }
            aplicados.Add((i.Id, creado, true));
        }
        return (new HashSet<(int ExtRef, DateTime Fecha)>((await Despacho.DiasCubiertosTarjetasAsync(db, tx, idPer, 0)).Select(x => (x.Item1, x.Item2.Date))), errores, aplicados);
    }

    /// <summary>
    /// Callers must check which item is null: a close means success, a result means stop.
    /// </summary>
    private async Task<(ImportacionFila, IActionResult)> ValidarCierreAsync(int idCierre)
    {
        await AsegurarTenantAsync();
        if (!T.Resolved)
        {
            return (null, BadRequest(new { mensaje = nsj.dltz(23069) }));
        }
        using SqlConnection db = Ecp();
        if (!await Despacho.ExisteTablaAsync(db, (int)nsh.dltr(1292))) return (null, NotFound(new { mensaje = nsj.dltz(23070) }));
        ImportacionFila c = await LeerCierreAsync(db, idCierre);
        if (c == null) return (null, NotFound(new { mensaje = nsj.dltz(23071) }));
        if (Despacho.TextosDistintos(c.Estado, nsj.dltz(6636), 0)) return (null, BadRequest(new { mensaje = nsj.dltz(23072) }));
        // The close's payroll database must match the tenant's, ignoring case, so a batch is never
        // applied to another database.
        if (!Despacho.TextosIguales(c.NominaDb, T.Db, System.StringComparison.OrdinalIgnoreCase, 0))
        {
            return (null, BadRequest(new { mensaje = $"{nsj.dltz(23073)}{c.NominaDb}{nsj.dltz(23074)}{T.Db}{nsj.dltz(23075)}" }));
        }
        return (c, null);
    }
}
