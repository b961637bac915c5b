/*
 * Generates a sales order from one quote in a single call, with validation failures returned as a
 * GenerarPedidoResult whose Ok is false rather than thrown. It takes a session-owned exclusive
 * application lock keyed by the quote id on the main connection, then checks the quote header, the
 * customer's business entity and its company, and the items. Missing item codes are looked up by
 * product id over a second connection. The order is created by a stored procedure on that second
 * database, and the quote is then linked to it. Once the order exists, later failures are reported
 * or logged but never undo it.
 */
using System.Text.Json;
using Dapper;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Cotizaciones;

/// <summary>
/// Servicio que crea un pedido de venta a partir de una cotizacion aprobada.
///
/// Flujo:
///   1. toma un bloqueo de aplicacion por cotizacion para evitar generaciones concurrentes;
///   2. valida la cabecera (estado, pedido previo, vigencia) y resuelve la entidad de negocio
///      del cliente, que debe pertenecer a la empresa activa;
///   3. resuelve el codigo de cada partida (si falta, se busca por producto en IBC); las
///      partidas sin codigo rechazan el pedido entero;
///   4. crea el pedido en IBC con el detalle serializado en JSON;
///   5. vincula la cotizacion con el pedido, con reintentos; un fallo tras agotarlos deja el
///      pedido creado y se informa para vincularlo manualmente.
/// </summary>
public partial class CotizacionPedidoService : ICotizacionPedidoService
{
	public async Task<GenerarPedidoResult> GenerarPedidoDesdeCotizacionAsync(int idCotizacion, string usuario)
	{
		using var conn = _crm.OpenConnection();

		// 1) Bloqueo de aplicacion por cotizacion.
		var recursoBloqueo = $"CRM_GenerarPedidoCotizacion_{idCotizacion}";
		// LockTimeout 0 makes sp_getapplock return at once instead of waiting, so a second
		// concurrent call for the same quote gets a negative result here rather than queueing
		// behind the first.
		var resultadoBloqueo = await conn.ExecuteScalarAsync<int>(
			"DECLARE @r int; EXEC @r = sp_getapplock @Resource = @k, @LockMode = 'Exclusive', @LockOwner = 'Session', @LockTimeout = 0; SELECT @r;",
			new { k = recursoBloqueo });

		if (resultadoBloqueo < 0)
		{
			_log.LogWarning("No se obtuvo el bloqueo ({Resultado}) para generar el pedido de la cotizacion {Id}", resultadoBloqueo, idCotizacion);
			return new GenerarPedidoResult { Ok = false, Error = "La cotizacion ya se esta procesando. Intenta de nuevo en unos momentos." };
		}

		// Created only after the lock was granted, so this object never wraps a lock that another
		// session holds.
		using var bloqueo = new LiberadorLock(conn, recursoBloqueo, _log);

		// 2) Cabecera + validaciones de estado.
		var cotizacion = await conn.QueryFirstOrDefaultAsync<dynamic>(
			"SELECT Id, Estado, IdPedido, RequiereAutorizacion, Vigente, BusinessEntityID, IdCliente, Referencia " +
			"FROM dbo.CotizacionPedido WHERE Id = @id",
			new { id = idCotizacion });

		if (cotizacion == null) return new GenerarPedidoResult { Ok = false, Error = "La cotizacion no existe." };

		// An existing link is checked before state, so a quote already turned into an order
		// reports that order's id even if its state changed afterwards.
		int? idPedidoPrevio = cotizacion.IdPedido;
		if (idPedidoPrevio.HasValue && idPedidoPrevio.Value > 0)
			return new GenerarPedidoResult { Ok = false, IdPedido = idPedidoPrevio.Value,
			    Error = $"La cotizacion ya tiene asociado el pedido {idPedidoPrevio.Value}." };

		// A null state becomes an empty string; any value other than the five listed, including
		// empty, passes these checks.
		string estado = ((string?)cotizacion.Estado ?? "").ToUpperInvariant();
		if (estado == "CANCELADA" || estado == "RECHAZADA")
			return new GenerarPedidoResult { Ok = false, Error = "No se puede generar el pedido de una cotizacion " + estado + "." };
		if (estado == "BORRADOR")
			return new GenerarPedidoResult { Ok = false, Error = "La cotizacion aun esta en borrador." };
		if (estado == "ENVIADA")
			return new GenerarPedidoResult { Ok = false, Error = "La cotizacion aun no ha sido aprobada por el cliente." };
		if (estado == "VENCIDA")
			return new GenerarPedidoResult { Ok = false, Error = "La cotizacion esta vencida." };

		if (Convert.ToInt32(cotizacion.RequiereAutorizacion) == 1)
		{
			_log.LogWarning("La cotizacion {Id} requiere autorizacion; no se genera su pedido", idCotizacion);
			return new GenerarPedidoResult { Ok = false, Error = "La cotizacion requiere autorizacion." };
		}

		if (Convert.ToInt32(cotizacion.Vigente) == 0)
			return new GenerarPedidoResult { Ok = false, Error = "La cotizacion no esta vigente." };

		// 3) Entidad de negocio del cliente.
		long? businessEntityId = cotizacion.BusinessEntityID != null ? Convert.ToInt64(cotizacion.BusinessEntityID) : null;
		// The customer table is consulted only when the header has no positive entity id, and only
		// when it has a customer id.
		if ((businessEntityId == null || businessEntityId <= 0) && cotizacion.IdCliente != null)
		{
			businessEntityId = await conn.QueryFirstOrDefaultAsync<long?>(
				"SELECT TOP 1 BusinessEntityID FROM dbo.cliente WHERE IdCliente = @ie",
				new { ie = (int)cotizacion.IdCliente });
		}

		// NecesitaVincular marks the one rejection caused by a missing customer link rather than
		// by the quote itself.
		if (businessEntityId == null || businessEntityId <= 0)
			return new GenerarPedidoResult { Ok = false, NecesitaVincular = true,
			    Error = "El cliente de la cotizacion no esta vinculado a una entidad de negocio." };

		var administradora = _company.EmpresaActual;
		string? cuentaOperativa = null;
		bool consultaOk = true;
		try
		{
			// Any failure here is turned into a generic error below instead of escaping; an entity
			// with no matching row leaves cuentaOperativa null and passes the company check.
			cuentaOperativa = await conn.QueryFirstOrDefaultAsync<string>(
			    "SELECT TOP 1 Empresa FROM dbo.EntidadNegocio WHERE BusinessEntityID = @be",
			    new { be = businessEntityId.Value, activa = administradora ?? "" });
		}
		catch
		{
			consultaOk = false;
		}

		if (!consultaOk)
			return new GenerarPedidoResult { Ok = false, Error = "No se pudo consultar la cuenta operativa del cliente." };

		// Rejects only when both company names are non-blank and differ ignoring case; for example
		// 'EMP1' against 'emp1' passes.
		if (!string.IsNullOrWhiteSpace(cuentaOperativa)
			&& !string.IsNullOrWhiteSpace(administradora)
			&& !string.Equals(cuentaOperativa, administradora, StringComparison.OrdinalIgnoreCase))
		{
			return new GenerarPedidoResult
			{
				Ok = false,
				Error = $"El cliente pertenece a la empresa '{cuentaOperativa}' y la sesion esta en '{administradora}'. " +
				        $"Cambia a la empresa '{cuentaOperativa}' para generar el pedido" + "."
			};
		}

		// 4) Items de la cotizacion.
		var items = (await conn.QueryAsync<dynamic>(
			"SELECT Id, Codigo, IdProducto, Descripcion, Cantidad, PrecioUnitario, Moneda " +
			"FROM dbo.CotizacionPedidoItem WHERE IdCotizacion = @id ORDER BY Id",
			new { id = idCotizacion })).ToList();

		if (items.Count == 0)
			return new GenerarPedidoResult { Ok = false, Error = "La cotizacion no tiene partidas." };

		// 5) Codigos de las partidas: si falta, se resuelve por producto en IBC.
		var codigos = new List<string>(items.Count);
		var faltantes = new List<string>();
		// The product connection is created lazily, only for the first item that needs a lookup,
		// and disposed in the finally block whether or not a lookup failed.
		SqlConnection? connIbc = null;
		try
		{
			// Every item is processed before rejecting, so the error lists all items without a
			// code, not just the first.
			foreach (var item in items)
			{
				string codigo = ((string?)item.Codigo ?? "").Trim();
				int? idProducto = item.IdProducto != null ? Convert.ToInt32(item.IdProducto) : null;

				// A lookup that finds no row yields null, which becomes an empty code and lands in
				// the missing list.
				if (codigo.Length == 0 && idProducto.HasValue && idProducto.Value > 0)
				{
					connIbc ??= new SqlConnection(_company.ConnectionString);
					codigo = (await connIbc.ExecuteScalarAsync<string>(
						"SELECT TOP 1 Codigo FROM dbo.Productos WHERE Id = @pid",
						new { pid = idProducto.Value }) ?? "").Trim();
				}

				if (codigo.Length == 0)
					faltantes.Add((string?)item.Descripcion ?? "(sin descripcion)");

				// An entry is added for every item, even an empty one, so codigos stays
				// index-aligned with items.
				codigos.Add(codigo);
			}
		}
		catch (Exception ex)
		{
			_log.LogError(ex, "Error al resolver los codigos de la cotizacion {Id}", idCotizacion);
			return new GenerarPedidoResult { Ok = false, Error = "Error al obtener los catalogos de validacion." };
		}
		finally
		{
			connIbc?.Dispose();
		}

		if (faltantes.Count > 0)
			return new GenerarPedidoResult
			{
				Ok = false,
				Error = string.Join(", ", faltantes.Select(d => "'" + d + "'")) + " no tienen codigo de producto."
			};

		// The counter pairs each item with its code by position; ToList enumerates the Select once
		// and in order, so item 0 takes codigos[0], item 1 takes codigos[1], and so on.
		int idxItem = 0;
		var lineas = items.Select(item => new
		{
			Codigo = codigos[idxItem++],
			Descripcion = (string?)item.Descripcion ?? "",
			Cantidad = (decimal)Convert.ToDecimal(item.Cantidad),
			PrecioUnitario = (decimal)Convert.ToDecimal(item.PrecioUnitario),
			Moneda = (string?)item.Moneda ?? ""
		}).ToList();

		// Checked after codes are resolved, so a quote with both a missing code and a zero
		// quantity reports the missing code first.
		if (lineas.Any(i => i.Cantidad <= 0 || i.PrecioUnitario <= 0))
			return new GenerarPedidoResult { Ok = false, Error = "Todas las partidas deben tener cantidad y precio mayores a cero." };

		// Receives the raw header items rather than the built lines, and any names it returns
		// reject the whole order.
		var noValidos = await ValidarProductosAsync(items);
		if (noValidos.Count > 0)
			return new GenerarPedidoResult { Ok = false,
			    Error = "Los siguientes productos no estan disponibles: " + string.Join(", ", noValidos) + "." };

		// Only null falls back to a generated reference; for quote 42 it becomes "COT-000042",
		// while an empty reference is kept as is.
		string? referencia = (string?)cotizacion.Referencia;
		if (referencia == null)
			referencia = $"COT-{idCotizacion:D6}";

		// The serialized property names of the anonymous lines (Codigo, Descripcion, Cantidad,
		// PrecioUnitario, Moneda) are what the stored procedure receives as DetalleJSON.
		var detalleJson = JsonSerializer.Serialize(lineas);

		// 6) Alta del pedido en IBC.
		int idPedido;
		using (var connPedido = new SqlConnection(_company.ConnectionString))
		{
			// An exception from order creation is not caught and propagates to the caller; no link
			// has been written yet at that point.
			idPedido = await connPedido.QuerySingleAsync<int>(
				"EXEC dbo.USP_CRM_GenerarPedidoDesdeCotizacion @BusinessEntityID, @Planta, @NotasCliente, @DetalleJSON, @Usuario;",
				new
				{
					BusinessEntityID = businessEntityId.Value,
					Planta = (string?)null,
					NotasCliente = "Pedido generado desde la cotizacion " + referencia + ".",
					DetalleJSON = detalleJson,
					Usuario = string.IsNullOrWhiteSpace(usuario) ? "varios" : usuario
				});
		}

		// 7) Vincular la cotizacion con el pedido, con reintentos.
		var ok = false; Exception? lastEx = null;
		// Up to three attempts on the main connection, which still holds the lock, so the link is
		// written before any other call can start on this quote.
		for (int intento = 0; intento < 3 && !ok; intento++)
		{
			try
			{
				await conn.ExecuteAsync(
					"UPDATE dbo.CotizacionPedido SET IdPedido = @p WHERE Id = @id",
					new { p = idPedido, id = idCotizacion });
				ok = true;
			}
			catch (Exception ex)
			{
				lastEx = ex;
				// The delay is skipped after the third attempt so the failure is reported without
				// an extra wait.
				if (intento < 2) await Task.Delay(200);
			}
		}

		// The order already exists here, so the result carries its id with Ok false for manual
		// linking.
		if (!ok)
		{
			_log.LogError(lastEx, "No se pudo vincular el pedido {IdPedido} a la cotizacion {Id} tras 3 intentos", idPedido, idCotizacion);
			return new GenerarPedidoResult
			{
				Ok = false,
				IdPedido = idPedido,
				Error = $"Se creo el pedido {idPedido}, pero no se pudo vincular a la cotizacion" + ". Vinculalo manualmente."
			};
		}

		// 8) Empresa del pedido en la cotizacion (no fatal).
		var empresa = _company.EmpresaActual;
		// Failure of this update is only logged; the result below still reports success because
		// the order and its link are in place.
		if (!string.IsNullOrWhiteSpace(empresa))
		{
			try
			{
				await conn.ExecuteAsync(
					"UPDATE dbo.CotizacionPedido SET EmpresaPedido = @e WHERE Id = @id",
					new { e = empresa, id = idCotizacion });
			}
			catch (Exception ex)
			{
				_log.LogError(ex, "No se pudo registrar la empresa {Empresa} en la cotizacion {Id} (pedido {IdPedido})", empresa, idCotizacion, idPedido);
			}
		}

		return new GenerarPedidoResult { Ok = true, IdPedido = idPedido };
	}
}
