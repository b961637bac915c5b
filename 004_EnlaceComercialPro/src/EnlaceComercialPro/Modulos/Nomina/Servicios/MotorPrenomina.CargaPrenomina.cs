/*
 * Loads everything the pre-payroll run needs for one period: tax and social-security calculators,
 * their period parameters, Sunday-premium and year-end-bonus factors per catalog entry, absence
 * concepts keyed by group and column, and the set of record ids that count as absence days. Each
 * optional block first writes its default and then runs inside a try with an empty catch, so a
 * failing query leaves that default in place. The characterization load and the final record scan
 * have no such guard, so their failures reach the caller.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Threading.Tasks;
using EnlaceComercialPro.Modulos.Nomina.Datos;
using QuareNo.Motor.Datos;
using QuareNo.Motor.Fiscal;

namespace EnlaceComercialPro.Modulos.Nomina.Servicios
{
    public sealed partial class MotorPrenomina
    {
        private sealed partial class Ejecucion
        {
            /// <summary>
            /// Carga los parametros fiscales del periodo, los factores de prima
            /// dominical y de aguinaldo y la configuracion de faltas.
            /// </summary>
            public async Task CargarDatosPrenominaAsync()
            {
                EcpFiscalLoader loader = new EcpFiscalLoader(Motor.Connection.ConnectionString);
                // Every dated parameter and the subsidy table are looked up as of the first day of
                // the run's Year and Mes.
                DateTime hecho = new DateTime(Year, Mes, 1);
                LocalIsrCalc = loader.CrearIsrCalculator(hecho);
                LocalZonaEco = loader.CargarParametro("20518", hecho, "1");
                decimal umas = loader.CargarParametro("22319", hecho, "1");
                LocalImss = new ImssCalculator();
                // The default UMA value is set before the alternate lookup, so it holds if that
                // lookup fails or returns zero.
                LocalImssUmas = umas;
                try
                {
                    decimal umasAlternas = loader.CargarParametro("22319", hecho, "25.07");
                    if (umasAlternas > 0m)
                    {
                        var conteo = await PrenominaDatos.CharAsync(Connection, umasAlternas);
                        // The alternate value is adopted only when N is positive and at least a
                        // tenth of U. For example, N=3 and U=30 gives 30>=30, so it is adopted;
                        // N=2 gives 20<30, so the default stays.
                        if (conteo.N > 0 && conteo.N * 10 >= conteo.U)
                        {
                            LocalImssUmas = umasAlternas;
                        }
                    }
                }
                catch
                {
                }
                // The map is created before the try, so after a failure callers get an empty map
                // rather than null.
                LocalPrimaDominical = new Dictionary<int, decimal>();
                try
                {
                    int? concepto = await PrenominaDatos.ConceptoAsync(Connection, TipoNomina, 0);
                    if (concepto.HasValue)
                    {
                        // If the query returns a Clave twice, this ToDictionary throws and the map
                        // stays empty. The bonus block below keeps the first factor instead.
                        var factores = (await PrenominaDatos.UmasAsync(Connection, concepto.Value, 0)).ToDictionary(x => x.Clave, x => x.Factor);
                        var catalogo = await PrenominaDatos.CatalogoAsync(Connection, 0);
                        foreach (var jornada in catalogo)
                        {
                            // The codes are compared case-insensitively, and any code other than
                            // the two named ones falls to type 3.
                            int tipo = string.Equals(jornada.Codigo, "JOR.DIURNA", StringComparison.OrdinalIgnoreCase) ? 1 : (string.Equals(jornada.Codigo, "JOR.NOCTURNA", StringComparison.OrdinalIgnoreCase) ? 2 : 3);
                            decimal factor;
                            // Entries whose type has no positive factor get no key, so callers
                            // must treat a missing key as no premium.
                            if (factores.TryGetValue(tipo, out factor) && factor > 0m)
                            {
                                LocalPrimaDominical[jornada.Clave] = factor;
                            }
                        }
                    }
                }
                catch
                {
                }
                LocalSubsidio = PrenominaDatos.CrearSubsidio(PrenominaDatos.TablaSubsidio(hecho), false);
                // A null result becomes 0. This value is replaced below when the bonus factors
                // contain key 1.
                LocalAguinaldoDias = (await PrenominaDatos.AguinaldoDiasAsync(Connection)).GetValueOrDefault();
                LocalAguinaldoPorConcepto = new Dictionary<int, decimal>();
                try
                {
                    int? concepto = await PrenominaDatos.ConceptoAsync(Connection, TipoNomina, 1);
                    if (concepto.HasValue)
                    {
                        var factores = (await PrenominaDatos.UmasAsync(Connection, concepto.Value, 1)).GroupBy(x => x.Clave).ToDictionary(g => g.Key, g => g.First().Factor);
                        var catalogo = await PrenominaDatos.CatalogoAsync(Connection, 1);
                        // Maps each catalog-1 code to its first Clave, ignoring case, so catalog-2
                        // entries can be linked by code.
                        var clavesPorCodigo = catalogo.GroupBy(x => x.Codigo, StringComparer.OrdinalIgnoreCase).ToDictionary(g => g.Key, g => g.First().Clave, StringComparer.OrdinalIgnoreCase);
                        if (factores.TryGetValue(1, out decimal dias))
                        {
                            LocalAguinaldoDias = dias;
                        }
                        // Each catalog-2 entry is linked through its code to a catalog-1 Clave,
                        // then to that Clave's factor. The result is keyed by the catalog-2 Clave,
                        // and entries without a match are left out.
                        foreach (var elemento in await PrenominaDatos.CatalogoAsync(Connection, 2))
                        {
                            if (elemento.Codigo != null && clavesPorCodigo.TryGetValue(elemento.Codigo, out int clave) && factores.TryGetValue(clave, out decimal factor))
                            {
                                LocalAguinaldoPorConcepto[elemento.Clave] = factor;
                            }
                        }
                    }
                }
                catch
                {
                }
                IComHelper = false;
                try
                {
                    string valor = await PrenominaDatos.PError(Connection, 7);
                    // Becomes true only for a positive number parsed with the invariant culture.
                    // Null, blank, "0" and non-numeric text all leave it false.
                    IComHelper = valor != null && decimal.TryParse(valor.Trim(), NumberStyles.Any, CultureInfo.InvariantCulture, out decimal numero) && numero > 0m;
                }
                catch
                {
                }
                // Only initialized here; this method adds nothing to it.
                FaltaConceptoPorDia = new HashSet<int>();
                FaltaDicPorGrupoColumna = new Dictionary<(string, int), int>();
                var caracterizacion = await PrenominaDatos.CaractAsync(Connection, 0);
                foreach (var fila in caracterizacion)
                {
                    // Group names are trimmed before they are used as keys. A later row with the
                    // same group and column overwrites an earlier one.
                    FaltaDicPorGrupoColumna[(fila.Valor.Trim(), fila.Columna)] = fila.IdConcepto;
                }
                // Defaults to column 3. Exactly one configured column wins; otherwise the BitB
                // flag set to 1 selects 270.
                FailaAusch = 3;
                try
                {
                    List<int> columnas = (await PrenominaDatos.CsCsV(Connection)).ToList();
                    if (columnas.Count == 1)
                    {
                        FailaAusch = columnas[0];
                    }
                    else if ((await PrenominaDatos.BitB(Connection, 1)).GetValueOrDefault() == 1)
                    {
                        FailaAusch = 270;
                    }
                }
                catch
                {
                }
                if (!FaltaDicPorGrupoColumna.ContainsKey(("AUSENTISMO", FailaAusch)))
                {
                    // If the chosen column has no AUSENTISMO concept, it switches to the other
                    // column when that one has a concept. A chosen value other than 270 is always
                    // tested against 270; for example, 5 with no entry becomes 270 if 270 has one.
                    if (FaltaDicPorGrupoColumna.ContainsKey(("AUSENTISMO", FailaAusch == 270 ? 3 : 270)))
                    {
                        FailaAusch = FailaAusch == 270 ? 3 : 270;
                    }
                }
                // A value of -1 means no AUSENTISMO concept is configured for this column.
                FailFullaAusch = FaltaDicPorGrupoColumna.TryGetValue(("AUSENTISMO", FailaAusch), out int conceptoAusentismo) ? conceptoAusentismo : -1;
                FaltaDiasAusencia = new HashSet<int>();
                foreach (dynamic fila in await PrenominaDatos.VigPerAsync(Connection, 46))
                {
                    // Null fields are read as empty strings, so the blank checks below accept
                    // them.
                    string cFormat = ((string)(fila.CFormat ?? "")).Trim();
                    string failaDis = ((string)(fila.FailaDis ?? "")).Trim();
                    string cInciInt = ((string)(fila.CInciInt ?? "")).Trim();
                    string cInci = ((string)(fila.CInci ?? "")).Trim();
                    // A record counts only when both incidence fields are blank or "S/S/V" and
                    // both format fields pass FaltaEsDelDia.
                    if ((string.Equals(failaDis, "S/S/V", StringComparison.OrdinalIgnoreCase) || string.Equals(failaDis, "", StringComparison.OrdinalIgnoreCase))
                        && (string.Equals(cInci, "S/S/V", StringComparison.OrdinalIgnoreCase) || string.Equals(cInci, "", StringComparison.OrdinalIgnoreCase))
                        && FaltaEsDelDia(cFormat) && FaltaEsDelDia(cInciInt))
                    {
                        // A set is used so that repeated ids collapse to one entry.
                        FaltaDiasAusencia.Add((int)fila.Vigencid);
                    }
                }
            }
        }
    }
}
