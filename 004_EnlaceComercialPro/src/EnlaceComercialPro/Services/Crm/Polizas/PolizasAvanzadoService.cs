/*
 * Manages the hour balance, status and renewals of support policies through Dapper queries on
 * connections supplied by ICrmDbContext. Each method that changes data opens a connection and a
 * transaction, updates the policy row in ECRMP_PolizasSoporte and inserts a matching row in
 * ECRMP_PolizasMovimientos. It commits only after both writes, and on any exception it rolls back
 * and rethrows. The movements table is the shared history: ListarMovimientosAsync reads it back,
 * and TicketsVinculadosAsync totals its CONSUMO rows. The read-only methods each run one query
 * without a transaction.
 */
using Dapper;
using EnlaceComercialPro.Models.Crm;

namespace EnlaceComercialPro.Services.Crm.Polizas
{
    public class PolizasAvanzadoService : IPolizasAvanzadoService
    {
        /// <summary>
        /// The context is used only to open connections; each method opens and disposes its own, so
        /// no connection is kept between calls.
        /// </summary>
        private readonly ICrmDbContext _db;
        public PolizasAvanzadoService(ICrmDbContext db) { _db = db; }

        // ═════════════════════════════ MOVIMIENTOS ═════════════════════════════
        public async Task<IEnumerable<PolizaMovimientoDto>> ListarMovimientosAsync(int idPoliza)
        {
            using var c = _db.OpenConnection();
            // Rows come back newest first by Fecha; an unknown idPoliza gives an empty sequence,
            // not an exception.
            return await c.QueryAsync<PolizaMovimientoDto>(@"
                SELECT IdMovimiento, IdPoliza, Tipo, Horas, IdTicket, Descripcion, Usuario, Fecha
                FROM ECRMP_PolizasMovimientos
                WHERE IdPoliza = @id
                ORDER BY Fecha DESC", new { id = idPoliza });
        }

        // ═════════════════════════════ CONSUMIR HORAS ═════════════════════════════
        public async Task<int> ConsumirHorasAsync(int idPoliza, ConsumirHorasReq req, string usuario)
        {
            // Zero or negative hours are rejected before any connection is opened, so nothing is
            // written.
            if (req.Horas <= 0) throw new ArgumentException("Horas a consumir debe ser > 0.");

            using var c = _db.OpenConnection();
            c.Open();
            using var tx = c.BeginTransaction();
            try
            {
                // The policy is read inside the transaction, so the check, the increment and the
                // movement insert commit or roll back as one unit. pol is dynamic, so the casts
                // below depend on the column types the query returns.
                var pol = await c.QueryFirstOrDefaultAsync<dynamic>("SELECT HorasTotales, HorasConsumidas, Estatus FROM ECRMP_PolizasSoporte WHERE IdPoliza = @id", new { id = idPoliza }, tx);
                if (pol == null) throw new ArgumentException("Póliza no encontrada.");
                // Only VIGENTE and ACTIVA accept consumption. Any other status, such as SUSPENDIDA
                // or AGOTADA, throws before any write, and CambiarEstatusAsync is the way back to
                // an accepting status.
                if ((string)pol.Estatus != "VIGENTE" && (string)pol.Estatus != "ACTIVA") throw new InvalidOperationException($"Póliza en estatus {pol.Estatus} no permite consumo. Reactiva primero.");

                // The stored value is incremented in SQL instead of being overwritten with a total
                // computed in C#.
                await c.ExecuteAsync("UPDATE ECRMP_PolizasSoporte SET HorasConsumidas = HorasConsumidas + @h WHERE IdPoliza = @id", new { id = idPoliza, h = req.Horas }, tx);
                // OUTPUT INSERTED.IdMovimiento returns the key of the new CONSUMO row, and that
                // key is the method's result.
                var idMov = await c.ExecuteScalarAsync<int>(@"
                    INSERT INTO ECRMP_PolizasMovimientos (IdPoliza, Tipo, Horas, IdTicket, Descripcion, Usuario)
                    OUTPUT INSERTED.IdMovimiento
                    VALUES (@id, 'CONSUMO', @h, @t, @d, @u)",
                    new { id = idPoliza, h = req.Horas, t = req.IdTicket, d = req.Descripcion, u = usuario }, tx);

                // Auto-status: si HorasConsumidas >= HorasTotales → AGOTADA
                var horasTotales = (int?)pol.HorasTotales;
                // horasNuevas adds the request to the value read before the UPDATE. Example: 20
                // total hours, 18.5 consumed and a request of 2 gives 20.5, which is at least 20,
                // so the policy becomes AGOTADA.
                var horasConsumidas = (decimal)pol.HorasConsumidas;
                var horasNuevas = horasConsumidas + req.Horas;
                // A null or zero HorasTotales skips this block, so such policies never switch to
                // AGOTADA here, however many hours are consumed.
                if (horasTotales.HasValue && horasTotales.Value > 0 && horasNuevas >= horasTotales.Value)
                {
                    // The Estatus IN filter changes only a row that is still VIGENTE or ACTIVA. A
                    // second movement, of type AGOTADA, records the switch with the consumed/total
                    // figures in its description.
                    await c.ExecuteAsync("UPDATE ECRMP_PolizasSoporte SET Estatus = 'AGOTADA' WHERE IdPoliza = @id AND Estatus IN ('VIGENTE','ACTIVA')", new { id = idPoliza }, tx);
                    await c.ExecuteAsync(@"
                        INSERT INTO ECRMP_PolizasMovimientos (IdPoliza, Tipo, Descripcion, Usuario)
                        VALUES (@id, 'AGOTADA', @d, @u)",
                        new { id = idPoliza, d = $"Bolsa de horas agotada automáticamente ({horasNuevas}/{horasTotales}h)", u = usuario }, tx);
                }

                // Nothing is committed until every write has succeeded; the catch rolls back and
                // rethrows, so callers get the original exception.
                tx.Commit();
                return idMov;
            }
            catch { tx.Rollback(); throw; }
        }

        // ═════════════════════════════ CAMBIAR ESTATUS ═════════════════════════════
        public async Task CambiarEstatusAsync(int idPoliza, string nuevoEstatus, string? motivo, string usuario)
        {
            var permitidos = new[] { "VIGENTE", "ACTIVA", "SUSPENDIDA", "VENCIDA", "AGOTADA", "CANCELADA" };
            // Input is trimmed and upper-cased, so " vigente " is accepted as VIGENTE; a null
            // value becomes empty and fails the check below.
            var nuevo = (nuevoEstatus ?? "").Trim().ToUpperInvariant();
            if (Array.IndexOf(permitidos, nuevo) < 0) throw new ArgumentException("Estatus inválido. Valores permitidos: " + string.Join(", ", permitidos));

            using var c = _db.OpenConnection();
            c.Open();
            using var tx = c.BeginTransaction();
            try
            {
                var prev = await c.QueryFirstOrDefaultAsync<string>("SELECT Estatus FROM ECRMP_PolizasSoporte WHERE IdPoliza = @id", new { id = idPoliza }, tx);
                if (prev == null) throw new ArgumentException("Póliza no encontrada.");
                // Asking for the current status commits the empty transaction and returns without
                // an UPDATE or a movement row, so repeated calls leave no extra history.
                if (string.Equals(prev, nuevo, StringComparison.OrdinalIgnoreCase)) { tx.Commit(); return; }

                await c.ExecuteAsync("UPDATE ECRMP_PolizasSoporte SET Estatus = @e WHERE IdPoliza = @id", new { id = idPoliza, e = nuevo }, tx);

                // Maps the target status to a movement type; VIGENTE and ACTIVA both log
                // REACTIVACION, whatever the previous status was.
                var tipo = nuevo switch
                {
                    "SUSPENDIDA" => "SUSPENSION",
                    "VIGENTE" or "ACTIVA" => "REACTIVACION",
                    "VENCIDA" => "VENCIMIENTO",
                    "CANCELADA" => "CANCELACION",
                    "AGOTADA" => "AGOTADA",
                    _ => "CAMBIO_ESTATUS"
                };

                // The description records the old and new status, for example "SUSPENDIDA →
                // VIGENTE", and adds ". Motivo: …" only when motivo is not blank.
                await c.ExecuteAsync(@"
                    INSERT INTO ECRMP_PolizasMovimientos (IdPoliza, Tipo, Descripcion, Usuario)
                    VALUES (@id, @t, @d, @u)",
                    new { id = idPoliza, t = tipo, d = prev + " → " + nuevo + (string.IsNullOrWhiteSpace(motivo) ? "" : ". Motivo: " + motivo), u = usuario }, tx);

                tx.Commit();
            }
            catch { tx.Rollback(); throw; }
        }

        // ═════════════════════════════ RENOVAR ═════════════════════════════
        public async Task<int> RenovarAsync(int idPoliza, RenovarPolizaReq req, string usuario)
        {
            using var c = _db.OpenConnection();
            c.Open();
            using var tx = c.BeginTransaction();
            try
            {
                // Cargar datos actuales
                var pol = await c.QueryFirstOrDefaultAsync<dynamic>(
                    "SELECT FechaVencimiento, HorasTotales FROM ECRMP_PolizasSoporte WHERE IdPoliza = @id",
                    new { id = idPoliza }, tx);
                if (pol == null) throw new ArgumentException("Póliza no encontrada.");

                // When the request leaves a field null, the renewal defaults to 12 months and 0
                // extra hours.
                var meses = req.MesesExtras ?? 12;
                var horas = req.HorasAdicionales ?? 0;

                DateTime vencActual = (DateTime)pol.FechaVencimiento;
                // The extension starts from whichever is later, today or the current expiry. An
                // expiry 30 days ago renewed for 12 months gives today plus 12 months, while one
                // 30 days ahead gives that expiry plus 12 months.
                DateTime desde = vencActual < DateTime.Today ? DateTime.Today : vencActual;
                // AddMonths clamps to the end of the month, so a start on the 31st plus one month
                // lands on the last day of a 30-day month.
                DateTime nuevaVent = desde.AddMonths(meses);

                // Update: nueva FechaVencimiento, sumar horas, reset HorasConsumidas, status = VIGENTE (reactivar)
                await c.ExecuteAsync(@"
                    UPDATE ECRMP_PolizasSoporte SET
                        FechaVencimiento = @v,
                        HorasTotales = ISNULL(HorasTotales, 0) + @h,
                        HorasConsumidas = 0,
                        Estatus = 'VIGENTE',
                        Renovaciones = ISNULL(Renovaciones, 0) + 1,
                        LastAlertSent = NULL
                    WHERE IdPoliza = @id",
                    new { id = idPoliza, v = nuevaVent, h = horas }, tx);

                // Registrar movimiento RENOVACION
                var idMov = await c.ExecuteScalarAsync<int>(@"
                    INSERT INTO ECRMP_PolizasMovimientos (IdPoliza, Tipo, Horas, Descripcion, Usuario)
                    OUTPUT INSERTED.IdMovimiento
                    VALUES (@id, 'RENOVACION', @h, @d, @u)",
                    new { id = idPoliza, h = horas, d = $"Renovación por {meses} meses. Vence: {nuevaVent:dd/MM/yyyy}. Notas: {req.Notas ?? ""}", u = usuario }, tx);

                // The UPDATE above adds the extra hours to the old total and resets consumption to
                // zero: 20 total with 15 consumed, renewed with 10 hours, becomes 30 total and 0
                // consumed. It also sets VIGENTE, increments Renovaciones and clears
                // LastAlertSent, and all of this commits together with the RENOVACION row.
                tx.Commit();
                return idMov;
            }
            catch { tx.Rollback(); throw; }
        }

        // ═════════════════════════════ AJUSTAR HORAS ═════════════════════════════
        public async Task<int> AjustarHorasAsync(int idPoliza, AjustarHorasReq req, string usuario)
        {
            // A reason is required because it becomes the description of the AJUSTE movement.
            if (string.IsNullOrWhiteSpace(req.Motivo)) throw new ArgumentException("El motivo del ajuste es obligatorio.");

            using var c = _db.OpenConnection();
            c.Open();
            using var tx = c.BeginTransaction();
            try
            {
                // HorasAjuste may be negative, which lowers HorasTotales, and a null total counts
                // as 0. If HorasAjuste has a fraction, the (int) cast drops it toward zero for the
                // total, while the movement row stores the value as given. Status is not changed
                // here.
                await c.ExecuteAsync(
                    "UPDATE ECRMP_PolizasSoporte SET HorasTotales = ISNULL(HorasTotales, 0) + @h WHERE IdPoliza = @id",
                    new { id = idPoliza, h = (int)req.HorasAjuste }, tx);

                // The returned value is the IdMovimiento of the new AJUSTE row.
                var idMov = await c.ExecuteScalarAsync<int>(@"
                    INSERT INTO ECRMP_PolizasMovimientos (IdPoliza, Tipo, Horas, Descripcion, Usuario)
                    OUTPUT INSERTED.IdMovimiento
                    VALUES (@id, 'AJUSTE', @h, @d, @u)",
                    new { id = idPoliza, h = req.HorasAjuste, d = req.Motivo, u = usuario }, tx);

                tx.Commit();
                return idMov;
            }
            catch { tx.Rollback(); throw; }
        }

        // ═════════════════════════════ PROX A VENCER ═════════════════════════════
        public async Task<IEnumerable<PolizaSoporte>> ProximasAVencerAsync(int diasUmbral)
        {
            using var c = _db.OpenConnection();
            // Selects only VIGENTE policies, not ACTIVA, whose expiry is within diasUmbral days of
            // now, soonest first. There is no lower bound, so policies already past expiry but
            // still VIGENTE are included. The LEFT JOIN keeps policies that have no company row,
            // with EmpresaRazon null.
            return await c.QueryAsync<PolizaSoporte>(@"
                SELECT p.IdPoliza, p.IdEmpresa, p.TipoPoliza, p.HorasTotales, p.HorasConsumidas,
                       p.FechaInicio, p.FechaVencimiento, p.Estatus, p.Nombre,
                       p.TarifaMensual, p.NivelSoporte, p.CicloFacturacion,
                       e.RazonSocial AS EmpresaRazon
                FROM ECRMP_PolizasSoporte p
                LEFT JOIN ECRMP_Empresas e ON e.IdEmpresa = p.IdEmpresa
                WHERE p.Estatus = 'VIGENTE'
                  AND p.FechaVencimiento <= DATEADD(DAY, @d, GETDATE())
                ORDER BY p.FechaVencimiento ASC", new { d = diasUmbral });
        }

        // ═════════════════════════════ INGRESOS PROYECTADOS ═════════════════════════════
        public async Task<IngresosProyectadosDto> IngresosProyectadosAsync()
        {
            using var c = _db.OpenConnection();
            // Groups VIGENTE policies by TipoPoliza; policies without a TarifaMensual are left out
            // of both the sum and the count.
            var rows = (await c.QueryAsync<dynamic>(@"
                SELECT TipoPoliza, COUNT(*) AS Cantidad, ISNULL(SUM(TarifaMensual), 0) AS TotalMensual
                FROM ECRMP_PolizasSoporte
                WHERE Estatus = 'VIGENTE' AND TarifaMensual IS NOT NULL
                GROUP BY TipoPoliza")).ToList();

            var dto = new IngresosProyectadosDto();
            foreach (var r in rows)
            {
                // A group whose TipoPoliza is null is labelled "—".
                var tipoDto = new IngresoPorTipoDto
                {
                    TipoPoliza = (string?)r.TipoPoliza ?? "—",
                    Cantidad = (int)r.Cantidad,
                    TotalMensual = (decimal)r.TotalMensual,
                };
                dto.PorTipo.Add(tipoDto);
                // PolizasVigentes is summed from the group counts, so it covers only VIGENTE
                // policies that have a monthly rate.
                dto.TotalMensual += tipoDto.TotalMensual;
                dto.PolizasVigentes += tipoDto.Cantidad;
            }
            // The annual figure is twelve times the monthly sum: three policies totalling 4,500 a
            // month give 54,000 a year.
            dto.TotalAnual = dto.TotalMensual * 12m;
            return dto;
        }

        // ═════════════════════════════ TICKETS VINCULADOS ═════════════════════════════
        public async Task<IEnumerable<TicketVinculadoDto>> TicketsVinculadosAsync(int idPoliza)
        {
            using var c = _db.OpenConnection();
            // Totals the hours, count and latest date of CONSUMO movements per IdTicket, newest
            // first. The LEFT JOIN keeps consumption whose IdTicket has no matching row in
            // ECRMP_HelpDesk_Tickets, with its detail columns null.
            return await c.QueryAsync<TicketVinculadoDto>(@"
                SELECT
                    m.IdTicket,
                    t.Titulo AS Titulo,
                    t.Estado AS Estado,
                    t.Prioridad AS Prioridad,
                    t.FechaCreacion AS FechaCreacion,
                    t.FechaCierre AS FechaCierre,
                    ISNULL(SUM(m.Horas), 0) AS HorasConsumidas,
                    COUNT(*) AS ConsumosCount,
                    MAX(m.Fecha) AS UltimoConsumo
                FROM ECRMP_PolizasMovimientos m
                LEFT JOIN ECRMP_HelpDesk_Tickets t ON t.IdTicket = m.IdTicket
                WHERE m.IdPoliza = @id
                  AND m.Tipo = 'CONSUMO'
                  AND m.IdTicket IS NOT NULL
                GROUP BY m.IdTicket, t.Titulo, t.Estado, t.Prioridad, t.FechaCreacion, t.FechaCierre
                ORDER BY MAX(m.Fecha) DESC", new { id = idPoliza });
        }
    }
}
