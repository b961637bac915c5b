/*
 * Carries the outcome of producing a frozen contract document: its bytes, whether it carries
 * signatures, an error message and the decoded signatures.
 */
using EnlaceComercialPro.Modulos.Crm.Modelos;
using System.Collections.Generic;
using System.IO.Compression;
using System.Net.Http;
using System.Net.Http.Json;
using System.Text.Json;
using EnlaceComercialPro.Modulos.Crm.Modelos;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Mvc.Rendering;
using Microsoft.Data.SqlClient;
namespace EnlaceComercialPro.Modulos.Crm.Servicios.Contratos;
public sealed class DocumentoCongelado
{
    public bool TieneFirmas { get; set; }
    public byte[]? Bytes { get; set; }
    /// <summary>
    /// Firmas, unlike these nullable fields, starts as an empty list, so a new instance never has a
    /// null Firmas.
    /// </summary>
    public string? Error { get; set; }
    // Una entrada por firma aplicada al documento congelado, con la imagen ya
    // decodificada del blob (ver ContratoFirmaDto) — el Word de historico
    // (ContratoV2Controller.HistoricoDocumento) las incrusta una debajo de la
    // otra al final, en vez de delegarle al cliente de correo el render inline.
    public List<ContratoFirmaDto> Firmas { get; set; } = new();
}
