/*
 * The IMSS compliance opinion as the IMSS mailbox query returns it: the PDF and its header fields.
 * Written from its callers (ImssBuzonService, which fills it, and ExpedienteFiscalServicio, which
 * files it).
 */
namespace SynoBex.Modulos.Personal.Servicios;

public sealed class OpinionImssResultado
{
    public byte[] Pdf { get; init; } = Array.Empty<byte>();
    public string Rfc { get; init; } = "";
    public string Sentido { get; init; } = "";
    public int? Trabajadores { get; init; }
    public DateTime? Vigencia { get; init; }
    public string NombreDocumento { get; init; } = "";
}
