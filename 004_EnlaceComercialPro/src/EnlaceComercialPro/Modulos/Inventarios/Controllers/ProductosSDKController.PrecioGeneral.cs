/*
 * Defines HTTP endpoints for product and client lookups and for setting a product's general price.
 * The two product searches reset an out-of-range limit, then return the items with their count.
 * The catalogue search and the client list return the callee's data unwrapped. The per-product
 * price read answers an empty list instead of 404. SetPrecioGeneral validates the body, writes
 * through Despacho.GuardarPrecioGeneralAsync, and reads the prior values from the returned record via cached dynamic call
 * sites. It then sends old/new pairs to RegistrarBitacoraProductoAsync. Every endpoint catches all
 * exceptions and answers the nsh.dltr(5341) status with a generic nsj.dltz(13002) message, never
 * exception details.
 */
using System;
using System.Linq.Expressions;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;

using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Inventarios.Controllers
{
    public partial class ProductosSDKController : ControllerBase
    {
        /// <summary>
        /// Holds the runtime-bound call sites SetPrecioGeneral uses on its dynamic prior-product
        /// record. Each field stays null until the first request that reaches it creates it. Later
        /// requests on any instance reuse it, since the fields are static.
        /// </summary>
        private static class SitiosPrecioGeneral
        {
            /// <summary>
            /// The *Test sites turn a dynamic result into bool, and the paired sites combine a
            /// value with a null constant. Together they decide the null checks below.
            /// </summary>
            public static CallSite<Func<CallSite, object, bool>> ProductoNuloTest;
            public static CallSite<Func<CallSite, object, object, object>> ProductoNulo;
            public static CallSite<Func<CallSite, object, bool>> ReferenciaNulaTest;
            public static CallSite<Func<CallSite, object, object, object>> ReferenciaNula;
            /// <summary>
            /// ReferenciaAntes and Referencia bind the same member name, nsj.dltz(12406). The first
            /// is used for the null check and the second for the actual read.
            /// </summary>
            public static CallSite<Func<CallSite, object, object>> ReferenciaAntes;
            public static CallSite<Func<CallSite, object, object>> Referencia;
            public static CallSite<Func<CallSite, object, object>> PrecioLista;
            public static CallSite<Func<CallSite, object, object>> PrecioPromo;
            public static CallSite<Func<CallSite, object, object>> VigenciaDesde;
            public static CallSite<Func<CallSite, object, object>> VigenciaHasta;
        }

        /// <summary>
        /// Matches BuscarProductosSdk except for the final argument passed to Despacho.BuscarProductosSdkAsync (0 here, 1
        /// there) and the log message. Both endpoints share the same limit rule and response shape.
        /// </summary>
        [NonAction] // its route is in the hidden table nsj
        public async Task<IActionResult> GetPreciosGeneral(string q, int limit = 500)
        {
            try
            {
                // A limit outside 1..nsh.dltr(5351) is replaced rather than capped. Zero, a
                // negative number, or a value above the maximum all become the default
                // nsh.dltr(365), not the maximum.
                if (limit <= 0 || limit > nsh.dltr(5351))
                    limit = nsh.dltr(365);

                // The response reads data.Count, so a null result would throw and end in the catch
                // block as an error status.
                var data = await Despacho.BuscarProductosSdkAsync(_connectionString, q, limit, _logger, 0);
                return Ok(new { ok = true, items = data, total = data.Count });
            }
            catch (Exception ex)
            {
                // Logs the exception with an empty argument array. The client gets only the
                // generic error body.
                Despacho.RegistrarLogExcepcion(_logger, ex, nsj.dltz(24415), Array.Empty<object>(), 3);
                return StatusCode(nsh.dltr(5341), new { ok = false, error = nsj.dltz(13002) });
            }
        }

        [NonAction] // its route is in the hidden table nsj
        public async Task<IActionResult> BuscarProductosSdk(string q, int limit = 500)
        {
            try
            {
                if (limit <= 0 || limit > nsh.dltr(5351))
                    limit = nsh.dltr(365);

                var data = await Despacho.BuscarProductosSdkAsync(_connectionString, q, limit, _logger, 1);
                return Ok(new { ok = true, items = data, total = data.Count });
            }
            catch (Exception ex)
            {
                Despacho.RegistrarLogExcepcion(_logger, ex, nsj.dltz(24416), Array.Empty<object>(), 3);
                return StatusCode(nsh.dltr(5341), new { ok = false, error = nsj.dltz(13002) });
            }
        }

        [NonAction] // its route is in the hidden table nsj
        public async Task<IActionResult> BuscarCatalogo(string q, long? exclude = null)
        {
            try
            {
                // A null q becomes an empty string. The callee receives both EscLikeSat's escaped
                // form and the trimmed raw text, plus the optional exclude id.
                var data = await Despacho.BuscarCatalogoSdkAsync(_connectionString, EscLikeSat(q ?? ""), (q ?? "").Trim(), exclude, 0);
                // Unlike the product searches, the data is returned without the ok/items/total
                // envelope, so clients must handle both shapes.
                return Ok(data);
            }
            catch (Exception ex)
            {
                // Errors here go through Despacho.RegistrarErrorAccion with HttpContext rather than _logger. The error
                // body also has no ok flag.
                Despacho.RegistrarErrorAccion(HttpContext, ex, nsj.dltz(24417), nsj.dltz(24418), 0);
                return StatusCode(nsh.dltr(5341), new { error = nsj.dltz(13002) });
            }
        }

        [NonAction] // its route is in the hidden table nsj
        public async Task<IActionResult> GetProductoPreciosCatalogo(long productId)
        {
            try
            {
                // Zero or negative ids are rejected before any database call.
                if (productId <= 0)
                    return BadRequest(new { ok = false, error = nsj.dltz(23602) });

                var data = await Despacho.PreciosCatalogoProductoAsync(_connectionString, productId, 0);
                // A null result is answered with 200 and an empty items array, so an unknown
                // product does not produce NotFound.
                if (data == null)
                    return Ok(new { ok = true, items = Array.Empty<object>() });

                return Ok(new { ok = true, items = data });
            }
            catch (Exception ex)
            {
                Despacho.RegistrarLogExcepcion(_logger, ex, nsj.dltz(24414), new object[] { productId }, 3);
                return StatusCode(nsh.dltr(5341), new { ok = false, error = nsj.dltz(13002) });
            }
        }

        [NonAction] // its route is in the hidden table nsj
        public async Task<IActionResult> GetClientesCatalogo()
        {
            try
            {
                // No filter or limit is applied here; the whole result from Despacho.CatalogoClientesSdkAsync is returned
                // as-is.
                var data = await Despacho.CatalogoClientesSdkAsync(_connectionString, 1);
                return Ok(data);
            }
            catch (Exception ex)
            {
                Despacho.RegistrarErrorAccion(HttpContext, ex, nsj.dltz(24419), nsj.dltz(24420), 0);
                return StatusCode(nsh.dltr(5341), new { error = nsj.dltz(13002) });
            }
        }

        [NonAction] // its route is in the hidden table nsj
        public async Task<IActionResult> SetPrecioGeneral([FromRoute] long id, [FromBody] PrecioGeneralReq req)
        {
            try
            {
                // A missing body is rejected first, because every later check dereferences req.
                if (req == null)
                    return BadRequest(new { ok = false, error = nsj.dltz(12561) });

                // Both prices are checked against zero here and against the nsh.dltr(5540) bound
                // on the next check. Each check has its own error message, and both must pass
                // before any date is parsed.
                if (Despacho.CompararDecimales(req.PriceList, decimal.Zero, 1) || Despacho.CompararDecimales(req.PricePromo, decimal.Zero, 1))
                    return BadRequest(new { ok = false, error = nsj.dltz(24407) });

                if (Despacho.CompararDecimales(req.PriceList, new decimal(nsh.dltr(5540)), 0) || Despacho.CompararDecimales(req.PricePromo, new decimal(nsh.dltr(5540)), 0))
                    return BadRequest(new { ok = false, error = nsj.dltz(24408) });

                // TryDate yields a nullable date, so an absent date travels on as null to Despacho.GuardarPrecioGeneralAsync
                // and the audit entry.
                var vf = TryDate(req.ValidFrom);
                var vu = TryDate(req.ValidUntil);

                // A date is rejected only when Despacho.ReglaTexto returns false for its raw text and TryDate
                // produced no value. A value that parses always passes this check.
                if ((!Despacho.ReglaTexto(req.ValidFrom, 1) && !vf.HasValue) || (!Despacho.ReglaTexto(req.ValidUntil, 1) && !vu.HasValue))
                    return BadRequest(new { ok = false, error = nsj.dltz(24409) });

                // The order check runs only when both dates parsed, and it compares the Date
                // parts, so times of day are ignored.
                if (vf.HasValue && vu.HasValue && Despacho.CompararFechas(vu.Value.Date, vf.Value.Date, 2))
                    return BadRequest(new { ok = false, error = nsj.dltz(24410) });

                // The write is issued before the existence checks. Both NotFound answers below
                // depend on the prior record and row count this call returns.
                var (oldProducto, affected) = await Despacho.GuardarPrecioGeneralAsync(_connectionString, id, req.PriceList, req.PricePromo, vf, vu, 0);
                // Each call site is created on first use and kept in SitiosPrecioGeneral, so later
                // requests skip the Create call.
                if (SitiosPrecioGeneral.ProductoNuloTest == null)
                {
                    SitiosPrecioGeneral.ProductoNuloTest = CallSite<Func<CallSite, object, bool>>.Create(Despacho.BinderOperacion(Microsoft.CSharp.RuntimeBinder.CSharpBinderFlags.None, (ExpressionType)nsh.dltr(2901), Despacho.TipoDeHandle(typeof(ProductosSDKController).TypeHandle, 0), new Microsoft.CSharp.RuntimeBinder.CSharpArgumentInfo[] { Despacho.InfoArgumentoDinamico(Microsoft.CSharp.RuntimeBinder.CSharpArgumentInfoFlags.None, null, 0) }, 0));
                }

                if (SitiosPrecioGeneral.ProductoNulo == null)
                {
                    SitiosPrecioGeneral.ProductoNulo = CallSite<Func<CallSite, object, object, object>>.Create(Despacho.BinderOperacion(Microsoft.CSharp.RuntimeBinder.CSharpBinderFlags.None, (ExpressionType)nsh.dltr(30), Despacho.TipoDeHandle(typeof(ProductosSDKController).TypeHandle, 0), new Microsoft.CSharp.RuntimeBinder.CSharpArgumentInfo[] { Despacho.InfoArgumentoDinamico(Microsoft.CSharp.RuntimeBinder.CSharpArgumentInfoFlags.None, null, 0), Despacho.InfoArgumentoDinamico(Microsoft.CSharp.RuntimeBinder.CSharpArgumentInfoFlags.Constant, null, 0) }, 1));
                }

                // The prior record is combined with a null constant, and the result is converted
                // to bool. When true, the request ends with NotFound before any audit entry is
                // written.
                if (SitiosPrecioGeneral.ProductoNuloTest.Target(SitiosPrecioGeneral.ProductoNuloTest, SitiosPrecioGeneral.ProductoNulo.Target(SitiosPrecioGeneral.ProductoNulo, oldProducto, null)))
                    return NotFound(new { ok = false, error = nsj.dltz(24387) });

                // A zero row count gives a different NotFound message from the missing-record case
                // above.
                if (affected == 0)
                    return NotFound(new { ok = false, error = nsj.dltz(24022) });

                if (SitiosPrecioGeneral.ReferenciaNulaTest == null)
                {
                    SitiosPrecioGeneral.ReferenciaNulaTest = CallSite<Func<CallSite, object, bool>>.Create(Despacho.BinderOperacion(Microsoft.CSharp.RuntimeBinder.CSharpBinderFlags.None, (ExpressionType)nsh.dltr(2901), Despacho.TipoDeHandle(typeof(ProductosSDKController).TypeHandle, 0), new Microsoft.CSharp.RuntimeBinder.CSharpArgumentInfo[] { Despacho.InfoArgumentoDinamico(Microsoft.CSharp.RuntimeBinder.CSharpArgumentInfoFlags.None, null, 0) }, 0));
                }

                if (SitiosPrecioGeneral.ReferenciaNula == null)
                {
                    SitiosPrecioGeneral.ReferenciaNula = CallSite<Func<CallSite, object, object, object>>.Create(Despacho.BinderOperacion(Microsoft.CSharp.RuntimeBinder.CSharpBinderFlags.None, (ExpressionType)nsh.dltr(30), Despacho.TipoDeHandle(typeof(ProductosSDKController).TypeHandle, 0), new Microsoft.CSharp.RuntimeBinder.CSharpArgumentInfo[] { Despacho.InfoArgumentoDinamico(Microsoft.CSharp.RuntimeBinder.CSharpArgumentInfoFlags.None, null, 0), Despacho.InfoArgumentoDinamico(Microsoft.CSharp.RuntimeBinder.CSharpArgumentInfoFlags.Constant, null, 0) }, 1));
                }

                if (SitiosPrecioGeneral.ReferenciaAntes == null)
                {
                    SitiosPrecioGeneral.ReferenciaAntes = CallSite<Func<CallSite, object, object>>.Create(Despacho.BinderLeerMiembro(Microsoft.CSharp.RuntimeBinder.CSharpBinderFlags.None, nsj.dltz(12406), Despacho.TipoDeHandle(typeof(ProductosSDKController).TypeHandle, 0), new Microsoft.CSharp.RuntimeBinder.CSharpArgumentInfo[] { Despacho.InfoArgumentoDinamico(Microsoft.CSharp.RuntimeBinder.CSharpArgumentInfoFlags.None, null, 0) }, 0));
                }

                string oldReferencia;
                // Reads member nsj.dltz(12406) of the prior record. Only when that value is not
                // null is it read again and passed through Despacho.TextoDeObjeto; otherwise oldReferencia stays
                // null.
                if (!SitiosPrecioGeneral.ReferenciaNulaTest.Target(SitiosPrecioGeneral.ReferenciaNulaTest, SitiosPrecioGeneral.ReferenciaNula.Target(SitiosPrecioGeneral.ReferenciaNula, SitiosPrecioGeneral.ReferenciaAntes.Target(SitiosPrecioGeneral.ReferenciaAntes, oldProducto), null)))
                {
                    if (SitiosPrecioGeneral.Referencia == null)
                    {
                        SitiosPrecioGeneral.Referencia = CallSite<Func<CallSite, object, object>>.Create(Despacho.BinderLeerMiembro(Microsoft.CSharp.RuntimeBinder.CSharpBinderFlags.None, nsj.dltz(12406), Despacho.TipoDeHandle(typeof(ProductosSDKController).TypeHandle, 0), new Microsoft.CSharp.RuntimeBinder.CSharpArgumentInfo[] { Despacho.InfoArgumentoDinamico(Microsoft.CSharp.RuntimeBinder.CSharpArgumentInfoFlags.None, null, 0) }, 0));
                    }

                    oldReferencia = Despacho.TextoDeObjeto(SitiosPrecioGeneral.Referencia.Target(SitiosPrecioGeneral.Referencia, oldProducto), 1);
                }
                else
                {
                    oldReferencia = null;
                }

                // The member names bound here (nsj.dltz(23427), 23465, 23458, 23459) are the same
                // keys that label the audit pairs below. Each entry therefore matches a field name
                // with its old and new value.
                if (SitiosPrecioGeneral.PrecioLista == null)
                {
                    SitiosPrecioGeneral.PrecioLista = CallSite<Func<CallSite, object, object>>.Create(Despacho.BinderLeerMiembro(Microsoft.CSharp.RuntimeBinder.CSharpBinderFlags.None, nsj.dltz(23427), Despacho.TipoDeHandle(typeof(ProductosSDKController).TypeHandle, 0), new Microsoft.CSharp.RuntimeBinder.CSharpArgumentInfo[] { Despacho.InfoArgumentoDinamico(Microsoft.CSharp.RuntimeBinder.CSharpArgumentInfoFlags.None, null, 0) }, 0));
                }

                // The old values stay dynamic objects and go into the audit pairs as read, without
                // conversion.
                var oldPriceList = SitiosPrecioGeneral.PrecioLista.Target(SitiosPrecioGeneral.PrecioLista, oldProducto);

                if (SitiosPrecioGeneral.PrecioPromo == null)
                {
                    SitiosPrecioGeneral.PrecioPromo = CallSite<Func<CallSite, object, object>>.Create(Despacho.BinderLeerMiembro(Microsoft.CSharp.RuntimeBinder.CSharpBinderFlags.None, nsj.dltz(23465), Despacho.TipoDeHandle(typeof(ProductosSDKController).TypeHandle, 0), new Microsoft.CSharp.RuntimeBinder.CSharpArgumentInfo[] { Despacho.InfoArgumentoDinamico(Microsoft.CSharp.RuntimeBinder.CSharpArgumentInfoFlags.None, null, 0) }, 0));
                }

                var oldPricePromo = SitiosPrecioGeneral.PrecioPromo.Target(SitiosPrecioGeneral.PrecioPromo, oldProducto);

                if (SitiosPrecioGeneral.VigenciaDesde == null)
                {
                    SitiosPrecioGeneral.VigenciaDesde = CallSite<Func<CallSite, object, object>>.Create(Despacho.BinderLeerMiembro(Microsoft.CSharp.RuntimeBinder.CSharpBinderFlags.None, nsj.dltz(23458), Despacho.TipoDeHandle(typeof(ProductosSDKController).TypeHandle, 0), new Microsoft.CSharp.RuntimeBinder.CSharpArgumentInfo[] { Despacho.InfoArgumentoDinamico(Microsoft.CSharp.RuntimeBinder.CSharpArgumentInfoFlags.None, null, 0) }, 0));
                }

                var oldFrom = SitiosPrecioGeneral.VigenciaDesde.Target(SitiosPrecioGeneral.VigenciaDesde, oldProducto);

                if (SitiosPrecioGeneral.VigenciaHasta == null)
                {
                    SitiosPrecioGeneral.VigenciaHasta = CallSite<Func<CallSite, object, object>>.Create(Despacho.BinderLeerMiembro(Microsoft.CSharp.RuntimeBinder.CSharpBinderFlags.None, nsj.dltz(23459), Despacho.TipoDeHandle(typeof(ProductosSDKController).TypeHandle, 0), new Microsoft.CSharp.RuntimeBinder.CSharpArgumentInfo[] { Despacho.InfoArgumentoDinamico(Microsoft.CSharp.RuntimeBinder.CSharpArgumentInfoFlags.None, null, 0) }, 0));
                }

                var oldUntil = SitiosPrecioGeneral.VigenciaHasta.Target(SitiosPrecioGeneral.VigenciaHasta, oldProducto);

                // The audit runs only after the update succeeded and both checks passed. If it
                // throws, the catch below answers with the error status although Despacho.GuardarPrecioGeneralAsync has
                // already run.
                await RegistrarBitacoraProductoAsync(nsj.dltz(24411), id, oldReferencia, Despacho.CambiosBitacoraProducto(new ValueTuple<string, object, object>[]
                {
                    (nsj.dltz(23427), oldPriceList, req.PriceList),
                    (nsj.dltz(23465), oldPricePromo, req.PricePromo),
                    (nsj.dltz(23458), oldFrom, vf),
                    (nsj.dltz(23459), oldUntil, vu)
                }, 0), null);

                // Success returns a fixed message, not the updated values.
                return Ok(new { ok = true, mensaje = nsj.dltz(24412) });
            }
            catch (Exception ex)
            {
                // The product id is the only argument logged with the exception.
                Despacho.RegistrarLogExcepcion(_logger, ex, nsj.dltz(24413), new object[] { id }, 3);
                return StatusCode(nsh.dltr(5341), new { ok = false, error = nsj.dltz(13002) });
            }
        }
    }
}
