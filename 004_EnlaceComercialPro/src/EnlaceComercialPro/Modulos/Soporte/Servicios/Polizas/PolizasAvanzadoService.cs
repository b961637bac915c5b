/*
 * Manages support policies that carry a monthly hour capacity, and records every change in a
 * movement ledger, the kardex, in dbo.PolizasMovimientos. The write operations (consume hours,
 * change status, renew, adjust capacity) each open a connection and a transaction, read the policy
 * row, update dbo.Polizas and insert one or more ledger rows, then commit or roll back as a unit.
 * The read operations list the ledger, the tickets linked to a policy, revenue totals by policy
 * type and policies whose end date falls within a day window. The only state shared between calls
 * is the database; the service holds just the context and the configuration reader.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Dapper;
using EnlaceComercialPro.Modulos.Crm.Servicios;
using EnlaceComercialPro.Modulos.Crm.Servicios.Configuracion;
using EnlaceComercialPro.Modulos.Soporte.Modelos;
using EnlaceComercialPro.Services.Crm;

namespace EnlaceComercialPro.Modulos.Soporte.Servicios.Polizas
{
    /// <summary>
    /// Operaciones sobre pólizas: kardex de movimientos, ajuste de
    /// mesa, cambios de estatus, renovación en un clic e indicadores comerciales.
    ///
    /// Convenciones:
    ///  - Cada operación que mueva saldo de horas registra su kardex en la misma transacción.
    /// </summary>
    public class PolizasAvanzadoService : IPolizasAvanzadoService
    {
        /// <summary>
        /// Source of the connections; every method opens its own connection and disposes it before
        /// returning.
        /// </summary>
        private readonly ICrmDbContext _db;
        /// <summary>
        /// Read only by the consumption path, for the flag that allows overtime beyond the
        /// remaining balance.
        /// </summary>
        private readonly ICrmConfigService _config;

        public PolizasAvanzadoService(ICrmDbContext db, ICrmConfigService config)
        {
            _db = db;
            _config = config;
        }

        // ───────────────────────── Kardex ─────────────────────────

        public async Task<IEnumerable<PolizaMovimientoDto>> ListarMovimientosAsync(int idPoliza)
        {
            using var conn = _db.OpenConnection();
            // Newest movements come first, and Id breaks ties between rows with the same Fecha so
            // the order stays stable.
            return await conn.QueryAsync<PolizaMovimientoDto>(
                @"SELECT Id, IdPoliza, IdTicket, TipoMovimiento, Horas, SaldoDespues, Motivo, Usuario, Fecha
                  FROM dbo.PolizasMovimientos WITH (NOLOCK)
                  WHERE IdPoliza = @id ORDER BY Fecha DESC, id DESC",
                new { id = idPoliza });
        }

        // ───────────────────────── Consumo detallado ─────────────────────────

        public async Task<ConsumoPolizaResultado> ConsumirHorasDetalleAsync(int idPoliza, ConsumirHorasReq req, string usuario)
        {
            // Bounds the request to more than zero and at most 24 h before any database work, so a
            // rejected request never opens a transaction.
            if (req.Horas <= 0)
                throw new ArgumentException("Las horas a consumir deben ser mayores a cero.");
            if (req.Horas > 24)
                throw new ArgumentException("Una jornada no puede exceder 24 horas.");
            // Read before the transaction so the configuration lookup does not run while the
            // policy row is locked; it defaults to false when unset.
            bool permitirExtra = await _config.GetBoolAsync("PolizasPermitirHorasExtra", false);

            using var conn = _db.OpenConnection();
            using var tx = conn.BeginTransaction();
            try
            {
                // UPDLOCK plus ROWLOCK holds the policy row until commit, so two concurrent
                // consumptions on one policy run one after the other and each sees the other's
                // HorasConsumidas.
                dynamic pol = await conn.QueryFirstOrDefaultAsync<dynamic>(
                    "SELECT Estatus, FechaFin, CapacidadHorasMes AS Cap, ISNULL(HorasConsumidas, 0) AS Consumidas, CostoHorasExtra AS Costo FROM dbo.Polizas WITH (UPDLOCK, ROWLOCK) WHERE id = @id",
                    new { id = idPoliza }, transaction: tx);
                if (pol == null)
                    throw new ArgumentException("Póliza no encontrada.");

                string estatus = pol.Estatus;
                if (estatus != "VIGENTE" && estatus != "ACTIVA")
                    throw new InvalidOperationException("La póliza está en estatus " + estatus + " y no admite consumos.");
                // A policy whose end date is today still accepts consumption; only an end date
                // strictly before today is rejected, and a null FechaFin never blocks.
                if (pol.FechaFin != null && ((DateTime)pol.FechaFin).Date < DateTime.Today)
                    throw new InvalidOperationException("La póliza está vencida: renuévala antes de consumir horas.");

                int? cap = pol.Cap;
                decimal consumidas = pol.Consumidas;
                decimal? costoHoraExtra = pol.Costo;

                // A null or zero capacity means unlimited: disponibles then equals the requested
                // hours, so everything is covered and excedente is zero.
                bool limitada = cap.HasValue && cap.Value > 0;
                int capacidad = cap ?? 0;
                // With capacity 40, 38 consumed and 5 requested: disponibles is 2, cubiertas 2 and
                // excedente 3. That excedente becomes 3 overtime hours if overtime is allowed, or
                // 3 uncovered hours if not.
                decimal disponibles = limitada ? Math.Max(0m, capacidad - consumidas) : req.Horas;
                decimal horasCubiertas = Math.Min(req.Horas, disponibles);
                decimal excedente = req.Horas - horasCubiertas;
                decimal horasExtra = permitirExtra ? excedente : 0m;
                decimal horasNoCubiertas = permitirExtra ? 0m : excedente;

                // Only fails when nothing at all can be charged, for example capacity 40 with 40
                // consumed and overtime off; a partial request (2 of 5) still goes through.
                if (horasCubiertas <= 0 && horasExtra <= 0)
                    throw new InvalidOperationException(
                        $"No se pueden consumir {req.Horas} h: la póliza no tiene saldo disponible" + " y las horas extra no están habilitadas.");

                // Overtime is added to HorasConsumidas as well, so with overtime on the balance
                // can pass the capacity: 38 + 2 + 3 ends at 43 of 40.
                await conn.ExecuteAsync(
                    "UPDATE dbo.Polizas SET HorasConsumidas = ISNULL(HorasConsumidas, 0) + @h WHERE id = @id",
                    new { id = idPoliza, h = horasCubiertas + horasExtra }, transaction: tx);

                int movId = 0;
                // The covered hours and the overtime hours go in separate ledger rows, typed
                // Consumo and HoraExtra, both tied to the same ticket.
                if (horasCubiertas > 0)
                {
                    string descripcion = req.Descripcion ?? "";
                    // Uncovered hours are never stored as their own row; they appear only as a
                    // note appended to the Consumo description.
                    if (horasNoCubiertas > 0)
                        descripcion = descripcion + $" (sin saldo: {horasNoCubiertas} h no cubiertas)";
                    // Cut to 500 characters after the suffix is appended, so a long description
                    // can lose the uncovered-hours note.
                    if (descripcion.Length > 500)
                        descripcion = descripcion.Substring(0, 500);

                    movId = await conn.ExecuteScalarAsync<int>(
                        @"INSERT INTO dbo.PolizasMovimientos (IdPoliza, IdTicket, TipoMovimiento, Horas, SaldoDespues, Motivo, Usuario)
                          VALUES (@id, @t, 'Consumo', @h, 0, @d, @u);
                          SELECT CAST(SCOPE_IDENTITY() AS INT);",
                        new
                        {
                            id = idPoliza,
                            h = horasCubiertas,
                            t = req.IdTicket,
                            d = descripcion,
                            u = usuario
                        }, transaction: tx);
                }
                if (horasExtra > 0)
                {
                    // With 3 overtime hours at a cost of 250 per hour, the text reads "3h × 250.00
                    // = 750.00"; with no cost set, only the hour count is recorded.
                    string detalle = !costoHoraExtra.HasValue
                        ? $"{horasExtra} h sin costo definido"
                        : $"{horasExtra}h × {costoHoraExtra.Value:0.00} = {horasExtra * costoHoraExtra.Value:0.00}";
                    int idExtra = await conn.ExecuteScalarAsync<int>(
                        @"INSERT INTO dbo.PolizasMovimientos (IdPoliza, IdTicket, TipoMovimiento, Horas, SaldoDespues, Motivo, Usuario)
                          VALUES (@id, @t, 'HoraExtra', @h, 0, @d, @u);
                          SELECT CAST(SCOPE_IDENTITY() AS INT);",
                        new
                        {
                            id = idPoliza,
                            h = horasExtra,
                            t = req.IdTicket,
                            d = "Horas extra: " + detalle,
                            u = usuario
                        }, transaction: tx);
                    // The returned movement id is the Consumo row when one exists, and the
                    // HoraExtra row otherwise.
                    if (movId == 0)
                        movId = idExtra;
                }

                bool agotada = false;
                // Automatic exhaustion applies only when overtime is off and capacity is limited:
                // 38 + 2 reaches 40, so the status becomes AGOTADO.
                if (!permitirExtra && limitada && consumidas + horasCubiertas >= capacidad)
                {
                    // The Estatus <> 'AGOTADO' guard makes the affected-row count tell whether the
                    // status actually changed, so the AGOTADO ledger row is written once per
                    // transition.
                    int filas = await conn.ExecuteAsync(
                        "UPDATE dbo.Polizas SET Estatus = 'AGOTADO' WHERE id = @id AND Estatus <> 'AGOTADO'",
                        new { id = idPoliza }, transaction: tx);
                    if (filas > 0)
                    {
                        agotada = true;
                        await conn.ExecuteAsync(
                            "INSERT INTO dbo.PolizasMovimientos (IdPoliza, TipoMovimiento, Horas, SaldoDespues, Motivo, Usuario) " +
                            "VALUES (@id, 'AGOTADO', 0, 0, @d, @u)",
                            new
                            {
                                id = idPoliza,
                                d = $"Póliza agotada: {consumidas + horasCubiertas} de {capacidad} h consumidas.",
                                u = usuario
                            }, transaction: tx);
                    }
                }

                tx.Commit();

                return new ConsumoPolizaResultado
                {
                    IdMovimiento = movId,
                    HorasCubiertas = horasCubiertas,
                    HorasExtra = horasExtra,
                    HorasNoCubiertas = horasNoCubiertas,
                    Agotada = agotada
                };
            }
            catch { tx.Rollback(); throw; }
        }

        // ───────────────────────── Validación de consumo manual ─────────────────────────

        /// <summary>
        /// Valida que un consumo manual de horas sea válido para el ticket indicado.
        /// No ejecuta el consumo; solo valida reglas de negocio.
        /// </summary>
        public async Task ValidarConsumoManualTicketAsync(int idTicket, decimal horas)
        {
            using var conn = _db.OpenConnection();

            var info = await conn.QueryFirstOrDefaultAsync<(int Minutos, decimal HorasConsumidas)>(
                "SELECT ISNULL(t.MinutosTrabajados, 0) AS Minutos, ISNULL(t.HorasCobradas, 0) AS HorasConsumidas FROM dbo.Tickets t WITH (NOLOCK) WHERE t.id = @t", new { t = idTicket });
            if (info.Minutos <= 0)
                return;

            // Worked time is rounded to two decimals: 90 minutes gives 1.50 h. With 1.00 h already
            // charged, 0.50 h remains.
            decimal trabajadas = Math.Round(info.Minutos / 60m, 2);
            decimal pendientes = Math.Round(trabajadas - info.HorasConsumidas, 2);
            // Less than 0.05 h left counts as fully consumed, so residues from rounding do not
            // keep a ticket open.
            if (pendientes < 0.05m)
                throw new InvalidOperationException(
                    $"El ticket #{idTicket} tiene {trabajadas} h trabajadas y ya se consumieron {info.HorasConsumidas} h de la póliza" +
                    ". No quedan horas pendientes por consumir.");
            // With 0.50 h left, a request of 0.55 passes and 0.56 is rejected; the tolerance also
            // lets a request slightly exceed what remains.
            if (horas > pendientes + 0.05m)
                throw new InvalidOperationException(
                    $"El consumo excede las horas pendientes del ticket #{idTicket}: quedan {pendientes} h (ya consumidas {info.HorasConsumidas} h).");
        }

        public async Task CambiarEstatusAsync(int idPoliza, string nuevoEstatus, string? motivo, string usuario)
        {
            string[] validos = { "VIGENTE", "ACTIVA", "BOLSA EXTRA", "SUSPENDIDA", "AGOTADO", "CANCELADO" };
            // The input is trimmed and upper-cased before checking it against the list, so "
            // activa " is accepted as ACTIVA; a null value becomes empty and is rejected.
            string estatus = (nuevoEstatus ?? "").Trim().ToUpperInvariant();
            if (Array.IndexOf(validos, estatus) < 0)
                throw new ArgumentException("Estatus no válido. Válidos: " + string.Join(", ", validos));

            using var conn = _db.OpenConnection();
            using var tx = conn.BeginTransaction();
            try
            {
                var actual = await conn.QueryFirstOrDefaultAsync<string>(
                    "SELECT Estatus FROM dbo.Polizas WITH (NOLOCK) WHERE id = @id", new { id = idPoliza }, transaction: tx);
                if (actual == null) throw new ArgumentException("Póliza no encontrada.");
                // Setting the current status again writes no ledger row; the open transaction is
                // simply committed and closed.
                if (string.Equals(actual, estatus, StringComparison.OrdinalIgnoreCase))
                {
                    tx.Commit();
                    return;
                }

                await conn.ExecuteAsync("UPDATE dbo.Polizas SET Estatus = @e WHERE id = @id", new { id = idPoliza, e = estatus }, transaction: tx);

                // Maps the new status to the ledger movement type; VIGENTE and ACTIVA both record
                // Activacion, and AGOTADO reuses the status name.
                string tipo = estatus switch
                {
                    "BOLSA EXTRA" => "BolsaExtraActiva",
                    "VIGENTE" => "Activacion",
                    "ACTIVA" => "Activacion",
                    "SUSPENDIDA" => "Suspension",
                    "CANCELADO" => "Cancelacion",
                    "AGOTADO" => "AGOTADO",
                    _ => "Ajuste"
                };
                await conn.ExecuteAsync(
                    "INSERT INTO dbo.PolizasMovimientos (IdPoliza, TipoMovimiento, Horas, SaldoDespues, Motivo, Usuario) " +
                    "VALUES (@id, @t, 0, 0, @d, @u)",
                    new
                    {
                        id = idPoliza,
                        t = tipo,
                        d = string.Concat(actual, " → ", estatus,
                            string.IsNullOrWhiteSpace(motivo) ? "" : ": " + motivo),
                        u = usuario
                    }, transaction: tx);

                tx.Commit();
            }
            catch { tx.Rollback(); throw; }
        }

        public async Task<int> RenovarAsync(int idPoliza, RenovarPolizaReq req, string usuario)
        {
            // Defaults to a 12-month extension and no added hours when the request leaves them
            // null.
            int meses   = req.MesesExtras ?? 12;
            int extraHs = req.HorasAdicionales ?? 0;
            if (meses < 1 || meses > 60)
                throw new ArgumentException("MesesExtras debe estar entre 1 y 60.");
            if (extraHs < 0 || extraHs > 24 * 31)
                throw new ArgumentException("HorasAdicionales no puede ser negativo.");

            using var conn = _db.OpenConnection();
            using var tx = conn.BeginTransaction();
            try
            {
                dynamic actual = await conn.QueryFirstOrDefaultAsync<dynamic>(
                    "SELECT Estatus, CapacidadHorasMes AS Cap, FechaFin FROM dbo.Polizas WITH (NOLOCK) WHERE id = @id",
                    new { id = idPoliza }, transaction: tx);
                if (actual == null)
                    throw new ArgumentException("Póliza no encontrada.");
                if (string.Equals((string)actual.Estatus, "CANCELADO", StringComparison.OrdinalIgnoreCase))
                    throw new InvalidOperationException("No se puede renovar una póliza cancelada.");

                // Allows one renewal per policy per server calendar day. Any ledger row of type
                // Renovacion dated today blocks a repeated submission.
                int renovacionesHoy = await conn.ExecuteScalarAsync<int>(
                    @"SELECT COUNT(*) FROM dbo.PolizasMovimientos WITH (NOLOCK)
                      WHERE IdPoliza = @id AND TipoMovimiento = 'Renovacion' AND CAST(Fecha AS DATE) = CAST(GETDATE() AS DATE)",
                    new { id = idPoliza }, transaction: tx);
                if (renovacionesHoy > 0)
                    throw new InvalidOperationException("La póliza ya fue renovada hoy. Recarga la pantalla antes de volver a intentarlo.");

                int? capAnterior = actual.Cap;
                int? capNueva = capAnterior;
                int horasBase = 0;
                // Only limited policies get their capacity recomputed. For an unlimited one,
                // capNueva keeps the previous null or zero value and horasBase stays 0.
                if (capAnterior.HasValue && capAnterior.Value > 0)
                {
                    var periodo = await conn.QueryFirstOrDefaultAsync<(DateTime? Desde, decimal? BolsaExtra)>(
                        "SELECT FechaInicio AS Desde, HorasBolsaExtra AS BolsaExtra FROM dbo.Polizas WITH (NOLOCK) WHERE id = @id",
                        new { id = idPoliza }, transaction: tx);
                    // Sums the manual AjusteMesa deltas made since the current FechaInicio, or all
                    // of them when that date is null, so temporary adjustments are removed before
                    // renewing.
                    decimal ajustes = await conn.ExecuteScalarAsync<decimal>(
                        @"SELECT ISNULL(SUM(Horas), 0) FROM dbo.PolizasMovimientos WITH (NOLOCK)
                          WHERE IdPoliza = @id AND TipoMovimiento = 'AjusteMesa' AND (@desde IS NULL OR Fecha >= @desde)",
                        new { id = idPoliza, desde = periodo.Desde }, transaction: tx);

                    // Capacity 50 with +10 of adjustments and 0 extra-bag hours gives a base of
                    // 40; adding 5 extra hours makes the new capacity 45.
                    horasBase = (int)Math.Round(capAnterior.Value - ajustes - (periodo.BolsaExtra ?? 0m), MidpointRounding.AwayFromZero);
                    // If removing adjustments and the extra bag leaves less than 1 h, the previous
                    // capacity is used as the base instead.
                    if (horasBase < 1)
                        horasBase = capAnterior.Value;
                    capNueva = horasBase + extraHs;
                }

                DateTime baseFechaFin = actual.FechaFin == null ? DateTime.MinValue : ((DateTime)actual.FechaFin).Date;
                DateTime nuevaFechaInicio;
                DateTime nuevaFechaFin;

                // A policy still current continues without a gap: it starts the day after its old
                // end, and the new end is the old end plus the months. An expired policy restarts
                // from today.
                if (baseFechaFin >= DateTime.Today)
                {
                    nuevaFechaInicio = baseFechaFin.AddDays(1);
                    nuevaFechaFin = baseFechaFin.AddMonths(meses);
                }
                else
                {
                    nuevaFechaInicio = DateTime.Today;
                    nuevaFechaFin = DateTime.Today.AddMonths(meses);
                }

                // Renewal always resets consumed hours to zero and forces VIGENTE, so a suspended
                // or exhausted policy becomes active again.
                await conn.ExecuteAsync(
                    "UPDATE dbo.Polizas SET FechaInicio = @ini, FechaFin = @v, CapacidadHorasMes = @tot, HorasConsumidas = 0, Estatus = 'VIGENTE' WHERE id = @id",
                    new { id = idPoliza, ini = nuevaFechaInicio, v = nuevaFechaFin, tot = capNueva }, transaction: tx);

                string resumen = capAnterior.GetValueOrDefault() <= 0
                    ? "Póliza sin límite de horas"
                    : $"Capacidad nueva {capNueva} h (base {horasBase} h"
                        + (extraHs <= 0 ? "" : $" + {extraHs} h adicionales")
                        + $"; anterior {capAnterior} h)";

                string res = $"Renovada por {meses} meses ({nuevaFechaInicio:yyyy-MM-dd} → {nuevaFechaFin:yyyy-MM-dd}). {resumen}. {req.Notas ?? ""}";
                // The summary and free-text notes are cut to 500 characters so the ledger entry
                // fits its text limit.
                if (res.Length > 500)
                    res = res.Substring(0, 500);

                int n = await conn.ExecuteScalarAsync<int>(
                    @"INSERT INTO dbo.PolizasMovimientos (IdPoliza, IdTicket, TipoMovimiento, Horas, SaldoDespues, Motivo, Usuario)
                      VALUES (@id, NULL, 'Renovacion', @h, 0, @d, @u);
                      SELECT CAST(SCOPE_IDENTITY() AS INT);",
                    new { id = idPoliza, h = capAnterior.GetValueOrDefault() > 0 ? extraHs : 0, d = res, u = usuario }, transaction: tx);

                tx.Commit();
                return n;
            }
            catch { tx.Rollback(); throw; }
        }


        // ───────────────────────── Ajuste de mesa ─────────────────────────

        public async Task<int> AjustarHorasAsync(int idPoliza, AjustarHorasReq req, string usuario)
        {
            if (string.IsNullOrWhiteSpace(req.Motivo))
                throw new ArgumentException("El motivo del ajuste de mesa es obligatorio.");
            // The ±200 range is checked before rounding, so 200.4 passes and becomes 200.
            if (req.HorasAjuste < -200 || req.HorasAjuste > 200)
                throw new ArgumentException("El ajuste está fuera del rango seguro (−200…+200 h).");
            // The adjustment is rounded away from zero to whole hours: 2.5 becomes 3 and -2.5
            // becomes -3. A value such as 0.4 rounds to 0 and is rejected.
            int delta = (int)Math.Round(req.HorasAjuste, MidpointRounding.AwayFromZero);
            if (delta == 0)
                throw new ArgumentException("El ajuste es cero: no hay cambio que registrar.");

            using var conn = _db.OpenConnection();
            using var tx = conn.BeginTransaction();
            try
            {
                var cab = await conn.QueryFirstOrDefaultAsync<(int? Cap, decimal Consumidas, string? Estatus, DateTime FechaFin)>(
                    "SELECT CapacidadHorasMes AS Cap, ISNULL(HorasConsumidas, 0) AS Consumidas, Estatus, FechaFin FROM dbo.Polizas WITH (NOLOCK) WHERE id = @id",
                    new { id = idPoliza }, transaction: tx);
                // A missing row yields the default tuple, whose null Estatus is used as the
                // not-found signal.
                if (cab.Estatus == null)
                    throw new ArgumentException("Póliza no encontrada.");

                int capActual = cab.Cap ?? 0;
                if (capActual <= 0 && delta < 0)
                    throw new ArgumentException("La póliza no tiene capacidad de horas definida: no se le pueden restar horas.");
                // With capacity 3, a delta of -3 would leave 0 h and is refused; a limited policy
                // must keep at least 1 h.
                if (capActual > 0 && capActual + delta < 1)
                    throw new ArgumentException($"El ajuste dejaría la capacidad en {capActual + delta} h; debe quedar al menos 1 h.");

                // On an unlimited policy, a positive delta turns the null or zero capacity into a
                // limited one equal to the delta.
                await conn.ExecuteAsync(
                    "UPDATE dbo.Polizas SET CapacidadHorasMes = ISNULL(CapacidadHorasMes, 0) + @h WHERE id = @id",
                    new { id = idPoliza, h = delta }, transaction: tx);

                // The AjusteMesa row stores the rounded delta, which is what a later renewal
                // subtracts to find the base capacity.
                int n = await conn.ExecuteScalarAsync<int>(
                    @"INSERT INTO dbo.PolizasMovimientos (IdPoliza, IdTicket, TipoMovimiento, Horas, SaldoDespues, Motivo, Usuario)
                      VALUES (@id, NULL, 'AjusteMesa', @h, 0, @d, @u);
                      SELECT CAST(SCOPE_IDENTITY() AS INT);",
                    new { id = idPoliza, h = delta, d = req.Motivo, u = usuario }, transaction: tx);

                int nuevaCapacidad = capActual + delta;
                // An exhausted policy that has not expired is reactivated when the adjustment
                // leaves it with a balance. With capacity 40, 40 consumed and +5, the new balance
                // is 5, so it goes back to VIGENTE with an Activacion entry.
                if (string.Equals(cab.Estatus, "AGOTADO", StringComparison.OrdinalIgnoreCase)
                    && (capActual <= 0 || nuevaCapacidad - cab.Consumidas > 0)
                    && cab.FechaFin.Date >= DateTime.Today)
                {
                    await conn.ExecuteAsync(
                        "UPDATE dbo.Polizas SET Estatus = 'VIGENTE' WHERE id = @id",
                        new { id = idPoliza }, transaction: tx);
                    await conn.ExecuteAsync(
                        "INSERT INTO dbo.PolizasMovimientos (IdPoliza, TipoMovimiento, Horas, SaldoDespues, Motivo, Usuario) " +
                        "VALUES (@id, 'Activacion', 0, 0, @d, @u)",
                        new
                        {
                            id = idPoliza,
                            d = $"Reactivada por ajuste de mesa: {cab.Consumidas} de {nuevaCapacidad} h consumidas.",
                            u = usuario
                        }, transaction: tx);
                }

                tx.Commit();
                return n;
            }
            catch { tx.Rollback(); throw; }
        }

        // ───────────────────────── Tickets vinculados (auditoría) ─────────────────────────

        public async Task<IEnumerable<TicketVinculadoDto>> TicketsVinculadosAsync(int idPoliza)
        {
            using var conn = _db.OpenConnection();
            // Diferencia is reported hours minus charged hours; if either value is null the
            // subtraction gives null and is shown as 0.
            return await conn.QueryAsync<TicketVinculadoDto>(
                @"SELECT t.id AS Id, t.Folio, t.Titulo,
                         t.HorasReportadas AS HorasVendidas, t.HorasCobradas AS HorasCobradas,
                         CAST(ISNULL(t.NotaCobro, 0) AS BIT) AS NotaCobro,
                         ie.nombre AS EstatusActual, t.Fecha,
                         ISNULL((t.HorasReportadas - t.HorasCobradas), 0) AS Diferencia
                  FROM dbo.Tickets t WITH (NOLOCK) LEFT JOIN dbo.IncidenciaEstatus ie WITH (NOLOCK) ON ie.id = t.IdEstatus
                  WHERE t.IdPoliza = @id
                  ORDER BY t.id DESC, t.Fecha DESC", new { id = idPoliza });
        }

        /// <summary>
        /// Proyección de ingresos de la cartera de pólizas. Se calcula en la BD (agregado) para
        /// no traer todas las pólizas a memoria.
        /// </summary>
        public async Task<IngresosProyectadosDto> IngresosProyectadosAsync(string? empOrigen = null)
        {
            using var conn = _db.OpenConnection();
            // WITH (NOLOCK): lectura analítica aproximada.
            var filas = (await conn.QueryAsync<dynamic>(
                @"SELECT p.TipoPoliza AS TipoPoliza,
                         COUNT(*) AS Cantidad,
                         ISNULL(SUM(ISNULL(p.PrecioPorHora, 0) * ISNULL(p.CapacidadHorasMes, 0)), 0) AS TotalMensual
                  FROM dbo.Polizas p WITH (NOLOCK)
                  WHERE ISNULL(p.IdEstatus, 1) = 1
                    AND (@empOrigen IS NULL OR @empOrigen = '' OR p.empresaOrigen = @empOrigen)
                  GROUP BY p.TipoPoliza", new { empOrigen })).AsList();

            var dto = new IngresosProyectadosDto();
            foreach (var g in filas)
            {
                // Policies with a null type are grouped under the label "Desconocido".
                var item = new IngresoPorTipoDto
                {
                    TipoPoliza = (string)(g.TipoPoliza ?? "Desconocido"),
                    Cantidad = (int)g.Cantidad,
                    TotalMensual = (decimal)g.TotalMensual
                };
                dto.PorTipo.Add(item);
                // The overall totals are built from the groups: two policies at 100×10 and 200×5
                // give 2000 a month.
                dto.TotalMensual += item.TotalMensual;
                dto.PolizasVigentes += item.Cantidad;
            }
            // The annual figure is the monthly total times 12 (2000 becomes 24000); it takes no
            // account of when each policy ends.
            dto.TotalAnual = dto.TotalMensual * 12;
            return dto;
        }


        /// <summary>
        /// Pólizas próximas a vencer (estatus operativo con FechaFin dentro del umbral de días).
        /// </summary>
        public async Task<IEnumerable<EnlaceComercialPro.Modulos.Soporte.Modelos.PolizaSoporte>> ProximasAVencerAsync(int diasUmbral, string? empOrigen = null)
        {
            using var conn = _db.OpenConnection();
            // FechaFin must fall between today and today plus the threshold, both inclusive. A
            // threshold of 0 returns only policies ending today, and a negative threshold returns
            // none.
            return await conn.QueryAsync<EnlaceComercialPro.Modulos.Soporte.Modelos.PolizaSoporte>(
                @"SELECT p.*
                  FROM dbo.Polizas p WITH (NOLOCK)
                  WHERE ISNULL(p.IdEstatus, 1) = 1
                    AND p.FechaFin >= CAST(GETDATE() AS DATE) AND p.FechaFin <= DATEADD(day, @d, CAST(GETDATE() AS DATE))
                    AND (@empOrigen IS NULL OR @empOrigen = '' OR p.empresaOrigen = @empOrigen)
                  ORDER BY p.FechaFin, p.Titulo", new { d = diasUmbral, empOrigen });
        }
    }
}
