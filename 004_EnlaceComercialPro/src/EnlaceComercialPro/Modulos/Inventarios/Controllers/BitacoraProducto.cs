/*
 * Diff builds change records from (field, old, new) tuples and keeps only the differing ones.
 * RegistrarAsync shapes those records into length-capped rows sharing one user, IP, product and
 * batch, then passes them to BitacoraHelper.InsertarBatchAsync.
 */
using System.Data;
using Dapper;
using EnlaceSuite.Shared.Parametros.Bitacora;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Inventarios.Controllers
{
    public static class BitacoraProducto
    {
        /// <summary>
        /// Uses invariant culture throughout, so text doesn't vary by server locale. Numeric and
        /// DateTime cases must stay above IFormattable, which would otherwise catch them first. For
        /// example, 1.50m gives "1.5", and 0.1+0.2 as double is rounded to 6 places and gives
        /// "0.3".
        /// </summary>
        public static string? Fmt(object? v) => v switch
        {
            null or DBNull => null,
            string s       => s,
            bool b         => b ? "true" : "false",
            decimal d      => d.ToString("0.########", System.Globalization.CultureInfo.InvariantCulture),
            double d       => Math.Round(d, 6).ToString("0.########", System.Globalization.CultureInfo.InvariantCulture),
            float f        => Math.Round(f, 6).ToString("0.########", System.Globalization.CultureInfo.InvariantCulture),
            DateTime dt    => dt.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture),
            IFormattable f => f.ToString(null, System.Globalization.CultureInfo.InvariantCulture),
            _              => Convert.ToString(v, System.Globalization.CultureInfo.InvariantCulture)
        };

        public static List<BitacoraProductoCambio> Diff(params (string Campo, object? Anterior, object? Nuevo)[] campos)
        {
            var lista = new List<BitacoraProductoCambio>();
            foreach (var (campo, ant, nuevo) in campos)
            {
                var cambio = new BitacoraProductoCambio(campo, ant, nuevo);
                // Compares ordinally, treating null and empty text as equal, so a field going from
                // null to "" is not recorded.
                if (!string.Equals(cambio.Anterior ?? "", cambio.Nuevo ?? "", StringComparison.Ordinal))
                    lista.Add(cambio);
            }
            return lista;
        }

        /// <summary>
        /// Cuts text to its first max characters, for example Cap("ABCDEFGHIJKLMNOP", 13) gives
        /// "ABCDEFGHIJKLM". Null stays null.
        /// </summary>
        static string? Cap(string? s, int max) => s == null ? null : (s.Length <= max ? s : s[..max]);

        public static async Task RegistrarAsync(
            string connectionString,
            Microsoft.AspNetCore.Http.HttpContext ctx,
            Microsoft.Extensions.Logging.ILogger logger,
            string accion,
            long? productId,
            string? productKey,
            IEnumerable<BitacoraProductoCambio>? cambios = null,
            long? lote = null)
        {
            try
            {
                var usuario = Cap(ctx?.User?.Identity?.Name ?? "Sistema", 100) ?? "Sistema";
                var ip      = BitacoraContext.GetIp(ctx);
                var lista   = (cambios ?? Enumerable.Empty<BitacoraProductoCambio>()).ToList();
                // Keeps an action with no changes from writing nothing: one placeholder row is
                // stored, and its empty Campo becomes null below.
                if (lista.Count == 0)
                    lista.Add(new BitacoraProductoCambio { Campo = "" });
                // Changes past the first fifty are dropped without notice.
                var entradas = lista.Take(50).Select(c => new
                {
                    usuario = usuario,
                    ip      = Cap(ip, 45),
                    pid     = productId,
                    pk      = Cap(productKey, 13),
                    accion  = Cap(accion, 30) ?? "Sistema",
                    campo   = string.IsNullOrEmpty(c.Campo) ? null : Cap(c.Campo, 13),
                    ant     = Cap(c.Anterior, 1000),
                    nue     = Cap(c.Nuevo, 1000),
                    lote    = lote
                }).ToList();
                await BitacoraHelper.InsertarBatchAsync(connectionString, entradas);
            }
            catch (Exception ex)
            {
                logger.LogWarning(ex, "Bitácora producto falló (accion={Accion}, prod={Prod})", accion, productId);
            }
        }
    }
}
