/*
 * Piece of CartaPorteController that joins the other pieces while CartaPorteController.cs is out of
 * the build (its Lorlerel-generation services exist nowhere). The class attributes, constructor,
 * TienePermisoTms, TienePermiso, Corta, VehiculoSibuac, DomJson and AjustarTrasladoAsync are copies
 * of that file's: delete them here when it comes in. CrearFacturaFleteAsync joins CrearDoc's freight
 * branch to .5's Crear (the freight Carta Porte through the bridge) until that file's own version,
 * over the missing CfdiFleteService, comes in. The other members are missing from every
 * piece and are written from their callers over the module's data classes (CartaPorteDocumentoDatos,
 * CartaPorteDatos, CartaPorteCatalogosDatos, CartaPorteCatalogosSat).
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

[ApiController]
[Route("api/cartaporte")]
[Authorize(Policy = "Interno")]
[RequiresModule(
    "MOD_FACTURAS_SDK",
    "MOD_SDK_ERP",
    "MOD_COMERCIAL",
    "MOD_TMS")]
public partial class CartaPorteController : ControllerBase
{
    private readonly BridgeHttpClientFactory _bridgeFactory;
    private readonly ILogger<CartaPorteController> _logger;
    public CartaPorteController(BridgeHttpClientFactory bridgeFactory, ILogger<CartaPorteController> logger)
    { _bridgeFactory = bridgeFactory; _logger = logger; }

    private bool TienePermisoTms()
    {
        var principal = User;
        if (principal?.Identity == null || !principal.Identity.IsAuthenticated) return false;
        var rol = principal.FindFirst(ClaimTypes.Role)?.Value ?? "";
        if (RoleCatalog.EsAdministracion(rol) || RoleCatalog.Es(rol, RoleCatalog.Operador)
            || RoleCatalog.Es(rol, RoleCatalog.Consultor)) return true;
        var perms = (principal.FindFirst("permissions")?.Value ?? "")
            .Split(',', StringSplitOptions.RemoveEmptyEntries | StringSplitOptions.TrimEntries);
        return perms.Contains(Actions.Tms, StringComparer.OrdinalIgnoreCase);
    }

    private bool TienePermiso(string nombre)
    {
        var principal = User;
        if (principal?.Identity == null || !principal.Identity.IsAuthenticated) return false;
        var rol = principal.FindFirst(ClaimTypes.Role)?.Value ?? "";
        if (RoleCatalog.EsAdministracion(rol) || RoleCatalog.Es(rol, RoleCatalog.Operador)
            || RoleCatalog.Es(rol, RoleCatalog.Consultor)) return true;
        return principal.HasClaim("Permission", nombre);
    }

    private static string Corta(string? s, int max)
    {
        s = (s ?? "").Trim().Replace(", QUERETARO", "", StringComparison.InvariantCulture);
        return s.Length <= max ? s : s[..max];
    }

    private static int VehiculoSibuac(string config)
    {
        var c = (config ?? "").Trim().ToUpperInvariant();
        if (c.StartsWith("L")) return 2;
        var n = c.Where(char.IsDigit).Sum(ch => ch - '0');
        if (n < 2 || n > 19) return 29;
        return n + 7;
    }

    private static object DomJson(CpDomRow d)
    {
        return new
        {
            cp = d.Cp,
            estadoCode = d.EstadoCode,
            municipioCode = d.MunicipioCode,
            coloniaCode = d.ColoniaCode,
            localidadCode = d.LocalidadCode,
            calle = d.Calle,
            numeroExterior = d.NumeroExterior,
            numeroInterior = d.NumeroInterior,
            pais = d.Pais,
        };
    }

    private async Task AjustarTrasladoAsync(SqlConnection db, long docId)
    {
        try
        {
            await db.ExecuteAsync(@"UPDATE c SET TIPOTRASLADO='01' FROM dbo.CP_CARTAPORTECOMPLEMENTO c
                                     JOIN dbo.CP_CARTAPORTE p ON p.CP_CARTAPORTE_ID=c.CP_CARTAPORTE_ID
                                     WHERE p.DOCUMENTOORIGENID=@d AND ISNULL(c.TIPOTRASLADO,'') IN ('02','03')",
                new { d = docId });
        }
        catch { /* best-effort */ }
    }

    // ── Documento origen, cliente y partidas (CrearDoc, Crear) ──

    private Task<IActionResult> CrearFacturaFleteAsync(SqlConnection db, CpCrearDocReq req, CpSrcDocRow? src)
        => Crear(req, src, db);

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

    /// <summary>Cotejo del domicilio y el RFC contra los catálogos SAT; lista vacía si pasa.</summary>
    private static Task<List<object>> AlertasCecoweAsync(SqlConnection db, CartaPorteCatalogosSat.Entrada entrada)
        => CartaPorteCatalogosSat.ValidarAsync(db, entrada);
}
