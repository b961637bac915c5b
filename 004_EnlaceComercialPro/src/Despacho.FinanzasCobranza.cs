/*
 * Forwards calls to payment-receipt, reconciliation, statement, card-payment, invoice-rebuild and
 * purchase routines, and to a few framework members. Each call goes through a static method whose
 * last parameter is an Int32 selector. Most methods pass their other arguments through in the same
 * order and return the callee's result or task untouched, so exceptions, nulls and cancellation
 * reach the caller exactly as the callee raises them. Where a method has a switch, the selector
 * picks one of several callees with the same signature, and any value not named in a case,
 * including zero or a negative number, goes to the default branch. No field or state is kept:
 * connections and transactions belong to the caller, who opens, commits and disposes them.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;

internal static partial class Despacho
{
    /// <summary>
    /// Uses whatever == the Recomendacion type defines. For a class without an overloaded operator
    /// that means the same instance, for a record it compares member values, and two nulls always
    /// compare equal.
    /// </summary>
    internal static bool CompararRecomendacion(global::EnlaceComercialPro.Modulos.Finanzas.Servicios.TableroFinancieroAnalisis.Recomendacion left, global::EnlaceComercialPro.Modulos.Finanzas.Servicios.TableroFinancieroAnalisis.Recomendacion right, Int32 selector)
    {
        return left == right;
    }


    /// <summary>
    /// Passes reference, client factory, id, both strings, logger and token to RegistrarAsync in
    /// that order. The task is returned without being awaited, so cancellation and faults show up
    /// only when the caller awaits it.
    /// </summary>
    internal static Task<global::EnlaceComercialPro.Modulos.Finanzas.Servicios.MercadoPago.MpRegistroResultado> RegistrarCobroMpAsync(String reference, Func<HttpClient> clientFactory, Int32 id, String first, String second, ILogger logger, CancellationToken cancellationToken, Int32 selector)
    {
        return global::EnlaceComercialPro.Modulos.Finanzas.Servicios.MercadoPago.MpRegistroCobro.RegistrarAsync(reference, clientFactory, id, first, second, logger, cancellationToken);
    }


    /// <summary>
    /// Returns the magnitude, e.g. -1500 becomes 1500 and 1500 stays 1500. Math.Abs throws
    /// OverflowException for Int64.MinValue, because its positive counterpart does not fit in an
    /// Int64.
    /// </summary>
    internal static Int64 ValorAbsolutoLargo(Int64 value, Int32 selector)
    {
        return Math.Abs(value);
    }


    /// <summary>
    /// Reads the card-payment configuration through the given connection. Whether that connection
    /// must already be open is left to LeerConfigAsync.
    /// </summary>
    internal static Task<global::EnlaceComercialPro.Modulos.Finanzas.Servicios.MercadoPago.MpConfigCobro> ConfigCobroMpAsync(SqlConnection connection, Int32 selector)
    {
        return global::EnlaceComercialPro.Modulos.Finanzas.Servicios.MercadoPago.MpRegistroCobro.LeerConfigAsync(connection);
    }


    /// <summary>
    /// Follows the same == rule as the comparer above: reference identity for a plain class, value
    /// equality for a record.
    /// </summary>
    internal static bool CompararPeriodoEstadoCuenta(global::EnlaceComercialPro.Modulos.Finanzas.Modelos.EstadoCuentaPeriodo left, global::EnlaceComercialPro.Modulos.Finanzas.Modelos.EstadoCuentaPeriodo right, Int32 selector)
    {
        return left == right;
    }


    /// <summary>
    /// No null check is done before comparing. Under the default operator, a null on one side gives
    /// true only when the other side is null too.
    /// </summary>
    internal static bool CompararActualizarPago(global::EnlaceComercialPro.Modulos.Finanzas.Modelos.ActualizarPagoRequest left, global::EnlaceComercialPro.Modulos.Finanzas.Modelos.ActualizarPagoRequest right, Int32 selector)
    {
        return left == right;
    }


    /// <summary>
    /// Two separately built requests with identical contents are equal only if ConciliacionRequest
    /// defines value equality.
    /// </summary>
    internal static bool CompararConciliacion(global::EnlaceComercialPro.Modulos.Finanzas.Modelos.ConciliacionRequest left, global::EnlaceComercialPro.Modulos.Finanzas.Modelos.ConciliacionRequest right, Int32 selector)
    {
        return left == right;
    }


    /// <summary>
    /// Returns the result of == unchanged. Passing the same instance twice always gives true.
    /// </summary>
    internal static bool CompararPagoParcial(global::EnlaceComercialPro.Modulos.Finanzas.Modelos.PagoParcialRequest left, global::EnlaceComercialPro.Modulos.Finanzas.Modelos.PagoParcialRequest right, Int32 selector)
    {
        return left == right;
    }


    /// <summary>
    /// Compares invoice-payment detail objects with the same default-or-overloaded == semantics as
    /// the other comparers.
    /// </summary>
    internal static bool CompararDetalleFacturaPago(global::EnlaceComercialPro.Modulos.Finanzas.Modelos.DetalleFacturaPago left, global::EnlaceComercialPro.Modulos.Finanzas.Modelos.DetalleFacturaPago right, Int32 selector)
    {
        return left == right;
    }


    /// <summary>
    /// Same comparison shape, applied to PagoSinAplicarRequest.
    /// </summary>
    internal static bool CompararPagoSinAplicar(global::EnlaceComercialPro.Modulos.Finanzas.Modelos.PagoSinAplicarRequest left, global::EnlaceComercialPro.Modulos.Finanzas.Modelos.PagoSinAplicarRequest right, Int32 selector)
    {
        return left == right;
    }


    /// <summary>
    /// Same comparison shape, applied to ContraReciboAgrupado.
    /// </summary>
    internal static bool CompararContraReciboAgrupado(global::EnlaceComercialPro.Modulos.Finanzas.Modelos.ContraReciboAgrupado left, global::EnlaceComercialPro.Modulos.Finanzas.Modelos.ContraReciboAgrupado right, Int32 selector)
    {
        return left == right;
    }


    /// <summary>
    /// GDI+ may read image data from the stream lazily, so the stream must stay open for as long as
    /// the returned Image is used. Throws ArgumentException when the bytes are not a supported
    /// image format. The caller owns and disposes the Image.
    /// </summary>
    internal static global::System.Drawing.Image ImagenDeFlujo(Stream stream, Int32 selector)
    {
        return global::System.Drawing.Image.FromStream(stream);
    }


    /// <summary>
    /// The returned Graphics draws onto the image in place and must be disposed by the caller.
    /// Graphics.FromImage throws for images with an indexed pixel format, such as many 8-bit PNG or
    /// GIF files.
    /// </summary>
    internal static global::System.Drawing.Graphics GraficosDeImagen(global::System.Drawing.Image image, Int32 selector)
    {
        return global::System.Drawing.Graphics.FromImage(image);
    }


    /// <summary>
    /// Color.White has alpha, red, green and blue all at 255, so it is fully opaque.
    /// </summary>
    internal static global::System.Drawing.Color ColorBlanco(Int32 selector)
    {
        return global::System.Drawing.Color.White;
    }


    /// <summary>
    /// Each call returns a new array of the installed encoders. The JPEG encoder is the entry whose
    /// FormatID equals ImageFormat.Jpeg.Guid, and CompararGuid can make that Guid comparison.
    /// </summary>
    internal static global::System.Drawing.Imaging.ImageCodecInfo[] CodificadoresImagen(Int32 selector)
    {
        return global::System.Drawing.Imaging.ImageCodecInfo.GetImageEncoders();
    }


    /// <summary>
    /// Returns true only if every task finished within the timeout, and false if time ran out
    /// first. A timeout of -1 waits without limit and 0 only checks. If any task faulted or was
    /// cancelled, it throws AggregateException instead of returning. The calling thread is blocked
    /// while it waits.
    /// </summary>
    internal static bool EsperarTareas(Task[] tasks, Int32 millisecondsTimeout, Int32 selector)
    {
        return Task.WaitAll(tasks, millisecondsTimeout);
    }


    /// <summary>
    /// Selector 1 runs EsXlsx and every other value, including 0, runs EsPdf. The span is
    /// read-only, so neither check can change the bytes.
    /// </summary>
    internal static bool EsFormatoArchivo(ReadOnlySpan<Byte> data, Int32 selector)
    {
        switch (selector)
        {
            case 1:
                return global::EnlaceComercialPro.Modulos.Finanzas.Servicios.EstadoBancoReglas.EsXlsx(data);
            default:
                return global::EnlaceComercialPro.Modulos.Finanzas.Servicios.ComprobantePagoPdf.EsPdf(data);
        }
    }


    /// <summary>
    /// ImageFormat.Jpeg is a shared static instance; its Guid is the value that encoder lookups
    /// match against.
    /// </summary>
    internal static global::System.Drawing.Imaging.ImageFormat FormatoJpeg(Int32 selector)
    {
        return global::System.Drawing.Imaging.ImageFormat.Jpeg;
    }


    /// <summary>
    /// Guid == compares all 128 bits by value, so two Guids parsed separately from the same text
    /// are equal.
    /// </summary>
    internal static bool CompararGuid(Guid left, Guid right, Int32 selector)
    {
        return left == right;
    }


    /// <summary>
    /// No transaction is passed, so this update is not enlisted in any transaction the caller may
    /// hold through the other methods.
    /// </summary>
    internal static Task ActualizarPagoCrAsync(global::System.Data.IDbConnection connection, String folio, Decimal amount, String text, Int32 selector)
    {
        return global::EnlaceComercialPro.Modulos.Finanzas.Datos.ContraReciboPagosDatos.ActualizarAsync(connection, folio, amount, text);
    }


    /// <summary>
    /// The paging numbers go through unchanged, so BuscarAsync decides whether page is zero- or
    /// one-based and how large pageSize may be. Rows come back as IEnumerable&lt;object&gt;, so
    /// callers cast them or read them dynamically.
    /// </summary>
    internal static Task<IEnumerable<global::System.Object>> BuscarContraRecibosAsync(global::System.Data.IDbConnection connection, Nullable<Int32> id, String first, String second, String third, String fourth, Int32 page, Int32 pageSize, Int32 selector)
    {
        return global::EnlaceComercialPro.Modulos.Finanzas.Datos.ContraReciboConsultasDatos.BuscarAsync(connection, id, first, second, third, fourth, page, pageSize);
    }


    /// <summary>
    /// The DateTime? return lets Interpretar report text it cannot read as having no value. Callers
    /// should test HasValue before using the date.
    /// </summary>
    internal static Nullable<DateTime> InterpretarFechaPago(String text, String format, Int32 selector)
    {
        return global::EnlaceComercialPro.Modulos.Finanzas.Servicios.FechaPagoRegla.Interpretar(text, format);
    }


    /// <summary>
    /// The argument order is connection, two strings, then the Int64 id, the same order
    /// FacturaDelClienteAsync takes.
    /// </summary>
    internal static Task<global::System.Object> FacturaDelClienteAsync(global::System.Data.IDbConnection connection, String first, String second, Int64 id, Int32 selector)
    {
        return global::EnlaceComercialPro.Modulos.Finanzas.Datos.ContraReciboPagosDatos.FacturaDelClienteAsync(connection, first, second, id);
    }


    /// <summary>
    /// The folio list is passed as a reference, not a copy. The caller should not change it until
    /// the returned task completes, or FoliosEnCrAsync may see a different set.
    /// </summary>
    internal static Task<Int32> FoliosEnCrAsync(global::System.Data.IDbConnection connection, Int32 id, List<String> folios, Int32 selector)
    {
        return global::EnlaceComercialPro.Modulos.Finanzas.Datos.ContraReciboPagosDatos.FoliosEnCrAsync(connection, id, folios);
    }


    /// <summary>
    /// Amount comes before the Int64 id, so swapping them fails to compile only when the values are
    /// not implicitly convertible.
    /// </summary>
    internal static Task<String> PagoSinCrRecienteAsync(global::System.Data.IDbConnection connection, Decimal amount, Int64 id, Int32 selector)
    {
        return global::EnlaceComercialPro.Modulos.Finanzas.Datos.ContraReciboPagosDatos.PagoSinCrRecienteAsync(connection, amount, id);
    }


    /// <summary>
    /// The order is id, folio, amount, four strings, the optional date and finally the transaction,
    /// matching InsertarAsync. Swapping two of the same-typed strings still compiles, so the order
    /// must be kept by hand.
    /// </summary>
    internal static Task InsertarPagoCrAsync(global::System.Data.IDbConnection connection, Int32 id, String folio, decimal amount, String first, String second, String third, String fourth, Nullable<DateTime> date, global::System.Data.IDbTransaction transaction, Int32 selector)
    {
        return global::EnlaceComercialPro.Modulos.Finanzas.Datos.ContraReciboPagosDatos.InsertarAsync(connection, id, folio, amount, first, second, third, fourth, date, transaction);
    }


    /// <summary>
    /// Selector 1 calls SoporteReferenciasDatos.ResetearAsync and 2 calls
    /// ConfiguracionCrmDatos.ResetearAsync. Any other value calls
    /// ContraReciboAgendaDatos.AsegurarTablaAsync. All three receive the caller's transaction.
    /// </summary>
    internal static Task ResetearOAsegurarTablaAsync(global::System.Data.IDbConnection connection, global::System.Data.IDbTransaction transaction, Int32 selector)
    {
        switch (selector)
        {
            case 1:
                return global::EnlaceComercialPro.Modulos.Soporte.Datos.SoporteReferenciasDatos.ResetearAsync(connection, transaction);
            case 2:
                return global::EnlaceComercialPro.Modulos.Crm.Datos.ConfiguracionCrmDatos.ResetearAsync(connection, transaction);
            default:
                return global::EnlaceComercialPro.Modulos.Finanzas.Datos.ContraReciboAgendaDatos.AsegurarTablaAsync(connection, transaction);
        }
    }


    /// <summary>
    /// A null result from FechaAsync comes back as null; it is not turned into a default date here.
    /// </summary>
    internal static Task<Nullable<DateTime>> FechaContraReciboAsync(global::System.Data.IDbConnection connection, global::System.Data.IDbTransaction transaction, Int32 id, Int32 selector)
    {
        return global::EnlaceComercialPro.Modulos.Finanzas.Datos.ContraReciboEscrituraDatos.FechaAsync(connection, transaction, id);
    }


    /// <summary>
    /// Filters on one Int32 id and two strings, all passed as given to FacturasPendientesAsync.
    /// </summary>
    internal static Task<IEnumerable<global::System.Object>> FacturasPendientesCrAsync(global::System.Data.IDbConnection connection, Int32 id, String first, String second, Int32 selector)
    {
        return global::EnlaceComercialPro.Modulos.Finanzas.Datos.ContraReciboConsultasDatos.FacturasPendientesAsync(connection, id, first, second);
    }


    /// <summary>
    /// Selector 1 calls ContraReciboPagosDatos.FacturasPendientesEnCrAsync. Every other value calls
    /// ContraReciboConsultasDatos.HistorialPagosRecientesAsync. A null id is passed along as is,
    /// leaving its meaning to the callee.
    /// </summary>
    internal static Task<IEnumerable<global::System.Object>> PendientesOHistorialCrAsync(global::System.Data.IDbConnection connection, Nullable<Int32> id, Int32 selector)
    {
        switch (selector)
        {
            case 1:
                return global::EnlaceComercialPro.Modulos.Finanzas.Datos.ContraReciboPagosDatos.FacturasPendientesEnCrAsync(connection, id);
            default:
                return global::EnlaceComercialPro.Modulos.Finanzas.Datos.ContraReciboConsultasDatos.HistorialPagosRecientesAsync(connection, id);
        }
    }


    /// <summary>
    /// Folio and an optional Int64 id go to PagosFacturaAsync; a null id is passed through
    /// unchanged.
    /// </summary>
    internal static Task<IEnumerable<global::System.Object>> PagosFacturaCrAsync(global::System.Data.IDbConnection connection, String folio, Nullable<Int64> id, Int32 selector)
    {
        return global::EnlaceComercialPro.Modulos.Finanzas.Datos.ContraReciboConsultasDatos.PagosFacturaAsync(connection, folio, id);
    }


    /// <summary>
    /// Same folio and optional id shape as PagosFacturaCrAsync, but returns the single string produced by
    /// RepXmlRutaAsync.
    /// </summary>
    internal static Task<String> RutaRepXmlAsync(global::System.Data.IDbConnection connection, String folio, Nullable<Int64> id, Int32 selector)
    {
        return global::EnlaceComercialPro.Modulos.Finanzas.Datos.ContraReciboConsultasDatos.RepXmlRutaAsync(connection, folio, id);
    }


    /// <summary>
    /// Fifteen numbered callees share the shape (connection, transaction, Int64 id) returning
    /// Task&lt;int&gt;, so the selector alone decides which one runs. 1 is
    /// CrearCrPagoSinAplicarAsync, 2 to 9 are FacturasModificarDatos members, 10 is
    /// TomarTransaccionAsync, 11 is BorrarPartidaSatAsync, 12 is CandadoFechaAsync and 13 to 15 are
    /// ComprasAutorizacionDatos members. Any other value, e.g. 0 or 16, runs BloquearClienteAsync,
    /// so a mistyped selector runs that call instead of failing.
    /// </summary>
    internal static Task<Int32> EjecutarPorIdEnTxAsync(global::System.Data.IDbConnection connection, global::System.Data.IDbTransaction transaction, Int64 id, Int32 selector)
    {
        switch (selector)
        {
            case 1:
                return global::EnlaceComercialPro.Modulos.Finanzas.Datos.ContraReciboPagosDatos.CrearCrPagoSinAplicarAsync(connection, transaction, id);
            case 2:
                return global::EnlaceComercialPro.Modulos.Facturacion.Datos.FacturasModificarDatos.CompletarRfcVacioAsync(connection, transaction, id);
            case 3:
                return global::EnlaceComercialPro.Modulos.Facturacion.Datos.FacturasModificarDatos.CompletarEmisorAsync(connection, transaction, id);
            case 4:
                return global::EnlaceComercialPro.Modulos.Facturacion.Datos.FacturasModificarDatos.CfdFilasAsync(connection, transaction, id);
            case 5:
                return global::EnlaceComercialPro.Modulos.Facturacion.Datos.FacturasModificarDatos.CfdiSatFilasAsync(connection, transaction, id);
            case 6:
                return global::EnlaceComercialPro.Modulos.Facturacion.Datos.FacturasModificarDatos.BorrarResumenImpuestosAsync(connection, transaction, id);
            case 7:
                return global::EnlaceComercialPro.Modulos.Facturacion.Datos.FacturasModificarDatos.BorrarPartidasSatAsync(connection, transaction, id);
            case 8:
                return global::EnlaceComercialPro.Modulos.Facturacion.Datos.FacturasModificarDatos.BorrarDetalleImpuestosAsync(connection, transaction, id);
            case 9:
                return global::EnlaceComercialPro.Modulos.Facturacion.Datos.FacturasModificarDatos.BorrarPartidasAsync(connection, transaction, id);
            case 10:
                return global::EnlaceComercialPro.Modulos.Facturacion.Datos.FacturasCandadoDatos.TomarTransaccionAsync(connection, transaction, id);
            case 11:
                return global::EnlaceComercialPro.Modulos.Facturacion.Datos.FacturasClonarCamposDatos.BorrarPartidaSatAsync(connection, transaction, id);
            case 12:
                return global::EnlaceComercialPro.Modulos.Facturacion.Datos.PagosEdicionDatos.CandadoFechaAsync(connection, transaction, id);
            case 13:
                return global::EnlaceComercialPro.Modulos.Compras.Datos.ComprasAutorizacionDatos.PagosAplicadosAsync(connection, transaction, id);
            case 14:
                return global::EnlaceComercialPro.Modulos.Compras.Datos.ComprasAutorizacionDatos.BorrarAutorizacionAsync(connection, transaction, id);
            case 15:
                return global::EnlaceComercialPro.Modulos.Compras.Datos.ComprasAutorizacionDatos.LockAsync(connection, transaction, id);
            default:
                return global::EnlaceComercialPro.Modulos.Finanzas.Datos.ContraReciboEscrituraDatos.BloquearClienteAsync(connection, transaction, id);
        }
    }


    /// <summary>
    /// The two Int64 values and three strings must follow the callee's order exactly; the nullable
    /// int result is returned unchanged.
    /// </summary>
    internal static Task<Nullable<Int32>> OtroCrConFacturaAsync(global::System.Data.IDbConnection connection, global::System.Data.IDbTransaction transaction, Int32 id, Int64 first, Int64 second, String third, String fourth, String fifth, Int32 selector)
    {
        return global::EnlaceComercialPro.Modulos.Finanzas.Datos.ContraReciboEscrituraDatos.OtroCrConFacturaAsync(connection, transaction, id, first, second, third, fourth, fifth);
    }


    /// <summary>
    /// Updates the given MaestroContraRecibo record for the id inside the caller's transaction.
    /// </summary>
    internal static Task ActualizarMaestroCrAsync(global::System.Data.IDbConnection connection, global::System.Data.IDbTransaction transaction, global::EnlaceComercialPro.Models.MaestroContraRecibo record, Int32 id, Int32 selector)
    {
        return global::EnlaceComercialPro.Modulos.Finanzas.Datos.ContraReciboEscrituraDatos.ActualizarAsync(connection, transaction, record, id);
    }


    /// <summary>
    /// Inserts the record inside the caller's transaction and returns the Int32 that InsertarAsync
    /// produces.
    /// </summary>
    internal static Task<Int32> InsertarMaestroCrAsync(global::System.Data.IDbConnection connection, global::System.Data.IDbTransaction transaction, global::EnlaceComercialPro.Models.MaestroContraRecibo record, Int32 selector)
    {
        return global::EnlaceComercialPro.Modulos.Finanzas.Datos.ContraReciboEscrituraDatos.InsertarAsync(connection, transaction, record);
    }


    /// <summary>
    /// Parameter types alternate between string and int, and end with an Int64, mirroring
    /// InsertarDetalleAsync's signature.
    /// </summary>
    internal static Task InsertarDetalleCrAsync(global::System.Data.IDbConnection connection, global::System.Data.IDbTransaction transaction, String first, Int32 second, String third, Int32 fourth, Int64 fifth, Int32 selector)
    {
        return global::EnlaceComercialPro.Modulos.Finanzas.Datos.ContraReciboEscrituraDatos.InsertarDetalleAsync(connection, transaction, first, second, third, fourth, fifth);
    }


    /// <summary>
    /// The Int64 id, the Int32 number and the text go to MarcarFacturaAsync inside the caller's
    /// transaction.
    /// </summary>
    internal static Task MarcarFacturaCrAsync(global::System.Data.IDbConnection connection, global::System.Data.IDbTransaction transaction, Int64 id, Int32 number, String text, Int32 selector)
    {
        return global::EnlaceComercialPro.Modulos.Finanzas.Datos.ContraReciboEscrituraDatos.MarcarFacturaAsync(connection, transaction, id, number, text);
    }


    /// <summary>
    /// Calls ContraReciboAgendaDatos.CapturarFacturaAsync with a non-nullable date, so the caller
    /// must always supply one.
    /// </summary>
    internal static Task CapturarFacturaAgendaAsync(global::System.Data.IDbConnection connection, global::System.Data.IDbTransaction transaction, Int32 id, String folio, Int64 number, DateTime date, Int32 selector)
    {
        return global::EnlaceComercialPro.Modulos.Finanzas.Datos.ContraReciboAgendaDatos.CapturarFacturaAsync(connection, transaction, id, folio, number, date);
    }


    /// <summary>
    /// Synchronous: Leer turns the text into a list of RemisionLinea, and the caller gets that list
    /// directly.
    /// </summary>
    internal static List<global::EnlaceComercialPro.Models.RemisionLinea> LeerRemisionDetalle(String text, Int32 selector)
    {
        return global::EnlaceComercialPro.Modulos.Ventas.Servicios.RemisionDetalle.Leer(text);
    }


    /// <summary>
    /// Reads DetalleMarcaCR rows for the id through the caller's transaction, so it sees that
    /// transaction's uncommitted writes.
    /// </summary>
    internal static Task<IEnumerable<global::EnlaceComercialPro.Modulos.Finanzas.Modelos.DetalleMarcaCR>> DetallesMarcaCrAsync(global::System.Data.IDbConnection connection, global::System.Data.IDbTransaction transaction, Int32 id, Int32 selector)
    {
        return global::EnlaceComercialPro.Modulos.Finanzas.Datos.ContraReciboEscrituraDatos.DetallesAsync(connection, transaction, id);
    }


    /// <summary>
    /// Calls QuitarMarcaAsync with the id first, then two strings.
    /// </summary>
    internal static Task QuitarMarcaCrAsync(global::System.Data.IDbConnection connection, global::System.Data.IDbTransaction transaction, Int64 id, String first, String second, Int32 selector)
    {
        return global::EnlaceComercialPro.Modulos.Finanzas.Datos.ContraReciboEscrituraDatos.QuitarMarcaAsync(connection, transaction, id, first, second);
    }


    /// <summary>
    /// Calls QuitarMarcaPorFolioAsync, where the Int64 id sits between the second and third
    /// strings; that position must be kept.
    /// </summary>
    internal static Task QuitarMarcaPorFolioCrAsync(global::System.Data.IDbConnection connection, global::System.Data.IDbTransaction transaction, String first, String second, Int64 id, String third, String fourth, Int32 selector)
    {
        return global::EnlaceComercialPro.Modulos.Finanzas.Datos.ContraReciboEscrituraDatos.QuitarMarcaPorFolioAsync(connection, transaction, first, second, id, third, fourth);
    }


    /// <summary>
    /// Forwards the nullable id to FolioRecepcionAsync; no default is substituted for null here.
    /// </summary>
    internal static Task<String> FolioRecepcionAsync(global::System.Data.IDbConnection connection, Nullable<Int32> id, Int32 selector)
    {
        return global::EnlaceComercialPro.Modulos.Finanzas.Datos.ContraReciboConsultasDatos.FolioRecepcionAsync(connection, id);
    }


    /// <summary>
    /// The Int32 id comes last here, unlike the Int64 id in FacturaDelClienteAsync, which also takes two strings.
    /// </summary>
    internal static Task<global::System.Object> FacturaPorFolioCrAsync(global::System.Data.IDbConnection connection, String first, String second, Int32 id, Int32 selector)
    {
        return global::EnlaceComercialPro.Modulos.Finanzas.Datos.ContraReciboConsultasDatos.FacturaPorFolioAsync(connection, first, second, id);
    }


    /// <summary>
    /// Returns a concrete List of candidate invoices read through the caller's transaction.
    /// </summary>
    internal static Task<List<global::EnlaceComercialPro.Modulos.Finanzas.Modelos.FacturaCandidataCR>> CandidatasFolioCrAsync(global::System.Data.IDbConnection connection, global::System.Data.IDbTransaction transaction, String first, String second, Int64 id, Int32 selector)
    {
        return global::EnlaceComercialPro.Modulos.Finanzas.Datos.ContraReciboEscrituraDatos.CandidatasFolioAsync(connection, transaction, first, second, id);
    }


    /// <summary>
    /// Calls FacturasDeOtroClienteAsync with the same arguments as CandidatasFolioCrAsync, but returns a count
    /// instead of rows.
    /// </summary>
    internal static Task<Int32> FacturasDeOtroClienteAsync(global::System.Data.IDbConnection connection, global::System.Data.IDbTransaction transaction, String first, String second, Int64 id, Int32 selector)
    {
        return global::EnlaceComercialPro.Modulos.Finanzas.Datos.ContraReciboEscrituraDatos.FacturasDeOtroClienteAsync(connection, transaction, first, second, id);
    }


    /// <summary>
    /// Synchronous call to Importes, which reads decimal amounts out of the text.
    /// </summary>
    internal static List<Decimal> ImportesComprobantePago(String text, Int32 selector)
    {
        return global::EnlaceComercialPro.Modulos.Finanzas.Servicios.ComprobantePagoPdf.Importes(text);
    }


    /// <summary>
    /// The List&lt;decimal&gt; from ImportesComprobantePago fits this first parameter, so the two calls can be
    /// chained; the total may be null.
    /// </summary>
    internal static List<Decimal> ImportesACasar(List<Decimal> amounts, Nullable<Decimal> total, Int32 selector)
    {
        return global::EnlaceComercialPro.Modulos.Finanzas.Servicios.ComprobantePagoPdf.ImportesACasar(amounts, total);
    }


    /// <summary>
    /// Calls Extraer, which builds a DatosComprobantePago from the text.
    /// </summary>
    internal static global::EnlaceComercialPro.Modulos.Finanzas.Servicios.DatosComprobantePago ExtraerComprobantePago(String text, Int32 selector)
    {
        return global::EnlaceComercialPro.Modulos.Finanzas.Servicios.ComprobantePagoPdf.Extraer(text);
    }


    /// <summary>
    /// Looks up a receipt by amount and an optional id; the untyped result must be cast by the
    /// caller.
    /// </summary>
    internal static Task<global::System.Object> CrQueCasaConMontoAsync(global::System.Data.IDbConnection connection, Decimal amount, Nullable<Int32> id, Int32 selector)
    {
        return global::EnlaceComercialPro.Modulos.Finanzas.Datos.ContraReciboPagosDatos.CrQueCasaConMontoAsync(connection, amount, id);
    }


    /// <summary>
    /// Returns the strings from AcusesDelClienteAsync for the Int64 id.
    /// </summary>
    internal static Task<IEnumerable<String>> AcusesDelClienteAsync(global::System.Data.IDbConnection connection, Int64 id, Int32 selector)
    {
        return global::EnlaceComercialPro.Modulos.Finanzas.Datos.ContraReciboPagosDatos.AcusesDelClienteAsync(connection, id);
    }


    /// <summary>
    /// The tuple elements are unnamed here, so callers read the attachment list as Item1 and the
    /// string as Item2.
    /// </summary>
    internal static Task<(List<global::EnlaceComercialPro.Modulos.Finanzas.Servicios.ContraReciboCorreoServicio.Adjunto>, String)> LeerAdjuntosCorreoCrAsync(IList<global::Microsoft.AspNetCore.Http.IFormFile> files, Int32 selector)
    {
        return global::EnlaceComercialPro.Modulos.Finanzas.Servicios.ContraReciboCorreoServicio.LeerAdjuntosAsync(files);
    }


    /// <summary>
    /// The nullable result lets a session with no customer id be told apart from a real id.
    /// </summary>
    internal static Nullable<Int32> ClienteDeLaSesion(global::System.Security.Claims.ClaimsPrincipal user, Int32 selector)
    {
        return global::EnlaceComercialPro.Modulos.Finanzas.Servicios.EstadoCuentaReglas.ClienteDeLaSesion(user);
    }


    /// <summary>
    /// ArmarAsync receives the flag and the optional id last. Its EstadoCuentaDocumento result is
    /// the input that MostrarEstadoCuenta expects.
    /// </summary>
    internal static Task<global::EnlaceComercialPro.Modulos.Finanzas.Modelos.EstadoCuentaDocumento> ArmarEstadoCuentaAsync(String first, Int32 id, String second, String third, Boolean flag, Nullable<Int32> optionalId, Int32 selector)
    {
        return global::EnlaceComercialPro.Modulos.Finanzas.Servicios.EstadoCuentaServicio.ArmarAsync(first, id, second, third, flag, optionalId);
    }


    /// <summary>
    /// Mostrar receives the controller itself, so the returned ViewResult is built in that
    /// controller's context.
    /// </summary>
    internal static global::Microsoft.AspNetCore.Mvc.ViewResult MostrarEstadoCuenta(global::Microsoft.AspNetCore.Mvc.Controller controller, global::EnlaceComercialPro.Modulos.Finanzas.Modelos.EstadoCuentaDocumento document, Int32 selector)
    {
        return global::EnlaceComercialPro.Modulos.Finanzas.Controllers.EstadoCuentaVista.Mostrar(controller, document);
    }


    /// <summary>
    /// In LINQ to XML, child names only match when they carry the right namespace, so ns must be
    /// the namespace of the CFDI document being read.
    /// </summary>
    internal static String CadenaOriginalCfdi(global::System.Xml.Linq.XElement element, global::System.Xml.Linq.XNamespace ns, String text, Int32 selector)
    {
        return global::EnlaceComercialPro.Modulos.Finanzas.Servicios.CfdiCadenaOriginal.Construir(element, ns, text);
    }


    /// <summary>
    /// Convert.ToDecimal returns 0 for null and throws InvalidCastException for DBNull.Value.
    /// Strings are parsed with the provider, e.g. "1234.50" under the invariant culture gives
    /// 1234.50m. Values outside the decimal range throw OverflowException.
    /// </summary>
    internal static decimal DecimalDeObjeto(global::System.Object value, IFormatProvider provider, Int32 selector)
    {
        return global::System.Convert.ToDecimal(value, provider);
    }


    /// <summary>
    /// Selector 1 calls PortalProveedorDatos.OcultarCargasDeOcsEliminadasAsync; any other value
    /// calls ConciliacionDatos.AsegurarTablaAsync. Neither call receives a transaction.
    /// </summary>
    internal static Task PrepararConciliacionAsync(global::System.Data.IDbConnection connection, Int32 selector)
    {
        switch (selector)
        {
            case 1:
                return global::EnlaceComercialPro.Modulos.Compras.Datos.PortalProveedorDatos.OcultarCargasDeOcsEliminadasAsync(connection);
            default:
                return global::EnlaceComercialPro.Modulos.Finanzas.Datos.ConciliacionDatos.AsegurarTablaAsync(connection);
        }
    }


    /// <summary>
    /// Two ints, two strings, an amount and two more strings go to ConciliacionDatos.InsertarAsync
    /// inside the caller's transaction.
    /// </summary>
    internal static Task InsertarConciliacionAsync(global::System.Data.IDbConnection connection, global::System.Data.IDbTransaction transaction, Int32 first, Int32 second, String third, String fourth, decimal amount, String fifth, String sixth, Int32 selector)
    {
        return global::EnlaceComercialPro.Modulos.Finanzas.Datos.ConciliacionDatos.InsertarAsync(connection, transaction, first, second, third, fourth, amount, fifth, sixth);
    }


    /// <summary>
    /// Selector 1 calls TasaDelTipoAsync, 2 calls TasaIvaTrasladadoAsync and every other value
    /// calls ConciliacionDatos.AbonoAsync. A null decimal is returned as null, not as zero.
    /// </summary>
    internal static Task<Nullable<decimal>> TasaOAbonoAsync(global::System.Data.IDbConnection connection, global::System.Data.IDbTransaction transaction, Int32 id, Int32 selector)
    {
        switch (selector)
        {
            case 1:
                return global::EnlaceComercialPro.Modulos.Facturacion.Datos.FacturasModificarDatos.TasaDelTipoAsync(connection, transaction, id);
            case 2:
                return global::EnlaceComercialPro.Modulos.Facturacion.Datos.FacturasModificarDatos.TasaIvaTrasladadoAsync(connection, transaction, id);
            default:
                return global::EnlaceComercialPro.Modulos.Finanzas.Datos.ConciliacionDatos.AbonoAsync(connection, transaction, id);
        }
    }


    /// <summary>
    /// The tuple pairs a nullable amount with a string, both passed back exactly as
    /// PagoRecibidoAsync returns them.
    /// </summary>
    internal static Task<(Nullable<decimal>, String)> PagoRecibidoConciliacionAsync(global::System.Data.IDbConnection connection, global::System.Data.IDbTransaction transaction, Int32 id, Int32 selector)
    {
        return global::EnlaceComercialPro.Modulos.Finanzas.Datos.ConciliacionDatos.PagoRecibidoAsync(connection, transaction, id);
    }


    /// <summary>
    /// Same tuple shape as PagoRecibidoConciliacionAsync, but CobroBritevexAsync is keyed by two ints.
    /// </summary>
    internal static Task<(Nullable<decimal>, String)> CobroBritevexAsync(global::System.Data.IDbConnection connection, global::System.Data.IDbTransaction transaction, Int32 first, Int32 second, Int32 selector)
    {
        return global::EnlaceComercialPro.Modulos.Finanzas.Datos.ConciliacionDatos.CobroBritevexAsync(connection, transaction, first, second);
    }


    /// <summary>
    /// The archive must be open in Create or Update mode. A missing source file throws
    /// FileNotFoundException. Repeating an entryName adds a second entry rather than replacing the
    /// first, and a '/' in entryName places the entry in a folder inside the archive.
    /// </summary>
    internal static System.IO.Compression.ZipArchiveEntry AgregarArchivoZip(global::System.IO.Compression.ZipArchive archive, String sourceFileName, String entryName, Int32 selector)
    {
        return global::System.IO.Compression.ZipFileExtensions.CreateEntryFromFile(archive, sourceFileName, entryName);
    }


    /// <summary>
    /// .NET 8 has a single AppDomain per process, so this always returns that same process-wide
    /// instance.
    /// </summary>
    internal static global::System.AppDomain DominioActual(Int32 selector)
    {
        return global::System.AppDomain.CurrentDomain;
    }


    /// <summary>
    /// Whether the from and to dates are inclusive is decided by AbonosAsync.
    /// </summary>
    internal static Task<IEnumerable<global::System.Object>> AbonosConciliacionAsync(global::System.Data.IDbConnection connection, DateTime from, DateTime to, Int32 id, Int32 selector)
    {
        return global::EnlaceComercialPro.Modulos.Finanzas.Datos.ConciliacionDatos.AbonosAsync(connection, from, to, id);
    }


    /// <summary>
    /// Same date-range pattern as AbonosConciliacionAsync, plus a second Int32 filter.
    /// </summary>
    internal static Task<IEnumerable<global::System.Object>> PagosConciliacionAsync(global::System.Data.IDbConnection connection, DateTime from, DateTime to, Int32 first, Int32 second, Int32 selector)
    {
        return global::EnlaceComercialPro.Modulos.Finanzas.Datos.ConciliacionDatos.PagosAsync(connection, from, to, first, second);
    }


    /// <summary>
    /// The whole tuple is nullable, so callers must check for null before reading the header or the
    /// document list.
    /// </summary>
    internal static Task<(global::EnlaceComercialPro.Modulos.Facturacion.Servicios.RepCabecera, List<
    global::EnlaceComercialPro.Modulos.Facturacion.Servicios.RepDocto>)?> LeerRepReconstruccionAsync(global::System.Data.IDbConnection connection, Int64 id, Int32 selector)
    {
        return global::EnlaceComercialPro.Modulos.Facturacion.Datos.RepReconstruccionDatos.LeerAsync(connection, id);
    }


    /// <summary>
    /// A List&lt;RepDocto&gt; from LeerRepReconstruccionAsync can be passed here directly, because List implements
    /// IReadOnlyList.
    /// </summary>
    internal static String ConstruirRepXml(global::EnlaceComercialPro.Modulos.Facturacion.Servicios.RepCabecera header, IReadOnlyList<global::EnlaceComercialPro.Modulos.Facturacion.Servicios.RepDocto> documents, Int32 selector)
    {
        return global::EnlaceComercialPro.Modulos.Facturacion.Servicios.RepXmlReconstruido.Construir(header, documents);
    }


    /// <summary>
    /// Returns a pair of strings from DescripcionesAsync for the id.
    /// </summary>
    internal static Task<(String, String)> DescripcionesRepAsync(global::System.Data.IDbConnection connection, Int64 id, Int32 selector)
    {
        return global::EnlaceComercialPro.Modulos.Facturacion.Datos.RepReconstruccionDatos.DescripcionesAsync(connection, id);
    }


    /// <summary>
    /// Synchronous: TokensRep builds a new string dictionary from the three strings.
    /// </summary>
    internal static Dictionary<String, String> TokensRepFormato(String first, String second, String third, Int32 selector)
    {
        return global::EnlaceComercialPro.Modulos.Facturacion.Servicios.FormatoFacturaReglas.TokensRep(first, second, third);
    }


    /// <summary>
    /// Lists rows between the two dates, filtered by the text.
    /// </summary>
    internal static Task<IEnumerable<global::System.Object>> ListarFacturasBritevexAsync(global::System.Data.IDbConnection connection, DateTime from, DateTime to, String text, Int32 selector)
    {
        return global::EnlaceComercialPro.Modulos.Finanzas.Datos.FacturasBritevexDatos.ListarAsync(connection, from, to, text);
    }


    /// <summary>
    /// All three filters are nullable and are passed through as given.
    /// </summary>
    internal static Task<IEnumerable<global::System.Object>> FacturasPendientesPaqueteAsync(global::System.Data.IDbConnection connection, Nullable<Int32> id, Nullable<DateTime> from, Nullable<DateTime> to, Int32 selector)
    {
        return global::EnlaceComercialPro.Modulos.Finanzas.Datos.CfdiPaqueteDatos.FacturasPendientesAsync(connection, id, from, to);
    }


    /// <summary>
    /// Date range, text and id go to RepsBritevexAsync in that order.
    /// </summary>
    internal static Task<IEnumerable<global::System.Object>> RepsBritevexAsync(global::System.Data.IDbConnection connection, DateTime from, DateTime to, String text, Int32 id, Int32 selector)
    {
        return global::EnlaceComercialPro.Modulos.Finanzas.Datos.ConciliacionDatos.RepsBritevexAsync(connection, from, to, text, id);
    }


    /// <summary>
    /// The Dictionary from TokensRepFormato fits the IDictionary parameter, and the transform delegate is
    /// handed to AgregarTokensAsync as given.
    /// </summary>
    internal static Task AgregarTokensImpresionAsync(global::System.Data.IDbConnection connection, Int64 first, Int64 second, IDictionary<String, String> tokens, Func<String, String> transform, Int32 selector)
    {
        return global::EnlaceComercialPro.Modulos.Facturacion.Datos.FacturaImpresionDatos.AgregarTokensAsync(connection, first, second, tokens, transform);
    }


    /// <summary>
    /// The key is typed as object, so any value type passed here is boxed before CondicionPagoAsync
    /// receives it.
    /// </summary>
    internal static Task<String?> CondicionPagoCfdiAsync(global::System.Data.IDbConnection connection, object key, Int32 selector)
    {
        return global::EnlaceComercialPro.Modulos.Finanzas.Datos.CfdiDatos.CondicionPagoAsync(connection, key);
    }


    /// <summary>
    /// Selector 1 calls PorOperacionAsync and any other value calls PorDocumentoAsync. Both can
    /// return a null CfdiRef.
    /// </summary>
    internal static Task<global::EnlaceComercialPro.Modulos.Finanzas.Modelos.CfdiRef?> CfdiPorOperacionODocAsync(global::System.Data.IDbConnection connection, String text, Nullable<Int64> id, Int32 selector)
    {
        switch (selector)
        {
            case 1:
                return global::EnlaceComercialPro.Modulos.Finanzas.Datos.CfdiDatos.PorOperacionAsync(connection, text, id);
            default:
                return global::EnlaceComercialPro.Modulos.Finanzas.Datos.CfdiDatos.PorDocumentoAsync(connection, text, id);
        }
    }


    /// <summary>
    /// A lookup by folio only; the result may be null.
    /// </summary>
    internal static Task<global::EnlaceComercialPro.Modulos.Finanzas.Modelos.CfdiRef?> CfdiPorFolioAsync(global::System.Data.IDbConnection connection, String folio, Int32 selector)
    {
        return global::EnlaceComercialPro.Modulos.Finanzas.Datos.CfdiDatos.PorFolioAsync(connection, folio);
    }


    /// <summary>
    /// The same == rule applies to FacturaVerificacionRequest as to the finance comparers above.
    /// </summary>
    internal static Boolean CompararVerificacionFactura(global::EnlaceComercialPro.Models.FacturaVerificacionRequest left, global::EnlaceComercialPro.Models.FacturaVerificacionRequest right, Int32 selector)
    {
        return left == right;
    }


    /// <summary>
    /// Returns the Int32 that VerificarAsync produces for the id and the three strings.
    /// </summary>
    internal static Task<Int32> VerificarFacturaBritevexAsync(global::System.Data.IDbConnection connection, Int64 id, String first, String second, String third, Int32 selector)
    {
        return global::EnlaceComercialPro.Modulos.Finanzas.Datos.FacturasBritevexDatos.VerificarAsync(connection, id, first, second, third);
    }
}
