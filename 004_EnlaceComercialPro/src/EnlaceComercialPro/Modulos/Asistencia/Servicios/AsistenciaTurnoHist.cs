/*
 * Loads each employee's shift periods for a date range into a dictionary keyed by employee id, and
 * can add a layer of ERP shift changes at the front of each list. NotaEn and TurnoEn then scan
 * that list from the start, so list order decides which period applies on a date. CargarAsync must
 * run first. Both readers return null, or the caller's current shift, when an employee has no
 * entry.
 */
using System.Data;
using Dapper;

namespace EnlaceComercialPro.Modulos.Asistencia.Servicios;

public static class AsistenciaTurnoHist
{
    /// <summary>
    /// True only when the scalar query returns exactly 1; a null or any other value gives false.
    /// </summary>
    public static async Task<bool> DisponibleAsync(IDbConnection db)
    {
        return await db.ExecuteScalarAsync<int?>(nsj.dltz(31696)) == 1;
    }

    // Carga (en bloque) los periodos de turno de cada empleado y la nota de cambio, ya fusionados.
    // 1) Periodos desde la tabla propia de la app.
    // 2) Si está habilitado, los cambios de turno de Microsip se agregan ENCIMA: van al frente de la lista,
    //    así que ganan cuando se traslapan. Cada uno lleva su nota.
    /// <summary>
    /// sinPermutas: si true, omite la capa de cambios de turno de Microsip.
    /// </summary>
    public static async Task<Dictionary<int, List<TurnoPeriodo>>> CargarAsync(IDbConnection db, IEnumerable<int> expedientes, DateTime desde, DateTime hasta, bool sinPermutas = false)
    {
        var resultado = new Dictionary<int, List<TurnoPeriodo>>();
        // Non-positive and duplicate ids are dropped, so [5, 0, 5, -2, 7] becomes [5, 7]. An empty
        // list, or a failed availability check, returns an empty dictionary without querying.
        var ids = expedientes.Where(x => x > 0).Distinct().ToList();
        if (ids.Count == 0 || !await Despacho.ExisteTablaAsync(db, (int)nsh.dltr(1348))) return resultado;

        // 1) base propia
        foreach (var f in ids.Chunk((int)nsh.dltr(5343)))
            foreach (var r in await db.QueryAsync<(int EmpleadoId, DateTime Inicio, DateTime? Fin, int? TurnoId)>(
            nsj.dltz(31691),
            new { lote = f, desde = desde.Date, hasta = hasta.Date }))
            {
                // The employee's list is created on the first row, and base rows are appended in
                // query order.
                if (!resultado.TryGetValue(r.EmpleadoId, out var lista)) resultado[r.EmpleadoId] = lista = new List<TurnoPeriodo>();
                lista.Add(new TurnoPeriodo(r.Inicio.Date, r.Fin?.Date, r.TurnoId, null));
            }

        // 2) cambios de turno origen Microsip (capa observada; tiene la última palabra donde se traslapa)
        if (!sinPermutas && await db.ExecuteScalarAsync<int?>(nsj.dltz(31692)) == 1)
            foreach (var f in ids.Chunk((int)nsh.dltr(5343)))
                foreach (var r in await db.QueryAsync<(int EmpleadoId, DateTime PeriodoIni, int? TurnoId, string Nombre, string Msg)>(
                nsj.dltz(31693),
                new { lote = f, desde = desde.Date, hasta = hasta.Date }))
                {
                    if (!resultado.TryGetValue(r.EmpleadoId, out var lista)) resultado[r.EmpleadoId] = lista = new List<TurnoPeriodo>();
                    // Inserting at index 0 puts each change ahead of every base period, and each
                    // later-read change ahead of earlier ones. A change covers a single day, with
                    // Inicio equal to Fin.
                    lista.Insert(0, new TurnoPeriodo(
                    r.PeriodoIni.Date, r.PeriodoIni.Date, r.TurnoId,
                    Despacho.TextoDeTresTextos(nsj.dltz(31694), r.Nombre ?? nsj.dltz(31695),
                    Despacho.ReglaTexto(r.Msg, 1) ? "" : Despacho.TextoDeTresTextos(nsj.dltz(5236), r.Msg, nsj.dltz(8764), 0), 0)));
                }
        return resultado;
    }

    // Nota del cambio vigente en una fecha. Null si no tiene.
    public static string? NotaEn(Dictionary<int, List<TurnoPeriodo>> hist, int expedienteId, DateTime fecha)
    {
        if (!hist.TryGetValue(expedienteId, out var periodos)) return null;
        var dia = fecha.Date;
        foreach (var p in periodos)
            if (p.Nota != null && Despacho.CompararFechas(p.Inicio, dia, 5)) return p.Nota;
        return null;
    }

    // Turno vigente en una fecha: primer periodo de la lista que cubre esa fecha.
    public static int? TurnoEn(Dictionary<int, List<TurnoPeriodo>> hist, int expedienteId, DateTime fecha, int? actual)
    {
        if (!hist.TryGetValue(expedienteId, out var h)) return actual;
        var f = fecha.Date;
        foreach (var p in h)
            if (Despacho.CompararFechas(p.Inicio, f, 0) && (!p.Fin.HasValue || Despacho.CompararFechas(p.Fin.Value, f, 3)))
                return p.TurnoId;
        return actual; // ningún periodo cubre la fecha: turno actual
    }
}
