/*
 * Converts an accepted quote into an order inside a connection and transaction supplied by the
 * caller, and returns the expected validation failures as result objects instead of throwing.
 * GenerarPedidoDesdeCotizacionAsync first validates the quote, resolves the account and inserts
 * the order header. It then copies sections and work orders, recording old-to-new GUID maps that
 * later steps use to point detail rows at the order's own copies. Each quote Partida becomes one
 * order line per module; RepartirAuxPedidoAsync picks up to eight work orders for each line, and
 * CalcularConsumible prices the line's consumable. After the lines it writes totals, flags the
 * quote, copies attachments, logs the event and reruns cost recalculation per line.
 * ObtenerTrazaFiscalAsync separately reads the order, its linked invoice and payment, and derives
 * one fiscal status.
 */
using EnlaceComercialPro.Services;
using System.Data;
using System.Text.Json;
using Dapper;
using EnlaceComercialPro.Modulos.Crm.Modelos;
using EnlaceSuite.Shared.Helpers;
using Microsoft.AspNetCore.Mvc.ViewFeatures;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Mvc.Rendering;
using Microsoft.AspNetCore.Mvc.Razor;
using Microsoft.Data.SqlClient;
namespace EnlaceComercialPro.Modulos.Crm.Servicios.Cotizaciones;
/// <summary>
/// Generación de Pedido <see cref="CrmPedido"/> a partir de una cotización
/// (<see cref="CrmCotizacion"/> y <see cref="CrmCotizacionDetalle"/>).
/// Todo plain ADO.NET usando <paramref name="conexion"/> + <paramref name="txn"/>.
///
/// Diseño:
///  - Copia todos los campos relevantes de la cabecera (sin marcar "No visible" —
///    esos flags son del Mueble, no de cotización; pedido gestiona su propio).
///  - Por cada detalle vigente de tipo Partida: INSERT CrmPedidoDetalle y luego
///    CrmPedidoMaterial copia (un renglón por material del catálogo de la partida).
///  - Para el `Bitacora` del pedido se escribe un registro Sistema "Pedido generado
///    desde cotización #X — folio Y".
///  - La cotización NO se toca (sigue siendo inmutable post-firma por triggers).
/// </summary>
public partial class CotizacionPedidoService : ICotizacionPedidoService
{
    private readonly IMeriendaService _merienda;
    private readonly IWhatsAppService _whatsapp;
    /// <summary>
    /// Writes the bitácora entries for the new order; both calls below pass the caller's connection
    /// and transaction together with the order id.
    /// </summary>
    private readonly ILogEngine _log;
    private readonly IConfiguracionLlaveService _configLlaves;
    private readonly HttpClient _http;
    public CotizacionPedidoService(
        IMeriendaService merienda,
        IWhatsAppService whatsapp,
        ILogEngine log,
        IConfiguracionLlaveService configLlaves,
        IHttpClientFactory httpFactory)
    {
        _merienda = merienda;
        _whatsapp = whatsapp;
        _log = log;
        _configLlaves = configLlaves;
        // A null factory leaves the service with a new HttpClient of its own; otherwise the named
        // "Default" client comes from the factory.
        _http = httpFactory?.CreateClient("Default") ?? new HttpClient();
    }
    /// <inheritdoc />
    public async Task<GenerarPedidoResult> GenerarPedidoDesdeCotizacionAsync(
        IDbConnection conexion, IDbTransaction txn, int idCotizacion, int? idCuenta)
    {
        // Every query in this method runs on the caller's connection and transaction, and nothing
        // here commits or rolls back. Every early return that carries an Error happens before the
        // first write, so those cases leave the database untouched.
        var cot = await conexion.QueryFirstOrDefaultAsync<CrmCotizacion>(
            "SELECT * FROM dbo.CrmCotizacion WHERE IdCotizacion = @id",
            new { id = idCotizacion }, transaction: txn);
        // The checks run in this order: a missing quote, then a state other than Aceptada, then a
        // quote with no opportunity.
        if (cot == null) return new GenerarPedidoResult { Error = "Cotización no encontrada." };
        if (cot.Estado != CotizacionEstado.Aceptada)
            return new GenerarPedidoResult { Error = "Solo se puede generar el pedido de una cotización Aceptada." };
        if (cot.IdOportunidad == null)
            return new GenerarPedidoResult { Error = "La cotización no está vinculada a una oportunidad." };
        // Unicidad 1:1 — si ya existe un pedido para esta cotización, devuelve
        // el ID existente para que la UI lo abra en lugar de duplicar.
        var yaExiste = await conexion.ExecuteScalarAsync<int?>(
            "SELECT TOP 1 IdPedido FROM dbo.CrmPedido WHERE IdCotizacion = @id AND Eliminado = 0",
            new { id = idCotizacion }, transaction: txn);
        // Here Ok is true while Error also carries a message, so a caller tells this case apart
        // from a fresh order by Error being non-null. No rows are written. An order with Eliminado
        // = 1 does not count, so a quote whose order was deleted can be converted again.
        if (yaExiste.HasValue)
        {
            return new GenerarPedidoResult
            {
                Ok = true,
                IdPedido = yaExiste.Value,
                Error = "Este pedido ya estaba generado anteriormente.",
            };
        }
        // Without an explicit account, the company name is ClienteRazonSocial or, when that is
        // null, ClienteNombre. A blank result stops here, before any write.
        if (idCuenta == null)
        {
            var razon = cot.ClienteRazonSocial ?? cot.ClienteNombre;
            if (string.IsNullOrWhiteSpace(razon))
                return new GenerarPedidoResult { Error = "Se requiere una empresa para generar el pedido." };
            // A blank ClienteRFC is replaced by a fixed RFC literal, so the stored procedure
            // always receives a value. @Sys is the system name derived from the current database
            // name.
            var rfc = string.IsNullOrWhiteSpace(cot.ClienteRFC) ? "XAXX010101000" : cot.ClienteRFC!;
            // The procedure's scalar result becomes idCuenta, which the header insert below stores
            // as IdCuenta.
            idCuenta = await conexion.ExecuteScalarAsync<int>(
                "EXEC dbo.Crm_BuscarOCacharCuenta @Rfc=@rfc, @Razon=@razon, @Regimen=@reg, @Cp=@cp, @Email=@em, @Tel=@tel, @Sys=@s",
                new { rfc, razon, reg = cot.ClienteRegimenFiscal, cp = cot.ClienteCPFiscal,
                      em = cot.ClienteEmail, tel = cot.ClienteTelefono, s = EnlaceSuite.Shared.Services.NombreSistema.PorBD(conexion.Database) }, transaction: txn);
        }
        // Anticipo: el total de la cotización ya se traspasa como Total del pedido
        // (ver INSERT más adelante), y AnticipoMonto debe equivaler exactamente a
        // ese total. Se calcula aquí de forma temprana para que esta primera
        // inserción del pedido ya guarde el monto del 50% — antes se actualizaba en
        // un UPDATE posterior a la creación.
        int anticipoPorcentajeIni = cot.AnticipoPorcentaje is int pct and > 0 && pct <= 100 ? pct : 50;
        // The percentage is the quote's own when it lies in 1..100; otherwise it is 50, which also
        // covers null, 0 or 150. Example: Total 12,000 with AnticipoPorcentaje null gives 50%,
        // AnticipoMonto 6,000 and SaldoResidual 6,000. With 30 it gives 3,600 and 8,400.
        decimal anticipoMontoIni = cot.Total * anticipoPorcentajeIni / 100m;
        // Insert pedido — copia cabecera desde la cotización.
        var idPedido = await conexion.ExecuteScalarAsync<int>(@"
            INSERT INTO dbo.CrmPedido (
                IdOportunidad, IdCotizacion, IdCuenta, IdEmpresaReceptora,
                ClienteNombre, ClienteAsesor, ClienteTelefono, ClienteEmail, IdColonia,
                ClienteRFC, ClienteRazonSocial, ClienteCURP, ClienteRegimenFiscal,
                ClienteCPFiscal, ClienteUsoCFDI, ClienteNoEmpleados, ClienteComoNosConocio,
                ClienteMunicipioEmpresa, ClienteMunicipioObra,
                FechaEntregaEstimada,
                Estado, CreadoPor, FechaCreacion, Subtotal,
                DescuentoPorcentaje, DescuentoMonto, DescuentoMotivo, Condonado, CondonadoPor, CondonacionId,
                CostoOperacion, CostoFletes, CostoManoObra, CostoPintura, CostoOtros, CostoTotal, Margen,
                AnticipoPorcentaje, AnticipoMonto, SaldoResidual,
                MayorEntreCostoOperacion, CobrarIvaFletes, CobrarIvaManoObra, CobrarIvaPintura,
                PublicarEnWeb, Iva, NotasGenerales, Observaciones, InstruccionesEmbalaje, Prioridad, FechaCierreOperacion, Ahorro
            ) VALUES (
                @Opo, @Cot, @Cuenta, @EmpRec,
                @Nombre, @Asesor, @Tel, @Em, @Col,
                @Rfc, @RazonSocial, @Curp, @Regimen,
                @Cp, @UsoCFDI, @NoEmp, @Como,
                @MunEmp, @MunObra,
                @FechaEnt,
                'Pendiente', @Sys, GETDATE(), @Subtotal,
                @DescPct, @DescMonto, @DescMot, @Cond, @CondPor, @CondIdNuevo,
                @CostoOperacion, @CostoFletes, @CostoManoObra, @CostoPintura, @CostoOtros, @CostoTotal, @Margen,
                @AnticipoPct, @AnticipoMonto, @SaldoResidual,
                @MayorEntreCostoOperacion, @CobrarIvaFletes, @CobrarIvaManoObra, @CobrarIvaPintura,
                @PublicarEnWeb, @Iva, @Notas, @Obs, @Instr, @Prioridad, @FechaCierreOperacion, @Ahorro
            );
            SELECT CAST(SCOPE_IDENTITY() AS INT);",
            new
            {
                Opo = cot.IdOportunidad,
                Cot = idCotizacion,
                Cuenta = idCuenta,
                EmpRec = cot.IdEmpresaReceptora,
                Nombre = cot.ClienteNombre,
                Asesor = cot.ClienteAsesor,
                Tel = cot.ClienteTelefono,
                Em = cot.ClienteEmail,
                Col = cot.ClienteColonia,
                Rfc = cot.ClienteRFC,
                RazonSocial = cot.ClienteRazonSocial,
                Curp = cot.ClienteCURP,
                Regimen = cot.ClienteRegimenFiscal,
                Cp = cot.ClienteCPFiscal,
                UsoCFDI = cot.ClienteUsoCFDI,
                NoEmp = cot.ClienteNoEmpleados,
                Como = cot.ClienteComoNosConocio,
                MunEmp = cot.ClienteMunicipioEmpresa,
                MunObra = cot.ClienteMunicipioObra,
                FechaEnt = cot.FechaEntregaEstimada,
                Sys = EnlaceSuite.Shared.Services.NombreSistema.PorBD(conexion.Database),
                Subtotal = cot.Subtotal,
                DescPct = cot.DescuentoPorcentaje,
                DescMonto = cot.DescuentoMonto,
                DescMot = cot.DescuentoMotivo,
                Cond = cot.Condonado,
                CondPor = cot.CondonadoPor,
                // La condonación se MUEVE de entidad: vive en la cotización o en el
                // pedido (ver CrmPedido.CondonacionId), pero nunca en ambos. Ya pasó
                // el Paso 3 del flujo — se reasigna al pedido recién creado.
                CondIdNuevo = cot.CondonacionId,
                CostoOperacion = cot.CostoOperacion,
                CostoFletes = cot.CostoFletes,
                CostoManoObra = cot.CostoManoObra,
                CostoPintura = cot.CostoPintura,
                CostoOtros = cot.CostoOtros,
                CostoTotal = cot.CostoTotal,
                Margen = cot.Margen,
                // El 50% del total de la cotización se pasa tal cual como monto del
                // anticipo, y el Total ya vendido se mantiene idéntico — ver el cálculo
                // de anticipoMontoIni arriba (Paso 2 del flujo).
                AnticipoPct = anticipoPorcentajeIni,
                AnticipoMonto = anticipoMontoIni,
                SaldoResidual = cot.Total - anticipoMontoIni,
                MayorEntreCostoOperacion = cot.MayorEntreCostoOperacion,
                CobrarIvaFletes = cot.CobrarIvaFletes,
                CobrarIvaManoObra = cot.CobrarIvaManoObra,
                CobrarIvaPintura = cot.CobrarIvaPintura,
                PublicarEnWeb = cot.PublicarEnWeb,
                Iva = cot.Iva,
                Notas = cot.NotasGenerales,
                Obs = cot.Observaciones,
                Instr = cot.InstruccionesEmbalaje,
                Prioridad = cot.Prioridad,
                FechaCierreOperacion = cot.FechaCierreOperacion,
                Ahorro = cot.Ahorro,
            }, transaction: txn);

        // ---- Duplicación estructural: Secciones del pedido y Órdenes de Trabajo ----
        // La cotización ya tenía Secciones/OT armadas (el Planning las reparte entre
        // colaboradores), así que el pedido no puede nacer vacío y obligarlas a armarse
        // a mano de nuevo. Cada sección y cada OT existen en ambos documentos — el
        // pedido guarda sus propias filas (CrmPedidoSeccion / CrmPedidoOrdenTrabajo), no
        // una referencia a las de la cotización (modelo ≡, ver diagrama ER): ambas
        // entidades siguen siendo autónomas y pueden diverger después sin afectarse.
        //
        // Tres pasos: primero las filas del pedido (y se van recordando mapeos viejo→nuevo
        // en char(36), el mismo tipo del GUID original para no perder nada al mapear).
        // Después la selección (Seccion/OT, soporta OTs cruzadas), y al final las órdenes
        // internas (Service), que sí apuntan a OTs del pedido y no de la cotización.
        var mapSeccion = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        // Both maps key on the quote's GUID text, compared case-insensitively. They are filled
        // only when the quote has a non-blank IdProyecto; without one they stay empty, and every
        // later section lookup falls through to NULL.
        var mapOT = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        // The section and work-order copy is keyed by the quote's string IdProyecto. The Partida
        // query further down filters CrmCotizacionDetalle by the integer quote id instead.
        if (cot.IdProyecto is string idProyecto && !string.IsNullOrWhiteSpace(idProyecto))
        {
            // Sections are read in Orden order and deleted ones are left out. Those get no copy,
            // so any work order or detail row that points at them resolves to a NULL section.
            var secciones = (await conexion.QueryAsync<dynamic>(
                "SELECT IdSeccion, Nombre, Descripcion, Orden FROM dbo.CrmCotizacionSeccion WHERE IdProyecto = @id AND Eliminado = 0 ORDER BY Orden",
                new { id = idProyecto }, transaction: txn)).ToList();
            foreach (var sec in secciones)
            {
                // Each copy gets a fresh GUID rather than reusing the quote's, so order rows and
                // quote rows never share a key.
                string nuevoIdSeccion = Guid.NewGuid().ToString();
                // The pair is recorded before the insert. This lets the work-order loop and the
                // per-Partida section resolution below translate a quote section id into this
                // order's copy.
                mapSeccion[(string)sec.IdSeccion] = nuevoIdSeccion;
                await conexion.ExecuteAsync(@"
                    INSERT INTO dbo.CrmPedidoSeccion (IdSeccion, IdPedido, Nombre, Descripcion, Orden)
                    VALUES (@Id, @Ped, @Nombre, @Desc, @Orden)",
                    new { Id = nuevoIdSeccion, Ped = idPedido, Nombre = (string?)sec.Nombre, Desc = (string?)sec.Descripcion, Orden = (int?)sec.Orden }, transaction: txn);
            }

            // Work orders come from the same IdProyecto, in Orden order. IdProyectoOrigen is
            // copied as it is, not remapped.
            var ots = (await conexion.QueryAsync<dynamic>(
                "SELECT IdOT, IdSeccion, Titulo, Descripcion, Orden, IdProyectoOrigen FROM dbo.CrmCotizacionOrdenTrabajo WHERE IdProyecto = @id AND Eliminado = 0 ORDER BY Orden",
                new { id = idProyecto }, transaction: txn)).ToList();
            foreach (var ot in ots)
            {
                string nuevoIdOt = Guid.NewGuid().ToString();
                mapOT[(string)ot.IdOT] = nuevoIdOt;
                // La sección ya se duplicó arriba en este mismo pedido — se apunta a la
                // copia. Si la OT no pertenece a ninguna sección (IdSeccion NULL), se
                // queda NULL. Una OT con sección pero de otra cotización de algún modo
                // se ignora (no debería ocurrir, pero no truena).
                string? idSeccionNuevaPed = (string?)ot.IdSeccion != null && mapSeccion.TryGetValue((string)ot.IdSeccion, out var ns) ? ns : null;
                // Each work-order copy is stored under the translated section id. That is how the
                // per-Partida query by IdSeccion further down finds it among the order's own work
                // orders.
                await conexion.ExecuteAsync(@"
                    INSERT INTO dbo.CrmPedidoOrdenTrabajo (IdOT, IdPedido, IdSeccion, Titulo, Descripcion, Orden, IdProyectoOrigen)
                    VALUES (@Id, @Ped, @Sec, @Titulo, @Desc, @Orden, @ProyOrigen)",
                    new { Id = nuevoIdOt, Ped = idPedido, Sec = idSeccionNuevaPed, Titulo = (string?)ot.Titulo, Desc = (string?)ot.Descripcion, Orden = (int?)ot.Orden, ProyOrigen = (string?)ot.IdProyectoOrigen }, transaction: txn);
            }
        }

        // Only live rows of Tipo 'Partida' are read, in Orden order. This list drives the main
        // loop, and its IdDetalle, IdPartida and IdSeccionOT columns also feed the in-memory
        // header list used for section inheritance.
        var detPartidas = (await conexion.QueryAsync<dynamic>(
            "SELECT IdDetalle, IdPartida, Orden, Cantidad, PrecioUnitario, BarnizAgregado, CostoAdicional, ConsumibleMonto, Total, Cuantificar, PorcDescuento, ManoObra, Partida, Descripcion, Area, NoModulos, Ubicacion, CategoriaCosto, SubtotalOperacion, CodigoBarras, Costo, Precio, AplicaConsumible, PorcConsumible, UsarParaAnticipo, IdSeccionOT FROM dbo.CrmCotizacionDetalle WHERE IdProyecto = @id AND Eliminado = 0 AND Tipo = 'Partida' ORDER BY Orden",
            new { id = idCotizacion }, transaction: txn)).ToList();
        // Antes aquí se exigía que cada partida de la cotización estuviera cuantificada
        // (Total > 0) — y por eso los datos de prueba grandes no habían llegado nunca a
        // Planning para revisarse. A partir de ahora se vincula todo lo que ya pasó el
        // Paso 3 del flujo (cliente, presupuesto, reunión autorizados): una partida sin
        // precio cerrado o unos módulos sin cuantificar NO impiden vincular — llegan tal
        // cual, al estado "En autorización" igual que el resto. Lo que haya quedado sin
        // precio o sin cuantificar es justo detalle para que Planning lo ajuste/complete
        // una vez dentro del pedido, en vez de bloquear una carga masiva de inicio.
        // La migración masiva (Tools/MigrarCotizacionesAPedidoMasivo.cs) trae cada
        // cotización agrupada bajo las Partidas originales del documento pre-refactor —
        // ver la configuración y pasos en esa herramienta.
        // Cabeceras de Partida en memoria (IdDetalle, IdPartida, IdSeccionOT), para
        // heredar la sección de las partidas ocultas más abajo con sólo recorrerlas
        // hacia atrás desde cada posición, sin nuevas consultas.
        var cabecerasOrdenadas = detPartidas.Select(p => ((string)p.IdDetalle, (int)p.IdPartida, (string?)p.IdSeccionOT)).ToList();
        // An index loop is used instead of foreach so the inheritance step can scan
        // cabecerasOrdenadas backwards from the current position.
        for (int i = 0; i < detPartidas.Count; i++)
        {
            var p = detPartidas[i];
            // cant is the number of order lines this Partida becomes. A Cantidad of 0 leaves the
            // module loop empty, so that Partida produces no order line, auxiliary or material.
            int cant = (int)p.Cantidad;
            // The client price prefers Precio, then PrecioUnitario, then 0. Every module line
            // below gets this full value, not a share of it. Example: Precio null and
            // PrecioUnitario 850 give 850 on each line.
            decimal precioCliente = (decimal)(p.Precio ?? ((decimal?)p.PrecioUnitario ?? 0m));

            // Sección de OT de origen, como cada UNA de las demás filas en el mismo
            // pedido también ya se derivó (secciones/OT propias, no compartidas — ver
            // diagrama ER). Una partida oculta (debajo de otra con clave de agrupación)
            // hereda la sección de su partida antecesora visible, vía el bloque (su
            // línea de partida más todas las ocultas que le siguen): si ninguna línea
            // de un bloque tuviera IdSeccionOT propio, heredar evita que todas caigan
            // en una sección NULL — el caso típico de una migración que arma OTs y
            // secciones aparte sin tocar qué cabecera oculta usa cuál clave.
            string? idSeccionOTDeOrigen = (string?)p.IdSeccionOT != null && mapSeccion.TryGetValue((string)p.IdSeccionOT, out var ns) ? ns : null;
            // The backward search runs only when the row's own IdSeccionOT is null or points to a
            // section that was not copied.
            if (idSeccionOTDeOrigen == null)
            {
                // The scan starts at the current row and walks back to the nearest row whose
                // IdPartida is above 0. It stops there whether or not that row's section maps.
                // Example: row 0 has IdPartida 7 and section S1, row 1 has IdPartida 0 and no
                // section. Row 1 skips itself, stops at row 0 and takes S1's copy. If S1 were
                // unmapped, row 1 would stay NULL.
                for (int j = i; j >= 0; j--)
                {
                    if (cabecerasOrdenadas[j].Item2 > 0)
                    {
                        if (cabecerasOrdenadas[j].Item3 != null && mapSeccion.TryGetValue(cabecerasOrdenadas[j].Item3!, out var nsHeredada))
                            idSeccionOTDeOrigen = nsHeredada;
                        break;
                    }
                }
            }
            // La OT origen es la sección "anfitriona": una partida pertenece a NO MÁS de
            // una OT (CrmPedidoMaterial.IdOrdenTrabajo guarda un solo GUID). Mientras
            // queden OTs libres (<= módulos de la partida) se decrementa cada vez — cada
            // OT recibe el renglón completo de la cantidad (no se reparte el costo, es
            // duplicación completa). Si no alcanzan las OTs disponibles para todos los
            // módulos, las restantes heredan la OT de la última partida anterior ocupada
            // (el baseline), en vez de quedarse sin OT aunque su sección sí exista — así
            // siempre queda trazado contra algo real.
            var otsSeccionFiltro = (IEnumerable<dynamic>?)null;
            if (idSeccionOTDeOrigen != null)
            {
                var otsSeccion = (await conexion.QueryAsync<dynamic>(
                    "SELECT IdOT, @cant AS Modulos FROM dbo.CrmPedidoOrdenTrabajo WHERE IdSeccion = @sec AND Eliminado = 0 ORDER BY Orden",
                    new { sec = idSeccionOTDeOrigen, cant }, transaction: txn)).ToList();
                // Section work orders are used only when there are at least as many as the Partida
                // has modules. Otherwise otsSeccionFiltro stays null and RepartirAuxPedidoAsync
                // reads the quote-wide work orders instead. Example: cant 3 with two OTs in the
                // section gives a null filter.
                if (otsSeccion.Count >= cant) otsSeccionFiltro = otsSeccion;
            }

            // The catalog Partida supplies fallbacks for the Partida name and the cost category
            // when the quote row leaves them null.
            var part = await conexion.QueryFirstOrDefaultAsync<dynamic>(
                "SELECT * FROM dbo.Partidas WHERE IdCatPartida = @id",
                new { id = (int)p.IdPartida }, transaction: txn);
            // A quote row whose IdPartida has no catalog entry is skipped entirely. No order line,
            // auxiliary or material is created for it, and the loop moves on to the next row.
            if (part == null) continue;

            // Instalación/notas auxiliares DEL MÓDULO (Entrega, Repartir quincenal/etc.)
            // viven ahora en CrmCodigoAuxiliar, con cada módulo llevando su par
            // (CodigoAux + Nombre) dentro de CrmPartidaModulo — ya no son FKs al catálogo
            // ni tres columnas fijas en la partida. En el pedido nuevo se DUPLICAN de la
            // cotización, donde estaban —sin reinterpretarlos según los multiplicadores de
            // cantidad del pedido: la cotización como origen reparte e informa partidas /
            // OTs, y el pedido NO debe volver a contar lo ya repartido arriba (decisión
            // deliberada — el precio ya viene como el cliente puso al momento de
            // vincular, igual que el 50%). La partida pasa al pedido como una por cada
            // módulo (cantidad N = N líneas de 1, mismo patrón del mueble — ver Potencial
            // 1); la comisión NO se parte (va completa a cada módulo). Una copia se crea
            // por cada registro CrmCodigoAuxiliar del módulo origen, sin importar si es
            // un costo del modelo (TiempoEntrega/Notas/Repartir) o un extra libre
            // (CategoriaCosto 'Extra') — ya son el mismo tipo de entidad en origen.
            var auxiliaresModulo = (await conexion.QueryAsync<dynamic>(
                "SELECT CodigoAux, Nombre, TipoCosto, Monto FROM dbo.CrmCodigoAuxiliar WHERE IdPartidaModulo = @id",
                new { id = (string)p.IdDetalle }, transaction: txn)).ToList();
            // mod runs from 1 to cant. It is passed on to the line ordering, to the work-order
            // split and to the labour-line rule, which treats module 1 differently from the rest.
            for (int mod = 1; mod <= cant; mod++)
            {
                // Base a multiplicar: SubtotalOperacion — la base oficial del motor de
                // cuantificación (= MotorCotizador.CalcCostoBase: Suma(Cantidad ×
                // PrecioUnitario) sobre materiales con PartidaFull=false). Los precios
                // pueden editarse a mano entre operación y anticipo en el Paso 3, y
                // ese costo debe respetarse, no recalcularse aquí dentro de la migración.
                // SubtotalOperacion es NULL en cotizaciones viejas que nunca se
                // cuantificaron bajo el código actual (NaNA pre-fix): para ellas se deriva
                // del detalle — alcance modular (materiales y mano de obra por módulo) o
                // por PartidaFull (materiales a unidad, MO seleccionada).
                decimal costoBase = 0m;
                // A stored SubtotalOperacion is used as the cost base unchanged. Only when it is
                // null is the base rebuilt from the quote's materials, and that rebuild repeats
                // for every module of the Partida with the same inputs.
                if (p.SubtotalOperacion != null)
                {
                    costoBase = (decimal)p.SubtotalOperacion;
                }
                else
                {
                    // CotEs: copia contemporánea de Cotiza.Est que manda AQUÍ. La vista
                    // vCrmCotlEst lee esa copia y cae a Cotiza.Est sólo si trae NULL.
                    // Antes este derivado leía de la vista como verdad única y, con el
                    // estatus por módulo, ya no coincidía con el estatus por código.
                    var matsLineas = (await conexion.QueryAsync<dynamic>(@"
                        SELECT m.PartidaFull, m.Cantidad, m.PrecioUnitario, m.Material,
                               CASE WHEN m.Material = '[+] Mano de Obra por módulo'
                                    THEN comp.Cotiza ELSE m.IdCatMat END AS IdMat,
                               CASE WHEN m.Material = '[+] Mano de Obra por módulo'
                                    THEN m.CostoTotalMO / NULLIF(m.Cantidad, 0) ELSE 0 END AS CostoMO
                        FROM dbo.CrmCotizacionMaterial m
                        LEFT JOIN dbo.CrmCotizacionMoCatalogo comp ON comp.IdMoMat = m.IdComplemento
                        WHERE m.IdPartida = @p AND m.Eliminado = 0", new { p = (string)p.IdDetalle }, transaction: txn)).ToList();
                    // The status lookup uses the non-null, positive IdMat values, deduplicated.
                    // When none remain, the query is skipped and an empty map is used.
                    var idMats = matsLineas.Select(m => (int?)m.IdMat)
                        .Where(x => x != null && (int)x! > 0).Cast<int>().Distinct().ToList();
                    // Dapper's multi-map splits each row at CotEs into an IdMat and its status
                    // string, and ToDictionary then keys the result by IdMat.
                    var estPorMat = idMats.Count > 0
                        ? (await conexion.QueryAsync<int, string, KeyValuePair<int, string>>(
                            "SELECT IdMat, CotEs FROM dbo.Cotiza WHERE IdMat IN @ids",
                            (id, e) => new KeyValuePair<int, string>(id, e),
                            new { ids = idMats }, transaction: txn, splitOn: "CotEs")).ToDictionary(x => x.Key, x => x.Value)
                        : new Dictionary<int, string>();
                    // A line counts toward the base when it is PartidaFull, or when its status
                    // passes EstadoMaterial.EsValidoParaDerivacion. Materials missing from the
                    // status map, including those whose null IdMat is read as 0, are checked as
                    // "PENDIENTE".
                    Func<dynamic, bool> mCuenta = m => (bool?)m.PartidaFull == true
                        || EnlaceComercialPro.Calidad.EstadoMaterial.EsValidoParaDerivacion(
                            estPorMat.GetValueOrDefault((int)(m.IdMat ?? 0), "PENDIENTE"));
                    // Non-full lines contribute Cantidad × PrecioUnitario, and a null factor turns
                    // that line's product into 0. Example: 3 × 40 adds 120.
                    decimal matsAlcance = matsLineas
                        .Where(m => (bool?)m.PartidaFull != true && mCuenta(m))
                        .Sum(m => (decimal?)m.Cantidad * (decimal?)m.PrecioUnitario ?? 0m);
                    // Full lines contribute their PrecioUnitario once, regardless of quantity.
                    // Example: a full line with Cantidad 5 and PrecioUnitario 200 adds 200, not
                    // 1,000.
                    decimal matsUnidad = matsLineas
                        .Where(m => (bool?)m.PartidaFull == true && mCuenta(m))
                        .Sum(m => (decimal?)m.PrecioUnitario ?? 0m);
                    // CostoMO is nonzero only on the labour line, where the query divides
                    // CostoTotalMO by Cantidad; NULLIF turns a zero quantity into NULL, which
                    // counts as 0 here. Example: 600 over 4 gives 150. A counted, non-full labour
                    // line adds both its Cantidad × PrecioUnitario to matsAlcance and its CostoMO
                    // to moAlcance.
                    decimal moAlcance = matsLineas
                        .Where(m => (bool?)m.PartidaFull != true && mCuenta(m))
                        .Sum(m => (decimal?)m.CostoMO ?? 0m);
                    decimal moSeleccionada = matsLineas
                        .Where(m => (bool?)m.PartidaFull == true && mCuenta(m))
                        .Sum(m => (decimal?)m.CostoMO ?? 0m);
                    // Example trace: matsAlcance 120 + moAlcance 150 + matsUnidad 200 +
                    // moSeleccionada 0 gives a cost base of 470.
                    costoBase = matsAlcance + moAlcance + matsUnidad + moSeleccionada;
                }
                // The line price is always the client price. costoBase only feeds Costo and the
                // consumable, never the price.
                decimal precio = precioCliente;

                // The id is generated here so the description, work-order, auxiliary and material
                // steps below can target this exact line.
                string nuevoIdDetalle = Guid.NewGuid().ToString();
                // Every module line is inserted with Cantidad 1, BarnizAgregado and CostoAdicional
                // 0, and Orden = source Orden × 100 + mod. Example: source Orden 4 with three
                // modules gives 401, 402 and 403. ConsumibleMonto and Total call
                // CalcularConsumible with the same base and percentage, so Total = precio +
                // ConsumibleMonto. With AplicaConsumible false the consumable is 0 and Total
                // equals the price.
                await conexion.ExecuteAsync(@"
                    INSERT INTO dbo.CrmPedidoDetalle (
                        IdDetalle, IdPedido, IdPartida, Orden, Cantidad,
                        PrecioUnitario, BarnizAgregado, CostoAdicional, ConsumibleMonto, Total,
                        Cuantificar, PorcDescuento, ManoObra, Costo,
                        Partida, Descripcion, Area, NoModulos, Ubicacion,
                        CategoriaCosto, SubtotalOperacion, CodigoBarras,
                        AplicaConsumible, PorcConsumible, UsarParaAnticipo, IdSeccionOT
                    ) VALUES (
                        @Id, @Ped, @IdPart, @Orden, 1,
                        @Precio, 0, 0, @Cons, @Total,
                        @Cuant, @PctD, @ManoObra, @Costo,
                        @Partida, @Desc, @Area, @NoModul, @Ubic,
                        @Cat, @SubT, @COD,
                        @Aplica, @PctCons, @Para, @SecOT
                    );",
                    new
                    {
                        Id = nuevoIdDetalle,
                        Ped = idPedido,
                        IdPart = (int)p.IdPartida,
                        Orden = (int)p.Orden! * 100 + mod,
                        Precio = precio,
                        // ConsumibleMonto es una COLUMNA cacheada que solo se calcula en
                        // el front del Paso 3 (mp_aplicarConsumible) — el camino principal
                        // (grilla de Partidas) guarda SOLO AplicaConsumible + PorcConsumible,
                        // dejando ConsumibleMonto en 0 (ver GuardarPartidaPedido en
                        // Service.cs, antes de seguir el mismo patrón que el resto de los
                        // campos cacheados de CrmPedidoDetalle, ver setSecondary arriba).
                        // Antes esta migración leía ConsumibleMonto ciegamente — 0 para toda
                        // partida que nunca tocó el botón de vuelta — y un cálculo del total
                        // que, además, sumaba Costo o SubtotalOperacion verbatim sobre algo
                        // ya prorrateado, perdiendo el % para siempre. Ahora se lee la base
                        // cruda y el PorcConsumible real, y se recalcula bajo las mismas
                        // reglas del front (% × PrecioUnitario × Cantidad, misma fórmula).
                        // El Total se CALCULA desde Precio (ver arriba) de verdad — antes se
                        // copiaba verbatim de la cotización, donde podía quedar stale tras
                        // una edición manual de la misma tabla (Paso 3 sí recalcula el Total
                        // en cada blur, pero cotizaciones viejas pudieron no haberlo hecho).
                        Cons = (bool)p.AplicaConsumible ? CalcularConsumible(costoBase, (decimal)p.PorcConsumible) : 0m,
                        // El Total de CADA módulo es el precio COMPLETO de la partida —
                        // no se divide entre N. Sumando un pedido entre sus módulos se
                        // obtiene la cantidad × precio (mismo criterio que la cotización).
                        Total = precio + ((bool)p.AplicaConsumible ? CalcularConsumible(costoBase, (decimal)p.PorcConsumible) : 0m),
                        Cuant = p.Cuantificar ?? false,
                        PctD = p.PorcDescuento ?? 0m,
                        ManoObra = p.ManoObra ?? 0m,
                        Costo = costoBase,
                        Partida = p.Partida ?? (string?)part.Partida,
                        Desc = p.Descripcion,
                        Area = p.Area,
                        NoModul = p.NoModulos ?? 0,
                        Ubic = p.Ubicacion,
                        Cat = p.CategoriaCosto ?? (String?)part.Categoria,
                        SubT = p.SubtotalOperacion, // NULL se mantiene NULL — no se inventa costo
                        COD = p.CodigoBarras,
                        Aplica = p.AplicaConsumible ?? false,
                        PctCons = p.PorcConsumible ?? 0m,
                        Para = p.UsarParaAnticipo ?? false,
                        SecOT = idSeccionOTDeOrigen,
                    }, transaction: txn);

                // Descripción autocontenida: copia conservada en el propio pedido,
                // por si después se renombra el código en el catálogo.
                if (!string.IsNullOrWhiteSpace(p.CodigoBarras))
                {
                    // The description is looked up by the line's CodigoBarras. It is written in a
                    // separate UPDATE only when a row is found; otherwise DescripcionAux keeps
                    // whatever the insert left.
                    string? descAux = await conexion.QueryFirstOrDefaultAsync<string?>(
                        "SELECT Descripcion FROM dbo.CrmCotizacionCodigoAux WHERE Codigo = @cod", new { cod = (string)p.CodigoBarras }, transaction: txn);
                    if (descAux != null)
                        await conexion.ExecuteAsync(
                            "UPDATE dbo.CrmPedidoDetalle SET DescripcionAux = @descAux WHERE IdDetalle = @Id",
                            new { Id = nuevoIdDetalle, descAux }, transaction: txn);
                }

                // La OT se asigna a las OCHO líneas part* de CrmPedidoDetalle SIEMPRE, sin
                // relación con qué hay cuantificado o no — es el desglose completo de la
                // partida, y si de migración hay menos OTs que partidas, el repartidor
                // devuelve null y no debe pisar nada (si no, todo migrado quedaría sin OT).
                var repartidoAux = await RepartirAuxPedidoAsync(conexion, txn, idCotizacion, nuevoIdDetalle, mod, cant, otsSeccionFiltro);
                // A null from the splitter leaves the eight IdPartpart columns as the insert left
                // them. Any other result writes all eight, including null for a position whose
                // work order has no id.
                if (repartidoAux != null)
                {
                    await conexion.ExecuteAsync(@"
                        UPDATE dbo.CrmPedidoDetalle SET IdPartpart1 = @P1, IdPartpart2 = @P2, IdPartpart3 = @P3, IdPartpart4 = @P4,
                            IdPartpart5 = @P5, IdPartpart6 = @P6, IdPartpart7 = @P7, IdPartpart8 = @P8 WHERE IdDetalle = @Id",
                        new { Id = nuevoIdDetalle, repartidoAux.Value.p1, repartidoAux.Value.p2, repartidoAux.Value.p3, repartidoAux.Value.p4,
                              repartidoAux.Value.p5, repartidoAux.Value.p6, repartidoAux.Value.p7, repartidoAux.Value.p8 },
                        transaction: txn);
                }

                // Auxiliares del módulo origen — un renglón por CrmCodigoAuxiliar del módulo
                // (alta dinámica: sin importar cuántos ni de qué tipo, todos llevan la
                // misma FK IdPartidaModulo y se duplican al mismo). El módulo es el ANFITRIÓN
                // de sus auxiliares, así que cada copia nace ANCLADA (ModuloUbicacion): el
                // nombre viaja en ModuloUbicacion/Ubicacion y la columna IdSeccionOT (ya
                // resuelta arriba, contra OTs del pedido) los ata a su OT — heredando la
                // cuantificación del módulo como bono barald. Si la OT del módulo no está
                // disponible en el pedido, cada uno cae solo a su propia OT suelta (nunca
                // al IdSeccionOT del módulo, que podría ser una OT distinta del mismo
                // pedido). IdPartidaModulo queda como VÍNCULO: la reconstrucción
                // (Reporte_CotizacionMirror) lo usa para mantener el interior canónico
                // tras migrar a pedido; no es parte del FK legacy duplicado.
                if (auxiliaresModulo.Count > 0)
                {
                    // The INSERT above does not set IdPartidaModulo, so this reads whatever the
                    // new row holds in that column, and that value is copied onto each auxiliary.
                    var idPartidaModPed = await conexion.ExecuteScalarAsync<int?>(
                        "SELECT TOP 1 IdPartidaModulo FROM dbo.CrmPedidoDetalle WHERE IdDetalle = @Id",
                        new { Id = nuevoIdDetalle }, transaction: txn);
                    foreach (var aux in auxiliaresModulo)
                    {
                        // The name is Nombre when it is non-empty, else CodigoAux. The same value
                        // fills both Nombre and ModuloUbicacion.
                        string nombreAux = (string?)aux.Nombre is { Length: > 0 } n ? n : (string)aux.CodigoAux;
                        // Ot is the first available work-order id from the splitter, or an empty
                        // string when the splitter returned null; NULLIF turns that empty string
                        // into NULL in the database. A null Monto becomes 0. Every module line
                        // gets its own full set of auxiliary copies, each with a new GUID.
                        await conexion.ExecuteAsync(@"
                            INSERT INTO dbo.CrmPedidoCodigoAux (IdCodAux, IdPedidoDetalle, CodigoAux, Nombre, Descripcion, ModuloUbicacion, IdPartidaModulo, IdSeccionOT, TipoCosto, Monto)
                            VALUES (@Id, @Det, @Cod, @Nombre, @Desc, @Ubic, @Mod, NULLIF(@Ot, ''), @Tipo, @Monto)",
                            new
                            {
                                Id = Guid.NewGuid().ToString(),
                                Det = nuevoIdDetalle,
                                Cod = (string)aux.CodigoAux,
                                Nombre = nombreAux,
                                Desc = (string?)aux.Descripcion,
                                Ubic = nombreAux,
                                Mod = idPartidaModPed,
                                Ot = repartidoAux?.idOTCot ?? "",
                                Tipo = (string)aux.TipoCosto,
                                Monto = (decimal?)aux.Monto ?? 0m,
                            },
                            transaction: txn);
                    }
                }

                // Materials are read again for every module, ordered by IdMaterial. The joins add
                // the catalog id (CatIdMat_Real) and the labour complement's Cotiza value used for
                // the new row.
                var mats = (await conexion.QueryAsync<dynamic>(
                    "SELECT m.*, cat.IdMat AS CatIdMat_Real, comp.Cotiza AS ComplementoCotiza FROM dbo.CrmCotizacionMaterial m LEFT JOIN dbo.CrmCotizacionMoCatalogo comp ON comp.IdMoMat = m.IdComplemento LEFT JOIN dbo.MatPrima cat ON cat.IdMatCat = m.IdCatMat WHERE m.IdPartida = @p AND m.Eliminado = 0 ORDER BY m.IdMaterial",
                    new { p = (string)p.IdDetalle }, transaction: txn)).ToList();
                foreach (var m in mats)
                {
                    // The labour line is recognised only by this exact Material text.
                    bool esMoAuto = (string)m.Material == "[+] Mano de Obra por módulo";

                    int matCant = (int)m.Cantidad;
                    // The stored PrecioUnitario is a per-unit price, except on a PartidaFull line,
                    // where it is the whole line's price and is divided by the quantity. Total is
                    // rebuilt as unit × quantity. Example: PrecioUnitario 60 and Cantidad 4 give
                    // Total 240; a full line with PrecioUnitario 240 and Cantidad 4 gives 60 per
                    // unit and Total 240. With Cantidad 0 Total becomes 0.
                    decimal matPUnit = (bool?)m.PartidaFull == true && matCant > 0 ? (decimal)m.PrecioUnitario / matCant : (decimal)m.PrecioUnitario;
                    // From the second module on, the labour line is written with quantity 1 and
                    // unit price 0. Its Total is copied from the source row only on module 1.
                    if (esMoAuto && mod > 1)
                    {
                       matCant = 1; matPUnit = 0m; // Cobramos la MO una sola vez
                    }

                    // The catalog id from the MatPrima join wins. The row's own IdCatMat is used
                    // only when the join found nothing.
                    int idCatMatLocal = ((int?)m.CatIdMat_Real ?? (int)m.IdCatMat);
                    // The name lookup for a labour line without a catalog id runs only on module
                    // 1. Later modules keep the non-positive id, which the insert stores as NULL.
                    if (esMoAuto && idCatMatLocal <= 0 && mod == 1)
                    {
                        // La migración obtuvo CatIdMat=0 del ledger (baseline pre-existente).
                        // Buscamos en runtime el agregado para no dejar huecos en los costeos en FKs/consultas.
                        int? miId = await conexion.QueryFirstOrDefaultAsync<int?>("SELECT TOP 1 IdMat FROM dbo.MatPrima WHERE Nombre = '[+] Mano de Obra por módulo'", transaction: txn);
                        if (miId != null) idCatMatLocal = miId.Value;
                    }

                    // El complemento de MO debe viajar desde su COPIA en el pedido:
                    // la cabecera de módulo cuelga de CrmPedidoDetalle y la FK
                    // fk_CrmPedidoMat_Cabecera valida contra ella; apuntar al id de
                    // la cotización reventaba el INSERT completo de la partida.
                    Guid? idComplementoCab = null;
                    // The complement link is kept only when this new line already has an auxiliary
                    // row with IdCodAux equal to the source complement id and a ModuloUbicacion or
                    // CodigoAux equal to the material's ComplNombre. Otherwise IdComplemento is
                    // stored as NULL.
                    if (m.IdComplemento != null)
                    {
                        var idComp = (Guid)m.IdComplemento;
                        // Misma fila lógica de aux (ver comentario más arriba): la visible
                        // por Ubicacion, la ancla (Fijar) por Nombre.
                        int esCabPed = await conexion.ExecuteScalarAsync<int>(
                            "SELECT COUNT(*) FROM dbo.CrmPedidoCodigoAux WHERE IdCodAux = @id AND IdPedidoDetalle = @det AND (ModuloUbicacion = @nombre OR CodigoAux = @nombre)",
                            new { id = idComp, det = nuevoIdDetalle, nombre = (string?)m.ComplNombre }, transaction: txn);
                        if (esCabPed > 0)
                        {
                            idComplementoCab = idComp;
                        }
                    }
                    // The material id is generated as text and parsed back into a Guid for the
                    // substitutes, so both refer to the same row.
                    string nuevoIdMaterial = Guid.NewGuid().ToString();
                    // A non-positive catalog id becomes NULL; OrigenCatalogo defaults to "Local"
                    // and OrigenUnidad to "Por modulo"; the name prefers MaterialNombre over
                    // Material. Cotiza is "APLICA" for the labour line; for other lines it is the
                    // complement's Cotiza, or "APLICA" when there is none.
                    await conexion.ExecuteAsync(@"
                        INSERT INTO dbo.CrmPedidoMaterial (
                            IdMaterial, IdDetalle, IdCatMat, OrigenCatalogo, Orden,
                            PartidaFull, Cantidad, PrecioUnitario, Total, Eliminado,
                            CodigoBarras, MaterialNombre, Unidad, Proveedor, Extraible,
                            ClaveSAT, UnidadSAT, RequiereInventario,
                            IdFamilia, NombreFamilia, IdCategoria, NombreCategoria, IdComplemento,
                            ComplRequerido, ComplNombre, OrigenUnidad, Cotiza
                        ) VALUES (
                            @Id, @Det, @Cat, @Orig, @Orden,
                            @Full, @Cant, @PUnit, @Total, 0,
                            @Cod, @Nombre, @Unit, @Prov, @Ext,
                            @ClaveSAT, @UnidadSAT, @ReqInv,
                            @IdFam, @NomFam, @IdCat, @NomCat, @IdComp,
                            @CompReq, @CompNom, @OrigUnit, @Cotiza
                        );",
                        new
                        {
                            Id = nuevoIdMaterial,
                            Det = nuevoIdDetalle,
                            Cat = idCatMatLocal > 0 ? idCatMatLocal : (int?)null,
                            Orig = (string?)m.OrigenCatalogo ?? "Local",
                            Orden = (int?)m.Orden,
                            Full = (bool?)m.PartidaFull ?? false,
                            Cant = matCant,
                            Total = esMoAuto && mod == 1 ? (decimal)m.Total : matPUnit * matCant,
                            Cod = (string?)m.CodigoBarras,
             Nombre = (string?)m.MaterialNombre ?? (string)m.Material,
                            Unit = (string)m.Unidad,
                            Prov = (string?)m.Proveedor,
                            Ext = (bool?)m.Extraible ?? false,
                            ClaveSAT = (string?)m.ClaveSAT,
                            UnidadSAT = (string?)m.UnidadSAT,
                            ReqInv = (bool?)m.RequiereInventario ?? false,
                            IdFam = (int?)m.IdFamilia,
                            NomFam = (string?)m.NombreFamilia,
                            IdCat = (int?)m.IdCategoria,
                            NomCat = (string?)m.NombreCategoria,
                            IdComp = (Guid?)idComplementoCab,
                            CompReq = (bool?)m.ComplRequerido ?? false,
                            CompNom = (string?)m.ComplNombre,
                            OrigUnit = (string?)m.OrigenUnidad ?? "Por modulo",
                            Cotiza = esMoAuto ? "APLICA" : ((string?)m.ComplementoCotiza ?? "APLICA"),
                            PUnit = matPUnit,
                        }, transaction: txn);

                    // Sustituto del material, si lo tenía EN LA COTIZACIÓN — el pedido
                    // arranca sin uno seleccionado (cada persona decide adentro).
                    var sustsCot = (await conexion.QueryAsync<dynamic>(@"
                        SELECT Material, Unidad, Cantidad
                        FROM dbo.CrmCotizacionMaterialSustituto
                        WHERE IdMaterial = @id
                        ORDER BY Orden, IdSustituto",
                        new { id = (Guid)m.IdMaterial }, transaction: txn)).ToList();
                    // Substitutes are copied onto the new material id in Orden, then IdSustituto
                    // order. Because the material loop sits inside the module loop, they are
                    // repeated for every module line.
                    foreach (var sust in sustsCot)
                    {
                        await conexion.ExecuteAsync(@"
                            INSERT INTO dbo.CrmPedidoMaterialSustituto (IdPedidoMaterial, Material, Unidad, Cantidad)
                            VALUES (@IdPm, @Material, @Unidad, @Cantidad)",
                            new { IdPm = Guid.Parse(nuevoIdMaterial), Material = (string)sust.Material, Unidad = (string?)sust.Unidad, Cantidad = (decimal)sust.Cantidad }, transaction: txn);
                    }
                }
            }
        }

        // Actualización de Totales y Anticipo — el Total se traspasa del
        // total de la cotización y AnticipoMonto se vuelve a escribir con el
        // mismo valor calculado antes del INSERT inicial (NO se recalcula).
        // detPartidas sigue siendo la lista completa de Partida (mismo WHERE)
        // — la única que hay. (Paso 2 del flujo)
        decimal totalPedido = cot.Total;
        decimal anticipoMonto = anticipoMontoIni;
        // The header INSERT has no Total column, so this UPDATE is where the order's Total is
        // first written. It is taken straight from the quote, not summed from the lines, and
        // AnticipoMonto is rewritten with the value computed before the header insert. Example:
        // quote Total 12,000 at the default 50% stores Total 12,000 and AnticipoMonto 6,000.
        await conexion.ExecuteAsync(@"
            UPDATE dbo.CrmPedido SET Total = @Tot, AnticipoMonto = @Ant WHERE IdPedido = @Ped",
            new { Tot = totalPedido, Ant = anticipoMonto, Ped = idPedido }, transaction: txn);

        // Marca la cotización aceptada como intervenida por el Planning — sin
        // esto la trazabilidad fija "Generar Pedido" y el botón podía volver a
        // aparecer (una vez eliminado el pedido, nada distinguía la cotización
        // ya procesada).
        await conexion.ExecuteAsync(
            "UPDATE dbo.CrmCotizacion SET PedidoProcesado = 1 WHERE IdCotizacion = @id",
            new { id = idCotizacion }, transaction: txn);

        // Adjuntos del Cat CrmCotizacionAdjunto → Pedido
        await conexion.ExecuteAsync(@"
            INSERT INTO dbo.CrmPedidoAdjunto (IdPedido, Nombre, Almacenamiento, Issue, Ruta, TamanoBytes, NombreArchivo, Visibilidad, Orden, FechaAgregado, AgregadoPor)
            SELECT @ped, Nombre, Almacenamiento, NULL, Ruta, TamanoBytes, NombreArchivo, '',
                   ISNULL(Orden, ROW_NUMBER() OVER (ORDER BY IdAdjunto)), FechaAgregado, AgregadoPor
            FROM dbo.CrmCotizacionAdjunto WHERE IdProyecto = @id AND Eliminado = 0",
            new { ped = idPedido, id = idCotizacion }, transaction: txn);

        // The log entry is written after the quote is flagged and the attachments are copied. A
        // null FolioEstimado still produces the message, with nothing after "folio".
        await _log.GuardarLogAsync(conexion, txn, EntidadesBitacora.Pedido, idPedido,
            EntidadesBitacora.Tipos.Sistema, "Pedido generado desde cotización #" + idCotizacion + " y folio " + cot.FolioEstimado);

        // Botón "Confirmar pedido y enviar a operación" del correo de autorización:
        // si ese evento (BotonID) ya quedó registrado, el pedido generado marca la
        // reunión del cliente como aprobada.
        if (Guid.TryParse(cot.PresupuestoSolicitudId, out var presupuestoSolId))
        {
            // A PresupuestoSolicitudId that does not parse as a GUID skips the meeting step
            // entirely. The button id uses the parsed GUID in its default lowercase hyphenated
            // form, so it matches only events stored with exactly that text.
            var cotBotonId = "cot-planning-" + presupuestoSolId;
            var yaCotPlanning = await conexion.ExecuteScalarAsync<int>(
                "SELECT CASE WHEN EXISTS (SELECT 1 FROM dbo.ReunionClienteEvento WHERE BotonID = @b) THEN 1 ELSE 0 END",
                new { b = cotBotonId }, transaction: txn) > 0;
            if (yaCotPlanning)
            {
                // The meeting state row keyed by the opportunity is set to 'aprobada' if it
                // exists, otherwise inserted, and a second log entry records the change.
                await conexion.ExecuteAsync(@"
                    IF EXISTS (SELECT 1 FROM dbo.reunion_cliente_estado WHERE origen_id = @o)
                        UPDATE dbo.reunion_cliente_estado SET estatus = 'aprobada', actualizado_en = GETDATE() WHERE origen_id = @o;
                    ELSE
                        INSERT INTO dbo.reunion_cliente_estado (origen_id, estatus, actualizado_en) VALUES (@o, 'aprobada', GETDATE());",
                    new { o = cot.IdOportunidad }, transaction: txn);
                await _log.GuardarLogAsync(conexion, txn, EntidadesBitacora.Pedido, idPedido,
                    EntidadesBitacora.Tipos.Sistema, "Reunión aprobada al generarse el pedido desde la cotización #" + idCotizacion);
            }
        }

        // Detail ids are read back from the database instead of being collected in the loop, so
        // every line of the new order is included.
        var det = (await conexion.QueryAsync<dynamic>(
            "SELECT IdDetalle FROM dbo.CrmPedidoDetalle WHERE IdPedido = @id",
            new { id = idPedido }, transaction: txn)).ToList();
        // Cost recalculation runs once per line, after all materials, auxiliaries and substitutes
        // exist. Each call uses the same transaction and passes null as its last argument.
        foreach (var d in det) await RecalcularCostosOperacion.Aplicar(conexion, txn, (string)d.IdDetalle, null);
        // A fresh order returns Ok with no Error, which is how callers tell it apart from the
        // already-existing case.
        return new GenerarPedidoResult { Ok = true, IdPedido = idPedido };
    }
    /// <inheritdoc />
    public async Task<TrazaFiscalDto> ObtenerTrazaFiscalAsync(IDbConnection conexion, int idCotizacion)
    {
        // Runs without a transaction. Invoices join only when Referencia equals the order id as
        // text and the concept equals the invoice constant. If several invoices or several live
        // orders match, the first row returned is used, since the query has no ORDER BY.
        var row = await conexion.QueryFirstOrDefaultAsync<dynamic>(@"
            SELECT p.IdPedido, p.Estado, p.Total,
                   d.IdFactura, d.Folio, d.Uuid, d.FechaEmision, d.Estado AS DocEstado, d.CobroEstado,
                   c.linci AS CobroInitPoint,
                   e.Sigla AS EmpresaPedido
            FROM dbo.CrmPedido p
            LEFT JOIN dbo.Documentos d
                 ON d.Eliminado = 0 AND d.Referencia = CAST(p.IdPedido AS VARCHAR(36))
                 AND d.Concepto = '" + Vistas.CrmDocumentos.ConceptoFactura + @"'
            LEFT JOIN dbo.CrmCobro c ON c.IdCobro = d.IdCobro
            LEFT JOIN dbo.Empresa e ON e.IdEmpresa = p.IdEmpresaReceptora
            WHERE p.IdCotizacion = @id AND p.Eliminado = 0",
            new { id = idCotizacion });
        // When the quote has no live order, the result has TienePedido false and Estado
        // "SinPedido"; every other field keeps its default.
        if (row == null) return new TrazaFiscalDto { TienePedido = false, Estado = "SinPedido" };
        // Total manda, el Estado se asigna por cadena ramificada.
        var t = new TrazaFiscalDto
        {
            TienePedido = true,
            IdPedido = (int?)row.IdPedido,
            Folio = (string?)row.Folio,
            Uuid = (string?)row.Uuid,
            Fecha = (DateTime?)row.FechaEmision,
            Total = (decimal?)row.Total,
            DocumentIdFactura = (long?)row.IdFactura,
            CobroEstado = (string?)row.CobroEstado,
            CobroInitPoint = (string?)row.CobroInitPoint,
            EmpresaPedido = (string?)row.EmpresaPedido
        };
        // El ESTADO VA DONDE ESTÁ EL CICLO: factura vinculada (Documentos, sistema
        // de arriba) manda; si no hay factura vinculada, el ciclo del pedido.
        if (row.IdFactura != null)
        {
            // With an invoice linked, only the document's Estado decides. "1" and "0" are the two
            // fixed states, and any other value, including null, falls into the in-process branch.
            switch ((string)row.DocEstado)
            {
                case "1":
                    t.Estado = "Timbrada";
                    t.EstadoTexto = "Timbrada";
                    break;
                case "0":
                    t.Estado = "Desautorizada";
                    t.EstadoTexto = "Desautorizada";
                    break;
                default:
                    t.Estado = "EnTramite";
                    t.EstadoTexto = "En trámite";
                    break;
            }
        }
        else
        {
            // Without an invoice, several order states collapse into one: "En proceso" and
            // "Vendido" both show as Aprobado, and "Rechazado" as Cancelado. An unrecognised or
            // null state yields "SinPedido" even though TienePedido is true.
            t.Estado = (string?)row.Estado switch
            {
                "Recibido" => "Recibido",
                "En Autorizacion" => "Pendiente",
                "Pendiente" => "Pendiente",
                "Aprobado" => "Aprobado",
                "En proceso" => "Aprobado",
                "Terminado" => "Terminado",
                "Vendido" => "Aprobado",
                "Rechazado" => "Cancelado",
                "Cancelado" => "Cancelado",
                _ => "SinPedido",
            };
            // Only the Pendiente state gets an explanatory text; every other mapped state leaves
            // EstadoTexto empty.
            t.EstadoTexto = t.Estado == "Pendiente" ? "Facturar con Faktor" : "";
        }
        return t;
    }
    // Reparto de la auxiliar a las ocho líneas part1..part8 del pedido.
    // Mismo criterio que el reparto de la cotización: tope real de OTs lo da la
    // PARTIDA (Potencial 1 = 8 OTs = 8 líneas, el diseño de la misma tercera pantalla
    // — "el material pasa a todas las partidas de la auxiliar"), NO CotiEstrat
    // (Planes): con un solo plan se repartía todo a part1 y las otras siete quedaban
    // con IdPartpart NULL aunque hubiera módulos de sobra. Se escanea las ocho OTs y
    // se asigna a cada una de las líneas su OT real cuantificada, o la OT de la última
    // partida anterior ocupada si esa OT está vacía (fallback). Devuelve NULL sólo si
    // no hay ninguna OT disponible.
    private async Task<(Guid? p1, Guid? p2, Guid? p3, Guid? p4, Guid? p5, Guid? p6, Guid? p7, Guid? p8, string? idOTCot)?>
        RepartirAuxPedidoAsync(IDbConnection conexion, IDbTransaction txn, int idCotizacion, string idDetalleNuevo, int mod, int cant, IEnumerable<dynamic>? otsSeccionFiltro)
    {
        // otsSeccionFiltro (ver llamador): si no es null, la OT origen es la sección
        // anfitriona — las OTs visibles son SÓLO las de su propia sección, no las
        // cinco globales. CotEs: si no es null, el MAYOR-ENTRE sólo cuenta lo que
        // quedó en APLICA en la cotización (copia CotEs) — un mismo código puede ser
        // compartido por módulos o pasar a APLICA sin partidas de servicio, pero el
        // árbol migra exactamente lo APLICA — ver docs/contratov2 y EstadoMaterial.cs.
        // El costo base ya no depende de la OT de la auxiliar: CalcCostoBase suma todos
        // los materiales con SU IdOrdenTrabajo propia (7x otro[*] + 1x local[*] para
        // Potencial 1) y el repartidor ya no corrige el total por módulo cuantificado
        // (%mod = 0.125) — todo módulo de una instalación vale el mismo precio íntegro,
        // aunque esté en OT distintas (cuantificado hoy o a traspaso cuando se mueve un
        // módulo entre ellas), ver la corrección del redondeo de kilos porte del picker.
        var pertinencia = CotAuxPer.FiltroNeutroCot("d", "m");
        // FiltroNeutroCot with the aliases "d" and "m" yields a fragment whose And part is
        // appended to the quote-wide query below. Its conditions therefore refer to the detail and
        // material aliases used there.
        string cotPer = pertinencia.And;

        List<dynamic> otsPartida;
        if (otsSeccionFiltro != null)
        {
            // Ya traen IdOT, Nombre y Modulos del número mínimo de módulos de la sección,
            // evaluado con el MISMO filtro de pertinencia de mayor-entre que el resto de
            // esta función — se aplica SIEMPRE también en el filtro de sección (una sección
            // entera de enchape, p. ej., se cuantifica COMPLETA en la cotizacion con sólo
            // desplazar un guion: queda dentro de rango del mayor-entre, así que el costo
            // migra entero — no se enmascara el overlap de rango, sino que se mantiene
            // visible ANTES de migrarse). No se recalcula desde aquí porque cada OT puede
            // cruzarse con módulos que no pertenecen a esta cotización.
            otsPartida = otsSeccionFiltro.ToList();
        }
        else
        {
            // The quote-wide list groups live work orders that have at least one live material on
            // a live detail of this quote, ordered by the work order's Orden. Modulos is the
            // smallest material Cantidad in each work order. Example: materials with Cantidad 4
            // and 6 in one OT give Modulos 4.
            otsPartida = (await conexion.QueryAsync<dynamic>(@"
                SELECT o.IdOT, o.Nombre, MIN(m.Cantidad) AS Modulos
                FROM dbo.CrmCotizacionOrdenTrabajo o
                JOIN dbo.CrmCotizacionMaterial m ON m.IdOrdenTrabajo = o.IdOT
                JOIN dbo.CrmCotizacionDetalle d ON d.IdDetalle = m.IdPartida
                WHERE d.IdProyecto = @id AND o.Eliminado = 0 AND m.Eliminado = 0 AND d.Eliminado = 0" + cotPer + @"
                GROUP BY o.IdOT, o.Nombre
                ORDER BY o.Orden",
                new { id = idCotizacion }, transaction: txn)).ToList();
        }

        // Only the first eight work orders are considered, one per IdPartpart column. With none at
        // all the method returns null and the caller writes nothing.
        List<dynamic> otsDisponibles = otsPartida.Take(8).ToList();
        if (otsDisponibles.Count == 0) return null;

        Guid? p1 = null, p2 = null, p3 = null, p4 = null, p5 = null, p6 = null, p7 = null, p8 = null;
        // Each position clamps to the last available work order and uses it when its Modulos
        // covers the current module number. Otherwise it walks back to the nearest earlier one
        // with Modulos above 0, and as a last resort returns the clamped one. Example with Modulos
        // 4, 2, 0 and mod 3: position 0 gives OT0, position 1 gives OT0, and positions 2 through 7
        // give OT1.
        Func<int, Guid?> obtenerRepartoPorIndice = idx =>
        {
            int idxBase = Math.Min(otsDisponibles.Count - 1, idx);
            var ot = otsDisponibles[idxBase];
            int modDisponible = (int)ot.Modulos;
            string? otId = (string?)ot.IdOT;
            // The id text is parsed with Guid.Parse, so a work order with a null id yields null
            // for that position.
            if (modDisponible >= mod)
                return otId != null ? Guid.Parse(otId) : null;
            for (int j = idxBase - 1; j >= 0; j--)
                if ((int)otsDisponibles[j].Modulos > 0)
                    return otsDisponibles[j].IdOT != null ? Guid.Parse((string?)otsDisponibles[j].IdOT) : null;
            return otId != null ? Guid.Parse(otId) : null;
        };

        // Cada línea recibe SIEMPRE su asignación (con baseline cascading de respaldo, ver arriba)—sin
        // condicionar a Cotiza: antes estaba envuelto en `if (esComponenteCuantificado)`,
        // y tenía dos consecuencias malas para líneas con Cotiza vacío (ej. "-" de acero colgado a
        // una auxiliar que también activó Taltezo y recibió líneas del cotizador):
        //   (1) el fallback nunca disparaba — componente quedaba NULL y las agregaciones lo agrupaban
        //       bajo NULL (sección falsa, ver b28e35a);
        //   (2) dejar de asignarla carece de sentido: es un componente claramente activado y modulado
        //       (Edit:1), con o sin "-" el control real del repartido es el fallback, no Cotiza (ver
        //       candado en CalCotizador.cs:225-236, que ya exige cuantificar siempre para la auxiliar
        //       que los otros predicados tocan).
        p1 = obtenerRepartoPorIndice(0);
        p2 = obtenerRepartoPorIndice(1);
        p3 = obtenerRepartoPorIndice(2);
        p4 = obtenerRepartoPorIndice(3);
        p5 = obtenerRepartoPorIndice(4);
        p6 = obtenerRepartoPorIndice(5);
        p7 = obtenerRepartoPorIndice(6);
        p8 = obtenerRepartoPorIndice(7);

        // idOTCot is the first available work order's id as text, taken whether or not it covered
        // the module count. The caller stores it on every auxiliary of the line.
        string? idOTCot = otsDisponibles.ElementAtOrDefault(0)?.IdOT;
        return (p1, p2, p3, p4, p5, p6, p7, p8, idOTCot);
    }

    // Consumible prorrateado para un módulo de la partida: el % guardado (0..1) sobre
    // el costo base crudo (mismo valor que el front mandaba a Costo antes de este fix)
    // — Total ya no es "costo × %", es costo + consumible, así que el consumible debe
    // salir de recalcular contra la base, no leer ese Total verbatim. Mismo % que el
    // motor de la cotización migrada (Partida.ConsumiblePct) — nunca el PorcConsumible
    // crudo del pedido, que seguía siendo "0,10" para Planning 1, generaba "0,1" al
    // redondear y dejaba la vista del cotizador en 0.1 mientras el resto se calculaba
    // como 0,10 → divergencia en consumible, Total y Costo Final (ver MigrarMotor…).
    private decimal CalcularConsumible(decimal costoBase, decimal porcConsumible)
    {
        // Mismo redondeo a 2 decimales que usa la pantalla del Paso 3 (mp_aplicarConsumible,
        // `.toFixed(2)` post-multiplicación) — SIN esto Inventario Calidad veía un Pendiente
        // fantasma para TODOS los pedidos migrados con partida consumible (monto cacheado a
        // 6 decimales, ver pedido del Contrato 2026-11-12 de la campaña de Migraciones).
        return EnlaceComercialPro.Calidad.EstadoMaterial.ConsumiblePctDelCosto(
            costoBase, EnlaceSuite.Shared.Helpers.PartidaCatalogo.ConsumiblePct(porcConsumible));
    }
}
