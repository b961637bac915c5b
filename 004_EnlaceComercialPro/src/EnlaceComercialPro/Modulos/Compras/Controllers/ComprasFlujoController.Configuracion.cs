/*
 * Members of ComprasFlujoController that the ConfigBootstrap piece calls and that stand in no piece, written from
 * their callers: the flow's CFDI requirement settings and suppliers, the SAT catalogues it offers
 * (c_FormaPago, c_UsoCFDI, c_MetodoPago), the supplier's company, cost history and branches. The
 * statements that are not in the source are compile-only (ComprasFlujoSql), so those do not run here.
 */
using Dapper;
using EnlaceComercialPro.Modulos.Compras.Datos;
using EnlaceComercialPro.Modulos.Compras.Modelos;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Compras.Controllers;

public partial class ComprasFlujoController
{
    /// <summary>
    /// Each entry is an anonymous object with string clave and nombre properties. Keys stay text,
    /// so the leading zero in "01" is kept. Typing the array as object[] lets the static field hold
    /// the anonymous type, and it is built once and shared by every controller instance.
    /// </summary>
    private static readonly object[] _catFormaPago =
    [
        new { clave = "01", nombre = "Efectivo" }, new { clave = "02", nombre = "Cheque nominativo" },
        new { clave = "03", nombre = "Transferencia electrónica de fondos" }, new { clave = "04", nombre = "Tarjeta de crédito" },
        new { clave = "05", nombre = "Monedero electrónico" }, new { clave = "06", nombre = "Dinero electrónico" },
        new { clave = "08", nombre = "Vales de despensa" }, new { clave = "12", nombre = "Dación en pago" },
        new { clave = "13", nombre = "Pago por subrogación" }, new { clave = "14", nombre = "Pago por consignación" },
        new { clave = "15", nombre = "Condonación" }, new { clave = "17", nombre = "Compensación" },
        new { clave = "23", nombre = "Novación" }, new { clave = "24", nombre = "Confusión" },
        new { clave = "25", nombre = "Remisión de deuda" }, new { clave = "26", nombre = "Prescripción o caducidad" },
        new { clave = "27", nombre = "A satisfacción del acreedor" }, new { clave = "28", nombre = "Tarjeta de débito" },
        new { clave = "29", nombre = "Tarjeta de servicios" }, new { clave = "30", nombre = "Aplicación de anticipos" },
        new { clave = "31", nombre = "Intermediario pagos" }, new { clave = "99", nombre = "Por definir" },
    ];

    /// <summary>
    /// Uses the same clave/nombre shape as _catFormaPago, so all the catalogues can be handled the
    /// same way. Here keys mix a letter prefix with digits, such as "G01" or "CP01".
    /// </summary>
    private static readonly object[] _catUsoCFDI =
    [
        new { clave = "G01", nombre = "Adquisición de mercancías" }, new { clave = "G02", nombre = "Devoluciones, descuentos o bonificaciones" },
        new { clave = "G03", nombre = "Gastos en general" }, new { clave = "I01", nombre = "Construcciones" },
        new { clave = "I02", nombre = "Mobiliario y equipo de oficina por inversiones" }, new { clave = "I03", nombre = "Equipo de transporte" },
        new { clave = "I04", nombre = "Equipo de cómputo y accesorios" }, new { clave = "I05", nombre = "Dados, troqueles, moldes, matrices y herramental" },
        new { clave = "I06", nombre = "Comunicaciones telefónicas" }, new { clave = "I07", nombre = "Comunicaciones satelitales" },
        new { clave = "I08", nombre = "Otra maquinaria y equipo" }, new { clave = "S01", nombre = "Sin efectos fiscales" },
        new { clave = "CP01", nombre = "Pagos" },
    ];

    /// <summary>
    /// Holds just two entries, with three-letter keys and the same clave/nombre shape as the other
    /// catalogues.
    /// </summary>
    private static readonly object[] _catMetodoPago =
    [
        new { clave = "PUE", nombre = "Pago en una sola exhibición" },
        new { clave = "PPD", nombre = "Pago en parcialidades o diferido" },
    ];

    /// <summary>
    /// Hands back the data-layer task directly, without awaiting it, so any exception surfaces
    /// where the caller awaits.
    /// </summary>
    private static Task<List<ConfigClaveValor>> GetConfigClavesAsync(SqlConnection db) => ComprasCfdiRequisitosDatos.ConfiguracionAsync(db);

    /// <summary>
    /// Always passes an empty string as the second argument and forwards the caller's top
    /// unchanged.
    /// </summary>
    private static Task<List<object>> GetProveedoresAsync(SqlConnection db, int top) => ComprasCatalogosDatos.ProveedoresAsync(db, "", top);

    /// <summary>
    /// A null scalar, as when no row matches, becomes 0L, so callers get 0 instead of null.
    /// </summary>
    private static async Task<long> ResolveTenantFromProvIdAsync(SqlConnection db, long proveedorId) =>
        await db.ExecuteScalarAsync<long?>(ComprasFlujoSql.ProveedorEmpresa, new { proveedorId }) ?? 0L;

    /// <summary>
    /// Dapper's non-generic QueryAsync yields dynamic rows, which are copied into a list so the
    /// caller can count or index them.
    /// </summary>
    private static async Task<List<dynamic>> GetLetrasForPayloadAsync(SqlConnection db, long productoId, long tenantId) =>
        (await db.QueryAsync(ComprasFlujoSql.LetrasProgramacion, new { productoId, tenantId })).ToList();

    /// <summary>
    /// The nullable tx is passed straight through, so the read can run inside a transaction the
    /// caller already holds.
    /// </summary>
    private static Task<double?> GetCostoAnteriorAsync(SqlConnection db, long productoId, long tenantId, SqlTransaction? tx) =>
        ComprasPreciosDatos.CostoActualAsync(db, productoId, tenantId, tx);

    /// <summary>
    /// The result is the affected-row count reported by ExecuteAsync.
    /// </summary>
    private static Task<int> RegistrarHistorialCostoAsync(SqlConnection db, long tenantId, long productoId, double costo, string usuario) =>
        db.ExecuteAsync(ComprasFlujoSql.HistorialCostoRegistrar, new { tenantId, productoId, costo, usuario });

    /// <summary>
    /// The lifted comparison makes a null scalar compare false, so both no row and a zero count
    /// give false.
    /// </summary>
    private static async Task<bool> ExisteProveedorAsync(SqlConnection db, long proveedorId) =>
        await db.ExecuteScalarAsync<int?>(ComprasFlujoSql.ProveedorExiste, new { proveedorId }) > 0;

    /// <summary>
    /// A null idProveedor goes to the statement as a SQL NULL parameter, and the result is the
    /// affected-row count.
    /// </summary>
    private static Task<int> ActualizarSucursalAsync(SqlConnection db, int idSucursal, string nombre, long? idProveedor) =>
        db.ExecuteAsync(ComprasFlujoSql.SucursalActualizar, new { idSucursal, nombre, idProveedor });

    /// <summary>
    /// Unlike the update above, this returns the first column of the first row the statement
    /// yields, not a row count.
    /// </summary>
    private static Task<int> InsertarSucursalAsync(SqlConnection db, string nombre, long? idProveedor, string usuario) =>
        db.ExecuteScalarAsync<int>(ComprasFlujoSql.SucursalInsertar, new { nombre, idProveedor, usuario });

    /// <summary>
    /// Passes the nullable path through unchanged, so callers must handle a null result.
    /// </summary>
    private static Task<string?> ResolverCarpetaLorlerelRecibidos(SqlConnection db) => ComprasXmlArchivoDatos.RutaCfdiLorlerelAsync(db);
}
