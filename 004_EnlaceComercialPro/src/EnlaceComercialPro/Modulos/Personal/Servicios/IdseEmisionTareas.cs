/*
 * Runs one IDSE emissions cycle: it downloads the emissions, saves them to the tray, builds a
 * summary, and then records the run time and that summary in config and in the audit log. A
 * download that fails still gets logged, with "Error: " followed by its message. The original
 * download tuple is always returned, whatever happens during the bookkeeping.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Personal.Servicios;

/// <summary>
/// Una emisión = una corrida de descarga de emisiones IDSE + persistir en la bandeja
/// + anotar la última ejecución y su resumen.
/// </summary>
public static class IdseEmisionTareas
{
    public static async Task<(bool ExitoTotal, string Mensaje, List<EmisionIdseResultado> Emisiones)> DescargarYGuardarAsync(
        string connectionString, string rutaDocumentos, string slugEmpresa,
        string usuario, string origen, ILogger log, CancellationToken ct)
    {
        var (exito, msg, emisiones) = await IdseTareas.DescargarEmisionesIdseAsync(connectionString, log, ct);
        // Saving happens only when at least one emission has an Xls. If none has one, nothing is
        // written to the tray.
        if (emisiones.Count > 0 && emisiones.Exists(e => e.Xls != null))
        {
            await IdseTareas.GuardarEmisionesIdseAsync(connectionString, rutaDocumentos,
                slugEmpresa, emisiones, usuario, origen, log);
        }

        var resumen = exito
            ? IdseTareas.ResumenDeEmisiones(emisiones)
            : "Error: " + msg;

        // Bookkeeping here is best effort. Any exception from the config writes or the audit entry
        // becomes a warning and never changes the returned result.
        try
        {
            using var connLog = new SqlConnection(connectionString);
            await IdseTareas.GuardarConfigAsync(connLog, "IDSE_EMISIONES_ULTIMA_EJECUCION",
                DateTime.Now.ToString(StringCompressor.Decompress(new byte[] { 31, 139, 8, 0, 0, 0, 0, 0, 2, 255, 155, 202, 203, 5, 51, 139, 139, 50, 115, 210, 147, 138, 202, 0, 149, 103, 248, 54, 0, 0, 0 })));
            await IdseTareas.GuardarConfigAsync(connLog, "IDSE_EMISIONES_ULTIMO_RESUMEN",
                resumen.Length > 4000 ? resumen[..4000] : resumen);
            await Bitacora.RegistrarAsync(connLog, usuario, "IDSE_EMISIONES_EJECUCION",
                "Origen: " + origen + ". " + resumen, null, null);
        }
        catch (Exception exLog)
        {
            log.LogWarning(exLog, "[IdseEmisionTareas] No se pudo registrar la ejecución de emisiones IDSE");
        }

        return (exito, msg, emisiones);
    }
}
