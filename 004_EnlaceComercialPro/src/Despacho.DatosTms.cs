/*
 * Each method forwards one call to a data routine, picked by the integer opcion from a set of
 * routines that share one parameter list and return type. Arguments go through unchanged and in
 * order. The callee's Task comes straight back without being awaited, so the caller decides when
 * to await it and sees the callee's result or fault. Connection and transaction come from the
 * caller, and the class holds no state, so calls can be made in any order. Selector 0, and any
 * value with no matching case, runs the default branch.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Threading.Tasks;
using EnlaceComercialPro.Modulos.Asistencia.Datos;
using EnlaceComercialPro.Modulos.Compras.Datos;
using EnlaceComercialPro.Modulos.Crm.Datos;
using EnlaceComercialPro.Modulos.Facturacion.Datos;
using EnlaceComercialPro.Modulos.Finanzas.Datos;
using EnlaceComercialPro.Modulos.Nomina.Datos;
using EnlaceComercialPro.Modulos.Personal.Datos;
using EnlaceComercialPro.Modulos.Plataforma.Datos;
using EnlaceComercialPro.Modulos.Soporte.Datos;
using EnlaceComercialPro.Modulos.Tms.Datos;
using EnlaceComercialPro.Modulos.Tms.Modelos;
using EnlaceComercialPro.Modulos.Tms.Servicios;
using SynoBex.Modulos.Asistencia.Datos;
using SynoBex.Modulos.Personal.Datos;

internal static partial class Despacho
{
	/// <summary>
	/// Three settlement updates that take an id plus an id array and return the callee's int.
	/// opcion 1 reaches the expense routine and 2 the trip routine. 0, or any other value such as
	/// 7, reaches SellarSaldoAplicadoAsync. The array and transaction pass through as given, so
	/// null handling and commit stay with the caller and the callee.
	/// </summary>
	internal static Task<int> SellarLiquidacionAsync(IDbConnection conexion, IDbTransaction transaccion, int id, int[] ids, int opcion)
	{
		// default is written first, but C# matches case labels whatever their position, so default
		// runs only when no case equals opcion.
		switch (opcion)
		{
		default:
			return TmsLiquidacionDatos.SellarSaldoAplicadoAsync(conexion, transaccion, id, ids);
		case 1:
			return TmsLiquidacionDatos.SellarGastosAsync(conexion, transaccion, id, ids);
		case 2:
			return TmsLiquidacionDatos.SellarViajesAsync(conexion, transaccion, id, ids);
		}
	}

	/// <summary>
	/// Ten no-result routines from settlement, prenómina, counter-receipt, reconciliation and
	/// support code, all taking the same connection, transaction and single id. Selectors 1 to 9
	/// pick one of them. Anything else, including negative numbers or 10, runs
	/// LiberarBorradorAsync, so an unmatched selector still performs that routine instead of
	/// throwing.
	/// </summary>
	internal static Task AccionConIdTxAsync(IDbConnection conexion, IDbTransaction transaccion, int id, int opcion)
	{
		switch (opcion)
		{
		default:
			return TmsLiquidacionDatos.LiberarBorradorAsync(conexion, transaccion, id);
		case 1:
			return TmsLiquidacionDatos.CerrarViajesLiquidadosAsync(conexion, transaccion, id);
		case 2:
			return PrenominaDatos.ReiniciarMarcasAsync(conexion, transaccion, id);
		case 3:
			return PrenominaDatos.LimpiarImportadoAsync(conexion, transaccion, id);
		case 4:
			return PrenominaDatos.MarcarCalculadoDesdeRespaldoAsync(conexion, transaccion, id);
		case 5:
			return ContraReciboAgendaDatos.RestaurarFechasAsync(conexion, transaccion, id);
		case 6:
			return ContraReciboEscrituraDatos.BorrarDetallesAsync(conexion, transaccion, id);
		case 7:
			return ContraReciboEscrituraDatos.BorrarAsync(conexion, transaccion, id);
		case 8:
			return ConciliacionDatos.BorrarAsync(conexion, transaccion, id);
		case 9:
			return SoporteReferenciasDatos.DesligarEmpresaAsync(conexion, transaccion, id);
		}
	}

	/// <summary>
	/// Only the connection and id reach these reads, so they never run under a caller's
	/// transaction. 1 lists loose expenses, and every other value lists the expenses tied to a
	/// settlement.
	/// </summary>
	internal static Task<List<TmsLiqGasto>> GastosLiquidacionAsync(IDbConnection conexion, int id, int opcion)
	{
		switch (opcion)
		{
		default:
			return TmsLiquidacionDatos.GastosDeLiquidacionAsync(conexion, id);
		case 1:
			return TmsLiquidacionDatos.GastosSueltosAsync(conexion, id);
		}
	}

	/// <summary>
	/// With a single branch, every opcion value yields the payment configuration, read under the
	/// given transaction.
	/// </summary>
	internal static Task<TmsConfig> ConfigPagoTmsAsync(IDbConnection conexion, IDbTransaction transaccion, int opcion)
	{
		switch (opcion)
		{
		default:
			return TmsLiquidacionDatos.ConfigPagoAsync(conexion, transaccion);
		}
	}

	/// <summary>
	/// operadorId stays nullable on its way to ListarAsync, so any meaning of null is decided
	/// there.
	/// </summary>
	internal static Task<List<TmsLiquidacion>> ListarLiquidacionesAsync(IDbConnection conexion, int? operadorId, string filtro, int opcion)
	{
		switch (opcion)
		{
		default:
			return TmsLiquidacionDatos.ListarAsync(conexion, operadorId, filtro);
		}
	}

	/// <summary>
	/// Six routines from the settlement, shift, sync, period and personnel-file modules share an
	/// int id and a string here. What the string holds depends on the target, and the int returned
	/// is whatever that routine reports.
	/// </summary>
	internal static Task<int> EnteroDeIdYTextoTxAsync(IDbConnection conexion, IDbTransaction transaccion, int id, string valor, int opcion)
	{
		switch (opcion)
		{
		default:
			return TmsLiquidacionDatos.MarcarPagadaAsync(conexion, transaccion, id, valor);
		case 1:
			return TurnosAsignacionDatos.PorCentroYNombreAsync(conexion, transaccion, id, valor);
		case 2:
			return SincBritevexDatos.DesligarCodigoAsync(conexion, transaccion, id, valor);
		case 3:
			return PeriodosDatos.ReabrirAsync(conexion, transaccion, id, valor);
		case 4:
			return ExpedientesDatos.GuardarCodigoNominaAsync(conexion, transaccion, id, valor);
		case 5:
			return ExpedientesDatos.VincularCodigoAsync(conexion, transaccion, id, valor);
		}
	}

	internal static Task<TmsLiquidacion> CabeceraLiquidacionAsync(IDbConnection conexion, int liqId, int opcion)
	{
		switch (opcion)
		{
		default:
			return TmsLiquidacionDatos.CabeceraAsync(conexion, liqId);
		}
	}

	internal static Task<List<TmsLiquidacionDetalle>> DetalleLiquidacionAsync(IDbConnection conexion, int liqId, int opcion)
	{
		switch (opcion)
		{
		default:
			return TmsLiquidacionDatos.DetalleAsync(conexion, liqId);
		}
	}

	internal static Task<List<TmsLiqViajePendiente>> ViajesPendientesLiqAsync(IDbConnection conexion, int operadorId, DateTime? fechaDesde, DateTime? fechaHasta, int opcion)
	{
		switch (opcion)
		{
		default:
			return TmsLiquidacionDatos.ViajesPendientesAsync(conexion, operadorId, fechaDesde, fechaHasta);
		}
	}

	internal static Task<List<TmsLiquidacion>> SaldosPendientesOperadorAsync(IDbConnection conexion, int operadorId, int opcion)
	{
		switch (opcion)
		{
		default:
			return TmsLiquidacionDatos.SaldosPendientesAsync(conexion, operadorId);
		}
	}

	/// <summary>
	/// The nullable int from InsertarAsync is returned as is, so the caller must handle a null
	/// result.
	/// </summary>
	internal static Task<int?> InsertarGastoTmsAsync(IDbConnection conexion, TmsGastoReal gasto, string usuario, int opcion)
	{
		switch (opcion)
		{
		default:
			return TmsGastosDatos.InsertarAsync(conexion, gasto, usuario);
		}
	}

	/// <summary>
	/// The same bool is the approval flag for expenses at 0, and the value handed to the menu (1)
	/// or recipe (2) active-state routine.
	/// </summary>
	internal static Task<int> AprobarOActivarAsync(IDbConnection conexion, int id, bool aprobado, string usuario, int opcion)
	{
		switch (opcion)
		{
		default:
			return TmsGastosDatos.AprobarAsync(conexion, id, aprobado, usuario);
		case 1:
			return RecetarioMenusDatos.CambiarActivoMenuAsync(conexion, id, aprobado, usuario);
		case 2:
			return RecetarioDatos.CambiarActivoRecetaAsync(conexion, id, aprobado, usuario);
		}
	}

	internal static Task<List<TmsClienteLite>> BuscarClientesTarifaAsync(IDbConnection conexion, string texto, string filtro, int limite, int opcion)
	{
		switch (opcion)
		{
		default:
			return TmsTarifasDatos.BuscarClientesAsync(conexion, texto, filtro, limite);
		}
	}

	internal static Task<List<TmsTarifaRuta>> TarifasRutaAsync(IDbConnection conexion, int opcion)
	{
		switch (opcion)
		{
		default:
			return TmsTarifasDatos.ActivasAsync(conexion);
		case 1:
			return TmsTarifasDatos.ListarAsync(conexion);
		}
	}

	/// <summary>
	/// estado and the bool go to CambiarEstadoAsync in that order, with no transaction from this
	/// layer.
	/// </summary>
	internal static Task<int> CambiarEstadoViajeAsync(IDbConnection conexion, int viajeId, string estado, bool valor, int opcion)
	{
		switch (opcion)
		{
		default:
			return TmsViajesDatos.CambiarEstadoAsync(conexion, viajeId, estado, valor);
		}
	}

	internal static Task<List<TmsEstadoConteo>> ConteoViajesPorEstadoAsync(IDbConnection conexion, int opcion)
	{
		switch (opcion)
		{
		default:
			return TmsViajesDatos.ConteoPorEstadoAsync(conexion);
		}
	}

	/// <summary>
	/// Fifteen connection-only routines that all yield an int: counts of units, operators,
	/// customers, recipes and staff, plus calls such as QuitarAsync and AsegurarTablaAsync. opcion
	/// 14 reaches CentrosSinUbicacionAsync, while 15 or higher falls back to the active-unit count.
	/// </summary>
	internal static Task<int> EnteroDeConexionAsync(IDbConnection conexion, int opcion)
	{
		switch (opcion)
		{
		default:
			return TmsViajesDatos.UnidadesActivasAsync(conexion);
		case 1:
			return TmsViajesDatos.OperadoresActivosAsync(conexion);
		case 2:
			return TmsViajesDatos.UnidadesEnRutaAsync(conexion);
		case 3:
			return TmsViajesDatos.OperadoresEnRutaAsync(conexion);
		case 4:
			return CartaPorteDocumentoDatos.ModuloTrasladoAsync(conexion);
		case 5:
			return MovilAdminDatos.ClientesSinAgenteAsync(conexion);
		case 6:
			return FielDatos.QuitarAsync(conexion);
		case 7:
			return FiniquitoDatos.AsegurarTablaAsync(conexion);
		case 8:
			return RecetarioDatos.ContarRecetasActivasAsync(conexion);
		case 9:
			return PersonalDatos.ActivosConPinAsync(conexion);
		case 10:
			return PersonalDatos.ActivosAsync(conexion);
		case 11:
			return ChecadasDatos.AlertasRostroHoyAsync(conexion);
		case 12:
			return EnlacesDatos.RecordatoriosHoyAsync(conexion);
		case 13:
			return PersonalDatos.ActivosSinCelularAsync(conexion);
		case 14:
			return PersonalDatos.CentrosSinUbicacionAsync(conexion);
		}
	}

	/// <summary>
	/// The result is typed object, so the caller must know the shape MesAsync builds from the two
	/// dates.
	/// </summary>
	internal static Task<object> ViajesDelMesAsync(IDbConnection conexion, DateTime fechaMes, DateTime fechaHasta, int opcion)
	{
		switch (opcion)
		{
		default:
			return TmsViajesDatos.MesAsync(conexion, fechaMes, fechaHasta);
		}
	}

	/// <summary>
	/// Six edit values go to EditarAsync in this exact order. The date may be null and the amount
	/// is a decimal.
	/// </summary>
	internal static Task<int> EditarGastoTmsAsync(IDbConnection conexion, int id, string folio, string serie, DateTime? fecha, decimal monto, string observaciones, int opcion)
	{
		switch (opcion)
		{
		default:
			return TmsGastosDatos.EditarAsync(conexion, id, folio, serie, fecha, monto, observaciones);
		}
	}

	/// <summary>
	/// No-result routines keyed by one int id. 1 through 5 reach rate removal, change-request use,
	/// justification, rest-change and device routines, and any other value removes an expense.
	/// </summary>
	internal static Task AccionConIdAsync(IDbConnection conexion, int id, int opcion)
	{
		switch (opcion)
		{
		default:
			return TmsGastosDatos.EliminarAsync(conexion, id);
		case 1:
			return TmsTarifasDatos.EliminarAsync(conexion, id);
		case 2:
			return SolicitudesCambioDatos.MarcarUsoAsync(conexion, id);
		case 3:
			return JustificantesDatos.QuitarTarjetaAsync(conexion, id);
		case 4:
			return DescansosDatos.EliminarCambioAsync(conexion, id);
		case 5:
			return DispositivosDatos.LimpiarFallosPinAsync(conexion, id);
		}
	}

	/// <summary>
	/// String sequences from six modules: operator phones by default, then folios, incidence types,
	/// CFDI routes, CFDI folders and scoring origins for 1 to 5.
	/// </summary>
	internal static Task<IEnumerable<string>> SecuenciaTextosAsync(IDbConnection conexion, int opcion)
	{
		switch (opcion)
		{
		default:
			return TmsGastosDatos.TelefonosOperadoresActivosAsync(conexion);
		case 1:
			return SisubDatos.FoliosConAcuseAsync(conexion);
		case 2:
			return PrenominaDatos.TiposIncidenciaAsync(conexion);
		case 3:
			return CfdiDatos.RutasCfdAsync(conexion);
		case 4:
			return FacturasEmailDatos.CarpetasCfdiAsync(conexion);
		case 5:
			return ScoringDatos.OrigenesAsync(conexion);
		}
	}

	internal static Task<TmsGastoReal> GastoTmsBasicoAsync(IDbConnection conexion, int id, int opcion)
	{
		switch (opcion)
		{
		default:
			return TmsGastosDatos.GastoBasicoAsync(conexion, id);
		}
	}

	/// <summary>
	/// 1 lists the expenses of a trip. 0 or an unmatched value lists pending expenses for the id,
	/// per the callee's name for a unit.
	/// </summary>
	internal static Task<List<TmsGastoReal>> GastosDeUnidadOViajeAsync(IDbConnection conexion, int id, int opcion)
	{
		switch (opcion)
		{
		default:
			return TmsGastosDatos.GastosDeUnidadPendientesAsync(conexion, id);
		case 1:
			return TmsGastosDatos.GastosDeViajeAsync(conexion, id);
		}
	}

	internal static Task<TmsConfig> ConfigViajesAsync(IDbConnection conexion, int opcion)
	{
		switch (opcion)
		{
		default:
			return TmsViajesDatos.ConfigAsync(conexion);
		}
	}

	/// <summary>
	/// The configuration object, a decimal and the user name go to GuardarConfigAsync unchanged,
	/// and no result value comes back.
	/// </summary>
	internal static Task GuardarConfigViajesAsync(IDbConnection conexion, TmsConfig config, decimal valor, string usuario, int opcion)
	{
		switch (opcion)
		{
		default:
			return TmsViajesDatos.GuardarConfigAsync(conexion, config, valor, usuario);
		}
	}

	/// <summary>
	/// The route object travels with separate origin, destination and customer strings. Which of
	/// them wins is decided inside GuardarManualAsync.
	/// </summary>
	internal static Task<int> GuardarTarifaManualAsync(IDbConnection conexion, TmsTarifaRuta ruta, string origen, string destino, string cliente, string usuario, int opcion)
	{
		switch (opcion)
		{
		default:
			return TmsTarifasDatos.GuardarManualAsync(conexion, ruta, origen, destino, cliente, usuario);
		}
	}

	internal static Task ActualizarTarifaAsync(IDbConnection conexion, TmsTarifaRuta ruta, int opcion)
	{
		switch (opcion)
		{
		default:
			return TmsTarifasDatos.ActualizarAsync(conexion, ruta);
		}
	}

	internal static Task<int> InsertarTarifaAsync(IDbConnection conexion, TmsTarifaRuta ruta, string usuario, int opcion)
	{
		switch (opcion)
		{
		default:
			return TmsTarifasDatos.InsertarAsync(conexion, ruta, usuario);
		}
	}

	internal static Task<int> InsertarViajeAsync(IDbConnection conexion, TmsViaje viaje, string referencia, string usuario, int opcion)
	{
		switch (opcion)
		{
		default:
			return TmsViajesDatos.InsertarAsync(conexion, viaje, referencia, usuario);
		}
	}

	/// <summary>
	/// id is an int but the second key is a long. At 1 the same long goes to LigarChecadaAsync as
	/// its second argument.
	/// </summary>
	internal static Task LigarClienteOChecadaAsync(IDbConnection conexion, int id, long clienteId, int opcion)
	{
		switch (opcion)
		{
		default:
			return TmsViajesDatos.LigarClienteAsync(conexion, id, clienteId);
		case 1:
			return EnlacesDatos.LigarChecadaAsync(conexion, id, clienteId);
		}
	}

	internal static Task GuardarPagoOperadorPctAsync(IDbConnection conexion, int viajeId, decimal porcentaje, int opcion)
	{
		switch (opcion)
		{
		default:
			return TmsViajesDatos.GuardarPagoOperadorPctAsync(conexion, viajeId, porcentaje);
		}
	}

	internal static Task<CartaPorteDocInfo> InfoDocumentoCobroAsync(IDbConnection conexion, long id, int opcion)
	{
		switch (opcion)
		{
		default:
			return TmsCobroViajeDatos.InfoDocumentoAsync(conexion, id);
		}
	}

	/// <summary>
	/// 0 asks for the trip's customer through the live-customer routine and 1 through the plain
	/// one. Both return a long.
	/// </summary>
	internal static Task<long> ClienteDelViajeAsync(IDbConnection conexion, int viajeId, int opcion)
	{
		switch (opcion)
		{
		default:
			return TmsCobroViajeDatos.ClienteDelViajeVivoAsync(conexion, viajeId);
		case 1:
			return TmsCobroViajeDatos.ClienteDelViajeAsync(conexion, viajeId);
		}
	}

	/// <summary>
	/// The long document id comes first and the int trip id second, matching
	/// OtroViajeConDocumentoAsync's parameter order.
	/// </summary>
	internal static Task<int> OtroViajeConDocumentoAsync(IDbConnection conexion, long id, int viajeId, int opcion)
	{
		switch (opcion)
		{
		default:
			return TmsCobroViajeDatos.OtroViajeConDocumentoAsync(conexion, id, viajeId);
		}
	}

	internal static Task<List<TmsViaje>> ListarViajesAsync(IDbConnection conexion, string estado, int limite, int opcion)
	{
		switch (opcion)
		{
		default:
			return TmsViajesDatos.ListarAsync(conexion, estado, limite);
		}
	}

	/// <summary>
	/// The only synchronous member here. It needs no connection and returns MotivoNoEditable's
	/// string directly.
	/// </summary>
	internal static string MotivoViajeNoEditable(TmsViaje viaje, int opcion)
	{
		switch (opcion)
		{
		default:
			return TmsService.MotivoNoEditable(viaje);
		}
	}

	internal static Task<List<TmsOperadorTel>> OperadoresConTelefonoAsync(IDbConnection conexion, int opcion)
	{
		switch (opcion)
		{
		default:
			return TmsGastosDatos.OperadoresConTelefonoAsync(conexion);
		}
	}

	/// <summary>
	/// A nullable int result, passed straight through from the unit-reassignment routine.
	/// </summary>
	internal static Task<int?> ReasignarUnidadGastoAsync(IDbConnection conexion, int operadorId, int unidadId, int opcion)
	{
		switch (opcion)
		{
		default:
			return TmsGastosDatos.ReasignarUnidadUltimoGastoAsync(conexion, operadorId, unidadId);
		}
	}

	internal static Task<List<TmsViaje>> ViajesActivosConTelefonoAsync(IDbConnection conexion, int opcion)
	{
		switch (opcion)
		{
		default:
			return TmsViajesDatos.ActivosConTelefonoAsync(conexion);
		}
	}

	internal static Task<TmsUnidadPlaca> UltimaUnidadOperadorAsync(IDbConnection conexion, int operadorId, int opcion)
	{
		switch (opcion)
		{
		default:
			return TmsGastosDatos.UltimaUnidadDeOperadorAsync(conexion, operadorId);
		}
	}

	internal static Task<List<TmsUnidadPlaca>> UnidadesConPlacaAsync(IDbConnection conexion, int opcion)
	{
		switch (opcion)
		{
		default:
			return TmsGastosDatos.UnidadesConPlacaAsync(conexion);
		}
	}

	/// <summary>
	/// Nullable int lookups by id from five modules. 2 returns the period-type days and 3 and 4 the
	/// center of a shift or person. An unmatched value, for example 9, reaches ViajeDeGastoAsync.
	/// </summary>
	internal static Task<int?> EnteroNuloDeIdAsync(IDbConnection conexion, int id, int opcion)
	{
		switch (opcion)
		{
		default:
			return TmsGastosDatos.ViajeDeGastoAsync(conexion, id);
		case 1:
			return ProspectosDatos.PrimeroDeEmpresaAsync(conexion, id);
		case 2:
			return MotorPrenominaDatos.DiasTipoPeriodoAsync(conexion, id);
		case 3:
			return TurnosDatos.CentroDeAsync(conexion, id);
		case 4:
			return PersonalDatos.CentroDeAsync(conexion, id);
		}
	}

	internal static Task<TmsCfdiEmitido> CfdiEmitidoViajeAsync(IDbConnection conexion, string uuid, int opcion)
	{
		switch (opcion)
		{
		default:
			return TmsCobroViajeDatos.CfdiEmitidoAsync(conexion, uuid);
		}
	}

	/// <summary>
	/// Seven values go to VincularAsync in order. Swapping uuid and folio, both strings, would
	/// compile without error.
	/// </summary>
	internal static Task<int> VincularCfdiViajeAsync(IDbConnection conexion, int viajeId, string uuid, string folio, decimal monto, bool valor, string usuario, int opcion)
	{
		switch (opcion)
		{
		default:
			return TmsCobroViajeDatos.VincularAsync(conexion, viajeId, uuid, folio, monto, valor, usuario);
		}
	}

	/// <summary>
	/// There is no switch: every opcion gives the same answer, and that answer follows whatever ==
	/// means for TotalesLiquidacionApp.
	/// </summary>
	internal static bool IgualTotalesLiquidacion(TotalesLiquidacionApp totales, TotalesLiquidacionApp otros, int opcion)
	{
		return totales == otros;
	}

	internal static Task AccionConIdLargoAsync(IDbConnection conexion, long id, int opcion)
	{
		switch (opcion)
		{
		default:
			return CartaPorteDocumentoDatos.AjustarTrasladoAsync(conexion, id);
		case 1:
			return PagosPolizaEscrituraDatos.SoltarCandadoSincronizarAsync(conexion, id);
		case 2:
			return FacturasCandadoDatos.SoltarSesionAsync(conexion, id);
		}
	}

	/// <summary>
	/// All eleven lists come back as List&lt;object&gt;, so the caller must know the row shape each
	/// selector produces. 0 gives editor vehicles, and 10 gives purchasing suppliers.
	/// </summary>
	internal static Task<List<object>> ListaCatalogoAsync(IDbConnection conexion, int opcion)
	{
		switch (opcion)
		{
		default:
			return CartaPorteDatos.VehiculosEditorAsync(conexion);
		case 1:
			return CartaPorteDatos.UbicacionesEditorAsync(conexion);
		case 2:
			return CartaPorteDatos.OperadoresEditorAsync(conexion);
		case 3:
			return CartaPorteDatos.ListaAsync(conexion);
		case 4:
			return CartaPorteCatalogosDatos.UbicacionesAsync(conexion);
		case 5:
			return CartaPorteCatalogosDatos.VehiculosAsync(conexion);
		case 6:
			return FacturasCatalogosDatos.AlmacenesAsync(conexion);
		case 7:
			return FacturasCatalogosDatos.ClientesAsync(conexion);
		case 8:
			return FacturasCatalogosDatos.CondicionesPagoAsync(conexion);
		case 9:
			return FacturasCatalogosDatos.VendedoresAsync(conexion);
		case 10:
			return ComprasCfdiRequisitosDatos.ProveedoresAsync(conexion);
		}
	}

	/// <summary>
	/// texto and filtro reach the customer search by default and the supplier loads at 1.
	/// </summary>
	internal static Task<List<object>> BuscarClientesOCargasAsync(IDbConnection conexion, string texto, string filtro, int opcion)
	{
		switch (opcion)
		{
		default:
			return CartaPorteDocumentoDatos.ClientesBuscarAsync(conexion, texto, filtro);
		case 1:
			return ComprasProveedorCargaDatos.CargasAsync(conexion, texto, filtro);
		}
	}

	/// <summary>
	/// Both targets return a CpSrcDocRow for a long id: the source document by default, or an
	/// existing substitute at 1.
	/// </summary>
	internal static Task<CpSrcDocRow> DocumentoCartaPorteAsync(IDbConnection conexion, long id, int opcion)
	{
		switch (opcion)
		{
		default:
			return CartaPorteDocumentoDatos.DocumentoOrigenAsync(conexion, id);
		case 1:
			return CartaPorteDocumentoDatos.SustitutoExistenteAsync(conexion, id);
		}
	}

	/// <summary>
	/// Nine yes-or-no checks keyed by a long id, spanning carta porte, payment policies and
	/// purchasing. A value above 8 falls back to EsClienteVivoAsync, so it answers the
	/// live-customer question whatever id was meant.
	/// </summary>
	internal static Task<bool> ComprobarIdLargoAsync(IDbConnection conexion, long id, int opcion)
	{
		switch (opcion)
		{
		default:
			return CartaPorteDocumentoDatos.EsClienteVivoAsync(conexion, id);
		case 1:
			return PagosPolizaEscrituraDatos.YaSincronizadaAsync(conexion, id);
		case 2:
			return ComprasDesgloseDatos.EsOrdenCompraAsync(conexion, id);
		case 3:
			return ComprasAddDatos.EsOcVivaAsync(conexion, id);
		case 4:
			return ComprasCfdiRecibidoDatos.DatosFiscalesExistenAsync(conexion, id);
		case 5:
			return ComprasDesgloseDatos.EsRecepcionAsync(conexion, id);
		case 6:
			return ComprasPlantaDatos.AlmacenVivoAsync(conexion, id);
		case 7:
			return ComprasAutorizacionDatos.EsFacturaCompraVivaAsync(conexion, id);
		case 8:
			return ComprasPrecioSubmitDatos.ExisteAsync(conexion, id);
		}
	}

	/// <summary>
	/// Every selector returns PrimerClienteVivoAsync's long, read with no transaction.
	/// </summary>
	internal static Task<long> PrimerClienteVivoAsync(IDbConnection conexion, int opcion)
	{
		switch (opcion)
		{
		default:
			return CartaPorteDocumentoDatos.PrimerClienteVivoAsync(conexion);
		}
	}
}
