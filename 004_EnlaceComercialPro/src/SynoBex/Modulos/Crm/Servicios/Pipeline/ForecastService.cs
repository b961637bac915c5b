/*
 * Computes the weighted sales forecast for open prospects, both per salesperson and per month, and
 * reads and saves stage win probabilities. Both forecast methods run the same SQL, which resolves
 * each prospect's stage and probability and drops merged, won and lost prospects. MapearForecast
 * then folds those rows into totals and month buckets. TotalesAsync instead sums by status
 * straight from the prospect table. Saving a probability clamps it and then clears the cached
 * system section so that later readers reload it.
 */
using EnlaceComercialPro.Modulos.Crm.Modelos;
using EnlaceComercialPro.Modulos.Crm.Servicios.Pipeline;
using EnlaceComercialPro.Services.Crm;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Dapper;
using EnlaceComercialPro.Modulos.Crm.Modelos;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Pipeline
{
    public class ForecastService : IForecastService
    {
        private readonly ICrmDbContext _db;

        public ForecastService(ICrmDbContext db)
        {
            _db = db;
        }

        #region Forecast

        /// <summary>
        /// One open prospect as read by ForecastFromWhere. Probabilidad is a percentage from 0 to
        /// 100, and FechaCierreEstimada is null when no close date is set.
        /// </summary>
        public class ForecastFila
        {
            public string? AsignadoA { get; set; }
            public string Etapa { get; set; }
            public decimal MontoEstimado { get; set; }
            public int Probabilidad { get; set; }
            public DateTime? FechaCierreEstimada { get; set; }
        }

        private const string ForecastFromWhere = @"
                SELECT p.AsignadoA,
                       ISNULL(NULLIF(p.Estatus,''),'NUEVO') AS Etapa,
                       CAST(ISNULL(p.ValorEstimado, 0) AS DECIMAL(19,4)) AS MontoEstimado,
                       (CASE WHEN et.Activo = 1 THEN ISNULL(et.Probabilidad,10) ELSE 10 END) AS Probabilidad,
                       p.FechaCierreEstimada
                FROM ECRMP_Prospectos p
                OUTER APPLY (SELECT TOP 1 e.EsGanada, e.EsPerdida, e.Probabilidad, e.Nombre, e.Orden,
                                    CAST(ISNULL(e.Activo,1) AS INT) AS Activo
                             FROM ECRMP_Etapas e
                             WHERE e.Estatus = ISNULL(NULLIF(p.Estatus,''),'NUEVO')
                             ORDER BY ISNULL(e.Activo,1) DESC, e.Orden) et
                WHERE ((ISNULL(p.Estatus,'') <> 'FUSIONADO') AND NOT (ISNULL(CAST(et.EsGanada AS INT), CASE WHEN ISNULL(NULLIF(p.Estatus,''),'NUEVO') = 'GANADO' THEN 1 ELSE 0 END) = 1) AND NOT (ISNULL(CAST(et.EsPerdida AS INT), CASE WHEN ISNULL(NULLIF(p.Estatus,''),'NUEVO') = 'PERDIDO' THEN 1 ELSE 0 END) = 1))
                  AND (p.FechaCierreEstimada IS NULL OR p.FechaCierreEstimada <= @hasta)";

        /// <summary>
        /// Bucket keys for overdue and undated prospects. Every other bucket key is a "yyyy-MM"
        /// month.
        /// </summary>
        internal const string ClaveVencidos = "Vencidos";
        internal const string ClaveSinFecha = "Sin fecha";

        /// <summary>
        /// Sums raw and weighted amounts over the rows and files each row into one bucket per key.
        /// When usuario is null, the name is taken from the first row. With no rows, it returns
        /// zero totals and an empty PorMes.
        /// </summary>
        private static ForecastVendedorDto MapearForecast(IEnumerable<ForecastFila> rows, DateTime desde,
            string? usuario = null)
        {
            var dest = new ForecastVendedorDto { Usuario = usuario };
            var buckets = new Dictionary<string, ForecastBucketDto>();
            foreach (var r in rows)
            {
                dest.Usuario ??= r.AsignadoA;

                var bruto = r.MontoEstimado;
                // For example, an amount of 1000 at 25 gives 1000 × 0.25 = 250 weighted.
                var ponderado = bruto * (r.Probabilidad / 100m);

                dest.TotalBruto += bruto;
                dest.TotalPonderado += ponderado;
                dest.Oportunidades++;

                // Only the date part is compared with desde. A close date before that day becomes
                // Vencidos, even if it falls within desde's own month.
                var clave = r.FechaCierreEstimada is null ? ClaveSinFecha
                    : r.FechaCierreEstimada.Value.Date < desde.Date ? ClaveVencidos
                    : r.FechaCierreEstimada.Value.ToString("yyyy-MM");
                if (!buckets.TryGetValue(clave, out var b))
                {
                    b = new ForecastBucketDto { Mes = clave };
                    buckets[clave] = b;
                }
                b.MontoBruto += bruto;
                b.MontoPonderado += ponderado;
                b.Oportunidades++;
            }
            // Orders Vencidos first, then months, then Sin fecha. The "yyyy-MM" keys sort
            // chronologically under ordinal comparison.
            dest.PorMes = buckets.Values
                .OrderBy(b => b.Mes == ClaveVencidos ? 0 : (b.Mes == ClaveSinFecha ? 2 : 1))
                .ThenBy(b => b.Mes, StringComparer.Ordinal)
                .ToList();
            return dest;
        }

        #endregion

        /// <summary>
        /// desde only decides which rows count as overdue. A null AsignadoA is grouped under the
        /// empty string. Salespeople are returned with the largest weighted total first.
        /// </summary>
        public async Task<IEnumerable<ForecastVendedorDto>> ForecastPorVendedorAsync(
            DateTime desde, DateTime hasta)
        {
            using var conn = _db.OpenConnection();
            var rows = await conn.QueryAsync<ForecastFila>(ForecastFromWhere, new { hasta });
            return rows.ToList()
                .GroupBy(r => r.AsignadoA ?? string.Empty)
                .Select(g => MapearForecast(g, desde))
                .OrderByDescending(d => d.TotalPonderado)
                .ToList();
        }

        public async Task<ForecastVendedorDto> ForecastUsuarioAsync(
            string usuario, DateTime desde, DateTime hasta)
        {
            using var conn = _db.OpenConnection();
            // The condition is appended as one more AND onto the shared WHERE. Usuario is passed
            // in, so a user with no open prospects still gets a named result with zero totals.
            var rows = await conn.QueryAsync<ForecastFila>(
                ForecastFromWhere + " AND p.AsignadoA = @u", new { u = usuario, hasta });
            return MapearForecast(rows, desde, usuario);
        }

        #region Totales

        /// <summary>
        /// Groups by normalized status using columns of the prospect table only. Weighting uses
        /// EtapaProb when present, otherwise Probabilidad / 100 with 10 as the default. The overall
        /// figures are the sums of the per-stage rows.
        /// </summary>
        public async Task<ForecastTotales> TotalesAsync(string? soloDe)
        {
            using var conn = _db.OpenConnection();
            var q = await conn.QueryAsync<ForecastEtapaTotal>(
                @"SELECT ISNULL(NULLIF(Estatus,''),'NUEVO') AS Etapa,
                         COUNT(*) AS Cantidad,
                         CAST(SUM(ISNULL(ValorEstimado,0)) AS DECIMAL(19,4)) AS Monto,
                         CAST(SUM(ISNULL(ValorEstimado,0) * ISNULL(EtapaProb,(ISNULL(Probabilidad,10) / 100.0))) AS DECIMAL(19,4)) AS Ponderado
                  FROM ECRMP_Prospectos
                  WHERE ((ISNULL(Estatus,'') <> 'FUSIONADO') AND NOT (ISNULL(EtapaGanada,CASE WHEN ISNULL(NULLIF(Estatus,''),'NUEVO') = 'GANADO' THEN 1 ELSE 0 END) = 1) AND NOT (ISNULL(EtapaPerdida,CASE WHEN ISNULL(NULLIF(Estatus,''),'NUEVO') = 'PERDIDO' THEN 1 ELSE 0 END) = 1))
                    AND (@soloDe IS NULL OR AsignadoA = @soloDe)
                  GROUP BY ISNULL(NULLIF(Estatus,''),'NUEVO')",
                new { soloDe });
            var l = q.ToList();
            return new ForecastTotales
            {
                PorEtapa = l,
                Abiertos = l.Sum(e => e.Cantidad),
                MontoAbierto = l.Sum(e => e.Monto),
                Ponderado = l.Sum(e => e.Ponderado),
            };
        }

        #endregion

        #region Parámetros del sistema

        public async Task<IDictionary<string, int>> GetProbabilidadesAsync()
        {
            using var conn = _db.OpenConnection();
            var filas = await conn.QueryAsync<(string Etapa, int Probabilidad)>(
                "SELECT Etapa, Probabilidad FROM ECRM_ProbabilidadEtapa");
            // Keys are compared without regard to case. If a stage appears more than once, the
            // first row read wins.
            var dict = new Dictionary<string, int>(StringComparer.OrdinalIgnoreCase);
            foreach (var f in filas)
                if (!dict.ContainsKey(f.Etapa)) dict[f.Etapa] = f.Probabilidad;
            return dict;
        }

        public async Task GuardarProbabilidadAsync(string etapa, int probabilidad)
        {
            if (string.IsNullOrWhiteSpace(etapa)) return;
            // Clamps the value to 0–100, so 150 is stored as 100 and −5 as 0.
            if (probabilidad < 0) probabilidad = 0;
            if (probabilidad > 100) probabilidad = 100;
            using var conn = _db.OpenConnection();
            await conn.ExecuteAsync(
                "UPDATE ECRM_ProbabilidadEtapa SET Probabilidad = @p WHERE Etapa = @e; " +
                "IF @@ROWCOUNT = 0 INSERT INTO ECRM_ProbabilidadEtapa (Etapa, Probabilidad) VALUES (@e, @p)",
                new { e = etapa, p = probabilidad });
            // Runs after the save so the cached system settings for this database are rebuilt
            // with the new value.
            CrmCache.InvalidarBaseDatos(_db.DatabaseName);
        }

        #endregion
    }
}
