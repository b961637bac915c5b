/*
 * The IDSE service Intermediarios and AccesoModulos call, written from their calls. Its download, save and summary
 * steps stand in IdseTareas under other names and its e.firma reader is IcsoeService.LeerCredencialAsync, so those
 * members join them. The IDSE portal's pages (DISPMAG presentation, batch receipts) are not in the source: like the
 * downloads in IdseTareas, those members answer a failure with that message and send nothing.
 */
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Personal.Servicios;

public static partial class IdseEmisionService
{
    public static async Task<(bool Ok, string? Mensaje, string? Rfc, byte[] Certificado, byte[] Llave, string? Password)> LeerFielAsync(
        string connectionString, ILogger log) =>
        await IcsoeService.LeerCredencialAsync(connectionString, log);

    public static Task<(bool Exito, string Mensaje, List<EmisionIdseResultado> Emisiones)> DescargarAsync(
        string connectionString, ILogger log, CancellationToken ct) =>
        IdseTareas.DescargarEmisionesIdseAsync(connectionString, log, ct);

    public static Task GuardarAsync(string connectionString, string rutaDocumentos, string slugEmpresa,
        List<EmisionIdseResultado> emisiones, string usuario, string origen, ILogger log) =>
        IdseTareas.GuardarEmisionesIdseAsync(connectionString, rutaDocumentos, slugEmpresa, emisiones, usuario, origen, log);

    public static string ResumirResultados(List<EmisionIdseResultado> emisiones) => IdseTareas.ResumenDeEmisiones(emisiones);

    public static Task<(bool Exito, string Mensaje, List<LoteIdseResultado> Lotes, int, int)> DescargarLotesAsync(
        string connectionString, ILogger log, int dias, CancellationToken ct) =>
        IdseTareas.DescargarLotesIdseAsync(connectionString, log, dias, ct);

    public static Task<int> GuardarLotesAsync(string connectionString, string rutaDocumentos, string slugEmpresa,
        List<LoteIdseResultado> lotes, string usuario) =>
        IdseTareas.GuardarLotesIdseAsync(connectionString, rutaDocumentos, slugEmpresa, lotes, usuario);

    public static Task<(bool Ok, bool Enviado, string Mensaje, string Lote, string Acuse, string Detalle)> PresentarDispmagAsync(
        string archivo, ILogger log, string rfc, string usuario, CancellationToken ct, bool pruebas)
    {
        log.LogWarning("[IdseEmisionService] DISPMAG {Archivo} de {Rfc} no presentado: {Motivo}", archivo, rfc, IdseTareas.SinPortal);
        return Task.FromResult((false, false, IdseTareas.SinPortal, "", "", ""));
    }

    public static Task<(bool Ok, string Mensaje, string Acuse)> AcuseLoteAsync(string rfc, ILogger log, long lote, CancellationToken ct)
    {
        log.LogWarning("[IdseEmisionService] Acuse del lote {Lote} de {Rfc} no consultado: {Motivo}", lote, rfc, IdseTareas.SinPortal);
        return Task.FromResult((false, IdseTareas.SinPortal, ""));
    }
}
