/*
 * Hands each purchasing data request to one static data routine and returns that routine's task
 * without awaiting it. The caller's connection, optional transaction and arguments go through in
 * the same order. Every member ends with a variante integer. Most members ignore it, while a few
 * run a switch expression on it to choose between routines that share a signature, and any
 * unmatched value falls to the default arm. The class keeps no state, so calls may come in any
 * order; sequencing such as opening a transaction before the members that take one is left to the
 * caller.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Threading.Tasks;
using EnlaceComercialPro.Modulos.Compras.Controllers;
using EnlaceComercialPro.Modulos.Compras.Datos;
using EnlaceComercialPro.Modulos.Compras.Modelos;
using EnlaceComercialPro.Modulos.Compras.Servicios;
using EnlaceComercialPro.Services.Productos;
namespace EnlaceComercialPro.Web {
    /// <summary>
    /// Static and internal, so it is used without an instance and only from inside this assembly.
    /// Each member is expression-bodied and passes its result straight back, so a change in a
    /// target routine's parameter list must be mirrored in the matching member here.
    /// </summary>
    internal static class Sql {
        /// <summary>
        /// variante is accepted but not passed on, so every value reaches the same
        /// EncabezadoRecibidoAsync call with only the uuid and the two RFC strings.
        /// </summary>
        internal static Task<object> EncabezadoRecibidoAsync(IDbConnection cn, string uuid, string emisorRfc, string receptorRfc, int variante) => ComprasAddDatos.EncabezadoRecibidoAsync(cn, uuid, emisorRfc, receptorRfc);
        /// <summary>
        /// Picks the routine by variante: 1 goes to TrasladosAsync, 2 to RetencionesAsync, and
        /// every other value, including 0 and negatives, falls to ConceptosAsync. For example,
        /// variante 7 returns the ConceptosAsync result for the same tipo and uuid.
        /// </summary>
        internal static Task<IEnumerable<object>> PartidasDeUuidAsync(IDbConnection cn, string tipo, Guid uuid, int variante) => variante switch { 1 => ComprasAddDatos.TrasladosAsync(cn, tipo, uuid), 2 => ComprasAddDatos.RetencionesAsync(cn, tipo, uuid), _ => ComprasAddDatos.ConceptosAsync(cn, tipo, uuid) };
        /// <summary>
        /// receptorRfc may be null and is handed on as it is, with no check or default applied
        /// here.
        /// </summary>
        internal static Task<string?> ContenidoRecibidoAsync(IDbConnection cn, string originalXml, string? receptorRfc, string uuid, string version, int variante) => ComprasAddDatos.ContenidoRecibidoAsync(cn, originalXml, receptorRfc, uuid, version);
        internal static Task<IEnumerable<object>> CfdisSinLigarDelProveedorAsync(IDbConnection cn, string emisorRfc, string receptorRfc, string esquema, string str, int variante) => ComprasAddDatos.CfdisSinLigarDelProveedorAsync(cn, emisorRfc, receptorRfc, esquema, str);
        internal static Task<RecReqRow> ObtenerRequisicionAsync(IDbConnection cn, int requisicionId, int variante) => ComprasRequisicionesDatos.ObtenerAsync(cn, requisicionId);
        /// <summary>
        /// The ids list is passed on as the same reference, so anything the routine does to the
        /// list is seen by the caller.
        /// </summary>
        internal static Task<int> SellarOcAsync(IDbConnection cn, long ocId, List<int> ids, int variante) => ComprasRequisicionesDatos.SellarOcAsync(cn, ocId, ids);
        /// <summary>
        /// The two decimals come back in the tuple order chosen by TotalYPagadoAsync; this member
        /// does not reorder or name them.
        /// </summary>
        internal static Task<(decimal, decimal)> TotalYPagadoAsync(IDbConnection cn, long cfdiId, int variante) => ComprasCadenaDatos.TotalYPagadoAsync(cn, cfdiId);
        /// <summary>
        /// The transaction is handed on together with the connection, so the caller must pass a
        /// transaction begun on that same connection and commit or roll it back afterward.
        /// </summary>
        internal static Task<int> BajaAgendaAsync(IDbConnection cn, IDbTransaction tx, long primero, long segundo, long tercero, int variante) => ComprasAutorizacionDatos.BajaAgendaAsync(cn, tx, primero, segundo, tercero);
        /// <summary>
        /// As with the other members that take a transaction, this one neither opens nor ends it.
        /// </summary>
        internal static Task<int> RestaurarAgendasAsync(IDbConnection cn, IDbTransaction tx, List<long> ids, long id, int variante) => ComprasAutorizacionDatos.RestaurarAgendasAsync(cn, tx, ids, id);
        /// <summary>
        /// Returns the six-part tuple from DesgloseOcAsync unchanged, so callers unpack it by
        /// position.
        /// </summary>
        internal static Task<(List<object>, List<object>, List<object>, List<object>, List<object>, object)> DesgloseOcAsync(IDbConnection cn, long ocId, string nomOpc, int variante) => ComprasDesgloseDatos.DesgloseOcAsync(cn, ocId, nomOpc);
        /// <summary>
        /// Two unrelated routines share this entry point because both take a connection and two
        /// longs. Variante 1 runs FijarAlmacenOcAsync, and any other value runs
        /// EliminarPrecioProveedorAsync. A caller that wants FijarAlmacenOcAsync must pass 1
        /// explicitly, because 0 runs EliminarPrecioProveedorAsync.
        /// </summary>
        internal static Task<int> EliminarPrecioOFijarAlmacenAsync(IDbConnection cn, long primero, long segundo, int variante) => variante switch { 1 => ComprasPlantaDatos.FijarAlmacenOcAsync(cn, primero, segundo), _ => ComprasPreciosDatos.EliminarPrecioProveedorAsync(cn, primero, segundo) };
        internal static Task<RfcEntidadFila> RfcEmpresaAsync(IDbConnection cn, int variante) => ComprasCfdiRecibidoDatos.RfcEmpresaAsync(cn);
        /// <summary>
        /// The single-letter parameters are forwarded by position, so their order here must stay in
        /// step with FacturasAsync.
        /// </summary>
        internal static Task<(List<object>, int)> FacturasAsync(IDbConnection cn, bool b, string c, string d, bool e, string f, int g, int h, int variante) => ComprasListadosDatos.FacturasAsync(cn, b, c, d, e, f, g, h);
        /// <summary>
        /// conOc and ocId are both passed through; how they combine is decided inside
        /// FacturasPorPagarAsync.
        /// </summary>
        internal static Task<List<object>> FacturasPorPagarAsync(IDbConnection cn, bool conOc, string rfcReceptor, string proveedorRfc, long ocId, int variante) => ComprasPagoProveedorDatos.FacturasPorPagarAsync(cn, conOc, rfcReceptor, proveedorRfc, ocId);
        /// <summary>
        /// Both date bounds are nullable and are forwarded even when null.
        /// </summary>
        internal static Task<List<object>> GastoPorPlantaAsync(IDbConnection cn, DateTime? desde, DateTime? hasta, int variante) => ComprasPlantaDatos.GastoPorPlantaAsync(cn, desde, hasta);
        internal static Task<int> ActualizarSucursalAsync(IDbConnection cn, int plantaId, string nombre, long? estacionProductoId, int variante) => ComprasPlantaDatos.ActualizarSucursalAsync(cn, plantaId, nombre, estacionProductoId);
        internal static Task<int> InsertarSucursalAsync(IDbConnection cn, string nombre, long? estacionProductoId, string rfc, int variante) => ComprasPlantaDatos.InsertarSucursalAsync(cn, nombre, estacionProductoId, rfc);
        /// <summary>
        /// Variante 1 goes to RenglonesDetalleAsync in the price-submission data routines. Every
        /// other value goes to HistorialAsync in the price data routines, with primero and segundo
        /// kept in the same positions for both.
        /// </summary>
        internal static Task<List<object>> HistorialORenglonesAsync(IDbConnection cn, long primero, long segundo, int variante) => variante switch { 1 => ComprasPrecioSubmitDatos.RenglonesDetalleAsync(cn, primero, segundo), _ => ComprasPreciosDatos.HistorialAsync(cn, primero, segundo) };
        internal static Task<long> ProductoIdPorClaveAsync(IDbConnection cn, string clave, int variante) => ComprasPreciosDatos.ProductoIdPorClaveAsync(cn, clave);
        internal static Task<BaseRecibidaFila> BaseRecibidaAsync(IDbConnection cn, long facturaId, int variante) => ComprasCadenaDatos.BaseRecibidaAsync(cn, facturaId);
        /// <summary>
        /// Four routines share the proveedorId plus text signature. Variante 1 goes to
        /// ProductosFrecuentesAsync, 2 to MisOrdenesAsync, 3 to MisPreciosAsync, and any other
        /// value to ListaPreciosProveedorAsync. For example, variante 0 and variante 9 both return
        /// ListaPreciosProveedorAsync results.
        /// </summary>
        internal static Task<List<object>> ListadoPorProveedorAsync(IDbConnection cn, long proveedorId, string texto, int variante) => variante switch { 1 => ComprasCatalogosDatos.ProductosFrecuentesAsync(cn, proveedorId, texto), 2 => PortalProveedorDatos.MisOrdenesAsync(cn, proveedorId, texto), 3 => PortalProveedorPreciosDatos.MisPreciosAsync(cn, proveedorId, texto), _ => ComprasPreciosDatos.ListaPreciosProveedorAsync(cn, proveedorId, texto) };
        internal static Task<int> MarcarPreferidoAsync(IDbConnection cn, long productoId, long proveedorId, string usuario, int variante) => ComprasPreciosDatos.MarcarPreferidoAsync(cn, productoId, proveedorId, usuario);
        /// <summary>
        /// Six catalog routines return the same list of int and string pairs. Variante 1 and 2 go
        /// to the menu routines, 3 to 5 reach routines in the attendance module by fully qualified
        /// global names because its namespace is not imported, and any other value goes to
        /// ComprasRequisicionesDatos.PlantasAsync.
        /// </summary>
        internal static Task<List<(int, string)>> CatalogoAsync(IDbConnection cn, int variante) => variante switch { 1 => RecetarioMenusDatos.PlantasAsync(cn), 2 => RecetarioMenusDatos.EncargadosAsync(cn), 3 => global::EnlaceComercialPro.Modulos.Asistencia.Datos.NominaLecturaDatos.CodigosEmpleadoAsync(cn), 4 => global::EnlaceComercialPro.Modulos.Asistencia.Datos.EncargadosDatos.TodosAsync(cn), 5 => global::SynoBex.Modulos.Asistencia.Datos.PersonalDatos.CentrosActivosAsync(cn), _ => ComprasRequisicionesDatos.PlantasAsync(cn) };
        internal static Task<List<(int, int, int, int, decimal?)>> MenusPeriodoAsync(IDbConnection cn, DateTime desde, DateTime hasta, int variante) => ComprasRequisicionesDatos.MenusPeriodoAsync(cn, desde, hasta);
        internal static Task<List<(int, int, int)>> DetalleMenusAsync(IDbConnection cn, List<int> menuIds, int variante) => ComprasRequisicionesDatos.DetalleMenusAsync(cn, menuIds);
        /// <summary>
        /// The dictionary is returned as the routine builds it; its key and tuple layout are
        /// defined there, not here.
        /// </summary>
        internal static Task<Dictionary<int, (int, int, decimal, decimal)>> ComprasPorPlantaAsync(IDbConnection cn, DateTime desde, DateTime hasta, int variante) => ComprasRequisicionesDatos.ComprasPorPlantaAsync(cn, desde, hasta);
        /// <summary>
        /// Unlike most members here, this one takes no connection; the string arguments a, b and d
        /// to g are forwarded by position to OcEnlacePublico.CrearAsync.
        /// </summary>
        internal static Task<string> CrearEnlaceOcAsync(string a, string b, long ocId, string d, string e, string f, string g, int variante) => OcEnlacePublico.CrearAsync(a, b, ocId, d, e, f, g);
        /// <summary>
        /// Returns a plain Task, so callers can await completion but get no count of affected
        /// links.
        /// </summary>
        internal static Task RevocarEnlacesAnterioresAsync(string a, string b, long ocId, string d, int variante) => OcEnlacePublico.RevocarAnterioresAsync(a, b, ocId, d);
        /// <summary>
        /// Passes only a, b and ocId, the same leading arguments used by the create and revoke link
        /// members.
        /// </summary>
        internal static Task<OcEnlace> UltimoEnlaceOcAsync(string a, string b, long ocId, int variante) => OcEnlacePublico.UltimoAsync(a, b, ocId);
        /// <summary>
        /// Eleven arguments are forwarded strictly by position, so adding or reordering a parameter
        /// in OrdenesAsync needs the same change here.
        /// </summary>
        internal static Task<(List<object>, int, OcKpiRow)> OrdenesAsync(IDbConnection cn, bool b, string c, int d, DateTime? desde, DateTime? hasta, long g, string h, int i, int j, string k, int variante) => ComprasListadosDatos.OrdenesAsync(cn, b, c, d, desde, hasta, g, h, i, j, k);
        /// <summary>
        /// The cfdiIds list and rfc go through unchanged, and the keyed result is returned as built
        /// by FacturasDelPagoAsync.
        /// </summary>
        internal static Task<Dictionary<long, FacturaPagoFila>> FacturasDelPagoAsync(IDbConnection cn, List<long> cfdiIds, string rfc, int variante) => ComprasPagoProveedorDatos.FacturasDelPagoAsync(cn, cfdiIds, rfc);
        internal static Task<HashSet<long>> AutorizadasAsync(IDbConnection cn, List<long> cfdiIds, int variante) => ComprasPagoProveedorDatos.AutorizadasAsync(cn, cfdiIds);
        internal static Task<IEnumerable<FacturaAutorizadorFila>> AutorizadoresAsync(IDbConnection cn, List<long> cfdiIds, int variante) => ComprasPagoProveedorDatos.AutorizadoresAsync(cn, cfdiIds);
        internal static Task<Dictionary<long, decimal>> SaldosAsync(IDbConnection cn, List<long> cfdiIds, string rfc, int variante) => ComprasPagoProveedorDatos.SaldosAsync(cn, cfdiIds, rfc);
        /// <summary>
        /// Variante 1 calls LigadoAOtroEnCampoAsync, and any other value calls LigadoAOtroAsync,
        /// with clave, ocId and otroId passed in the same order to both.
        /// </summary>
        internal static Task<long?> LigadoAOtraOcAsync(IDbConnection cn, string clave, long ocId, long otroId, int variante) => variante switch { 1 => ComprasXmlArchivoDatos.LigadoAOtroEnCampoAsync(cn, clave, ocId, otroId), _ => ComprasXmlArchivoDatos.LigadoAOtroAsync(cn, clave, ocId, otroId) };
        internal static Task<int> GuardarXmlAsync(IDbConnection cn, string esquema, string str, long ocId, int variante) => ComprasXmlArchivoDatos.GuardarXmlAsync(cn, esquema, str, ocId);
        internal static Task<int> LigarOcPlantaSucursalAsync(IDbConnection cn, long ocId, int plantaId, string plantaNombre, int? cfdiId, int sucursalId, string sucursalNombre, int variante) => ComprasPlantaDatos.LigarOcPlantaSucursalAsync(cn, ocId, plantaId, plantaNombre, cfdiId, sucursalId, sucursalNombre);
        /// <summary>
        /// The same id goes to either routine: variante 1 uses FacturasDeOcAsync from the
        /// requisition routines, and any other value uses FacturasDelPagoAsync from the XML file
        /// routines.
        /// </summary>
        internal static Task<List<long>> FacturasLigadasAsync(IDbConnection cn, long id, int variante) => variante switch { 1 => ComprasRequisicionesDatos.FacturasDeOcAsync(cn, id), _ => ComprasXmlArchivoDatos.FacturasDelPagoAsync(cn, id) };
        internal static Task<NotaProveedorFila> NotaProveedorAsync(IDbConnection cn, long id, int variante) => ComprasXmlArchivoDatos.NotaAsync(cn, id);
        internal static Task<List<object>> PlantasDeClienteAsync(IDbConnection cn, int emCliCte, int variante) => ComprasPlantaDatos.PlantasDeClienteAsync(cn, emCliCte);
        /// <summary>
        /// conceptosXml is handed on as text; no parsing or validation happens in this member.
        /// </summary>
        internal static Task<int> ProductoYGastoDeLaFacturaAsync(IDbConnection cn, string conceptosXml, long facturaId, int variante) => ComprasCadenaDatos.ProductoYGastoDeLaFacturaAsync(cn, conceptosXml, facturaId);
        internal static Task<PrecioSubmitCabecera> CabeceraPrecioSubmitAsync(IDbConnection cn, long submitId, int variante) => ComprasPrecioSubmitDatos.CabeceraAsync(cn, submitId);
        /// <summary>
        /// The ids array and the transaction are passed through, so the pending rows are read
        /// inside whatever transaction the caller opened.
        /// </summary>
        internal static Task<List<PrecioSubmitItemAplicar>> PendientesAsync(IDbConnection cn, IDbTransaction tx, long submitId, long[] ids, int variante) => ComprasPrecioSubmitDatos.PendientesAsync(cn, tx, submitId, ids);
        /// <summary>
        /// procesoId is forwarded with the submission and row ids, and the returned int is the
        /// routine's own result.
        /// </summary>
        internal static Task<int> ReclamarRenglonAsync(IDbConnection cn, IDbTransaction tx, long submitId, long renglonId, string procesoId, int variante) => ComprasPrecioSubmitDatos.ReclamarRenglonAsync(cn, tx, submitId, renglonId, procesoId);
        /// <summary>
        /// Needs the caller's transaction like its neighbours, so it can run inside the same unit
        /// of work as the row-claim and reject calls.
        /// </summary>
        internal static Task UpsertPrecioProveedorTxAsync(IDbConnection cn, IDbTransaction tx, long productoId, long proveedorId, decimal precio, string usuario, int variante) => ComprasPreciosDatos.UpsertPrecioProveedorTxAsync(cn, tx, productoId, proveedorId, precio, usuario);
        /// <summary>
        /// Takes the same procesoId argument as ReclamarRenglonAsync and also forwards it
        /// unchanged.
        /// </summary>
        internal static Task<int> RechazarRenglonesAsync(IDbConnection cn, IDbTransaction tx, long submitId, long[] ids, string procesoId, int variante) => ComprasPrecioSubmitDatos.RechazarRenglonesAsync(cn, tx, submitId, ids, procesoId);
        internal static Task<List<object>> EnviosAsync(IDbConnection cn, bool soloPendientes, int variante) => ComprasPrecioSubmitDatos.EnviosAsync(cn, soloPendientes);
        /// <summary>
        /// The only synchronous member: it returns the bool from the static TransicionPermitida
        /// method on ComprasFlujoController directly, with variante ignored.
        /// </summary>
        internal static bool TransicionPermitida(int desde, int hacia, int variante) => ComprasFlujoController.TransicionPermitida(desde, hacia);
        /// <summary>
        /// Variante 1 runs CopiarInsertarAsync, and every other value runs CopiarSobrescribirAsync,
        /// so 0 selects the overwrite routine. Both receive the same source and destination pairs
        /// pOri, mOri and pDes, mDes inside the caller's transaction.
        /// </summary>
        internal static Task<int> CopiarPresupuestoAsync(IDbConnection cn, IDbTransaction tx, string ej, int pOri, int mOri, int pDes, int mDes, string comentario, int variante) => variante switch { 1 => ComprasPresupuestoDatos.CopiarInsertarAsync(cn, tx, ej, pOri, mOri, pDes, mDes, comentario), _ => ComprasPresupuestoDatos.CopiarSobrescribirAsync(cn, tx, ej, pOri, mOri, pDes, mDes, comentario) };
        internal static Task<decimal?> MontoPresupuestoAsync(IDbConnection cn, string ej, int b, int c, int d, int variante) => ComprasPresupuestoDatos.MontoAsync(cn, ej, b, c, d);
        internal static Task<int> BorrarPresupuestoAsync(IDbConnection cn, string ej, int b, int c, int d, int variante) => ComprasPresupuestoDatos.BorrarAsync(cn, ej, b, c, d);
        internal static Task<int> GuardarPresupuestoAsync(IDbConnection cn, string ej, int b, int c, int d, decimal monto, string g, string h, int variante) => ComprasPresupuestoDatos.GuardarAsync(cn, ej, b, c, d, monto, g, h);
        /// <summary>
        /// Reads from the requisition routines rather than ComprasPresupuestoDatos, even though the
        /// other budget members use the latter.
        /// </summary>
        internal static Task<decimal?> PresupuestoPlantaMesAsync(IDbConnection cn, int plantaId, int b, int c, int variante) => ComprasRequisicionesDatos.PresupuestoPlantaMesAsync(cn, plantaId, b, c);
        /// <summary>
        /// plantaId is nullable and passed on as is, together with the date range.
        /// </summary>
        internal static Task<List<PresupuestoConsumoFila>> ConsumoPorEjeAsync(IDbConnection cn, string ej, DateTime desde, DateTime hasta, int? plantaId, int variante) => ComprasPresupuestoDatos.ConsumoPorEjeAsync(cn, ej, desde, hasta, plantaId);
        internal static Task<List<PresupuestoCatalogoFila>> CatalogoEjeAsync(IDbConnection cn, string ej, int variante) => ComprasPresupuestoDatos.CatalogoEjeAsync(cn, ej);
        internal static Task<List<(int, decimal, string, string, DateTime)>> PresupuestosMesAsync(IDbConnection cn, string ej, int b, int c, int variante) => ComprasPresupuestoDatos.PresupuestosMesAsync(cn, ej, b, c);
        internal static Task<string> NombreEjeAsync(IDbConnection cn, string ej, int variante) => ComprasPresupuestoDatos.NombreEjeAsync(cn, ej, variante);
        internal static Task<List<object>> ProductosAsync(IDbConnection cn, string texto, long proveedorId, int variante) => ComprasCatalogosDatos.ProductosAsync(cn, texto, proveedorId);
        internal static Task<byte[]> XmlProveedorAsync(IDbConnection cn, long id, int variante) => ComprasProveedorCargaDatos.XmlAsync(cn, id);
        internal static Task<List<object>> ProveedoresAsync(IDbConnection cn, string texto, int c, int variante) => ComprasCatalogosDatos.ProveedoresAsync(cn, texto, c);
        internal static Task<(string, decimal, bool)> OcResumenAsync(IDbConnection cn, long ocId, int variante) => ComprasRequisicionesDatos.OcResumenAsync(cn, ocId);
        internal static Task<decimal> FacturadoNetoAsync(IDbConnection cn, List<long> cfdiIds, int variante) => ComprasRequisicionesDatos.FacturadoNetoAsync(cn, cfdiIds);
        internal static Task<decimal?> PrecioEnOcAsync(IDbConnection cn, long ocId, int c, int variante) => ComprasRequisicionesDatos.PrecioEnOcAsync(cn, ocId, c);
        internal static Task<decimal?> PrecioFacturadoAsync(IDbConnection cn, List<long> cfdiIds, int c, int variante) => ComprasRequisicionesDatos.PrecioFacturadoAsync(cn, cfdiIds, c);
        /// <summary>
        /// The transaction comes after submitId here, unlike the members that take it right after
        /// the connection, and it is forwarded in that same later position.
        /// </summary>
        internal static Task<(int, int, int)> ContarPorEstadoAsync(IDbConnection cn, long submitId, IDbTransaction tx, int variante) => ComprasPrecioSubmitDatos.ContarPorEstadoAsync(cn, submitId, tx);
        /// <summary>
        /// Keeps the same trailing-transaction order as ContarPorEstadoAsync, so calls must place
        /// tx after the two strings.
        /// </summary>
        internal static Task<int> ActualizarEstadoAsync(IDbConnection cn, long submitId, string c, string d, IDbTransaction tx, int variante) => ComprasPrecioSubmitDatos.ActualizarEstadoAsync(cn, submitId, c, d, tx);
        internal static Task<int> RegistrarBitacoraAsync(IDbConnection cn, string b, string c, long d, long e, decimal? f, string g, string h, string i, int variante) => ComprasBitacoraDatos.RegistrarAsync(cn, b, c, d, e, f, g, h, i);
        internal static Task<int> RegistrarCapturaAsync(IDbConnection cn, long cfdiId, string c, string d, int variante) => ComprasCfdiRecibidoDatos.RegistrarCapturaAsync(cn, cfdiId, c, d);
        /// <summary>
        /// The record is typed as object and forwarded without inspection; InsertarCfdiAsync
        /// decides which properties it reads.
        /// </summary>
        internal static Task<long> InsertarCfdiAsync(IDbConnection cn, object cfdi, int variante) => ComprasCfdiRecibidoDatos.InsertarCfdiAsync(cn, cfdi);
        /// <summary>
        /// The second id is nullable and handed on unchanged with the new date.
        /// </summary>
        internal static Task<int> ReprogramarAgendaAsync(IDbConnection cn, IDbTransaction tx, DateTime fecha, long d, long? e, int variante) => ComprasAutorizacionDatos.ReprogramarAgendaAsync(cn, tx, fecha, d, e);
        internal static Task<int> FijarFechaPagoAsync(IDbConnection cn, IDbTransaction tx, DateTime fecha, long d, int variante) => ComprasAutorizacionDatos.FijarFechaPagoAsync(cn, tx, fecha, d);
        internal static Task<int> AjustarLineaAsync(IDbConnection cn, IDbTransaction tx, int c, int d, decimal e, int variante) => ComprasRequisicionesDatos.AjustarLineaAsync(cn, tx, c, d, e);
        internal static Task<IEnumerable<RecReqRow>> ListarRequisicionesAsync(IDbConnection cn, string filtro, int variante) => ComprasRequisicionesDatos.ListarAsync(cn, filtro);
        internal static Task<Dictionary<int, (int, int, int)>> ConteosAsync(IDbConnection cn, int variante) => ComprasRequisicionesDatos.ConteosAsync(cn);
        internal static Task<ModSrcRow> ModuloYOrigenAsync(IDbConnection cn, long id, int variante) => ComprasBitacoraDatos.ModuloYOrigenAsync(cn, id);
        /// <summary>
        /// Returns a plain Task, so there is no affected-row count for the caller to check.
        /// </summary>
        internal static Task MarcarReferenciaAsync(IDbConnection cn, List<long> ids, bool c, string d, string e, int variante) => ComprasCadenaDatos.MarcarReferenciaAsync(cn, ids, c, d, e);
        /// <summary>
        /// The nullable date g and the string fields are passed by position to
        /// GuardarDelProveedorAsync.
        /// </summary>
        internal static Task<int> GuardarRequisitosDelProveedorAsync(IDbConnection cn, long b, string c, string d, string e, string f, DateTime? g, string h, int variante) => ComprasCfdiRequisitosDatos.GuardarDelProveedorAsync(cn, b, c, d, e, f, g, h);
        /// <summary>
        /// Forwards only the product id; variante is ignored, as in every member without a switch.
        /// </summary>
        internal static Task<ProductoCandidato> ProductoCandidatoAsync(IDbConnection cn, long productoId, int variante) => ComprasCatalogosDatos.ProductoCandidatoAsync(cn, productoId);
    }
}
