/*
 * Piece of CartaPorteController with members missing from every piece, written from their callers
 * over the module's data classes (CartaPorteDocumentoDatos, CartaPorteDatos,
 * CartaPorteCatalogosDatos, CartaPorteCatalogosSat) and CartaPorteSql.
 */
using System.Security.Claims;
using Dapper;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Tms.Datos;
using EnlaceComercialPro.Modulos.Tms.Modelos;
using EnlaceComercialPro.Modulos.Tms.Servicios;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using ClaimTypes = System.Security.Claims.ClaimTypes;

namespace EnlaceComercialPro.Modulos.Tms.Controllers;

public partial class CartaPorteController
{
    // ── Documento origen, cliente y partidas (CrearDoc, Crear) ──

    private static async Task<CpSrcDocRow?> BuscarDocOrigenAsync(SqlConnection db, long id)
        => await CartaPorteDocumentoDatos.DocumentoOrigenAsync(db, id);

    /// <summary>Módulo de los traslados que crea CrearDoc; 0 si no existe.</summary>
    private static Task<int> ObtenerModuleIdAsync(SqlConnection db)
        => CartaPorteDocumentoDatos.ModuloTrasladoAsync(db);

    private static Task<int> ObtenerModuloTrasladoAsync(SqlConnection db)
        => CartaPorteDocumentoDatos.ModuloTrasladoAsync(db);

    private static Task<bool> ClienteExisteAsync(SqlConnection db, long beid)
        => CartaPorteDocumentoDatos.EsClienteVivoAsync(db, beid);

    private static Task<bool> ExisteClienteAsync(SqlConnection db, long beid)
        => CartaPorteDocumentoDatos.EsClienteVivoAsync(db, beid);

    private static Task<long> LeerClienteInternoDefaultAsync(SqlConnection db)
        => CartaPorteDocumentoDatos.PrimerClienteVivoAsync(db);

    private static Task<List<CpPartidaRow>> CargarPartidasAsync(SqlConnection db, long documentId)
        => CartaPorteDocumentoDatos.PartidasOrigenAsync(db, documentId);

    private static Task<CpProdRow?> BuscarProductoPorClaveAsync(SqlConnection db, string clave)
        => CartaPorteDocumentoDatos.ProductoPorClaveSatAsync(db, clave);

    private static Task<CpSrcDocRow?> BuscarDocExistenteAsync(SqlConnection db, long src, int moduleId)
        => CartaPorteDocumentoDatos.TrasladoExistenteAsync(db, src, moduleId);

    private static Task<string> LeerFolioAsync(SqlConnection db, long id)
        => CartaPorteDocumentoDatos.FolioAsync(db, id);

    private static Task<string> GetFolioCpAsync(SqlConnection db, long id)
        => CartaPorteDocumentoDatos.FolioAsync(db, id);

    /// <summary>Producto de flete pedido, o el primero del catálogo cuando no se pide uno.</summary>
    private static async Task<CpProdRow?> GetProductoFleteAsync(SqlConnection db, long productoId)
        => productoId > 0
            ? await CartaPorteDocumentoDatos.ProductoFleteAsync(db, productoId)
            : (await CartaPorteDocumentoDatos.ProductosFleteAsync(db)).FirstOrDefault();

    private static Task<List<CpProdRow>> ObtenerProductosFleteAsync(SqlConnection db)
        => CartaPorteDocumentoDatos.ProductosFleteAsync(db);

    /// <summary>Calle, colonia y CP del domicilio del cliente; vacíos si no tiene.</summary>
    private static async Task<(string calle, string colonia, string cp)> GetClienteDireccionAsync(SqlConnection db, long beid)
    {
        var d = await db.QueryFirstOrDefaultAsync<(string?, string?, string?)>(CartaPorteSql.ClienteDireccion, new { beid });
        return (d.Item1 ?? "", d.Item2 ?? "", d.Item3 ?? "");
    }

    /// <summary>RFC y nombre del emisor.</summary>
    private static async Task<(string? Rfc, string? Nombre)> ObtenerConfigCartaPorteAsync(SqlConnection db)
        => await db.QueryFirstOrDefaultAsync<(string?, string?)>(CartaPorteSql.ConfigCartaPorte);

    private static Task<List<object>> BuscarFacturasVentaAsync(SqlConnection db, long beid, string texto, string qLike, string qSerie, long? qNum)
        => CartaPorteDatos.DocumentosVentaBuscarAsync(db, beid, texto, qLike, qSerie, qNum);

    private static Task<List<dynamic>> BuscarFacturasCompraAsync(SqlConnection db, int modT, long beid, string texto, string qLike, string qSerie, long? qNum)
        => CartaPorteDocumentoDatos.DocumentosEngancharAsync(db, modT, beid, texto, qLike, qSerie, qNum);

    /// <summary>Sonda de orígenes huérfanos del documento (los avisos los registra la propia consulta).</summary>
    private static Task SondaOrigenesHuerfanosAsync(SqlConnection db, long docId)
        => db.ExecuteAsync(CartaPorteSql.SondaOrigenesHuerfanos, new { docId });

    // ── Candado por documento (sesión del lockConn; se libera en el finally del llamador) ──

    private static Task<int> AdquirirLockAsync(SqlConnection db, string nombre)
        => CartaPorteCandados.TomarSesionAsync(db, nombre);

    private static Task LiberarLockAsync(SqlConnection db, string nombre)
        => CartaPorteCandados.LiberarSesionAsync(db, nombre);

    // ── Carta Porte guardada (Detalle) ──

    private static Task<CpCabeceraRow?> GetCabeceraAsync(SqlConnection db, long id) => CartaPorteDatos.CabeceraAsync(db, id);
    private static Task<List<CpUbicRow>> GetUbicacionesAsync(SqlConnection db, long id) => CartaPorteDatos.UbicacionesGuardadasAsync(db, id);
    private static Task<List<CpMercRow>> GetMercanciasAsync(SqlConnection db, long id) => CartaPorteDatos.MercanciasGuardadasAsync(db, id);
    private static Task<CpFigRow?> GetFiguraAsync(SqlConnection db, long id) => CartaPorteDatos.FiguraGuardadaAsync(db, id);
    private static Task<CpAutoRow?> GetAutoAsync(SqlConnection db, long id) => CartaPorteDatos.AutotransporteGuardadoAsync(db, id);

    // ── Sustituir ──

    /// <summary>Partida del CFDI original para el creador del bridge; en traslados el precio va en 0.</summary>
    private static object ProductoDeOrigen(CpOrigItemRow i, bool esTraslado) => new
    {
        productoId = i.ProductId,
        cantidad = (double)i.Cantidad,
        precio = esTraslado ? 0d : (double)i.Precio,
        descripcion = i.Descripcion ?? "",
        usarDescripcion = !string.IsNullOrWhiteSpace(i.Descripcion),
    };

    // ── Operador (SynoBex) ──

    private static SqlConnection R(string conexion) => new(conexion);

    private static Task<CpCpRow?> ResolverCpCpAsync(SqlConnection db, string cp, string colonia)
        => CartaPorteCatalogosDatos.CodigoPostalAsync(db, cp, colonia);

    // ── Ruta y tarifa ──

    /// <summary>Nota de destinación de la ruta; null si no hay.</summary>
    private static async Task<object?> ConsultarDestinacionAsync(SqlConnection db)
        => await db.QueryFirstOrDefaultAsync(CartaPorteSql.Destinacion);

    /// <summary>Cotejo del domicilio y el RFC contra los catálogos SAT; lista vacía si pasa.</summary>
    private static Task<List<object>> AlertasCecoweAsync(SqlConnection db, CartaPorteCatalogosSat.Entrada entrada)
        => CartaPorteCatalogosSat.ValidarAsync(db, entrada);
}
