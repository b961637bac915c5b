/*
 * Serves the sales purchase-order mailbox over SQL Server connections built from
 * _adm.GetConexionIBC(). ObtenerAsync cleans the search text and passes both the raw and the
 * pattern form to ConEsquemaAsync. EliminarAsync checks the mailbox table, prepares deletion,
 * marks the email and writes a log entry only after the mark succeeds. ObtenerCfdiAsync tries the
 * email's base CFDI values first, then its extra fields, and finally credit defaults.
 */
using Microsoft.Data.SqlClient;
using MailKit;
using MimeKit;
using UglyToad.PdfPig;
using UglyToad.PdfPig.Content;
using EnlaceComercialPro.Modulos.Ventas.Modelos;

namespace EnlaceComercialPro.Modulos.Ventas.Servicios.BuzonOC
{
    /// <summary>Servicio del Buzón de OC.</summary>
    public partial class BuzonOCService : IBuzonOCService
    {
        /// <summary>Obtiene los correos del buzón que coinciden con la búsqueda.</summary>
        public async Task<IEnumerable<BuzonProducto>> ObtenerAsync(string? q)
        {
            // A null or blank search becomes empty, and longer input is cut to its first 120
            // characters.
            q = (q ?? "").Trim(); if (q.Length > 120) { q = q.Substring(0, 120); }
            // Doubles single quotes and strips % and _ so the user's text matches literally, then
            // wraps it in % for a contains match; for example, "a_b%" becomes "%ab%".
            string buscaInt = "%" + q.Replace("'", "''").Replace("%", "").Replace("_", "") + "%";
            await using var cx = new SqlConnection(_adm.GetConexionIBC());
            return await ConEsquemaAsync(cx, q, buscaInt);
        }

        /// <summary>Elimina un correo del buzón (marca como eliminado) y guarda el motivo.</summary>
        public async Task<(bool Ok, string? Mensaje)> EliminarAsync(int idEntrante, string? motivo, string? usuario)
        {
            await using var cx = new SqlConnection(_adm.GetConexionIBC());
            await cx.OpenAsync();
            // Returns a message before any change is made when the mailbox table check fails.
            if (!await TablaExisteAsync(cx, null)) { return (false, "El buzón del correo aún no está listo."); }
            await AsegurarEliminacionAsync(cx, idEntrante);
            string m = Cortar(motivo, 512), usu = Cortar(usuario, 120);
            // Zero affected rows means no matching email, so no log entry is written.
            if (await EliminarAsync(cx, idEntrante, m, usu) == 0) { return (false, "No se encontró el correo en el buzón."); }
            await RegistrarBitacoraAsync(cx, idEntrante, "Eliminado", motivo, usuario, null);
            return (true, null);
        }

        /// <summary>Obtiene el CFDI (método de pago, forma de pago y uso del CFDI) del correo que llegó.</summary>
        private static async Task<BuzonCfdi> ObtenerCfdiAsync(SqlConnection cx, int idEntrante)
        {
            var (metodo, forma, uso, origen) = await ObtenerCfdiBaseAsync(cx, idEntrante);
            // A null result from ValidarCfdi means the base values pass, and they are returned
            // trimmed, with method and use in upper case.
            if (ValidarCfdi(metodo, forma, uso) == null)
            {
                return new BuzonCfdi { Metodo = metodo.Trim().ToUpperInvariant(), Forma = forma.Trim(), Uso = uso.Trim().ToUpperInvariant(), Origen = $"Datos del correo ({origen})" };
            }
            var (metodoN, formaN, usoN) = await ObtenerCfdiExtrasAsync(cx, idEntrante);
            var c2 = new BuzonCfdi { Origen = "Datos del correo" };
            if (!string.IsNullOrWhiteSpace(metodoN)) { c2.Metodo = metodoN.Trim().ToUpperInvariant(); }
            if (!string.IsNullOrWhiteSpace(formaN)) { c2.Forma = formaN.Trim(); }
            if (!string.IsNullOrWhiteSpace(usoN)) { c2.Uso = usoN.Trim().ToUpperInvariant(); }
            if (string.IsNullOrWhiteSpace(metodoN) && string.IsNullOrWhiteSpace(formaN) && string.IsNullOrWhiteSpace(usoN)) { c2.Origen = "Datos del correo"; }
            // If the values from the extras still fail, method and form fall back to PPD and 99.
            // Uso is kept only when it matches UsoRe and otherwise becomes G03, and Origen gets
            // "(por defecto)" appended.
            if (ValidarCfdi(c2.Metodo, c2.Forma, c2.Uso) != null)
            {
                c2.Metodo = "PPD"; c2.Forma = "99"; // por defecto: a crédito
                if (!UsoRe.IsMatch(c2.Uso)) { c2.Uso = "G03"; }
                c2.Origen = $"{c2.Origen} (por defecto)";
            }
            return c2;
        }

        private static async Task<long?> ObtenerIdPedidoAsync(SqlConnection cx, int idEntrante, SqlTransaction tx)
        {
            return await ConsultarIdPedidoAsync(cx, idEntrante, tx);
        }
    }
}
