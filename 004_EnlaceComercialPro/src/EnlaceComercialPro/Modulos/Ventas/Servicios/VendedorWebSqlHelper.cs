/*
 * The queries MovilVendedorServicio runs, written from that caller over the salesperson app's data
 * classes (MovilVendedorDatos for devices, portfolio, catalogue, orders and notices, CarteraMovilDatos
 * for the customers' credit), which hold the same statements under other names.
 */
using System.Data;
using EnlaceComercialPro.Modulos.Ventas.Datos;
using EnlaceComercialPro.Modulos.Ventas.Modelos;
using EnlaceComercialPro.Services.Movil;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;

namespace EnlaceComercialPro.Modulos.Ventas.Servicios;

/// <summary>
/// Each member forwards to one method of MovilVendedorDatos or CarteraMovilDatos with its arguments
/// in the same order, so results, nulls and exceptions come from those data classes unchanged. Only
/// the search and paging members change input first: the text goes through
/// ReglasMovilVendedor.Busqueda, its LIKE form through Patron, and the page number through
/// ReglasMovilVendedor.Pagina. Most members extend SqlConnection, so callers write db.Member(...).
/// </summary>
public static class VendedorWebSqlHelper
{
    /// <summary>
    /// Unlike the members below this is not an extension method and accepts any IDbConnection; the
    /// salesperson id comes back as a nullable long, the same type the portfolio members take as
    /// idVendedor.
    /// </summary>
    public static Task<long?> ObtenerIdVendedorPorUsuarioClaveAsync(IDbConnection central, int idUsuario, string empresa)
        => MovilVendedorDatos.AgenteAsync(central, idUsuario, empresa);

    /// <summary>A search made only of digits (a customer or product number), matched exactly instead of by pattern.</summary>
    public static bool EsBusquedaNumericaPura(string? q)
        => !string.IsNullOrWhiteSpace(q) && q.Trim().All(char.IsAsciiDigit);

    // The pattern form of the search: none for a number, else the escaped text inside %...%.
    private static string? Patron(string? q, bool numerica)
    {
        // Busqueda runs even for a numeric search, whose result is then discarded by the
        // short-circuit; in the text case only its length decides. Example: numerica false and
        // text that Busqueda reduces to nothing give null, the same as a number.
        var b = ReglasMovilVendedor.Busqueda(q);
        return numerica || b.Length == 0 ? null : "%" + ReglasMovilVendedor.EscLike(b) + "%";
    }

    /// <summary>
    /// The data method receives both the normalized text and the pattern built from the same q, so
    /// a numeric search arrives with text and no pattern and a text search with both; the page is
    /// normalized by Pagina before it is passed on.
    /// </summary>
    public static Task<IEnumerable<object>> ObtenerClientesDelVendedorAsync(this SqlConnection db, long? idVendedor, string? q, bool numerica, bool soloVencidos, int pagina)
        => CarteraMovilDatos.ClientesAsync(db, idVendedor, ReglasMovilVendedor.Busqueda(q), Patron(q, numerica)!, soloVencidos, ReglasMovilVendedor.Pagina(pagina));

    public static Task<bool> EsClienteDelVendedorAsync(this SqlConnection db, int clienteId, long? idVendedor)
        => MovilVendedorDatos.ClienteEnCarteraAsync(db, clienteId, idVendedor);

    public static Task<IDictionary<string, object>?> ObtenerFichaRapidaClienteAsync(this SqlConnection db, int clienteId)
        => MovilVendedorDatos.ClienteAsync(db, clienteId);

    public static Task<IEnumerable<object>> ListarVentasClienteAsync(this SqlConnection db, int clienteId, int diasCredito)
        => CarteraMovilDatos.FacturasPendientesAsync(db, clienteId, diasCredito);

    public static Task<(decimal Total, decimal Vencido)> ObtenerTotalesClienteAsync(this SqlConnection db, int clienteId, int diasCredito)
        => CarteraMovilDatos.SaldoAsync(db, clienteId, diasCredito);

    public static Task<IEnumerable<string>> ListarPlantasClienteAsync(this SqlConnection db, int clienteId)
        => MovilVendedorDatos.PlantasAsync(db, clienteId);

    /// <summary>
    /// Same search and paging handling as the customer list; conExistencia passes through unchanged
    /// to ProductosAsync.
    /// </summary>
    public static Task<IEnumerable<object>> ObtenerCatalogoMovilAsync(this SqlConnection db, int clienteId, string? q, bool numerica, int pagina, bool conExistencia)
        => MovilVendedorDatos.ProductosAsync(db, clienteId, ReglasMovilVendedor.Busqueda(q), Patron(q, numerica), ReglasMovilVendedor.Pagina(pagina), conExistencia);

    /// <summary>
    /// This lookup and the reserve, release and confirm members below all key on the same device id
    /// and clave pair; only the reservation also records the company and only the confirmation
    /// records the order id.
    /// </summary>
    public static Task<int?> BuscarPedidoMovilAsync(this SqlConnection central, int dispositivoId, string clave)
        => MovilVendedorDatos.IdemPedidoAsync(central, dispositivoId, clave);

    public static Task ReservarPedidoMovilAsync(this SqlConnection central, int dispositivoId, string clave, string empresa)
        => MovilVendedorDatos.ReservarIdemAsync(central, dispositivoId, clave, empresa);

    public static Task LiberarPedidoMovilAsync(this SqlConnection central, int dispositivoId, string clave)
        => MovilVendedorDatos.LiberarIdemAsync(central, dispositivoId, clave);

    public static Task ConfirmarPedidoMovilAsync(this SqlConnection central, int dispositivoId, string clave, int idPedido)
        => MovilVendedorDatos.ConfirmarIdemAsync(central, dispositivoId, clave, idPedido);

    public static Task<bool> ExisteClienteCentralAsync(this SqlConnection db, int clienteId, string planta)
        => MovilVendedorDatos.PlantaDelClienteAsync(db, clienteId, planta);

    public static async Task<(string ClaveProd, string Unidad)?> ObtenerDatosProductoAsync(this SqlConnection db, int productoId)
        => await MovilVendedorDatos.ProductoVendibleAsync(db, productoId);

    /// <summary>
    /// The insert is handed the caller's transaction tx, so it belongs to whatever unit of work the
    /// caller opened on db.
    /// </summary>
    public static Task<int> GuardarPedidoWebAsync(this SqlConnection db, IDbTransaction tx, int clienteId, string? planta, string notas, string detalleJson, string usuario)
        => MovilVendedorDatos.InsertarPedidoAsync(db, tx, clienteId, planta!, notas, detalleJson, usuario);

    public static Task RegistrarBitacoraAsync(this SqlConnection db, string usuario, string detalle, string ip)
        => MovilVendedorDatos.AuditarPedidoAsync(db, usuario, detalle, ip);

    public static Task<IEnumerable<PedidoMovilFila>> ListarPedidosMovilAsync(this SqlConnection db, string usuario, int pagina)
        => MovilVendedorDatos.MisPedidosAsync(db, usuario, ReglasMovilVendedor.Pagina(pagina));

    public static Task<PedidoMovilFila?> ObtenerPedidoMovilAsync(this SqlConnection db, int idPedido)
        => MovilVendedorDatos.PedidoAsync(db, idPedido);

    public static Task<IEnumerable<object>> ListarCategoriasDescuentoPedidoAsync(this SqlConnection db, int idPedido)
        => MovilVendedorDatos.HistorialAsync(db, idPedido);

    public static Task<DateTime> ObtenerFechaCambioAvisosActual(this SqlConnection db)
        => MovilVendedorDatos.AhoraAsync(db);

    public static Task<IEnumerable<AvisoMovilFila>> ListarAvisosMovilAsync(this SqlConnection db, string usuario, DateTime desde)
        => MovilVendedorDatos.AvisosAsync(db, usuario, desde);

    public static Task GuardarPushTokenAsync(this SqlConnection central, int dispositivoId, int idUsuario, string? token)
        => MovilVendedorDatos.PushTokenAsync(central, dispositivoId, idUsuario, token!);
}

/// <summary>The central database, where the app's users and devices live.</summary>
public static class ConexionAdminHelper
{
    public static string GetCentralConnectionString(IConfiguration cfg) => MovilAuthDefaults.ConexionCentral(cfg);
}

/// <summary>Loose conversions of query values: null, DBNull or unreadable give 0.</summary>
public static class Conv
{
    /// <summary>
    /// Conversion uses the invariant culture, so a string such as "1,000" cannot be read and gives
    /// 0, while a double 12.5 becomes 12 under Convert's round-half-to-even. Any conversion
    /// exception, including overflow past the int range, is swallowed and also gives 0.
    /// </summary>
    public static int Int(object? v)
    {
        try { return v is null || v is DBNull ? 0 : Convert.ToInt32(v, System.Globalization.CultureInfo.InvariantCulture); }
        catch { return 0; }
    }

    /// <summary>
    /// Same rule for decimals: a value that cannot convert, such as a non-numeric string, gives 0m
    /// instead of an error, so a 0 result cannot be told apart from an unreadable value.
    /// </summary>
    public static decimal Dec(object? v)
    {
        try { return v is null || v is DBNull ? 0m : Convert.ToDecimal(v, System.Globalization.CultureInfo.InvariantCulture); }
        catch { return 0m; }
    }
}

/// <summary>The answers of the salesperson app's order creation.</summary>
public static class PedidoMovilMensajes
{
    /// <summary>
    /// Fixed Spanish texts handed back to the app as rejection messages through Error.
    /// </summary>
    public const string CongeladaNoDisponible = "La sucursal opera en venta a congelado: no se aceptan pedidos.";
    public const string Cantidad = "Hay una partida con cantidad inválida.";
    public const string Producto = "Hay un producto que no existe o no está a la venta.";

    /// <summary>
    /// These factories only forward to ResultadoPedidoMovil; Error is the path by which the three
    /// message constants above become rejection results.
    /// </summary>
    public static ResultadoPedidoMovil Error(string mensaje) => ResultadoPedidoMovil.Rechazo(mensaje);
    public static ResultadoPedidoMovil Creado(int idPedido, bool yaExistia) => ResultadoPedidoMovil.Creado(idPedido, yaExistia);
    public static ResultadoPedidoMovil EnProceso() => ResultadoPedidoMovil.EnCurso();
}
