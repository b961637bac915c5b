/*
 * Scores a prospect from 0 to 100 and stores the score and a HOT/WARM/COLD category on the
 * prospect's row. Points come from filled contact fields, estimated value, origin, recent
 * activities and quotes, minus a penalty for inactivity, and then closing statuses override them.
 * CalcularYGuardarAsync does one prospect over one connection. RecalcularTodosAsync calls it once
 * per stored id, one after another.
 */
using Dapper;
using EnlaceComercialPro.Models.Crm;

namespace EnlaceComercialPro.Services.Crm.Pipeline;

public class LeadScoringService : ILeadScoringService
{
    private readonly ICrmDbContext _db;

    public LeadScoringService(ICrmDbContext db)
    {
        _db = db;
    }

    public async Task<LeadScoreDto> CalcularYGuardarAsync(int idProspecto)
    {
        using var c = _db.OpenConnection();
        var prospecto = await c.QueryFirstOrDefaultAsync<dynamic>(@"
                SELECT IdProspecto, Empresa, Correo, Telefono, Origen, Estatus, AsignadoA, RFC,
                       Ciudad, ValorEstimado, FechaRegistro
                FROM ECRMP_Prospectos WHERE IdProspecto = @id", new { id = idProspecto });

        // An unknown id returns a DTO with only the id set and writes nothing.
        if (prospecto == null) return new LeadScoreDto { IdProspecto = idProspecto };

        int score = 0;
        var razones = new List<string>();

        if (!string.IsNullOrWhiteSpace((string)prospecto.Correo)) { score += 10; razones.Add("+10 tiene email"); }
        if (!string.IsNullOrWhiteSpace((string)prospecto.Telefono)) { score += 10; razones.Add("+10 tiene teléfono"); }
        if (!string.IsNullOrWhiteSpace((string)prospecto.Empresa)) { score += 5; razones.Add("+5 tiene empresa"); }
        if (!string.IsNullOrWhiteSpace((string)prospecto.RFC)) { score += 10; razones.Add("+10 tiene RFC"); }

        // Valor estimado
        decimal? valor = (decimal?)prospecto.ValorEstimado;
        if (valor.HasValue)
        {
            // Only the highest matching tier adds points, so 120000 adds 15, not 15 plus 8. Values
            // below 25000 add nothing.
            if (valor.Value >= 500000m) { score += 25; razones.Add("+25 valor ≥ $500K"); }
            else if (valor.Value >= 100000m) { score += 15; razones.Add("+15 valor ≥ $100K"); }
            else if (valor.Value >= 25000m) { score += 8; razones.Add("+8 valor ≥ $25K"); }
        }

        // Origen
        string origen = (string?)prospecto.Origen ?? "";
        // Origin ignores case, but the status checks below are exact matches. A null origin
        // becomes "" and scores nothing.
        if (origen.Equals("REFERIDO", StringComparison.OrdinalIgnoreCase)) { score += 15; razones.Add("+15 referido"); }
        else if (origen.Equals("WEB", StringComparison.OrdinalIgnoreCase)) { score += 8; razones.Add("+8 inbound web"); }
        else if (origen.Equals("EVENTO", StringComparison.OrdinalIgnoreCase)) { score += 10; razones.Add("+10 evento"); }

        // Actividades últimos 7d
        int actividades7d = await c.ExecuteScalarAsync<int>(@"
                SELECT COUNT(*) FROM ECRMP_Actividades
                WHERE IdProspecto = @id AND FechaProgramada >= DATEADD(DAY, -7, GETDATE())",
            new { id = idProspecto });
        // The query sets only a lower bound on the date, so future-dated activities also count
        // toward these points.
        if (actividades7d >= 3) { score += 15; razones.Add($"+15 {actividades7d} actividades 7d"); }
        else if (actividades7d >= 1) { score += 8; razones.Add($"+8 {actividades7d} actividad(es) 7d"); }

        // Cotizaciones
        int cotizaciones = await c.ExecuteScalarAsync<int>(
            "SELECT COUNT(*) FROM ECRMP_Cotizaciones WHERE IdProspecto = @id",
            new { id = idProspecto });
        if (cotizaciones >= 1) { score += 10; razones.Add($"+10 {cotizaciones} cotización(es)"); }

        // Recencia
        int dias = await c.ExecuteScalarAsync<int>(@"
                SELECT ISNULL(DATEDIFF(DAY, MAX(FechaProgramada), GETDATE()), 999)
                FROM ECRMP_Actividades WHERE IdProspecto = @id",
            new { id = idProspecto });
        // With no activities MAX is NULL, so the query returns 999 and the 10-point penalty
        // applies. A future-dated last activity gives negative days and no penalty.
        if (dias > 30) { score -= 10; razones.Add($"-10 {dias} días sin actividad"); }

        // Overrides
        string estatus = (string?)prospecto.Estatus ?? "";
        // The overrides discard everything added so far, so PERDIDO always ends at 0 and GANADO at
        // 100.
        if (estatus == "PERDIDO") { score = 0; razones.Add("=0 PERDIDO override"); }
        else if (estatus == "GANADO") { score = 100; razones.Add("=100 GANADO override"); }

        // Clamp
        if (score < 0) score = 0;
        if (score > 100) score = 100;

        // For example, email and phone with no activities gives 20 - 10 = 10, which is COLD. A
        // score of 40–69 is WARM.
        string categoria = score >= 70 ? "HOT" : (score >= 40 ? "WARM" : "COLD");

        await c.ExecuteAsync(@"
                UPDATE ECRMP_Prospectos
                   SET ScoreLead = @s, ScoreCategoria = @cat, ScoreActualizado = GETDATE()
                 WHERE IdProspecto = @id",
            new { id = idProspecto, s = score, cat = categoria });

        return new LeadScoreDto
        {
            IdProspecto = idProspecto,
            Score = score,
            Categoria = categoria,
            Razones = razones
        };
    }

    public async Task<int> RecalcularTodosAsync()
    {
        using var c = _db.OpenConnection();
        // All ids are read before the loop, and each call opens its own connection while this one
        // stays open. An exception from any call ends the loop, and the count is not returned.
        var ids = await c.QueryAsync<int>("SELECT IdProspecto FROM ECRMP_Prospectos");
        int n = 0;
        foreach (var id in ids)
        {
            await CalcularYGuardarAsync(id);
            n++;
        }
        return n;
    }
}
