/*
 * The data calls of the plug-in's product actions (ProductosSDKController.Eliminar.cs), written from
 * their callers: each one is the module's data class that does that step.
 */
using EnlaceComercialPro.Modulos.Inventarios.Datos;
using EnlaceComercialPro.Modulos.Inventarios.Modelos;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Inventarios.Servicios;

public static class ClienteSdkResolver
{
    public static Task<SqlConnection> AbrirConexion(string cs) => ProductosEliminarDatos.AbrirAsync(cs);

    /// <summary>The single delete asks for the sample references it answers with; the batch doesn't.</summary>
    public static Task<EliminarProductoResultado> EliminarProductoConOutboxAsync(SqlConnection cn, long id, bool enOutboxSiOk) =>
        ProductosEliminarDatos.EliminarAsync(cn, id, enOutboxSiOk);

    public static Task<(int Filas, PrecioTipoClientePrevio? Previo)> EliminarPrecioTipoClienteAsync(string cs, long id, long customerTypeId) =>
        ProductosEdicionDatos.EliminarPrecioTipoClienteAsync(cs, id, customerTypeId);

    public static Task<(IEnumerable<object> Imp, IEnumerable<object> Ret)> ObtenerImpuestosProductoAsync(string cs, long id) =>
        ProductosImpuestosDatos.ImpuestosAdicionalesAsync(cs, id);

    public static Task<IEnumerable<object>> ObtenerComponentesKitAsync(string cs, long id) => ProductosKitMatrizDatos.KitAsync(cs, id);

    public static Task<bool> EsKitAsync(string cs, long id) => ProductosKitMatrizDatos.EsKitAsync(cs, id);
}
