/*
 * Plain data shapes for electronic contract signatures: one signature record, plus the results of
 * signing and of verifying one. Each result pairs a success flag and a message with the signature
 * it refers to.
 */
using System;

namespace EnlaceComercialPro.Modulos.Crm.Modelos;

public class ContratoFirmaDto
{
    public int IdFirma { get; set; }
    public int IdContrato { get; set; }
    /// <summary>
    /// Defaults to an empty string, so a new instance never holds null here.
    /// </summary>
    public string Parte { get; set; } = "";
    public string? RfcFirmante { get; set; }
    public string? NombreFirmante { get; set; }
    public string? NumeroSerieCert { get; set; }
    public string? HashDocumento { get; set; }
    public DateTime FechaFirma { get; set; }
    public DateTime? CertNotAfter { get; set; }
}

public class FirmaResultado
{
    public bool Ok { get; set; }
    public string? Error { get; set; }
    public ContratoFirmaDto? Firma { get; set; }
}

public class VerificacionResultado
{
    public bool Ok { get; set; }
    /// <summary>
    /// Verification reports integrity, signature, certificate validity and chain as separate flags,
    /// so a caller can see which check failed.
    /// </summary>
    public bool IntegridadValida { get; set; }
    public bool FirmaValida { get; set; }
    public bool CertificadoVigente { get; set; }
    public bool CadenaValida { get; set; }
    public string? Mensaje { get; set; }
    public ContratoFirmaDto? Firma { get; set; }
}
