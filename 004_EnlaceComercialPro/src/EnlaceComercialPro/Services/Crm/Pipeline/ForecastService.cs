/*
 * Builds sales forecasts from open opportunities and maintains the stage-to-probability table they
 * depend on. Both forecast methods first load the probability map, then query opportunities whose
 * estimated close date is missing or falls in [desde, hasta), excluding stage PERDIDO. They then
 * pass the rows to Agregar, which weights each amount by its stage probability and buckets the
 * results by close month. GuardarProbabilidadAsync writes the same table that
 * GetProbabilidadesAsync reads.
 */
using System.Data;
using Dapper;
using EnlaceComercialPro.Models.Crm;

namespace EnlaceComercialPro.Services.Crm.Pipeline;

public class ForecastService : IForecastService
{
    private readonly ICrmDbContext _db;
    public ForecastService(ICrmDbContext db) { _db = db; }

    public async Task<IEnumerable<ForecastVendedorDto>> ForecastPorVendedorAsync(DateTime desde, DateTime hasta)
    {
        // The probability map is read on its own connection before the opportunity query opens
        // one.
        var probs = await GetProbabilidadesAsync();
        using var c = _db.OpenConnection();

        // ISNULL keeps rows with a null Etapa, which a plain NOT IN would drop. Rows with no close
        // date are always included, whatever the range.
        var rows = (await c.QueryAsync(@"
                SELECT o.AsignadoA, o.Etapa, o.MontoEstimado, o.FechaCierreEstimada
                FROM ECRMP_Oportunidades o
                WHERE (o.FechaCierreEstimada IS NULL OR (o.FechaCierreEstimada >= @desde AND o.FechaCierreEstimada < @hasta))
                  AND ISNULL(o.Etapa, '') NOT IN ('PERDIDO')",
            new { desde, hasta })).ToList();

        // Agregar receives no usuario here, so it takes the name from the group's first row. For
        // the "(sin asignar)" group that value is null, so Usuario stays null.
        var grupos = rows.GroupBy(r => (string?)r.AsignadoA ?? "(sin asignar)");
        var resultado = new List<ForecastVendedorDto>();
        foreach (var g in grupos)
        {
            resultado.Add(Agregar(g, probs));
        }
        return resultado.OrderByDescending(d => d.TotalPonderado).ToList();
    }

    public async Task<ForecastVendedorDto> ForecastUsuarioAsync(string usuario, DateTime desde, DateTime hasta)
    {
        var probs = await GetProbabilidadesAsync();
        using var c = _db.OpenConnection();
        var rows = await c.QueryAsync(@"
                SELECT o.AsignadoA, o.Etapa, o.MontoEstimado, o.FechaCierreEstimada
                FROM ECRMP_Oportunidades o
                WHERE o.AsignadoA = @u
                  AND (o.FechaCierreEstimada IS NULL OR (o.FechaCierreEstimada >= @desde AND o.FechaCierreEstimada < @hasta))
                  AND ISNULL(o.Etapa, '') NOT IN ('PERDIDO')",
            new { u = usuario, desde, hasta });
        // Passing usuario keeps Usuario set even when no rows match, which yields zero totals and
        // an empty PorMes.
        return Agregar(rows, probs, usuario);
    }

    public async Task<IDictionary<string, int>> GetProbabilidadesAsync()
    {
        using var c = _db.OpenConnection();
        var rows = await c.QueryAsync<(string Etapa, int Probabilidad)>("SELECT Etapa, Probabilidad FROM ECRMP_ForecastConfig");
        // Lookups ignore case. Two config rows whose stages differ only in case would make
        // ToDictionary throw.
        return rows.ToDictionary(r => r.Etapa, r => r.Probabilidad, StringComparer.OrdinalIgnoreCase);
    }

    public async Task GuardarProbabilidadAsync(string etapa, int probabilidad)
    {
        if (string.IsNullOrWhiteSpace(etapa)) return;
        // Out-of-range values are clamped rather than rejected: 150 is stored as 100 and -5 as 0.
        if (probabilidad < 0) probabilidad = 0;
        if (probabilidad > 100) probabilidad = 100;
        using var c = _db.OpenConnection();
        // MERGE makes this an upsert keyed on Etapa, so saving an existing stage overwrites its
        // probability.
        await c.ExecuteAsync(@"
                MERGE ECRMP_ForecastConfig AS tgt
                USING (SELECT @e AS Etapa, @p AS Probabilidad) AS src ON tgt.Etapa = src.Etapa
                WHEN MATCHED THEN UPDATE SET Probabilidad = src.Probabilidad
                WHEN NOT MATCHED THEN INSERT (Etapa, Probabilidad) VALUES (src.Etapa, src.Probabilidad);",
            new { e = etapa, p = probabilidad });
    }

    private static ForecastVendedorDto Agregar(IEnumerable<dynamic> rows, IDictionary<string, int> probs, string? usuario = null)
    {
        var d = new ForecastVendedorDto { Usuario = usuario };
        var buckets = new Dictionary<string, ForecastBucketDto>();
        foreach (var r in rows)
        {
            // ??= keeps a caller-supplied usuario; otherwise the first row's AsignadoA wins.
            d.Usuario ??= (string?)r.AsignadoA;
            var etapa = (string?)r.Etapa ?? "NUEVO";
            var monto = (decimal?)r.MontoEstimado ?? 0m;
            // A null stage counts as NUEVO, and a stage missing from the map is weighted at 10.
            // For example, amount 50000 at probability 25 gives 50000 × 0.25 = 12500.
            var prob = probs.TryGetValue(etapa, out var pe) ? pe : 10;
            var pond = monto * (prob / 100m);

            d.MontoBrutoAdd(monto);
            d.MontoPonderadoAdd(pond);
            d.Oportunidades++;

            DateTime? fecha = (DateTime?)r.FechaCierreEstimada;
            // "yyyy-MM" keys sort in chronological order, which the ordering of PorMes relies on.
            string mes = fecha.HasValue ? fecha.Value.ToString("yyyy-MM") : "Sin fecha";
            if (!buckets.TryGetValue(mes, out var b))
            {
                b = new ForecastBucketDto { Mes = mes };
                buckets[mes] = b;
            }
            b.MontoBruto += monto;
            b.MontoPonderado += pond;
            b.Oportunidades++;
        }
        d.PorMes = buckets.Values.OrderBy(b => b.Mes).ToList();
        return d;
    }
}

/// <summary>
/// Helpers that add to the DTO's running TotalBruto and TotalPonderado.
/// </summary>
internal static class ForecastDtoExt
{
    public static void MontoBrutoAdd(this ForecastVendedorDto d, decimal v) => d.TotalBruto += v;
    public static void MontoPonderadoAdd(this ForecastVendedorDto d, decimal v) => d.TotalPonderado += v;
}
