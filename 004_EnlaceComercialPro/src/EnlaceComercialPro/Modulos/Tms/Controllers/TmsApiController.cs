/*
 * Exposes the TMS endpoints under api/tms and turns each service result object into an HTTP status
 * code and an anonymous JSON body. Every action hands its work to an injected service: _tms
 * handles trips, configuration, units, operators and expenses; _concilia handles reconciliation;
 * _liq handles operator settlement. The acting user always comes from the authenticated identity
 * through Usuario, never from the request body. Several actions call UsuarioPuedeVerOperadorAsync
 * on the trip's operator before they return or change data. Holders of any of three administrative
 * roles may pick an operator in the body, while everyone else gets the operator resolved from
 * their own identity.
 */
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Tms.Modelos;
using EnlaceComercialPro.Modulos.Tms.Servicios;
using EnlaceComercialPro.Repositorios;
using EnlaceComercialPro.Servicios;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Http;              // IFormFile (SubirAdjunto, multipart)
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.RateLimiting;
using Microsoft.Extensions.Caching.Memory;
using System.Security.Claims;

namespace EnlaceComercialPro.Modulos.Tms.Controllers
{
    // TMS reusa la autenticación del ERP: cada usuario opera con su propia sesión.
    [Authorize(Policy = "Interno")]
    [ApiController]
    [Route("api/tms")]
    [RequiresModule("MOD_TMS", "MOD_FACTURAS_SDK",
                       "MOD_COMERCIAL",
                       "MOD_PEDIDOS")]
    [RequiresPermission("TMS")]
    // CSRF: las API que mutan exigen token válido.
    [AutoValidateAntiforgeryToken]
    public partial class TmsApiController : ControllerBase
    {
        /// <summary>
        /// Main trip service, used by nearly every action. It also answers the per-user questions:
        /// whether the user may see an operator, and which operator belongs to the user.
        /// </summary>
        private readonly ITmsService _tms;
        /// <summary>
        /// Reconciliation service used by Conciliar and Desconciliar. It also supplies the tcFolio
        /// value added to some reconciliation responses.
        /// </summary>
        private readonly ITmsConciliacionService _concilia;
        private readonly ITmsAdjuntoService _adjunto;
        private readonly ITmsFlotillaService _flotilla;
        /// <summary>
        /// Used only by LiqPendientes, to build the settlement package for an operator.
        /// </summary>
        private readonly ITmsLiquidacionService _liq;   // liquidación / viáticos

        /// <summary>
        /// All five services come from dependency injection and are stored as given, with no null
        /// checks.
        /// </summary>
        public TmsApiController(ITmsService tms, ITmsConciliacionService concilia,
                                ITmsAdjuntoService adjunto, ITmsFlotillaService flotilla,
                                ITmsLiquidacionService liq)
        {
            _tms = tms;
            _concilia = concilia;
            _adjunto = adjunto;
            _flotilla = flotilla;
            _liq = liq;
        }

        // Usuario autenticado del ERP — se persiste en usrCreo/usrModifico.
        private string Usuario => User?.Identity?.Name ?? "TMS"; // nunca vacío → los INSERT no violan NOT NULL

        // POST /api/tms/viaje — guarda viaje+paradas+gastos+sello; responde liquidación
        // calculada o el rechazo correspondiente.
        [HttpPost("viaje")]
        public async Task<IActionResult> GuardarViaje([FromBody] TmsViaje v, [FromServices] IMemoryCache cache)
        {
            // usuario en servidor desde la identidad autenticada (no confiar en el cliente).
            var operario = Usuario;
            // Declared outside the try so the result can still be used after the catch block
            // returns.
            ResultadoGuardar r;
            // The same server-side identity is passed for both user arguments. Only
            // FechaViajeEnFuturoException is turned into a response here; any other exception
            // propagates out of the action.
            try { r = await _tms.GuardarViajeAsync(v, operario, operario); }
            // fecha posterior a hoy: error de entrada del usuario → 400.
            catch (FechaViajeEnFuturoException ex)
            {
                // The response includes the latest allowed date, formatted dd/MM/yyyy, only when
                // the exception carries FechaMax; otherwise it uses the generic wording.
                return BadRequest(new {
                    error = "FECHA_EN_FUTURO",
                    motivo = ex.FechaMax.HasValue
                        ? $"La fecha no puede ser posterior a hoy ({ex.FechaMax.Value:dd/MM/yyyy}) — todavía no sale el viaje."
                        : "La fecha no puede ser posterior a hoy — todavía no sale el viaje."
                });
            }
            // On success, returns 200 with the trip id, guide, computed settlement and seal
            // together. The checks below run only when the save did not produce GuardarOk.
            if (r is GuardarOk ok) return Ok(new { viajeId = ok.ViajeId, guia = ok.Guia, liquidacion = ok.Liquidacion, sello = ok.Sello });
            // Ruta sin cuota cotizada o coordenadas incompletas → 409 explícito.
            if (r is GuardarCoordsCuota cc)
            {
                // Splits the 409 in two. If the destination is already quoted in the memory cache,
                // the problem is missing coordinates. A null cache, a null destination or a cache
                // miss all lead to RUTA_POR_COTIZAR instead.
                var inCache = cache != null && cc.Destino != null && TmsService.EstaCotizadoCache(cache, cc.Destino);
                if (inCache)
                {
                    return Conflict(new {
                        error = "COORDS_INCOMPLETAS",
                        motivo = $"Para asignar la cuota de la cotización hay que informar coordenadas de origen y de destino completas. Faltan: {string.Join(", ", cc.Faltantes)}. Captúralas en el ERP y vuelve a guardar el viaje.",
                        faltantes = cc.Faltantes
                    });
                }
                // The label only affects the message text. A blank destination reads as "(sin
                // destino)", but destinoCuota still returns the raw value, which may be null or
                // whitespace.
                var destPorLabel = !string.IsNullOrWhiteSpace(cc.Destino) ? cc.Destino : "(sin destino)";
                return Conflict(new {
                    error = "RUTA_POR_COTIZAR",
                    motivo = $"La ruta «{destPorLabel}» no tiene cuota cotizada. Cotízala: o refrescala (🔄) para actualizar la tarifa existente, o márcala «Por cotizar» en el módulo de Cotizaciones.",
                    destinoCuota = cc.Destino,
                    faltantes = cc.Faltantes
                });
            }
            // A failed seal still answers 200 with the trip id, a null sello and the reason in
            // sello_error. The client has to check sello_error instead of relying on the status
            // code.
            if (r is SelloPendienteFallido sello) return Ok(new { viajeId = sello.ViajeId, sello = (object)null, sello_error = sello.Motivo });
            // An invalid expense inside the trip maps to 422, passing along the service's own code
            // and reason.
            if (r is GuardarGastoInvalido gi) return StatusCode(422, new { error = gi.Codigo, motivo = gi.Motivo });
            // Any result not matched above is cast to ErrorConLiquidacion. A result of another
            // type would throw InvalidCastException at this line.
            var rech = (ErrorConLiquidacion)r;
            return Conflict(new { error = rech.Error, motivo = rech.Motivo, liquidacion = rech.Liquidacion });
        }

        /// <summary>
        /// Rounds to two decimals with halves going away from zero, so 12.345 becomes 12.35 and
        /// -12.345 becomes -12.35. It is used for pctBrutoCalculado.
        /// </summary>
        private static decimal R2(decimal x) => Math.Round(x, 2, MidpointRounding.AwayFromZero);

        // Los roles administrativos pasan siempre; el resto depende del permiso de la identidad.
        private bool TienePermiso(string permiso)
        {
            // Roles are read from one claim value. If the claim is missing, the value is an empty
            // string, so the three Contains checks fail and the decision moves on to the
            // per-permission check.
            var roles = User?.FindFirst(ApiKeyClaimsTransformation.KeyRolesClaim)?.Value ?? "";
            // Contains does a substring match on the whole claim text, not a match on a separate
            // role entry. Any of the three role names found anywhere in the value grants every
            // permission.
            if (roles.Contains(ApiKeyClaimsTransformation.RolFinanzas)
                || roles.Contains(ApiKeyClaimsTransformation.RolLegacyAdmin)
                || roles.Contains(ApiKeyClaimsTransformation.RolLegacyHost))
                return true;
            // Users without an administrative role are decided by TieneKeyInterno, given the
            // permission name ("TMS_Config" or "TMS_Liquidar" from Permisos).
            return User.TieneKeyInterno(permiso);
        }

        /// <summary>
        /// Returns 403 with ok = false and a fixed message telling the user that only Finance may
        /// force a settlement.
        /// </summary>
        private IActionResult SinPermisoLiquidar() =>
            StatusCode(StatusCodes.Status403Forbidden,
                new { ok = false, error = "Finanzas requerido. Forzar la liquidación solo lo puede usar Finanzas (reemplaza la ventana 2h). Contacta a Finanzas, o si el viaje sigue en ventana usa «Abrir 2h»:" });

        // Bloqueo de liquidación: 404 si el motivo nombra la tabla de liquidación; si no, 409.
        private IActionResult Bloqueado(string motivo) => motivo.Contains("tmsOperadorLiquidacion")
            ? NotFound(new { ok = false, error = motivo })
            : Conflict(new { ok = false, error = motivo });

        // GET /api/tms/permisos — qué puede mostrar el frontend (configurar/liquidar).
        [HttpGet("permisos")]
        public IActionResult Permisos() => Ok(new
        {
            ok = true,
            config = TienePermiso("TMS_Config"),
            liquidar = TienePermiso("TMS_Liquidar"),
            appChofer = User.IsInRole(ApiKeyClaimsTransformation.RolFinanzas)
                      || User.IsInRole(ApiKeyClaimsTransformation.RolLegacyAdmin)
                      || User.IsInRole(ApiKeyClaimsTransformation.RolLegacyHost)
        });

        // GET /api/tms/viajes?estado=
        [HttpGet("viajes")]
        public async Task<IActionResult> Viajes([FromQuery] string? estado = null)
        {
            // The three lookups run one after another. Only the trip list is filtered, by estado
            // (null is passed through as is) and by the current user; stops and catalogs are
            // returned unfiltered.
            return Ok(new
            {
                viajes = await _tms.ViajesAsync(estado, Usuario), paradas = await _tms.ParadasAsync(),
                catalogos = await _tms.CatalogosAsync()
            });
        }

        // POST /api/tms/viaje-sincronizar — sincroniza la ubicación del viaje con el servicio de rastreo.
        [HttpPost("viaje-sincronizar")]
        public async Task<IActionResult> SincronizarViaje([FromBody] UbicacionDestinoDto dto)
        {
            // Only TrackingId from the DTO is used here; ViajeId matters to UbicacionDestino
            // instead.
            var r = await _tms.SincronizarViajeAsync(dto.TrackingId);
            // A sync failure answers 502, so the client sees the problem as coming from the
            // tracking side rather than from its own input.
            if (r is SincronizarError err) return StatusCode(502, new { error = err.Mensaje });
            // Any result other than SincronizarError is assumed to be SincronizarOk. The response
            // includes driftKm and whether the trip was resynced or a history entry was created.
            var ok = (SincronizarOk)r;
            return Ok(new { id = ok.Id, servicio = ok.Servicio, recursoActual = ok.RecursoActual, historialCreado = ok.HistorialCreado, resincronizado = ok.Resincronizado, driftKm = ok.DriftKm });
        }

        // GET /api/tms/viaje/{id} — detalle completo del viaje + paradas + gastos.
        [HttpGet("viaje/{id:int}")]
        public async Task<IActionResult> Viaje(int id)
        {
            // Ownership is checked only when the detail exists. Because the check runs before the
            // switch, a trip owned by another operator answers 403 and its data never reaches the
            // switch.
            var r = await _tms.ViajeDetalleAsync(id);
            // el operador solo ve sus viajes.
            if (r is DetalleOk ok && !await _tms.UsuarioPuedeVerOperadorAsync(Usuario, ok.OperadorId))
                return StatusCode(StatusCodes.Status403Forbidden, new { error = "Este viaje no corresponde a tu operador — solo tu operador tiene acceso." });
            // Any result other than DetalleOk, such as a missing trip, answers a bare 404.
            return r switch
            {
                DetalleOk d => Ok(new { viajeId = d.ViajeId, viaje = d.Viaje, paradas = d.Paradas, gastos = d.Gastos, completo = d.Completo }),
                _ => NotFound()
            };
        }

        // POST /api/tms/viaje/{id}/cartaporte — guarda guía/ISR y emite CFDI de traslado.
        [HttpPost("viaje/{id:int}/cartaporte")]
        public async Task<IActionResult> CartaPorte(int id, [FromBody] CartaPorteDto dto)
        {
            // el operador solo opera sus viajes.
            var det = await _tms.ViajeDetalleAsync(id);
            // Same ownership rule as Viaje. When the detail lookup returns something other than
            // DetalleOk, no ownership check applies and the outcome depends only on
            // GuardarCartaPorteAsync.
            if (det is DetalleOk dv && !await _tms.UsuarioPuedeVerOperadorAsync(Usuario, dv.OperadorId))
                return StatusCode(StatusCodes.Status403Forbidden, new { error = "Este viaje no corresponde a tu operador — solo tu operador tiene acceso." });
            // This call stores the guide and ISR data and may also issue the transfer CFDI, which
            // is why it can return either CartaPorteOk or CartaPorteFacturada.
            var r = await _tms.GuardarCartaPorteAsync(id, dto);
            // CartaPorteFacturada always answers 200. A null Error adds the CFDI uuid, series and
            // folio; otherwise the response carries cfdiError, and the saved guide and ISR data
            // are reported either way.
            return r switch
            {
                CartaPorteOk ok => Ok(new { viajeId = id, guiaAlta = ok.GuiaAlta, isrAplica = ok.IsrAplica, comboAplica = ok.ComboAplica }),
                CartaPorteFacturada cpf => cpf.Error == null
                    ? Ok(new { viajeId = id, guiaAlta = cpf.Ok.GuiaAlta, isrAplica = cpf.Ok.IsrAplica, comboAplica = cpf.Ok.ComboAplica, cfdiUuid = cpf.CfdiUuid, cfdiSerie = cpf.CfdiSerie, cfdiFolio = cpf.CfdiFolio })
                    : Ok(new { viajeId = id, guiaAlta = cpf.Ok.GuiaAlta, isrAplica = cpf.Ok.IsrAplica, comboAplica = cpf.Ok.ComboAplica, cfdiError = cpf.Error }),
                _ => NotFound()
            };
        }

        // POST /api/tms/viaje/{id}/cartaporte-documento — alta de la factura del operador:
        // operador = emisor; receptor = la empresa que cobra.
        [HttpPost("viaje/{id:int}/cartaporte-documento")]
        public async Task<IActionResult> CartaPorteDocumento(int id, [FromBody] CartaPorteDocumentoDto dto)
        {
            // Everything runs inside the try, including the ownership checks. Any exception
            // becomes a 500 with a JSON body, never an empty error response.
            try
            {
                // First ownership check, made against the operator the trip has before anything is
                // issued.
                var det = await _tms.ViajeDetalleAsync(id);
                if (det is DetalleOk dv && !await _tms.UsuarioPuedeVerOperadorAsync(Usuario, dv.OperadorId))
                    return StatusCode(StatusCodes.Status403Forbidden, new { error = "Este viaje no corresponde a tu operador — solo tu operador tiene acceso." });
                var r = await _tms.EmitirCartaPorteDocumentoAsync(id, dto);
                // The service result carries its own OperadorId, which can differ from the trip's
                // operator (see operadorConvertido). It is checked again, after the document call
                // has already run, before the result is shown.
                if (r is CupdOk cupd && !await _tms.UsuarioPuedeVerOperadorAsync(Usuario, cupd.OperadorId))
                    return StatusCode(StatusCodes.Status403Forbidden, new { error = "Este viaje no corresponde a tu operador — solo tu operador tiene acceso." });
                // CupdSinPermisoForzar answers 409 with the SAT keys involved. CupdSinOperador
                // answers 200 with an error field and the TMS operator. Unknown results answer
                // 404.
                return r switch
                {
                    CupdOk ok => Ok(new { viajeId = id, guiaAlta = ok.GuiaAlta, isrAplica = ok.IsrAplica, comboAplica = ok.ComboAplica, modalidad = ok.Modalidad, operadorConvertido = ok.OperadorConvertido, operadorId = ok.OperadorId, operadorQueda = ok.OperadorQueda }),
                    CupdFacturada cf => cf.Error == null
                        ? Ok(new { viajeId = id, guiaAlta = cf.Ok.GuiaAlta, isrAplica = cf.Ok.IsrAplica, comboAplica = cf.Ok.ComboAplica, modalidad = cf.Ok.Modalidad, cfdiUuid = cf.CfdiUuid, cfdiSerie = cf.CfdiSerie, cfdiFolio = cf.CfdiFolio, operadorConvertido = cf.Ok.OperadorConvertido, operadorId = cf.Ok.OperadorId, operadorQueda = cf.Ok.OperadorQueda })
                        : Ok(new { viajeId = id, guiaAlta = cf.Ok.GuiaAlta, isrAplica = cf.Ok.IsrAplica, comboAplica = cf.Ok.ComboAplica, modalidad = cf.Ok.Modalidad, cfdiError = cf.Error, operadorConvertido = cf.Ok.OperadorConvertido, operadorId = cf.Ok.OperadorId, operadorQueda = cf.Ok.OperadorQueda }),
                    CupdSinPermisoForzar sp => Conflict(new { error = "SIN_PERMISO_FORZAR", motivo = sp.Motivo, clavesSAT = sp.ClavesSAT }),
                    CupdSinOperador so => Ok(new { viajeId = id, error = so.Error, operadorTms = so.OperadorTms }),
                    _ => NotFound()
                };
            }
            catch (Exception ex)    // nunca 500 desnudo — el mensaje al front
            {
                // detalle is an empty string when there is no inner exception, so the field is
                // always present in the body.
                return StatusCode(StatusCodes.Status500InternalServerError, new { error = "CARTAPORTE_DOCUMENTO_EXCEPCION", motivo = ex.Message, detalle = ex.InnerException?.Message ?? "" });
            }
        }

        // GET /api/tms/config
        [HttpGet("config")]
        public async Task<IActionResult> GetConfig()
        { var c = await _tms.GetConfigAsync(); return c == null ? NotFound() : Ok(c); }

        // POST /api/tms/config — guardar (validado en servidor por rango de cada campo).
        [HttpPost("config")]
        [RequiresPermission("TMS_Config")]
        public async Task<IActionResult> GuardarConfig([FromBody] TmsConfig c)
        {
            // Range checks run before anything is stored. Only the first rule that fails is
            // reported, as a 400.
            var invalido = ValidarConfig(c);
            if (invalido != null) return BadRequest(new { guardado = false, motivo = invalido });
            // The change is recorded under the authenticated user.
            var r = await _tms.GuardarConfigAsync(c, Usuario);
            // Any result other than ConfigGuardada answers 400, using the result's ToString text
            // as the reason.
            return r switch
            {
                ConfigGuardada => Ok(new { guardado = true }),
                _ => BadRequest(new { guardado = false, motivo = r.ToString() })
            };
        }

        // GET /api/tms/dashboard
        [HttpGet("dashboard")]
        public async Task<IActionResult> Dashboard()
        {
            // Unlike TienePermiso, admin status here comes from User.IsInRole on the three roles,
            // not from a substring search of the roles claim.
            var esAdmin = User.IsInRole(ApiKeyClaimsTransformation.RolFinanzas)
                          || User.IsInRole(ApiKeyClaimsTransformation.RolLegacyAdmin)
                          || User.IsInRole(ApiKeyClaimsTransformation.RolLegacyHost);
            // Four sequential calls. Unlike GetConfig, a missing configuration here is returned as
            // a null config field instead of a 404.
            return Ok(new
            {
                config = await _tms.GetConfigAsync(),
                kpi = await _tms.DashboardAsync(Usuario),
                operador = await _tms.OperadorDeUsuarioAsync(Usuario),
                esAdministradorTms = esAdmin
            });
        }

        // ----- Validación servidor del catálogo Config -----
        private static string? ValidarConfig(TmsConfig c)
        {
            // Fuel prices must be above 0 and at most 40.00: 0 is rejected, 40.00 accepted, 40.01
            // rejected. Both fuels share the same message.
            if (c.PrecioDiesel <= 0 || c.PrecioDiesel > 40.00m) return "El precio del combustible está fuera de rango.";
            if (c.PrecioMagna <= 0 || c.PrecioMagna > 40.00m) return "El precio del combustible está fuera de rango.";
            // Every vehicle class needs a yield above 0 and at most 999, and all three share one
            // message.
            if (c.RendPesado <= 0 || c.RendPesado > 999m) return "El rendimiento de las unidades está fuera de rango.";
            if (c.RendCamion <= 0 || c.RendCamion > 999m) return "El rendimiento de las unidades está fuera de rango.";
            if (c.RendLigero <= 0 || c.RendLigero > 999m) return "El rendimiento de las unidades está fuera de rango.";
            // Kilometres per day must be strictly positive; zero is rejected.
            if (c.KmPorDiaOperador <= 0 || c.KmPorDiaOperador > 999999m) return "Los km por día del operador están fuera de rango.";
            // Salary and per-diem may be zero, since only negative values or values above 100000
            // are rejected.
            if (c.SueldoOperadorDia < 0 || c.SueldoOperadorDia > 100000m) return "El sueldo o los viáticos por día están fuera de rango.";
            if (c.ViaticosPorDia < 0 || c.ViaticosPorDia > 100000m) return "El sueldo o los viáticos por día están fuera de rango.";
            // Fixed cost per km accepts 0 through 10000 inclusive.
            if (c.CostoFijoPorKm < 0 || c.CostoFijoPorKm > 10000m) return "El costo fijo por km está fuera de rango.";
            // Margin accepts 0 through 100 inclusive.
            if (c.MargenPct < 0 || c.MargenPct > 100m) return "El margen está fuera de rango.";
            // The operator percentage must lie between 0 and 99.99, so 100 is rejected.
            if (c.PctOperador < 0.00m || c.PctOperador > 99.99m) return "El porcentaje del operador está fuera de rango.";
            // When percentage mode is on, 0 passes the previous check but fails here. For example,
            // OperadorPorcentaje = true with PctOperador = 0 is rejected.
            if (c.OperadorPorcentaje && c.PctOperador <= 0) return "El porcentaje del operador está fuera de rango.";
            // 0 = sin IVA en costos.
            if (c.TasaIvaCostos < 0.00m || c.TasaIvaCostos > 99.99m) return "La tasa de IVA de costos está fuera de rango.";
            // Null means every rule passed; GuardarConfig proceeds only in that case.
            return null;
        }

        // ----- Unidades -----
        [HttpGet("unidades")]
        public async Task<IActionResult> Unidades() => Ok(await _tms.GetUnidadesAsync());
        /// <summary>
        /// Requires TMS_Config. The service's Ok flag decides between returning the new id and a
        /// 400 with its reason.
        /// </summary>
        [HttpPost("unidad")]
        [RequiresPermission("TMS_Config")]
        public async Task<IActionResult> GuardarUnidad([FromBody] TmsUnidad u)
        { var r = await _tms.GuardarUnidadAsync(u, Usuario); return r.Ok ? Ok(new { id = r.Id }) : BadRequest(new { creado = false, motivo = r.Motivo }); }
        /// <summary>
        /// A failed delete answers 409 rather than 400, carrying the service's reason.
        /// </summary>
        [HttpDelete("unidad/{id:int}")]
        [RequiresPermission("TMS_Config")]
        public async Task<IActionResult> EliminarUnidad(int id)
        { var r = await _tms.EliminarUnidadAsync(id, Usuario); return r.Ok ? Ok(new { ok = true }) : Conflict(new { ok = false, motivo = r.Motivo }); }

        // ----- Operadores -----
        [HttpGet("operadores")]
        public async Task<IActionResult> Operadores() => Ok(await _tms.GetOperadoresAsync());
        /// <summary>
        /// Same contract as GuardarUnidad: the id on success, otherwise 400 with creado = false.
        /// </summary>
        [HttpPost("operador")]
        [RequiresPermission("TMS_Config")]
        public async Task<IActionResult> GuardarOperador([FromBody] TmsOperador o)
        { var r = await _tms.GuardarOperadorAsync(o, Usuario); return r.Ok ? Ok(new { id = r.Id }) : BadRequest(new { creado = false, motivo = r.Motivo }); }
        /// <summary>
        /// Same contract as EliminarUnidad: a failure answers 409 with the reason.
        /// </summary>
        [HttpDelete("operador/{id:int}")]
        [RequiresPermission("TMS_Config")]
        public async Task<IActionResult> EliminarOperador(int id)
        { var r = await _tms.EliminarOperadorAsync(id, Usuario); return r.Ok ? Ok(new { ok = true }) : Conflict(new { ok = false, motivo = r.Motivo }); }

        // ----- Ubicación de destino del viaje -----
        [HttpPost("viaje-ubicacion-destino")]
        public async Task<IActionResult> UbicacionDestino([FromBody] UbicacionDestinoDto dto)
        { var r = await _tms.ProgramarUbicacionViajeAsync(dto.ViajeId); return r.Ok ? Ok(new { ok = true, servicio = r.Servicio, trackingId = r.TrackingId }) : BadRequest(new { ok = false, motivo = r.Motivo }); }

        // ----- Reasignar operador/unidad de un viaje -----
        [HttpPost("viaje/{id:int}/unidad-operador")]
        public async Task<IActionResult> AsignarUnidadOperador(int id, [FromBody] UnidadOperadorDto dto)
        { var r = await _tms.AsignarOperadorYUnidadAsync(id, dto.OperadorId, dto.UnidadId); return r.Ok ? Ok(new { ok = true, servicio = r.Servicio }) : BadRequest(new { ok = false, motivo = r.Motivo }); }

        // GET /api/tms/viaje/{id}/cartaporte-prefill — pre-llenado de la factura del operador
        [HttpGet("viaje/{id:int}/cartaporte-prefill")]
        public async Task<IActionResult> CartaPortePrefill(int id)
        {
            // The prefill includes the operator's RFC and payable amount. It answers 404 when
            // null, and the ownership check runs only when a prefill exists.
            var o = await _tms.PrefillCartaPorteAsync(id);
            // la factura del operador y su RFC no se entregan de un viaje ajeno.
            if (o != null && !await _tms.UsuarioPuedeVerOperadorAsync(Usuario, o.OperadorId))
                return StatusCode(StatusCodes.Status403Forbidden, new { error = "Este viaje no corresponde a tu operador — solo tu operador tiene acceso." });
            // The response field operador carries OperadorId and unidad carries UnidadId.
            return o == null ? NotFound() : Ok(new { viajeId = id, operador = o.OperadorId, unidad = o.UnidadId, guiaAlta = o.GuiaAlta, folioDoc = o.FolioDoc, fechaDoc = o.FechaDoc, observaciones = o.Observaciones, montoCxP = o.MontoCxP, rfcFiscal = o.RfcFiscal, descripcion = o.Descripcion });
        }

        // Documentos por vencer — centro de alertas
        [HttpGet("docs-por-vencer")]
        public async Task<IActionResult> DocsPorVencer([FromQuery] int dias = 30)
            => Ok(await _tms.DocsPorVencerAsync(dias));

        // ----- Capturar factura / gasto del operador -----
        [HttpPost("gasto")]
        public async Task<IActionResult> AgregarGasto([FromBody] TmsGastoReal g)
        {
            // The state is overwritten on the server, so whatever Estado the client sent is
            // discarded.
            g.Estado = "PENDIENTE_APROBACION";   // toda factura capturada queda pendiente
            // Recorded under the authenticated user. The result is one of the GastoInvalido /
            // GastoOk outcomes handled below.
            var r = await _tms.AgregarGastoAsync(g, Usuario);   // hasta que se apruebe
            // GastoInvalido answers 400 CHECK_SAT with the failing field. GastoOk returns the new
            // id. Any other result answers 400 with its ToString text.
            return r is GastoInvalido gi
                ? BadRequest(new { creado = false, error = "CHECK_SAT", campo = gi.Campo, motivo = gi.Motivo })
                : r is GastoOk ok ? Ok(new { gastoId = ok.GastoId }) : BadRequest(new { creado = false, motivo = r.ToString() });
        }

        // ----- Aprobar/rechazar gasto — Finanzas revisa la factura del operador
        [HttpPost("gasto/aprobar")]
        [RequiresPermission("TMS_Liquidar")]
        public async Task<IActionResult> AprobarGasto([FromBody] AprobarGastoDto dto)
        {
            // A null Estado in the request defaults to "APROBADO" for the service call; the same
            // endpoint also handles rejections.
            var r = await _tms.AprobarGastoAsync(dto.GastoId, Usuario, dto.Estado ?? "APROBADO");
            // GastoSinPendiente answers 404 because only an expense in PENDIENTE_APROBACION can be
            // decided. Any other non-approved result answers 400 ESTADO_INVALIDO.
            return r switch
            {
                GastoAprobado => Ok(new { id = dto.GastoId, estado = dto.Estado }),
                GastoSinPendiente => NotFound(new { error = "SIN_PENDIENTE", motivo = "No hay gasto PENDIENTE_APROBACION con ese id" }),
                _ => BadRequest(new { error = "ESTADO_INVALIDO" })
            };
        }

        // ----- Eliminar gasto -----
        [HttpDelete("gasto/{id:int}")]
        public async Task<IActionResult> EliminarGasto(int id)
            => Ok(await _tms.EliminarGastoAsync(id, Usuario));

        /// <summary>
        /// Rate-limited under HeavyOpPolicy. The body is optional, so dto may be null throughout
        /// the action.
        /// </summary>
        [HttpPost("viaje/{id:int}/conciliar")]
        [EnableRateLimiting("HeavyOpPolicy")]
        public async Task<IActionResult> Conciliar(int id, [FromBody] ConciliarDto? dto = null)
        {
            // operador efectivo: el administrador usa su selección (null → sin filtro);
            // el operador, el suyo — identidad, no parámetro.
            var esAdmin = User.IsInRole(ApiKeyClaimsTransformation.RolFinanzas)
                          || User.IsInRole(ApiKeyClaimsTransformation.RolLegacyAdmin)
                          || User.IsInRole(ApiKeyClaimsTransformation.RolLegacyHost);
            // For admins, dto?.OperadorId is null both when the body is missing and when no
            // operator is set, and null means no filter. Non-admins always get the operator
            // resolved from their identity, whatever the body says.
            var opEfectivo = esAdmin ? dto?.OperadorId : await _tms.OperadorDeUsuarioAsync(Usuario);
            // The raw dto, which may be null, goes to the service with the effective operator. If
            // a NoConciliable motive contains ConciliarDto.RenunciaToken, the response is
            // RENUNCIA_REQUERIDA and returns that token in confirmar; otherwise it is
            // BLOQUEO_CONCILIAR with the SAT detail.
            var r = await _concilia.ConciliarAsync(id, dto, Usuario, opEfectivo);
            // Three conflict results are handled before the switch. Each returns 409 with its own
            // fields, such as the candidate list for an ambiguous asset.
            if (r is ActivoAmbiguo aa) return Conflict(new { error = aa.Codigo, motivo = aa.Motivo, candidatos = aa.Candidatos, respuestaSat = aa.RespuestaSat });
            if (r is ActivoNoReutilizable ar) return Conflict(new { error = ar.Codigo, motivo = ar.Motivo, satMensaje = ar.SatMensaje });
            if (r is OperadorBloqueado ob2) return Conflict(new { error = "OPERADOR_BLOQUEADO", motivo = ob2.Motivo, operador = ob2.Operador });
            // Several failure-like results still answer 200. ConciliarIntentoFallido shows
            // memoriaDev only to admins and fills its money fields only when RetOperador has a
            // value. For example, OperadorCalc 800, RetOperador -150 and Retenciones 30 give
            // retencionesSat 150, operadora 150, operador 800 and ingresoNeto 980.
            // pctBrutoCalculado needs a positive subtotal and prefers the trip's PctOperador over
            // the invoice's, so 35 gives 65.00.
            return r switch
            {
                ComisionInvalida ci => UnprocessableEntity(new { error = "COMISION_INVALIDA", campo = ci.Campo, valor = ci.Valor, motivo = ci.Motivo }),
                ComisionTopada ct => UnprocessableEntity(new { error = "COMISION_TOPADA", campo = ct.Campo, valor = ct.Valor, motivo = ct.Motivo }),
                ConciliadoOk ok => Ok(new { viajeId = id, recibo = ok.Recibo, facturas = ok.Facturas, funcion = ok.Funcion,
                    tcFolio = _concilia.GetTcFolio() }),
                // la conciliación emitió el CFDI y aplicó el recibo.
                ConciliadoCartaPorte cpt => Ok(new { viajeId = id,
                    factura = cpt.Mensaje,
                    recibo = cpt.Recibo, facturas = cpt.Facturas,
                    recibWS = cpt.RecibWS, pagoFacturacion = cpt.PagoFacturacion,
                    bonoPendiente = cpt.BonoPendiente, alertaFacturacion = cpt.AlertaFacturacion,
                    uuidSat = cpt.Cfdi?.UUID, cfdiSerie = cpt.Cfdi?.Serie, cfdiFolio = cpt.Cfdi?.Folio,
                    cfdiXmlBase64 = cpt.Cfdi?.XmlBase64, cfdiPdfBase64 = cpt.Cfdi?.PdfBase64,
                    subtotalCliente = cpt.Viaje.Factura?.Subtotal,
                    // % de comisión bruto = 100 − %Operador.
                    pctBrutoCalculado = cpt.Viaje.Factura?.Subtotal is > 0m && (cpt.Viaje.PctOperador ?? cpt.Viaje.Factura?.PctOperador) is { } pctOp
                        ? R2(100m - pctOp)
                        : (decimal?)null,
                    bonoFacturacion = cpt.Vault?.RecWebImporte,
                    retencionesSat = cpt.Retenciones,
                    ieps = cpt.Viaje.IepsRetenidoPost,
                    isr = cpt.Viaje.IsrRetenidoPost
                }),
                ConciliadoReconciliado rec => Ok(new { viajeId = id, mensaje = rec.Mensaje,
                    uuid = rec.Cfdi?.UUID, cfdiSerie = rec.Cfdi?.Serie, cfdiFolio = rec.Cfdi?.Folio,
                    tcFolio = _concilia.GetTcFolio(),
                    facturaCancelada = rec.FacturaCancelada, facturaReempleada = rec.FacturaReempleada }),
                ConciliarIntentoFallido f => Ok(new { viajeId = id, mensaje = f.ErrorServicio,
                    respuestaSat = f.RespuestaSat,
                    memoriaDev = esAdmin ? f.MemoriaDev : null,
                    totalRecibo = f.RetOperador.HasValue ? f.IngresoBruto : null,
                    bonoFacturacion = f.BonoFacturacion, ingresoBruto = f.IngresoBruto,
                    retencionesSat = f.RetOperador.HasValue ? Math.Round(Math.Abs(f.RetOperador.Value), 2) : (decimal?)null,
                    gastosOperador = f.GastosOperador,
                    operador = f.RetOperador.HasValue ? Math.Max(0, Math.Round(f.OperadorCalc ?? 0, 2)) : (decimal?)null,
                    operadora = f.RetOperador.HasValue ? Math.Round(-f.RetOperador.Value, 2) : (decimal?)null,
                    ingresoNeto = f.RetOperador.HasValue
                        ? Math.Round((f.OperadorCalc ?? 0) + (-f.RetOperador.Value) + (f.Retenciones ?? 0), 2)
                        : (decimal?)null,
                    medioFacturacion = f.ComisionFacturacion
                }),
                ViajeNoExiste => NotFound(new { viajeId = id }),
                // el cliente de la cotización no existe en Comercial.
                ClienteCotInvalido cci => NotFound(new { error = "CLIENTE_COT_INVALIDO", codigo = cci.Codigo, folioId = cci.FolioId, motivo = cci.Motivo }),
                CotNoExiste cne => NotFound(new { error = "COT_NO_EXISTE_CNC", cotId = cne.CotId, codigo = cne.Codigo, motivo = cne.Motivo }),
                FalloConciliar fa => Conflict(new { error = "FALLO_CONCILIAR", paso = fa.Paso, parcial = fa.Parcial, reciboId = fa.ReciboId, uuidSat = fa.UuidSat, motivo = fa.Motivo, mensaje = fa.Mensaje, respuestaSat = fa.RespuestaSat }),
                NoConciliable nc => nc.Motivo != null && nc.Motivo.Contains(ConciliarDto.RenunciaToken)
                    ? Conflict(new { error = "RENUNCIA_REQUERIDA", motivo = nc.Motivo,
                        confirmar = new[] { ConciliarDto.RenunciaToken } })
                    : Conflict(new { error = "BLOQUEO_CONCILIAR", motivo = nc.Motivo,
                        respuestaSat = nc.DetalleCliente,
                        diagnostico = nc.RespuestaCompleta }),
                NoAutorizado na => Conflict(new { error = "FORZAR_SIN_PERMISO", motivo = na.Motivo }),
                ConciliadoYaPagado yp => Ok(new { viajeId = id, yaLiquidado = yp.YaLiquidado, yaPagado = true }),
                ConciliadoYaRecibido => Ok(new { viajeId = id, yaPagado = true }),
                GuardaCoordsCotRegresa gcot => Conflict(new { error = "COORDS_INCOMPLETAS", motivo = gcot.Motivo, destinoCotId = gcot.DestinoCotId, destPk = gcot.DestPk }),
                _ => NotFound(new { error = "NO_EXISTE_VIAJE" })
            };
        }

        // POST /api/tms/gasto/editar — actualiza monto/concepto/observaciones/estado de un gasto.
        [HttpPost("gasto/editar")]
        public async Task<IActionResult> EditarGasto([FromBody] EditarGastoDto dto)
        {
            // Admin status decides only which operator is passed to the edit, not whether the edit
            // is allowed.
            var esAdmin = User.IsInRole(ApiKeyClaimsTransformation.RolFinanzas)
                          || User.IsInRole(ApiKeyClaimsTransformation.RolLegacyAdmin)
                          || User.IsInRole(ApiKeyClaimsTransformation.RolLegacyHost);
            // Admins pass dto.OperadorId; others pass their own operator. A locked expense answers
            // 409 with a fixed text, followed by " -" and the service reason when one is given.
            // Any other failure answers 404 GASTO_NO_EXISTE.
            return (await _tms.EditarGastoAsync(dto.GastoId, dto.Monto, dto.Concepto, dto.Observaciones, dto.Estado, Usuario, esAdmin ? dto.OperadorId : await _tms.OperadorDeUsuarioAsync(Usuario))) switch
            {
                EditarGastoOk => Ok(new { gastoId = dto.GastoId }),
                EditarGastoBloqueado eg => Conflict(new { error = "EDITAR_GASTO_BLOQUEADO", motivo = "Este factura/gasto está bloqueado — fuera de edición por el operador. No puede abrirlo ninguna sucursal ni rol, y se borra solo el 15 del mes siguiente." + (!string.IsNullOrEmpty(eg.Motivo) ? " -" + eg.Motivo : "") }),
                _ => NotFound(new { error = "GASTO_NO_EXISTE" })
            };
        }

        // POST /api/tms/gasto/desconciliar
        [HttpPost("gasto/desconciliar")]
        public async Task<IActionResult> Desconciliar([FromBody] AprobarGastoDto dto)
        {
            // Same three-role admin check as the other operator-scoped actions.
            var esAdmin = User.IsInRole(ApiKeyClaimsTransformation.RolFinanzas)
                          || User.IsInRole(ApiKeyClaimsTransformation.RolLegacyAdmin)
                          || User.IsInRole(ApiKeyClaimsTransformation.RolLegacyHost);
            // Admins pass OperadorExplicito, a different property from the OperadorId used by
            // EditarGasto. Non-admins pass the operator resolved from their identity.
            var r = await _concilia.DesconciliarGastoAsync(dto.GastoId, Usuario,
                esAdmin ? dto.OperadorExplicito : await _tms.OperadorDeUsuarioAsync(Usuario));
            // Every result other than DesconciliarOk answers 400, using the result's ToString text
            // as the reason.
            if (r is not DesconciliarOk ok) return BadRequest(new { gastoId = dto.GastoId, motivo = r.ToString() });
            // On success, returns the trip the expense belonged to and the resulting rate.
            return Ok(new { gastoId = dto.GastoId, viajeId = ok.ViajeId, tarifa = ok.Tarifa });
        }

        // ----- Adjunto del viaje (PDF/imagen) -----
        [HttpPost("viaje/{id:int}/adjunto")]
        [RequestSizeLimit(25_000_000)]
        [EnableRateLimiting("HeavyOpPolicy")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> SubirAdjunto(int id, IFormFile archivo)
        {
            // The request is capped at 25,000,000 bytes, rate-limited, and checked explicitly for
            // an antiforgery token on top of the class-level automatic check.
            var r = await _tms.SubirAdjuntoViajeNuevoAsync(id, archivo);
            return r.Ok ? Ok(new { viajeId = id }) : BadRequest(new { viajeId = id, motivo = r.Motivo });
        }

        // Sirve el adjunto del gasto
        [HttpGet("gasto/{id:int}/adjunto")]
        public async Task<IActionResult> VerAdjunto(int id)
        {
            // el operador solo ve los adjuntos de sus gastos; el administrador, todos.
            var esAdmin = User.IsInRole(ApiKeyClaimsTransformation.RolFinanzas)
                          || User.IsInRole(ApiKeyClaimsTransformation.RolLegacyAdmin)
                          || User.IsInRole(ApiKeyClaimsTransformation.RolLegacyHost);
            // A null operator filter lets admins see any expense's attachment. Others are limited
            // to their own operator, and a missing or foreign attachment both answer 404.
            var adj = await _tms.GetAdjuntoAsync(id, esAdmin ? null : await _tms.OperadorDeUsuarioAsync(Usuario));
            if (adj == null) return NotFound();
            // nombre seguro para el header: saltos → espacio; comillas fuera;
            // caracteres > 0xFF → '?'; se muestra inline (no descarga).
            var fn = (adj.Value.nombre ?? "adjunto").Replace("\r", " ").Replace("\n", " ").Replace("\"", "'");
            // Builds a header-safe copy of the file name character by character.
            var sb = new System.Text.StringBuilder();
            // Characters above 255 are replaced while Latin-1 ones stay, so "Café✓.pdf" becomes
            // "Café?.pdf".
            foreach (var ch in fn) sb.Append(ch > 255 ? '?' : ch);
            // Trimming can empty the name: "\r\n" turns into two spaces above and then into an
            // empty string here.
            var nombreSeguro = sb.ToString().Trim();
            // An empty result falls back to "adjunto", so the header never carries filename="".
            if (nombreSeguro.Length == 0) nombreSeguro = "adjunto";
            // The header is set directly so the file opens inline; File below receives no download
            // name and so does not add its own attachment disposition.
            Response.Headers["Content-Disposition"] = "inline; filename=\"" + nombreSeguro + "\"";
            // The bytes and content type come straight from the stored attachment tuple.
            return File(adj.Value.blob, adj.Value.tipo);
        }

        // ===== LIQUIDACIÓN AL OPERADOR (viáticos + reembolso) =====

        // GET /api/tms/liquidaciones/pendientes?operadorId=&ini=&fin= — viáticos por viaje
        // + reembolsos aprobados, total a pagar.
        [HttpGet("liquidaciones/pendientes")]
        public async Task<IActionResult> LiqPendientes(
            [FromQuery] int operadorId, [FromQuery] DateTime? ini = null, [FromQuery] DateTime? fin = null)
        {
            // el operador solo ve su propia liquidación.
            if (!await _tms.UsuarioPuedeVerOperadorAsync(Usuario, operadorId))
                return StatusCode(StatusCodes.Status403Forbidden, new { error = "Este operador no corresponde a tu usuario — solo tu operador tiene acceso." });
            // The ownership check runs before any settlement data is loaded. ini and fin are
            // optional and passed to the service unchanged.
            var paq = await _liq.PaqueteOperadorAsync(operadorId, ini, fin);
            // A null package means the operator was not found and answers 404
            // OPERADOR_NO_ENCONTRADO.
            return paq == null ? NotFound(new { error = "OPERADOR_NO_ENCONTRADO" }) : Ok(paq);
        }
    }
}
