/*
 * Static Dapper helpers for sick-leave and permit cards, their per-day rows in PeriodoDias, and
 * the pay periods those days fall in. BorrarSiNoPagadaAsync opens its own connection and
 * transaction. Every other helper runs on the caller's open connection and transaction, so the
 * caller decides what is committed together. A created card ends on INICIO plus DIAS minus one, so
 * a 3-day card starting on the 1st ends on the 3rd. Each day row links back to its card through
 * ID_INCIDENCIA.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Threading.Tasks;
using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Nomina.Datos
{
    /// <summary>
    /// Operaciones de tarjetas de incapacidad/permiso: alta de tarjetas y sus días, consultas de apoyo
    /// y borrado de tarjetas que aún no tienen días pagados.
    /// </summary>
    public static class TarjetasIncapacidadDatos
    {
        /// <summary>Borra la tarjeta y sus días, sólo si ningún día está pagado.</summary>
        public static async Task<bool> BorrarSiNoPagadaAsync(string connectionStringNomina, int idTarjeta)
        {
            // The connection and transaction belong to this method. If anything throws before
            // Commit, disposal ends the transaction without committing it, so no partial delete is
            // kept.
            using var db = new SqlConnection(connectionStringNomina);
            await db.OpenAsync();
            using var tx = db.BeginTransaction();

            // The paid-day count runs inside the same transaction as the deletes, so the check and
            // the removal form one unit.
            var pagados = await db.ExecuteScalarAsync<int>(
                @"SELECT COUNT(1) FROM PeriodoDias WHERE ID_INCIDENCIA = @t AND ESTADO = 1;", new { t = idTarjeta }, tx);
            // Any paid day blocks the whole delete. A card with 3 days, one of them with ESTADO 1,
            // counts 1, so it is rolled back and reports false with nothing removed.
            if (pagados > 0) { tx.Rollback(); return false; }

            // Day rows are deleted before the card so that no PeriodoDias row is left pointing at
            // a removed card. An ID with no rows still falls through to Commit and returns true.
            await db.ExecuteAsync(
                @"DELETE FROM PeriodoDias WHERE ID_INCIDENCIA = @t;
                  DELETE FROM TarjetasIncapacidad WHERE ID = @t;", new { t = idTarjeta }, tx);

            tx.Commit();
            return true;
        }

        /// <summary>ID → mnemonico de los tipos de tarjeta.</summary>
        public static Task<IEnumerable<(int ID, string Mnemonico)>> TiposPorMnemonicoAsync(IDbConnection db, IDbTransaction tx)
            => db.QueryAsync<(int, string)>(@"SELECT ID, MNEMONICO FROM TiposIncapacidad;", transaction: tx);

        /// <summary>ID de una tarjeta por empleado y folio, o null.</summary>
        public static Task<int?> PorFolioAsync(IDbConnection db, IDbTransaction tx, int idEmpleado, string folio)
            => db.QueryFirstOrDefaultAsync<int?>(
                @"SELECT ID FROM TarjetasIncapacidad WHERE ID_EMPLEADO = @e AND FOLIO = @folio;",
                new { e = idEmpleado, folio }, tx);

        /// <summary>ID y saldado del periodo del empleado que contiene el día.</summary>
        public static Task<(int ID, bool Saldado)> PeriodoDelDiaAsync(IDbConnection db, IDbTransaction tx, int idEmpleado, DateTime dia)
            => db.QueryFirstOrDefaultAsync<(int, bool)>(
                @"SELECT ID, SALDADO FROM Periodos WHERE ID_EMPLEADO = @e AND @d BETWEEN INICIOPERIODO AND FINALPERIODO;",
                new { e = idEmpleado, d = dia }, tx);

        /// <summary>Si el mismo empleado ya tiene una tarjeta del mismo tipo que comienza 1..5 días antes.</summary>
        public static async Task<bool> EsSubsecuenteAsync(IDbConnection db, IDbTransaction tx, int idEmpleado, int idTipo, DateTime inicio)
        {
            // DATEDIFF counts days from the existing card's start to the new start. For an
            // existing start on the 3rd, a new start on the 8th gives 5 and matches, and the 9th
            // gives 6 and does not. A same-day start (0) or an earlier new start (a negative
            // value) never matches.
            var n = await db.ExecuteScalarAsync<int>(
                @"SELECT COUNT(1) FROM TarjetasIncapacidad t
                   WHERE t.ID_EMPLEADO = @e AND t.ID_TIPO = @t
                     AND DATEDIFF(day, t.INICIO, @ini) BETWEEN 1 AND 5;",
                new { e = idEmpleado, t = idTipo, ini = inicio }, tx);
            // One matching card of the same type and employee is enough.
            return n > 0;
        }

        /// <summary>Inserta una tarjeta y devuelve su ID.</summary>
        public static Task<int> CrearAsync(IDbConnection db, IDbTransaction tx, int idTipo, int idEmpleado,
            string folio, int dias, DateTime inicio, string descripcion, string ramo, string riesgo, string control)
            => db.ExecuteScalarAsync<int>(
                @"INSERT INTO TarjetasIncapacidad
                    (ID_TIPO, ID_EMPLEADO, FOLIO, DIAS, INICIO, FIN, NDESCANSOS, OBSERVACIONES, RAMO, RIESGO, CONTROL)
                  VALUES
                    (@t, @e, @folio, @n, @ini, DATEADD(day, @n - 1, @ini), 0, @desc, @ramo, @riesgo, @control);
                  SELECT CAST(SCOPE_IDENTITY() AS int);",
                new { t = idTipo, e = idEmpleado, folio, n = dias, ini = inicio, desc = descripcion, ramo, riesgo, control }, tx);

        /// <summary>Inserta un día de la tarjeta en el periodo.</summary>
        public static Task<int> InsertarDiaAsync(IDbConnection db, IDbTransaction tx, int idPeriodo, int idEmpleado,
            int idTipo, int idTarjeta, DateTime dia)
            => db.ExecuteAsync(
                @"INSERT INTO PeriodoDias (ID_PERIODO, ID_EMPLEADO, ID_INCIDENCIA, ID_TIPO_INCIDENCIA, DIA)
                  VALUES (@per, @e, @tar, @t, @d);",
                new { per = idPeriodo, e = idEmpleado, t = idTipo, tar = idTarjeta, d = dia }, tx);

        /// <summary>Días ya cubiertos de un periodo.</summary>
        public static Task<IEnumerable<(int ID_INCIDENCIA, DateTime DIA)>> DiasCubiertosAsync(IDbConnection db, IDbTransaction tx, int idPeriodo)
            => db.QueryAsync<(int, DateTime)>(
                @"SELECT ID_INCIDENCIA, DIA FROM PeriodoDias WHERE ID_PERIODO = @p;",
                new { p = idPeriodo }, tx);
    }
}
