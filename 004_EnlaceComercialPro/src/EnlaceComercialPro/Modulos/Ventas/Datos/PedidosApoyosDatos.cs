/*
 * Order helpers that PedidosController's pieces ActualizarDetalle, ActualizarEstatus, PedidoInternet, Abaco, Reactivar and ImagenPresupuesto call and that stand
 * nowhere else, written from their callers: each runs one statement on the caller's connection.
 * Where a data class of the module already holds the statement (the order recalculation, the
 * copy history, the status audit), the helper goes through it; the others read the compile-only
 * Sql table (Sql.Piezas.cs), so they do not run here.
 */
using System.Data;
using Dapper;
using EnlaceComercialPro.Modulos.Ventas.Datos;
using EnlaceComercialPro.Utilidades;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Ventas
{
    /// <summary>Opens the connection the caller's queries run on.</summary>
    public static class DapperFactory
    {
        public static SqlConnection Open(string connectionString)
        {
            var cn = new SqlConnection(connectionString);
            cn.Open();
            return cn;
        }
    }

    /// <summary>The order's assigned employee and its linked online order.</summary>
    public static class PedidoRepository
    {
        public static Task<dynamic?> GetUsrCreateById(IDbConnection db, int idPedido)
            => db.QueryFirstOrDefaultAsync<dynamic?>(Sql.PedidoEmpleadoEnlace, new { idPedido });
    }

    /// <summary>The employee an online order is assigned to; null when it has none.</summary>
    public static class InternetOrderSessionLookup
    {
        public static Task<long?> GetEmpleadoAsignadoAsync(IDbConnection db, long idInternetOrder)
            => db.ExecuteScalarAsync<long?>(Sql.PedidoInternetEmpleado, new { idInternetOrder });
    }

    /// <summary>Queues the calendar event of a quotation/order document.</summary>
    public static class PresupuestosGoogleHelper
    {
        public static Task<int> EmitirEventoPresupuestoAsync(IDbConnection db, long documentId)
            => db.ExecuteAsync(Sql.PresupuestoEventoGoogle, new { documentId });
    }

    /// <summary>Numbering and module settings of quotations and orders.</summary>
    public static class PresupuestosNumeracionHelper
    {
        public static Task<int?> ObtenerSiguienteNumeroAsync(IDbConnection db, int moduleId, IDbTransaction? tx)
            => db.ExecuteScalarAsync<int?>(Sql.ModuloSiguienteNumero, new { moduleId }, tx);

        public static Task<string?> LeerModulosPedidoAsync(IDbConnection db)
            => db.ExecuteScalarAsync<string?>(Sql.PresupuestosModulosPedido);

        public static Task<int> ContarMenusModuloAsync(IDbConnection db, int moduleId)
            => db.ExecuteScalarAsync<int>(Sql.ModuloMenus, new { moduleId });
    }

    /// <summary>Reads and saves an order's stored detail for the line editor.</summary>
    public static class CotizacionesWebHelper
    {
        public static Task<dynamic?> ObtenerPedidoAcceso(IDbConnection db, int idPedido)
            => db.QueryFirstOrDefaultAsync<dynamic?>(Sql.PedidoAccesoSubempresa, new { idPedido });

        public static Task<dynamic?> ObtenerPedidoEdicion(IDbConnection db, int idPedido)
            => db.QueryFirstOrDefaultAsync<dynamic?>(Sql.PedidoEdicion, new { idPedido });

        public static Task<int> GuardarDetallePedido(IDbConnection db, int idPedido, string detalle)
            => db.ExecuteAsync(Sql.PedidoGuardarDetalle, new { idPedido, detalle });

        public static Task<int> RecalcularPedido(IDbConnection db, int idPedido, IDbTransaction? tx)
            => PedidosDatos.RecalcularImporteAsync(db, idPedido, tx);
    }

    /// <summary>The id of the system user; null when there is none.</summary>
    public static class UsuariosHelper
    {
        public static Task<int?> ObtenerIdUsuarioSistemaAsync(IDbConnection db)
            => db.ExecuteScalarAsync<int?>(Sql.UsuarioSistema);
    }

    /// <summary>Recalculates the invoices of one customer (all when null).</summary>
    public static class FacturasHelper
    {
        public static Task<int> RecalcularAsync(IDbConnection db, long? cid)
            => db.ExecuteAsync(Sql.FacturasRecalcular, new { cid });
    }

    /// <summary>The order as the older order table keeps it, and its insert-or-update.</summary>
    public static class PedidosLegacyHelper
    {
        public static Task<dynamic?> ObtenerPedidoAsync(IDbConnection db, int idPedido)
            => db.QueryFirstOrDefaultAsync<dynamic?>(Sql.PedidoLegacyLeer, new { idPedido });

        public static Task<int> UpsertPedidoAsync(IDbConnection db, int idCliente, string folio, string observaciones,
            string datosJson, string usuario, decimal iva)
            => db.ExecuteScalarAsync<int>(Sql.PedidoLegacyUpsert, new { idCliente, folio, observaciones, datosJson, usuario, iva });
    }

    /// <summary>Takes an order's lines out of stock again (inside the caller's transaction when given).</summary>
    public static class InventarioPedidosHelper
    {
        public static Task<int> RestaurarAsync(IDbConnection db, int idPedido, IDbTransaction? tx)
            => db.ExecuteAsync(Sql.PedidoInventarioRestaurar, new { idPedido }, tx);
    }

    /// <summary>The creation entry of an order in its history, as the order copy writes it.</summary>
    public static class PedidoAuditHelper
    {
        public static Task<int> RegistrarAsync(IDbConnection db, int idPedido, string usuario, string notas)
            => PedidosReplicaDatos.HistorialReplicaAsync(db, idPedido, usuario, notas);
    }

    /// <summary>
    /// Compile-only stand-in for the document-type keys of the ERP modules that the order status
    /// change compares a module's TipoDocumento with. Their values are not in the source: each is a
    /// key no module type has (-1), so no module counts as Ventas or Campo here.
    /// </summary>
    public enum ModuloTiposDeDocumento
    {
        Ventas = -1,
        Campo = -1
    }
}
