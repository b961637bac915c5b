/*
 * Lists bank statement movements from ECP_EstadosCuenta within a date range, optionally narrowed
 * by a text search and by charge or credit type, and computes summary totals. Query-string values
 * bind to the properties on GET. OnGetAsync then fills in default dates, builds the SQL by
 * appending clauses, runs it through Dapper on the injected connection, and derives the opening
 * balance and totals from the loaded rows.
 */
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Mvc.RazorPages;
using Dapper;
using EnlaceComercialPro.Models;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using System;

namespace EnlaceComercialPro.Pages.Finanzas
{
    public class ConsultarEstadoModel : PageModel
    {
        private readonly IDbConnection _dbConnection;

        public ConsultarEstadoModel(IDbConnection dbConnection)
        {
            _dbConnection = dbConnection;
        }

        [BindProperty(SupportsGet = true)]
        public DateTime? FechaInicio { get; set; }

        [BindProperty(SupportsGet = true)]
        public DateTime? FechaFin { get; set; }

        [BindProperty(SupportsGet = true)]
        public string? Busqueda { get; set; }

        [BindProperty(SupportsGet = true)]
        public string? TipoFiltro { get; set; }

        public List<EstadoCuentaFila> Movimientos { get; set; } = new();

        /// <summary>
        /// A bound value of 0 is read as "not provided", so OnGetAsync then looks for an opening
        /// balance among the loaded rows; an explicit 0 is treated the same way.
        /// </summary>
        [BindProperty(SupportsGet = true)]
        public decimal SaldoInicial { get; set; }

        public decimal TotalCargos { get; set; }
        public decimal TotalAbonos { get; set; }
        public decimal TotalNeto { get; set; }

        public async Task OnGetAsync()
        {
            // Defaults if not set
            if (!FechaInicio.HasValue)
            {
                // AddMonths runs before the day is forced to 1, so a request on any day of a month
                // starts on the first day of the previous month.
                var defaultStart = DateTime.Now.Date.AddMonths(-1);
                FechaInicio = new DateTime(defaultStart.Year, defaultStart.Month, 1);
            }

            if (!FechaFin.HasValue)
            {
                FechaFin = DateTime.Now;
            }

            // Moves the end to 23:59:59 of the chosen day, so rows stamped later that day still
            // satisfy Fecha <= @Fin.
            var fin = FechaFin.Value.Date.AddDays(1).AddSeconds(-1);

            var sql = @"
                SELECT Id, Fecha, Referencia, RefExterna, ReferenciaLeyenda, RefNumerica, 
                       Concepto, Cargos, Abonos, Saldo, Ordenante, ClaveRastreo, FechaCarga, UsuarioCarga
                FROM ECP_EstadosCuenta
                WHERE Fecha >= @Inicio AND Fecha <= @Fin";

            // One @Query parameter is matched against four columns; with no search text the clause
            // is left out entirely.
            if (!string.IsNullOrEmpty(Busqueda))
            {
                sql += " AND (Referencia LIKE @Query OR Concepto LIKE @Query OR Ordenante LIKE @Query OR ClaveRastreo LIKE @Query)";
            }

            // The comparison is exact and case-sensitive, and any other value, including null,
            // adds no type filter.
            if (TipoFiltro == "Cargos")
            {
                sql += " AND (Cargos IS NOT NULL AND Cargos > 0)";
            }
            else if (TipoFiltro == "Abonos")
            {
                sql += " AND (Abonos IS NOT NULL AND Abonos > 0)";
            }

            sql += " ORDER BY Fecha ASC, Id ASC";

            // Dapper binds these properties to the @ names in the SQL; Query wraps the text in %
            // so LIKE matches it anywhere in the column.
            var parametros = new
            {
                Inicio = FechaInicio.Value.Date,
                Fin = fin,
                Query = "%" + Busqueda + "%"
            };

            var movimientos = await _dbConnection.QueryAsync<EstadoCuentaFila>(sql, parametros);
            Movimientos = movimientos.ToList();

            // Recuperar saldo inicial automático si no se ha capturado
            if (SaldoInicial == 0)
            {
                // The match ignores case because the concept is upper-cased before the comparison,
                // and only the first matching row in date order counts.
                var moviInicial = Movimientos.FirstOrDefault(m => (m.Concepto ?? "").ToUpper().Contains("SALDO INICIAL"));
                if (moviInicial != null && moviInicial.Saldo.HasValue)
                {
                    SaldoInicial = moviInicial.Saldo.Value;
                }
            }

            // Calculos para la tarjeta de resumen
            TotalCargos = Movimientos.Sum(m => m.Cargos ?? 0);
            TotalAbonos = Movimientos.Sum(m => m.Abonos ?? 0);
            // Null amounts were counted as 0; for example, opening 1000 plus credits 500 minus
            // charges 200 gives 1300.
            TotalNeto = (decimal)((SaldoInicial + TotalAbonos) - TotalCargos);
        }
    }
}
