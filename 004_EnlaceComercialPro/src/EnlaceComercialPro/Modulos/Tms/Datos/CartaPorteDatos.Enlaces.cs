/*
 * Piece of CartaPorteDatos written from its callers (CartaPorteController.Timbrar): the SAT check of the
 * goods of a stamping request, the document list's derived fields and the document header and
 * lines read for the goods grid. The header and line SQL is not in the source (CartaPorteSql
 * answers ""), so doc/{documentId} does not run here.
 */
using System.Text.Json;
using Dapper;
using EnlaceComercialPro.Modulos.Tms.Servicios;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Tms.Datos;

public static partial class CartaPorteDatos
{
    /// <summary>Mercancías del cuerpo JSON de la solicitud de timbrado.</summary>
    public static List<CartaPorteCatalogosSat.Merc> LeerMercancias(JsonElement body)
        => CartaPorteCatalogosSat.DesdeJson(body).Mercancias;

    /// <summary>Errores de catálogo SAT de las mercancías (lista vacía si pasan).</summary>
    public static Task<List<object>> ValidarCatalogoSatAsync(SqlConnection db, List<CartaPorteCatalogosSat.Merc> mercancias)
        => CartaPorteCatalogosSat.ValidarAsync(db, new CartaPorteCatalogosSat.Entrada { Mercancias = mercancias });

    /// <summary>Completa Estado y UUID visible de cada fila de la lista.</summary>
    public static void Normalizar(List<object> filas) => CartaPorteEstado.Completar(filas);

    public static Task<List<object>> ListarDocumentosAsync(this SqlConnection db) => ListaAsync(db);

    public static Task<CpDocumentoEncabezado?> ObtenerEncabezadoAsync(this SqlConnection db, long documentId)
        => db.QueryFirstOrDefaultAsync<CpDocumentoEncabezado>(CartaPorteSql.EncabezadoDocumento, new { documentId });

    public static async Task<List<CpDocumentoPartida>> ObtenerDocumentoAsync(this SqlConnection db, long documentId)
        => (await db.QueryAsync<CpDocumentoPartida>(CartaPorteSql.PartidasDocumento, new { documentId })).ToList();
}

public sealed class CpDocumentoEncabezado
{
    public long DocumentId { get; set; }
    public string? Serie { get; set; }
    public string? Folio { get; set; }
    public string? Modulo { get; set; }
    public string? Cliente { get; set; }
    public string? Moneda { get; set; }
}

public sealed class CpDocumentoPartida
{
    public bool EsServicio { get; set; }
    public decimal Cantidad { get; set; }
    public decimal PesoUnitario { get; set; }
    public decimal Total { get; set; }
    public string? ClaveProdServ { get; set; }
    public string? Descripcion { get; set; }
    public string? ClaveUnidad { get; set; }
    public string? Unidad { get; set; }
    public string? MaterialPeligroso { get; set; }
    public string? CveMaterialPeligroso { get; set; }
    public string? Embalaje { get; set; }
}
