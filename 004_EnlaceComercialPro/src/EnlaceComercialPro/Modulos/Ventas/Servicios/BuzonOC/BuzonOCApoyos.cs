/*
 * Helpers the PO inbox service's main piece calls by name and that stood nowhere, written from its
 * calls: the system message and state recalculation of an entry (BuzonSql), the AI extractor's
 * version and error text (OcIaExtractor).
 */
using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Ventas.Servicios.BuzonOC
{
    internal static class BuzonSql
    {
        /// <summary>Burbuja del sistema en la bitácora del expediente.</summary>
        public static async Task InsertarMensajeSistemaAsync(string cs, int idEntrante, string origen, string mensaje, string estado)
        {
            await using var c = new SqlConnection(cs);
            await Datos.BuzonOCRevisionDatos.InsertarBitacoraAsync(c, idEntrante, "Sistema", origen + ":" + estado, mensaje);
        }

        /// <summary>Recalcula el estado propuesto de la entrada (abierta o cerrada) y lo escribe.</summary>
        public static async Task RecalcularEstadoAsync(SqlConnection c, int idEntrante)
        {
            var extras = await Datos.BuzonOCLigarDatos.ExtrasListoAsync(c);
            foreach (var (_, abierto, motivo) in await Datos.BuzonOCSeguimientoDatos.RecalcularEstadosAsync(c, extras, idEntrante))
                await c.ExecuteAsync(
                    "UPDATE dbo.BuzonEntrante SET FechaUltimaActividad = GETDATE(), Estado = CASE WHEN @a = 'S' THEN Estado ELSE @m END WHERE BuzonEntranteID = @id",
                    new { a = abierto, m = motivo, id = idEntrante });
        }
    }

    internal static class OcIaExtractor
    {
        public const string Version = "oc-ia-1";

        /// <summary>Texto del error cuando la lectura no dio una OC (sin número ni líneas); null si la dio.</summary>
        public static string? ErrorSiSeñalOc(OcExtraida? oc) =>
            oc == null ? "La IA no devolvió datos de la OC."
            : string.IsNullOrWhiteSpace(oc.NumeroOC) && oc.Lineas.Count == 0 ? "La IA no encontró número ni líneas de OC."
            : null;
    }
}
