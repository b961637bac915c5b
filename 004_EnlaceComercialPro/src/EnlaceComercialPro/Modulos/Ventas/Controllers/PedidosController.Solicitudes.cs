/*
 * Declares an empty part of the partial PedidosController and the request bodies its actions bind:
 * customer orders, status and line updates, full or partial deliveries, automated orders, and
 * customer-to-local product code mappings. These models hold only properties with defaults and do
 * no validation or parsing.
 */
using EnlaceComercialPro.Data;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.SignalR;
using Microsoft.Data.SqlClient;
using System.Security.Claims;
using System.Text.Json;
using System.Net.Http.Json;

namespace EnlaceComercialPro.Modulos.Ventas.Controllers
{
    public partial class PedidosController : ControllerBase
    {
    }

    /// <summary>
    /// DetalleJSON carries the order lines as raw JSON text; nothing here parses it, and it starts
    /// as an empty string.
    /// </summary>
    public class SolicitudPedidoCliente
    {
        public int BusinessEntityID { get; set; }
        public string Planta { get; set; } = string.Empty;
        public string? NotasCliente { get; set; }
        public string DetalleJSON { get; set; } = string.Empty;
    }

    public class ActualizarEstatusPedidoRequest
    {
        public int IdPedido { get; set; }
        /// <summary>
        /// When the request body omits Estatus, it keeps "Procesado".
        /// </summary>
        public string Estatus { get; set; } = "Procesado";
        public string? Folio { get; set; }
    }

    public class ActualizarDetallePedidoRequest
    {
        public int IdPedido { get; set; }
        public string DetalleJSON { get; set; } = string.Empty;
    }

    // Modelo para generación de entrega (full o parcial)
    public class GenerarEntregaRequest
    {
        public int IdPedido { get; set; }
        /// <summary>Si > 0, usa este valor en ENT.DocumentId en lugar del stored. Calculado por el cliente a partir del maxDocumentId en SAGE al momento de cargar el pedido.</summary>
        public long? DocumentIdPedidoOverride { get; set; }
        /// <summary>Items en la entrega — para entrega parcial. Si null o vacio, entrega total (todos los items del pedido).</summary>
        public List<EntregaItemParcial>? Items { get; set; }
    }
    public class EntregaItemParcial
    {
        public long DocumentItemId { get; set; }
        /// <summary>
        /// Cantidad here is a double, unlike the decimal quantities of ProductoPedidoRobot.
        /// </summary>
        public double Cantidad { get; set; }
    }

    /// <summary>
    /// The nullable members stay null when absent, so an omitted value can be told apart from zero.
    /// </summary>
    public class SolicitudPedidoRobot
    {
        public int ClienteId { get; set; }
        public string NombrePlanta { get; set; } = string.Empty;
        public int? ModuleId { get; set; }
        public string? OrdenCompra { get; set; }
        /// <summary>
        /// Productos starts as an empty list, so a body without products binds to an empty list
        /// rather than null.
        /// </summary>
        public List<ProductoPedidoRobot> Productos { get; set; } = new();
        public string? Serie { get; set; }
        public long? DepotId { get; set; }
        public long? DocumentId { get; set; }
        public int? IdPedido { get; set; }
    }

    public class ProductoPedidoRobot
    {
        public string Codigo { get; set; } = string.Empty;
        public string Descripcion { get; set; } = string.Empty;
        public decimal Cantidad { get; set; }
        public decimal PrecioUnitario { get; set; }
        public decimal Descuento { get; set; }
        public string Comentario { get; set; } = string.Empty;
    }

    public class HomologacionRequest
    {
        public int ClienteId { get; set; }
        public string Cliente { get; set; } = string.Empty;
        public string CodigoCliente { get; set; } = string.Empty;
        public string DescripcionCliente { get; set; } = string.Empty;
        /// <summary>
        /// LocalProductID is not nullable, so a body that omits it binds it as 0.
        /// </summary>
        public int LocalProductID { get; set; }
        // CodigoInterno is the catalog ParNum to find or create, and CodigoExterno is the client's own
        // code that is mapped to that catalog UIN (guardar-homologacion).
        public string CodigoExterno { get; set; } = string.Empty;
        public string CodigoInterno { get; set; } = string.Empty;
        public string Descripcion { get; set; } = string.Empty;
    }
}
