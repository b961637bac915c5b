/*
 * Holds private helpers of the order mailbox service that read and update order data with Dapper
 * over SqlClient and call an AI vision client. HomologarSkuClienteAsync opens its own connection
 * and transaction from a connection string, checks the order's client and the catalog product,
 * then replaces the client's mapping before committing. The tax helpers use a connection and
 * transaction supplied by the caller, and the log reader uses a caller's connection. The PDF
 * extraction relies on instance state: the AI switch, the AI client and the logger.
 */
using Dapper;
using Microsoft.Data.SqlClient;
using EnlaceComercialPro.Modulos.Ventas.Modelos;

namespace EnlaceComercialPro.Modulos.Ventas.Servicios.BuzonOC;

public partial class BuzonOCService : IBuzonOCService
{
    private const string MensajeOcInvalida = "";
    private const string MensajeProductoInvalido = "";
    private const string MensajeSinCodigoNiDescripcion = "";
    private const string MensajeClienteNoEncontrado = "";
    private const string MensajeProductoNoEncontrado = "";
    private const string SqlLimpiarHomologacionPrevia = "";

    private const string EtiquetaImpuestoPrefijo = "";
    private const string EtiquetaImpuestoSufijo = "";

    private const string PromptExtraccionIa = "";
    private const string TipoContenidoPdf = "";
    private const string PrefijoRespuestaErrorIa = "";
    private const string LogRespuestaIaVacia = "";
    private const string LogRespuestaIaNoInterpretable = "";
    private const string LogErrorExtraccionIa = "";

    /// <summary>
    /// Liga el código/descripción del cliente a un producto del catálogo en una sola transacción.
    /// </summary>
    private static async Task<HomologSkuResultado> HomologarSkuClienteAsync(
        int idOcPedido,
        long productId,
        string codigoCliente,
        string descripcionCliente,
        string cs)
    {
        if (idOcPedido <= 0)
            return new HomologSkuResultado { Error = MensajeOcInvalida };

        // The upper bound keeps the later (int)productId cast from overflowing; for example
        // 3000000000 is rejected here rather than wrapping to a negative id.
        if (productId <= 0 || productId > int.MaxValue)
            return new HomologSkuResultado { Error = MensajeProductoInvalido };

        // Either the code or the description is enough, and only both being null or blank is
        // refused; a null description becomes an empty string at the insert.
        if (string.IsNullOrWhiteSpace(codigoCliente) && string.IsNullOrWhiteSpace(descripcionCliente))
            return new HomologSkuResultado { Error = MensajeSinCodigoNiDescripcion };

        await using var cn = new SqlConnection(cs);
        await cn.OpenAsync();
        await using var tx = (SqlTransaction)await cn.BeginTransactionAsync();

        // Each early exit below rolls back explicitly; if an exception escapes instead, disposing
        // the uncommitted transaction ends it.
        long? idCliente = await ObtenerIdClienteDeOcAsync(cn, tx, idOcPedido);
        if (!idCliente.HasValue)
        {
            await tx.RollbackAsync();
            return new HomologSkuResultado { Error = MensajeClienteNoEncontrado };
        }

        SkuCliente? producto = await ObtenerProductoCatalogoAsync(cn, tx, productId);
        if (producto == null)
        {
            await tx.RollbackAsync();
            return new HomologSkuResultado { Error = MensajeProductoNoEncontrado };
        }

        // The clearing statement, completed by appending the client id, runs before the insert in
        // the same transaction, so if the insert throws neither change is committed.
        await cn.ExecuteAsync(SqlLimpiarHomologacionPrevia + idCliente.Value.ToString(), transaction: tx);
        await InsertarHomologacionSkuAsync(cn, tx, idCliente.Value, codigoCliente, descripcionCliente ?? "", (int)productId);
        await tx.CommitAsync();

        // The product fields come from the catalog row read earlier, not from the inserted
        // mapping.
        return new HomologSkuResultado
        {
            Ok = true,
            ProductID = producto.ProductID,
            ProductKey = producto.ProductKey,
            ProductName = producto.ProductName
        };
    }

    /// <summary>Impuesto vigente de la OC, sólo si está entre las opciones ofrecidas.</summary>
    private static async Task<(int?, string?)> ResolverImpuestoVigenteAsync(
        SqlConnection c,
        int idOcPedido,
        SqlTransaction tx,
        IReadOnlyCollection<BuzonImpuestoOpcion> opciones)
    {
        (int? IdImpuesto, string Nombre) actual = await ObtenerImpuestoOcAsync(c, idOcPedido, tx);
        // A tax set on the order that is not among the offered options gives (null, null), so
        // nothing is preselected; a match returns its id and its name between the label prefix and
        // suffix.
        if (actual.IdImpuesto.HasValue && opciones.Any(o => o.TaxTypeID == actual.IdImpuesto.Value))
            return (actual.IdImpuesto, EtiquetaImpuestoPrefijo + actual.Nombre + EtiquetaImpuestoSufijo);

        return (null, null);
    }

    /// <summary>Opciones de impuesto aplicables según el IVA de la OC, con sus retenciones.</summary>
    private static async Task<List<BuzonImpuestoOpcion>> ListarOpcionesImpuestoAsync(
        decimal? ivaOc,
        SqlConnection c,
        SqlTransaction tx)
    {
        // A tax is kept when the order has no VAT, the tax has no rate, or both rates are equal;
        // with ivaOc 0.16 a tax rated 0.08 is dropped while one without a rate stays.
        List<(int Id, string Nombre, decimal? Tasa)> impuestos = (await ListarImpuestosAsync(c, tx))
            .Where(t => !ivaOc.HasValue || !t.Item3.HasValue || t.Item3 == ivaOc)
            .Select(t => (t.Item1, t.Item2, t.Item3))
            .ToList();
        // Returning here skips the withholdings query when no tax passes the filter.
        if (impuestos.Count == 0)
            return new List<BuzonImpuestoOpcion>();

        List<(int IdImpuesto, int IdRetencion, string Nombre, decimal Tasa)> retenciones =
            (await ListarRetencionesAsync(c, impuestos.Select(t => t.Id).ToArray(), tx))
            .Select(r => (r.Item1, r.Item2, r.Item3, r.Item4))
            .ToList();

        // Each option gets the names of the withholdings with its tax id, in query order; a tax
        // without any gets an empty list.
        return impuestos.Select(t => new BuzonImpuestoOpcion
        {
            TaxTypeID = t.Id,
            Nombre = t.Nombre,
            Traslado = t.Tasa ?? 0m,
            Retenciones = retenciones.Where(r => r.IdImpuesto == t.Id).Select(r => new BuzonRetencion { Nombre = r.Nombre, Porcentaje = r.Tasa }).ToList()
        }).ToList();
    }

    /// <summary>Bitácora del correo entrante; vacía si no se puede leer.</summary>
    private static async Task<List<BuzonBitacora>> ListarBitacoraEntranteAsync(SqlConnection c, int idEntrante)
    {
        // Any exception from the query is swallowed and yields an empty list, so a failing log
        // read does not stop the caller.
        try
        {
            return (await ListarBitacoraAsync(c, idEntrante)).ToList();
        }
        catch
        {
            return new List<BuzonBitacora>();
        }
    }

    /// <summary>Extrae la OC del PDF con el proveedor de IA (visión); null si no está habilitada o falla.</summary>
    private async Task<OcExtraida?> ExtraerConIAAsync(byte[] pdf, string archivo)
    {
        // With AI disabled the client is never called.
        if (!IaHabilitada)
            return null;

        try
        {
            string respuesta = await _ia.GetVisionCompletionAsync(PromptExtraccionIa, pdf, TipoContenidoPdf, null);
            // Blank replies and replies starting with the error prefix, compared ignoring case,
            // are logged with the file name and give null.
            if (string.IsNullOrWhiteSpace(respuesta)
                || respuesta.StartsWith(PrefijoRespuestaErrorIa, StringComparison.OrdinalIgnoreCase))
            {
                _logger.LogWarning(LogRespuestaIaVacia, archivo);
                return null;
            }

            // An unparsable reply is logged and null is returned through oc.
            OcExtraida? oc = ParsearOcExtraida(respuesta);
            if (oc == null)
                _logger.LogWarning(LogRespuestaIaNoInterpretable, archivo);

            return oc;
        }
        catch (Exception ex)
        {
            // Any exception from the call or the parsing is logged as a warning and becomes null,
            // so callers only handle a null result.
            _logger.LogWarning(ex, LogErrorExtraccionIa, archivo);
            return null;
        }
    }
}
