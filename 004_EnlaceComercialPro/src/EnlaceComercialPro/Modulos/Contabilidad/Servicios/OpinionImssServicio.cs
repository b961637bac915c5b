/*
 * The IMSS compliance opinion of the company whose e.firma the connection's database keeps. Written
 * from its caller (ExpedienteFiscalServicio). The query itself is ImssBuzonService's (it signs in to
 * the IMSS mailbox with the e.firma and answers the PDF with its header fields).
 */
using SynoBex.Modulos.Personal.Servicios;

namespace EnlaceComercialPro.Modulos.Contabilidad.Servicios;

public static class OpinionImssServicio
{
    public static Task<(bool ok, string? error, OpinionImssResultado? res)> ObtenerOpinionImssAsync(
        string connectionString, ILogger logger, CancellationToken ct)
        => ImssBuzonService.ObtenerOpinionAsync(connectionString, logger, ct);
}
