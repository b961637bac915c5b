/*
 * Describes retail point-of-sale data: branches, sales with their lines and payments, stock
 * products, customer tax details and delivery-note lines. A sale refers to its branch and session
 * by integer ids, and each line and payment points back to it through VentaId. These types hold no
 * logic, so callers must keep totals and payments consistent.
 */
namespace EnlaceComercialPro.Models;

public class POS_Sucursal
{
    public int Id { get; set; }
    public string Nombre { get; set; } = string.Empty;
    public string Codigo { get; set; }
    public int? AlmacenId { get; set; }
    public string? ListaPrecios { get; set; } // Ej: "Publico", "Mayoreo"
    public bool Activa { get; set; } = true;
}

public class POS_Venta
{
    public int Id { get; set; }
    public int SucursalId { get; set; }
    public int SesionId { get; set; }
    public int? ClienteId { get; set; }
    /// <summary>
    /// Fecha defaults to the local DateTime.Now when the object is built, so an unset sale carries
    /// its creation time.
    /// </summary>
    public DateTime Fecha { get; set; } = DateTime.Now;
    public decimal Total { get; set; }
    public string MetodoPago { get; set; } // Efectivo, Tarjeta, Mixto
    public string Usuario { get; set; }
    public string FolioDocumento { get; set; }
    public string RfcCliente { get; set; }
    public string CajaCodigo { get; set; }
    public int? SecuenciaLocal { get; set; } // Integer para manejo offline
    public Guid? UuidLocal { get; set; } // Llave de correlación Google/Offline
    /// <summary>
    /// Defaults to true, so only an explicit false marks a sale as not synced.
    /// </summary>
    public bool Sincronizado { get; set; } = true; // Estatus de sincronización

    /// <summary>
    /// Both lists start empty rather than null.
    /// </summary>
    public List<POS_VentaDetalle> Detalles { get; set; } = new();
    public List<POS_VentaPago> Pagos { get; set; } = new();
}

public class POS_VentaPago
{
    public int Id { get; set; }
    public int VentaId { get; set; }
    public string Metodo { get; set; } = nsj.dltz(30617);
    public decimal Monto { get; set; }
    public string? Referencia { get; set; }
}

public class POS_VentaDetalle
{
    public int Id { get; set; }
    public int VentaId { get; set; }
    public int? ProductoId { get; set; }
    public string CodigoBarras { get; set; }
    public string Descripcion { get; set; }
    public decimal Cantidad { get; set; }
    public decimal PrecioUnitario { get; set; }
    /// <summary>
    /// Total is stored, not computed: a line of 3 at 12.50 holds 37.50 only if the caller sets it.
    /// </summary>
    public decimal Total { get; set; }
    public string? ClaveUnidad { get; set; }
}

public class AdmProducto
{
    public int CIDPRODUCTO { get; set; }
    public string CCODIGOPRODUCTO { get; set; } = string.Empty;
    public string CNOMBREPRODUCTO { get; set; } = string.Empty;
    /// <summary>
    /// A double, unlike the decimal quantities on sale lines.
    /// </summary>
    public double CEXISTENCIA { get; set; }
}

public class FiscalData
{
    public string RFC { get; set; } = string.Empty;
    public string Nombre { get; set; } = string.Empty;
    public string CodigoPostal { get; set; } = string.Empty;
    public string RegimenFiscal { get; set; } = string.Empty;
    public string UsoCFDI { get; set; } = string.Empty;
    public string Email { get; set; } = string.Empty;
    public int BusinessEntityID { get; set; }
    public int CustomerID { get; set; }
}

public class RemisionLinea
{
    public string Codigo { get; set; } = "";
    public string Descripcion { get; set; } = "";
    public decimal Cantidad { get; set; }
    public decimal PrecioUnitario { get; set; }
}
