/*
 * Statements the SUA pieces of the IMSS movements controller (MovimientosImssController.PaqueteSua.cs, MovimientosImssController.Pendientes.cs)
 * call, written from those callers: a JSON query read whole (SQL Server splits FOR JSON output into
 * rows), the file row a cross-check detail is downloaded from (ArchivoImss), and the movements of the
 * same worker as a given movement (its history).
 */
using System.Data;
using Dapper;

namespace EnlaceComercialPro.Modulos.Personal.Datos
{
    public static partial class MovimientosImssDatos
    {
        public static async Task<string?> EjecutarJsonAsync(IDbConnection db, string sql)
        {
            var partes = (await db.QueryAsync<string>(sql)).ToList();
            return partes.Count == 0 ? null : string.Concat(partes);
        }

        public static Task<(string Ruta, string Nombre)> ArchivoDetalleCruceAsync(IDbConnection db, int id) => ArchivoAsync(db, id);

        public static Task<IEnumerable<T>> HistorialAsync<T>(IDbConnection db, int id) =>
            db.QueryAsync<T>(@"SELECT " + Proyeccion + @" FROM MovimientosImss
               WHERE Nss = (SELECT Nss FROM MovimientosImss WHERE Id = @id)
               ORDER BY FechaMovimiento DESC, Id DESC", new { id });
    }
}
