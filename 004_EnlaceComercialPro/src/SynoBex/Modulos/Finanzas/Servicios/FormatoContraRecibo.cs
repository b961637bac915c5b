/*
 * Bundles a finished counter-receipt as PDF bytes together with its HTML markup.
 */
namespace SynoBex.Modulos.Finanzas.Servicios;

public sealed record FormatoContraRecibo(byte[] Pdf, string Html);
