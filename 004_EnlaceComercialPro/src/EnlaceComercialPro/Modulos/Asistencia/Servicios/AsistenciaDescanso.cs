/*
 * Decides whether a worker labors or rests on a date, and loads the data that decision needs.
 * CargarAsync builds one RolDescanso per worker from the current pattern and anchor, earlier
 * patterns and per-day overrides, and Aplicar passes it to the shift. Labora checks an override
 * first, then earlier patterns, then the current one. Nothing loads unless DisponibleAsync finds
 * the required table and columns.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using Dapper;

namespace EnlaceComercialPro.Modulos.Asistencia.Servicios
{
    /// <summary>Rol de descanso de un trabajador: patrón “LT” anclado a una fecha,
    /// cambios puntuales por día y roles que rigieron antes del actual.</summary>
    public sealed class RolDescanso
    {
        public string Patron { get; set; }                  // 'T' labora, 'L' descanso; null = sin rol
        public DateTime? Inicio { get; set; }                // día del ciclo = Inicio; ancla vigente
        public Dictionary<DateTime, bool> Cambios { get; } = new(); // fecha → labora (predomina)
        // Roles vigentes antes del actual: fecha de referencia, patrón y día ancla que tenían.
        public List<(DateTime Desde, string Patron, DateTime? Inicio)> Anteriores { get; }
            = new();

        /// <returns>true = labora, false = descanso, null = sin rol</returns>
        public bool? Labora(DateTime fecha)
        {
            // Time of day is dropped so the lookup matches the date-only keys in Cambios.
            DateTime f = fecha.Date;
            if (Cambios.TryGetValue(f, out bool c)) return c;
            // Entries are checked in the order added; the first whose Desde is after the
            // date decides.
            foreach (var a in Anteriores)
                if (f < a.Desde) return Igual(a.Patron, a.Inicio, f);
            return Igual(Patron, Inicio, f);
        }

        private static bool? Igual(string patron, DateTime? inicio, DateTime f)
        {
            // An invalid or missing pattern, or no anchor, gives null, meaning no role that day.
            if (!AsistenciaDescanso.PatronValido(patron) || inicio == null) return null;
            int n = patron.Length;
            // Double modulo keeps the index non-negative before the anchor: "TTL" anchored on the
            // 10th, the 9th gives -1 % 3 = -1, then (-1 + 3) % 3 = 2, so 'L', a rest day.
            int dif = ((int)Math.Round((f - inicio.Value.Date).TotalDays) % n + n) % n;
            return patron[dif] == 'T';
        }
    }

    public static class AsistenciaDescanso
    {
        /// <summary>
        /// Only 'T' and 'L', 2 to 366 long, with at least one of each, so no pattern means all work
        /// or all rest.
        /// </summary>
        public static bool PatronValido(string p) =>
            p != null && p.Length is >= 2 and <= 366
            && p.All(c => c == 'T' || c == 'L') && p.Contains('T') && p.Contains('L');

        public static async Task<bool> DisponibleAsync(IDbConnection db) =>
            await db.ExecuteScalarAsync<int?>(
                "SELECT CASE WHEN OBJECT_ID(N'dbo.ROL_TURNO') IS NOT NULL " +
                "AND COL_LENGTH('dbo.EXPEDIENTES','ROL_PATRON') IS NOT NULL " +
                "AND COL_LENGTH('dbo.EXPEDIENTES','ROL_INICIO') IS NOT NULL " +
                "THEN 1 ELSE 0 END") == 1;

        /// <summary>Roles por trabajador: el patrón de su expediente, los roles que
        /// rigieron antes del actual y los cambios puntuales del periodo.</summary>
        public static async Task<Dictionary<int, RolDescanso>> CargarAsync(
            IDbConnection db, IEnumerable<int> expedientes, DateTime desde, DateTime hasta)
        {
            var res = new Dictionary<int, RolDescanso>();
            // Non-positive and repeated ids are dropped; an empty list skips every query.
            var ids = expedientes.Where(x => x > 0).Distinct().ToList();
            if (ids.Count == 0 || !await DisponibleAsync(db)) return res;
            // Dapper expands the IN list into one parameter per id, so batches of 2000 stay under
            // SQL Server's 2100-parameter limit.
            foreach (var lote in ids.Chunk(2000))
            {
                var filas = await db.QueryAsync<(int E, string P, DateTime? I)>(
                    "SELECT ID_EXPEDIENTE E, ROL_PATRON P, ROL_INICIO I FROM dbo.EXPEDIENTES " +
                    "WHERE ID_EXPEDIENTE IN @lote AND ROL_PATRON IS NOT NULL", new { lote });
                foreach (var f in filas) res[f.E] = new RolDescanso { Patron = f.P, Inicio = f.I };
                // Roles que rigieron antes del actual: la captura de un mes ya cerrado se
                // calcula con el rol que entonces estaba vigente, aunque ya se haya cambiado.
                var anteriores = await db.ExecuteScalarAsync<int?>(
                    "SELECT CASE WHEN OBJECT_ID(N'dbo.ROL_TURNO_HISTORIA') IS NOT NULL " +
                    "THEN 1 ELSE 0 END") == 1;
                if (anteriores)
                {
                    var hist = await db.QueryAsync<(int E, string P, DateTime? I, DateTime D)>(
                        "SELECT ID_EXPEDIENTE E, ROL_ANTES P, ROL_INICIO_ANTES I, DESDE D " +
                        "FROM dbo.ROL_TURNO_HISTORIA WHERE ID_EXPEDIENTE IN @lote " +
                        "AND DESDE >= @desde ORDER BY DESDE", new { lote, desde = desde.Date });
                    foreach (var h in hist)
                    {
                        if (!res.TryGetValue(h.E, out var r))
                        {
                            // A worker with history but no current pattern row is looked up
                            // singly; if none exists, Patron and Inicio stay null.
                            var actual = await db.QueryFirstOrDefaultAsync<(string P, DateTime? I)>(
                                "SELECT ROL_PATRON P, ROL_INICIO I FROM dbo.EXPEDIENTES " +
                                "WHERE ID_EXPEDIENTE = @id", new { id = h.E });
                            res[h.E] = r = new RolDescanso { Patron = actual.P, Inicio = actual.I };
                        }
                        r.Anteriores.Add((h.D.Date, h.P, h.I));
                    }
                }
                // Only overrides inside the range are read; a repeated date keeps the last row
                // returned.
                var tur = await db.QueryAsync<(int E, DateTime F, bool L)>(
                    "SELECT ID_EXPEDIENTE E, FECHA F, LABORA L FROM dbo.ROL_TURNO " +
                    "WHERE ID_EXPEDIENTE IN @lote AND FECHA BETWEEN @desde AND @hasta",
                    new { lote, desde = desde.Date, hasta = hasta.Date });
                foreach (var t in tur)
                {
                    // Overrides create a role even without a pattern, so those days resolve while
                    // others return null.
                    if (!res.TryGetValue(t.E, out var r)) res[t.E] = r = new RolDescanso();
                    r.Cambios[t.F.Date] = t.L;
                }
            }
            return res;
        }

        /// <summary>Aplica el rol de descanso del trabajador al turno, si tiene uno.</summary>
        public static AsistenciaCalculo.Turno Aplicar(AsistenciaCalculo.Turno t,
            Dictionary<int, RolDescanso> roles, int expedienteId)
        {
            // A null shift, or a worker with no loaded role, passes through unchanged.
            if (t != null && roles.TryGetValue(expedienteId, out var r)) return t.ConRol(r);
            return t;
        }

        public static async Task<AsistenciaCalculo.Turno> AplicarAsync(IDbConnection db,
            AsistenciaCalculo.Turno t, int expedienteId, DateTime desde, DateTime hasta)
        {
            // Loads roles for this one worker only; for many workers, CargarAsync once plus
            // Aplicar avoids repeated queries.
            if (t == null || expedienteId <= 0) return t;
            return Aplicar(t, await CargarAsync(db, new[] { expedienteId }, desde, hasta), expedienteId);
        }
    }
}
