/*
 * Joins the quote-to-order pieces that are built (this class's first piece, GenerarPedido: order from a quote,
 * TrazaFiscal: fiscal trace) to the members ICotizacionPedidoService names, written from their callers.
 * SqlCotPedido is the read of dbo.CotizacionPedido that the GenerarPedido piece writes; SqlInvoice and
 * SqlFilaFactura are not in the source: compile-only stand-ins answering "", so the trace stops at
 * "order without invoice" here. ValidarProductosAsync reports the lines whose product is not in the
 * ERP catalogue (dbo.Productos, as the GenerarPedido piece reads it).
 */
using System.Data;
using Dapper;
using EnlaceComercialPro.Modulos.Crm.Datos;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Cotizaciones;

public partial class CotizacionPedidoService
{
    private const string SqlCotPedido = "SELECT IdPedido, EmpresaPedido FROM dbo.CotizacionPedido WHERE Id = @id";
    private static string SqlInvoice => "";
    private static string SqlFilaFactura => "";

    public Task<GenerarPedidoResult> GenerarPedidoAsync(int idCotizacion, string usuario)
        => GenerarPedidoDesdeCotizacionAsync(idCotizacion, usuario);

    public Task<TrazaFiscalDto> ObtenerTrazaFiscalAsync(IDbConnection conexion, int idCotizacion)
        => GetTrazaFiscalAsync(idCotizacion);

    /// <summary>The in-transaction variant stands only in piece .6 (another product's order engine), which is not built.</summary>
    public Task<GenerarPedidoResult> GenerarPedidoDesdeCotizacionAsync(IDbConnection conexion, IDbTransaction txn, int idCotizacion, int? idCuenta)
        => throw new NotSupportedException("Generating an order inside the caller's transaction is not in the build; use GenerarPedidoAsync.");

    public async Task<int> LiberarPorPedidoCanceladoAsync(int idPedido, string empresaPedido)
    {
        using var cn = _crm.OpenConnection();
        return await CotizacionesDatos.LiberarPorPedidoCanceladoAsync(cn, idPedido, empresaPedido);
    }

    /// <summary>Registers the invoice on the licences quoted in the order's quote.</summary>
    public async Task MarcarLicenciasFacturadasAsync(int idPedido, long documentId, string folioFactura)
    {
        if (_licAv == null || idPedido <= 0) return;
        using var cn = _crm.OpenConnection();
        var idCot = await cn.QueryFirstOrDefaultAsync<int?>("SELECT TOP 1 Id FROM dbo.CotizacionPedido WHERE IdPedido = @p", new { p = idPedido });
        if (idCot is not int id) return;
        var folio = await cn.QueryFirstOrDefaultAsync<string?>("SELECT FolioWeb FROM ECRMP_Cotizaciones WHERE IdCotizacion = @id", new { id });
        var licencias = (await cn.QueryAsync<int>(
            "SELECT DISTINCT IdLicencia FROM ECRMP_CotizacionesPartidas WHERE IdCotizacion = @id AND IdLicencia > 0", new { id })).ToList();
        if (licencias.Count > 0)
            await _licAv.RegistrarFacturaAsync(licencias, id, folio ?? "", (int)documentId, folioFactura, _company.EmpresaActual);
    }

    private async Task<List<string>> ValidarProductosAsync(List<dynamic> items)
    {
        var ids = items.Where(i => i.IdProducto != null).Select(i => (int)Convert.ToInt32(i.IdProducto)).Where(id => id > 0).Distinct().ToArray();
        if (ids.Length == 0) return new List<string>();
        await using var cn = new SqlConnection(_company.ConnectionString);
        var existentes = (await cn.QueryAsync<int>("SELECT Id FROM dbo.Productos WHERE Id IN @ids", new { ids })).ToHashSet();
        return items.Where(i => i.IdProducto != null && !existentes.Contains((int)Convert.ToInt32(i.IdProducto)))
                    .Select(i => (string?)i.Descripcion ?? "(sin descripcion)").ToList();
    }
}
