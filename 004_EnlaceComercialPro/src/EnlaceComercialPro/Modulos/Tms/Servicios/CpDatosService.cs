/*
 * Builds the data and goods of a Carta Porte from its source document for
 * CartaPorteController.Generar: the document's customer and folio, and one goods line per
 * document line. Written from its callers over the module's data class CartaPorteDocumentoDatos.
 */
using System.Text.Json;
using EnlaceComercialPro.Modulos.Tms.Datos;
using EnlaceComercialPro.Modulos.Tms.Modelos;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Tms.Servicios;

public static class CpDatosService
{
    public static async Task<(CpDatosCartaPorte Datos, JsonElement Mercancias)> ConstruirAsync(
        SqlConnection conn, long docId, string host, int port, bool correrSat, CpSatCatalogosService? sat)
    {
        if (docId <= 0) throw new InvalidOperationException("documentId inválido.");
        var src = await CartaPorteDocumentoDatos.DocumentoOrigenAsync(conn, docId)
                  ?? throw new InvalidOperationException($"Documento {docId} no encontrado.");
        var partidas = await CartaPorteDocumentoDatos.PartidasOrigenAsync(conn, docId);
        var datos = new CpDatosCartaPorte
        {
            DocumentoId = src.DocumentId > 0 ? src.DocumentId : docId,
            ClienteBeid = src.BusinessEntityId,
            Folio = src.Folio,
        };
        var mercancias = JsonSerializer.SerializeToElement(partidas.Select((p, i) => new
        {
            orden = i + 1,
            productoId = p.ProductId,
            cantidad = p.Cantidad,
            descripcion = p.Descripcion ?? "",
            valorMercancia = Math.Round(p.Cantidad * p.Precio, 2),
        }).ToList());
        if (correrSat && sat != null) sat.LlenarDomicilios(datos);
        return (datos, mercancias);
    }

    /// <summary>Hay sesión del ERP para guardar cuando se conoce al usuario.</summary>
    public static bool EsActivo(string? usuario) => !string.IsNullOrWhiteSpace(usuario);
}
