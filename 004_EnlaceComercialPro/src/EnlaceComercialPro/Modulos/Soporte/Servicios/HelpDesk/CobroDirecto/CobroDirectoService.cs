/*
 * Builds an automatic quote for the support hours a resolved ticket used beyond its coverage.
 * GenerarCotizacionSiAplicaAsync reads the direct-billing settings through GetConfigAsync and sums
 * the logged minutes. It subtracts the ticket's covered hours and the product hours, then prices
 * up to two quote lines. It saves the quote through the quotes repository, links it to the ticket,
 * adds an observation and sends a notification. GuardarConfigAsync writes the same settings keys
 * that GetConfigAsync parses, using invariant culture on both sides so values round-trip.
 */
using Dapper;
using Microsoft.Extensions.Logging;
using EnlaceComercialPro.Modulos.Crm.Modelos;
using EnlaceComercialPro.Modulos.Crm.Servicios;
using EnlaceComercialPro.Modulos.Crm.Servicios.Configuracion;
using EnlaceComercialPro.Modulos.Crm.Servicios.Cotizaciones;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.PolizaLicencia;
using EnlaceComercialPro.Services.Crm;

namespace EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.CobroDirecto
{
    /// <summary>
    /// Genera una cotización automáticamente cuando un ticket se resuelve y aplica cobro directo.
    ///
    /// Reglas de negocio:
    /// 1. Solo aplica si la configuración de cobro directo está activa.
    /// 2. Cotiza las horas que exceden la cobertura del ticket, descontando las horas de productos.
    /// 3. Las horas extra facturables se cotizan con la tarifa extra si existe.
    /// 4. Registra una observación en el ticket y notifica cuando se genera.
    /// </summary>
    public class CobroDirectoService : ICobroDirectoService
    {
        private readonly ICrmDbContext _db;
        private readonly ICrmConfigService _cfg;
        private readonly IPolizaLicenciaService _polizaLic;
        private readonly ICotizacionesRepository _cotizaciones;
        private readonly INotificacionesService _notif;
        private readonly ILogger<CobroDirectoService> _log;

        public CobroDirectoService(
            ICrmDbContext db,
            ICrmConfigService cfg,
            IPolizaLicenciaService polizaLic,
            ICotizacionesRepository cotizaciones,
            INotificacionesService notif,
            ILogger<CobroDirectoService> log)
        {
            _db = db;
            _cfg = cfg;
            _polizaLic = polizaLic;
            _cotizaciones = cotizaciones;
            _notif = notif;
            _log = log;
        }

        // ── Configuración ──────────────────────────────────────────────────────

        private const string KeyActivo   = "helpdesk.cobrodirecto.activo";
        /// <summary>
        /// Settings keys shared by GetConfigAsync and GuardarConfigAsync; renaming one side breaks
        /// the round-trip.
        /// </summary>
        private const string KeyProductId = "helpdesk.cobrodirecto.productid";
        private const string KeyCodigo   = "helpdesk.cobrodirecto.codigo";
        private const string KeyNombre   = "helpdesk.cobrodirecto.nombre";
        private const string KeyPrecio   = "helpdesk.cobrodirecto.precio";
        private const string KeyIva      = "helpdesk.cobrodirecto.iva";

        // ── Flujo principal ────────────────────────────────────────────────────

        private const string NoteRef = "[AUTO-SOPORTE]";
        /// <summary>
        /// Used both as the prefix of descBase and as the description of the second quote line.
        /// </summary>
        private const string DescPoliza = "Horas extra sobre póliza";

        /// <summary>
        /// Every early return happens before anything is written, so a ticket that does not qualify
        /// is left untouched.
        /// </summary>
        public async Task GenerarCotizacionSiAplicaAsync(int idTicket, string usuario)
        {
            try
            {
                var cfg = await GetConfigAsync();
                // ProductId must be set and nonzero because both quote lines dereference
                // cfg.ProductId.Value.
                if (!cfg.Activo || cfg.ProductId == null || cfg.ProductId == 0) return;

                // The policy may be null; later steps fall back to ticket columns for the rate and
                // the name.
                var poliza = await _polizaLic.ObtenerPolizaActivaPorTicketAsync(idTicket, null);

                using var conn = _db.OpenConnection();

                // ISNULL makes a ticket with no time entries yield 0, which the check below turns
                // into a return.
                int minutos = await conn.ExecuteScalarAsync<int>(
                    "SELECT ISNULL(SUM(Minutos),0) FROM TK_SoporteTicketTiempos WHERE IDTicket=@id",
                    new { id = idTicket });
                // For example, 95 minutes gives 1.5833, which rounds to 1.58 hours.
                decimal horas = Math.Round(minutos / 60m, 2);

                if (horas <= 0m) return; // Sin horas trabajadas → no cotizar

                // If the ticket row is missing, this yields a default tuple: zero hours and null
                // rate, deal and client.
                var tiempo = await conn.QueryFirstOrDefaultAsync<(decimal Totales, decimal Core, decimal? TarifaExtra, string Deal, int? IdCliente)>(
                    "SELECT COALESCE(Horas,0), COALESCE(HorasCore,0), TarifaHoraExtra, DealNombre, IDCliente FROM TK_SoporteTickets WHERE IDTicket=@id",
                    new { id = idTicket });

                // Product rows whose Notas match the pattern are left out of both sums. HCore
                // counts only rows in the "Core" category.
                var productos = await conn.QueryFirstOrDefaultAsync<(decimal HTotales, decimal HCore)>(
                    "SELECT COALESCE(SUM(Cantidad),0), COALESCE(SUM(CASE WHEN Categoria=@marca THEN Cantidad ELSE 0 END),0) FROM TK_SoporteProductos WHERE IDTicket=@id AND (Notas IS NULL OR Notas NOT LIKE @extraPref)",
                    new { id = idTicket, marca = "Core", extraPref = "%Imparticion de%" });

                // Worked example: 4.17 h logged with Totales 2 and Core 1 gives excedente 1.17.
                // With product HTotales 0.5, horasTotales becomes 0.67. With HCore 0.25, horasCore
                // becomes 1 − 0.25 = 0.75.
                decimal excedente = Math.Max(0m, horas - tiempo.Totales - tiempo.Core);
                decimal horasTotales = Math.Round(Math.Max(0m, excedente - productos.HTotales), 2);
                decimal horasCore = Math.Round(Math.Max(0m, tiempo.Core - productos.HCore), 2);

                // Residues under three minutes are dropped: a value of 0.04 becomes 0 and produces
                // no quote line.
                if (horasTotales < 0.05m) horasTotales = 0m;
                if (horasCore < 0.05m) horasCore = 0m;

                if (horasTotales <= 0m && horasCore <= 0m) return;

                // The ticket's own extra rate takes precedence over the policy's rate.
                var tarifaTarget = tiempo.TarifaExtra ?? poliza?.TarifaHoraExtra;
                // A client id on the ticket counts as having a policy even when no active policy
                // was found.
                bool hayPoliza = poliza != null || tiempo.IdCliente.HasValue;
                // Name fallback order: policy name, then "Póliza {IdPoliza}". Without a policy it
                // is the deal name, then "Póliza {IdCliente}".
                string nombrePol = poliza == null
                    ? (string.IsNullOrWhiteSpace(tiempo.Deal) ? $"Póliza {tiempo.IdCliente}" : tiempo.Deal)
                    : (string.IsNullOrWhiteSpace(poliza.Nombre) ? $"Póliza {poliza.IdPoliza}" : poliza.Nombre);

                int idProspecto = await conn.ExecuteScalarAsync<int>(
                    "SELECT ISNULL(IDProspecto,0) FROM TK_SoporteTickets WHERE IDTicket=@id",
                    new { id = idTicket });
                // The quote needs a prospect, so tickets without one stop here.
                if (idProspecto <= 0) return;

                // Covers a stored IVA of zero or less; GetConfigAsync already defaults unparseable
                // values to 0.21.
                decimal iva = cfg.Iva > 0 ? cfg.Iva : 0.21m;
                // The descBase text feeds the quote notes, the ticket observation and the
                // notification.
                string descBase = hayPoliza ? DescPoliza + " " + nombrePol : "Fuera de póliza";
                if (productos.HTotales > 0m || productos.HCore > 0m)
                    descBase += " (descontando productos)";

                // NoteRef tags the notes so automatically generated quotes can be recognised by
                // their text.
                var req = new CotizacionReq
                {
                    IdProspecto    = idProspecto,
                    Origen         = "Helpdesk",
                    VigenciaDias   = 365,
                    NotasAdicionales = $"Cobro directo: {descBase} / Ticket #{idTicket}. {NoteRef}",
                };

                // 1. Horas que exceden la cobertura
                if (horasTotales > 0m)
                {
                    // The excess-hours line is always priced at the configured price.
                    req.Partidas.Add(new CotizacionPartidaReq
                    {
                        ProductID        = cfg.ProductId.Value,
                        CodigoProducto   = cfg.Codigo,
                        Descripcion      = hayPoliza ? $"Horas excedentes de póliza · Ticket #{idTicket}" : $"Horas fuera de póliza · Ticket #{idTicket}",
                        Cantidad         = horasTotales,
                        PrecioUnitario   = cfg.Precio,
                        IvaPorcentaje    = iva
                    });
                }

                // 2. Horas extra facturables, con tarifa extra si existe
                if (horasCore > 0m)
                {
                    // Priced at tarifaTarget only when it is positive, otherwise at the configured
                    // price.
                    req.Partidas.Add(new CotizacionPartidaReq
                    {
                        ProductID        = cfg.ProductId.Value,
                        CodigoProducto   = cfg.Codigo,
                        Descripcion      = $"{DescPoliza} · #{idTicket}",
                        Cantidad         = horasCore,
                        PrecioUnitario   = tarifaTarget.HasValue && tarifaTarget.Value > 0 ? tarifaTarget.Value : cfg.Precio,
                        IvaPorcentaje    = iva
                    });
                }

                // From here on horasTotales holds the sum of both lines, used only in the
                // observation, notification and log texts.
                horasTotales = horasTotales + horasCore;

                var idCotiz = await _cotizaciones.GuardarAsync(req, usuario);
                // A non-positive id stops before the ticket is linked or annotated.
                if (idCotiz <= 0) return;

                // Guardar referencia en ticket
                await conn.ExecuteAsync(
                    "UPDATE TK_SoporteTickets SET IDCotizacionHorasExtra=@c, FechaActualizacion=GETDATE(), ActualizadoPor=@u WHERE IDTicket=@t",
                    new { t = idTicket, c = idCotiz, u = usuario });

                // Registrar observación en el ticket
                var numDoc = await conn.ExecuteScalarAsync<string>(
                    "SELECT NumDocumento FROM TK_Cotizaciones WHERE IDCotizacion=@c", new { c = idCotiz })
                    ?? $"COT-{idCotiz}";
                // numDoc falls back to "COT-{idCotiz}" when the quote has no NumDocumento.
                await conn.ExecuteAsync(
                    "INSERT INTO TK_SoporteTicketObservaciones (IDTicket, FechaEntrada, IDUsuario, Texto) VALUES (@id, GETDATE(), @u, @cuerpo)",
                    new
                    {
                        id = idTicket,
                        u = usuario,
                        cuerpo = $"[Sistema] {descBase}: cotización {numDoc} generada automáticamente por {horasTotales} h. Pendiente de aceptación."
                    });

                // The inner catch keeps a notification failure from reaching the outer handler
                // after the quote, link and observation are already written.
                try
                {
                    await _notif.EnviarAsync(usuario, NotifModulos.Soporte,
                        $"Cobro directo pendiente — {numDoc}",
                        $"El ticket #{idTicket} se resolvió ({descBase}). Se generó la cotización <strong>{numDoc}</strong> por {horasTotales} h. Requiere aceptación del cliente.",
                        $"/Crm/Cotizaciones/Detalle/{idCotiz}",
                        "Soporte", "cotizacion", idCotiz);
                }
                catch { /* notificación es best-effort */ }

                // Horas is logged with two decimals.
                _log.LogInformation("Cobro directo: ticket #{Id} → cotización {Doc} por {Horas:F2}h", idTicket, numDoc, horasTotales);
            }
            catch (Exception ex)
            {
                // Errors are logged and swallowed, so callers never see a failure. Writes
                // completed before the exception are not undone here, since no transaction wraps
                // them.
                _log.LogError(ex, "Error al generar cotización cobro directo para ticket #{Id}", idTicket);
                // No re-lanza: el fallo no debe bloquear la resolución del ticket
            }
        }

        // ── Configuración ──────────────────────────────────────────────────────

        public async Task<CobroDirectoConfig> GetConfigAsync()
        {
            // Unparseable or missing ProductId and Precio keep the CobroDirectoConfig defaults;
            // Iva is set explicitly either way.
            var cfg = new CobroDirectoConfig();
            cfg.Activo   = await _cfg.GetBoolAsync(KeyActivo, false);
            cfg.Codigo   = await _cfg.GetAsync(KeyCodigo);
            cfg.Nombre   = await _cfg.GetAsync(KeyNombre);
            var prodId   = await _cfg.GetAsync(KeyProductId);
            // Invariant parsing means only digits in culture-neutral form are accepted.
            if (int.TryParse(prodId, System.Globalization.NumberStyles.Integer,
                System.Globalization.CultureInfo.InvariantCulture, out int pid)) cfg.ProductId = pid;
            var precioStr = await _cfg.GetAsync(KeyPrecio);
            // NumberStyles.Any with invariant culture reads "1,000.50" as 1000.50, with the comma
            // as a thousands separator.
            if (decimal.TryParse(precioStr, System.Globalization.NumberStyles.Any,
                System.Globalization.CultureInfo.InvariantCulture, out decimal precio))
                cfg.Precio = precio;
            var ivaStr = await _cfg.GetAsync(KeyIva);
            if (decimal.TryParse(ivaStr, System.Globalization.NumberStyles.Any,
                System.Globalization.CultureInfo.InvariantCulture, out decimal iva))
                cfg.Iva = iva; else cfg.Iva = 0.21m;
            return cfg;
        }

        /// <summary>
        /// Each key is written with its own call, so a failure midway leaves earlier keys already
        /// updated.
        /// </summary>
        public async Task GuardarConfigAsync(CobroDirectoConfig cfg, string usuario)
        {
            await _cfg.SetAsync(KeyActivo,   cfg.Activo ? "1" : "0", usuario);
            // A null ProductId is saved as an empty string, which GetConfigAsync fails to parse,
            // leaving ProductId unset and the feature inert.
            await _cfg.SetAsync(KeyProductId, cfg.ProductId?.ToString(System.Globalization.CultureInfo.InvariantCulture) ?? "", usuario);
            await _cfg.SetAsync(KeyCodigo,   cfg.Codigo ?? "", usuario);
            await _cfg.SetAsync(KeyNombre,   cfg.Nombre ?? "", usuario);
            // Written with invariant culture so the values parse back under GetConfigAsync's
            // invariant parsing.
            await _cfg.SetAsync(KeyPrecio,   cfg.Precio.ToString(System.Globalization.CultureInfo.InvariantCulture), usuario);
            await _cfg.SetAsync(KeyIva,      cfg.Iva.ToString(System.Globalization.CultureInfo.InvariantCulture), usuario);
        }
    }
}
