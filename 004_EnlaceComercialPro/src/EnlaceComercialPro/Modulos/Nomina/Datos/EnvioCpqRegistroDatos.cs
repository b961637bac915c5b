/*
 * Keeps a log, in the CPQ payroll database, of which Enlace rows were sent per period and
 * employee, so that a later send can undo only those rows. PrefijoAsync is called first: it
 * returns the database name that the other methods use as p, or null when the log table is missing
 * there. With p, ConRegistroAsync and FilasAsync read the logged rows, QuitarAsync deletes the
 * matching variables one row at a time, and ReemplazarAsync rewrites the log with the current
 * send. Every method takes the same connection and optional transaction, so the steps can run
 * together in one transaction.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Nomina.Datos
{
    /// <summary>
    /// Registro de los conceptos de nómina enviados a CPQ.
    ///
    /// La nómina se envía a CPQ eliminando lo anterior y duplicando lo que hay en
    /// Enlace. Este registro recuerda qué registros de Enlace ya se enviaron, para
    /// poder quitarlos de CPQ sin tocar los que ahí se capturan a mano.
    ///
    /// Vive en la base de CPQ, en el Prefijo de nómina del periodo. La tabla solo
    /// existe en algunos Prefijos; si no existe, el Prefijo no se usa.
    ///
    /// Identifica un registro por (IdEmpleado, Tabla, IdFila) y guarda su IdClave,
    /// su fecha y su importe.
    /// </summary>
    public static partial class EnvioCpqRegistroDatos
    {
        /// <summary>
        /// El Prefijo de nómina de CPQ para el periodo, solo si en ese
        /// Prefijo existe la tabla de registro. null si no.
        /// </summary>
        public static async Task<string?> PrefijoAsync(
            SqlConnection cpq, System.Data.IDbTransaction? tx, string conexionEnlace)
        {
            SqlConnectionStringBuilder bConfig, bCpq;
            // Both connection strings are parsed here. A malformed one throws, and the method then
            // returns null instead of failing.
            try
            {
                bConfig = new SqlConnectionStringBuilder(conexionEnlace);
                bCpq = new SqlConnectionStringBuilder(cpq.ConnectionString);
            }
            catch
            {
                return null;
            }
            // The database named in the Enlace connection string is the candidate prefix.
            string b = bConfig.InitialCatalog;

            // The candidate is used only when its name starts with CPAQ_ and it is on the same
            // server as the CPQ connection, compared after Normalizar, because the three-part
            // names below only reach databases on that server.
            if (string.IsNullOrWhiteSpace(b)
                || !b.StartsWith("CPAQ_", StringComparison.Ordinal)
                    || !StringComparer.OrdinalIgnoreCase.Equals(
                    Normalizar(bConfig.DataSource), Normalizar(bCpq.DataSource)))
                return null;

            // la tabla de registro puede no existir en ese Prefijo;
            // entonces el Prefijo no se usa.
            string pfx = bConfig.InitialCatalog;
            // OBJECT_ID with type U gives NULL when the table is absent in that database, so the
            // scalar is 0 or 1.
            int existe = await cpq.ExecuteScalarAsync<int>(
                $"SELECT CASE WHEN OBJECT_ID(N'{pfx}.dbo.EnvioCpqRegistro', N'U') IS NULL THEN 0 ELSE 1 END", null, tx);
            return existe == 1 ? pfx : null;
        }

        /// <summary>
        /// Servidor normalizado para comparar: sin prefijo de protocolo y con los
        /// alias del equipo local escritos como «.».
        /// </summary>
        private static string Normalizar(string? ds)
        {
            // Example: "tcp:LocalHost\Inst" becomes "tcp:localhost\inst", then "localhost\inst",
            // then ".\inst", and "(local)" becomes ".".
            string s = (ds ?? "").Trim().ToLowerInvariant();
            if (s.StartsWith("tcp:"))
                s = s.Substring(4);
            foreach (string local in new[] { "(local)", "localhost", "127.0.0.1", "." })
            {
                if (s == local || s.StartsWith(local + "\\"))
                {
                    s = "." + s.Substring(local.Length);
                    // The loop stops at the first alias that matches, so the rewritten "." is not
                    // matched again.
                    break;
                }
            }
            // Spaces are removed last, so "my server" and "myserver" compare as equal.
            return s.Replace(" ", "");
        }

        /// <summary>
        /// Conjunto de IdEmpleado que ya tienen algún registro del periodo dado en CPQ.
        /// Acotado a esos empleados para no barrer todo el registro.
        /// </summary>
        public static async Task<HashSet<int>> ConRegistroAsync(
            SqlConnection cpq, System.Data.IDbTransaction? tx, string p, int idPeriodo,
            List<int> ids)
        {
            // Dapper expands @ids into one parameter per list element, and DISTINCT returns each
            // employee once.
            var filas = await cpq.QueryAsync<int>($@"
                SELECT DISTINCT IdEmpleado
                FROM {p}.dbo.EnvioCpqRegistro
                WHERE IdPeriodo = @per AND IdEmpleado IN @ids
            ", new { per = idPeriodo, ids }, tx);
            return filas.ToHashSet();
        }

        /// <summary>
        /// Filas registradas en CPQ para los empleados dados, en el periodo indicado.
        /// </summary>
        public static async Task<List<Fila>> FilasAsync(
            SqlConnection cpq, System.Data.IDbTransaction? tx, string p, int idPeriodo,
            List<int> ids)
        {
            // An empty list returns an empty result without running a query.
            if (ids.Count == 0) return new List<Fila>();
            var rows = await cpq.QueryAsync<(int IdEmpleado, string Tabla, int IdFila, int IdClave, DateTime? Fecha, decimal Importe)>($@"
                SELECT IdEmpleado, Tabla, IdFila, IdClave, Fecha, Importe
                FROM {p}.dbo.EnvioCpqRegistro
                WHERE IdPeriodo = @per AND IdEmpleado IN @ids
            ", new { per = idPeriodo, ids }, tx);
            // Only the first character of the stored Tabla string is kept, so "V" becomes 'V', the
            // value that QuitarAsync checks.
            return rows.Select(x => new Fila(x.IdEmpleado, x.Tabla[0], x.IdFila, x.IdClave, x.Fecha, x.Importe)).ToList();
        }

        /// <summary>
        /// Quita en CPQ las variables que corresponden a un registro de Enlace de
        /// la tabla 'V': periodo, empleado, concepto (IdClave) e importe.
        /// </summary>
        public static async Task QuitarAsync(
            SqlConnection cpq, System.Data.IDbTransaction? tx, string p, int idPeriodo, Fila f)
        {
            // Only rows of table 'V' remove anything; for any other Tabla, CPQ is left unchanged.
            if (f.Tabla == 'V')
            {
                var a = new
                {
                    per = idPeriodo,
                    e = f.IdEmpleado,
                    c = f.IdClave,
                    imp = (double)f.Importe
                };
                // Both tables of the prefix database p are cleared with the same keys, with IdSesion
                // fixed at 1.
                await cpq.ExecuteAsync($@"
                    DELETE FROM {p}.dbo.EmpleadosVariables
                    WHERE IdSesion = 1 AND idEmpleado = @e AND IdPeriodo = @per AND IdClave = @c AND Variable = @imp
                ", a, tx);
                await cpq.ExecuteAsync($@"
                    DELETE FROM {p}.dbo.VariablesPeriodo
                    WHERE IdSesion = 1 AND IdEmpleado = @e AND IdPeriodo = @per AND IdClave = @c AND [Xm0] = @imp
                ", a, tx);
            }
        }

        /// <summary>
        /// Reemplaza el registro de estos empleados en el periodo: borra lo que
        /// había, registra las filas del envío actual y limpia el rechazo de cada
        /// empleado.
        /// </summary>
        public static async Task ReemplazarAsync(
            SqlConnection cpq, System.Data.IDbTransaction? tx, string p, int idPeriodo,
            List<int> ids, List<Fila> nuevas, string usuario)
        {
            // The old rows are deleted first so that the insert below does not duplicate entries
            // from the previous send.
            await cpq.ExecuteAsync($@"
                DELETE FROM {p}.dbo.EnvioCpqRegistro
                WHERE IdPeriodo = @per AND IdEmpleado IN @ids
            ", new { per = idPeriodo, ids }, tx);

            // With no new rows, the log for these employees is simply left empty.
            if (nuevas.Count > 0)
            {
                // Dapper runs this insert once per element of the sequence, and FechaRegistro
                // takes the server's current time.
                await cpq.ExecuteAsync($@"
                    INSERT INTO {p}.dbo.EnvioCpqRegistro
                        (FechaRegistro, IdPeriodo, IdEmpleado, Tabla, IdFila, IdClave, Fecha, Importe, ModificadoPor)
                    VALUES
                        (GETDATE(), @per, @e, @t, @f, @c, @d, @i, @u)
                ", nuevas.Select(x => new
                {
                    per = idPeriodo,
                    e = x.IdEmpleado,
                    t = x.Tabla.ToString(),
                    f = x.IdFila,
                    c = x.IdClave,
                    d = x.Fecha,
                    i = x.Importe,
                    u = usuario
                }), tx);
            }

            // Distinct clears each employee's rejection fields only once; employees without a row
            // in EnvioCpqTrabajador are not affected.
            await cpq.ExecuteAsync($@"
                UPDATE {p}.dbo.EnvioCpqTrabajador
                SET OrigenRechazo = NULL, FechaRechazo = NULL, MensajeRechazo = NULL,
                    FechaActualizacion = GETDATE()
                WHERE IdPeriodo = @per AND IdEmpleado = @e
            ", ids.Distinct().Select(e => new { per = idPeriodo, e }), tx);
        }

        /// <summary>Una fila del registro, ya tipada.</summary>
        public sealed record Fila(int IdEmpleado, char Tabla, int IdFila, int IdClave, DateTime? Fecha, decimal Importe);
    }
}
