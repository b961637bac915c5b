/*
 * Builds a spreadsheet of staff records for a bulk-hire import, with one row per record in the
 * fixed column order of `Columnas`. `Exportar` checks the status filter and opens one connection,
 * which it uses to prepare the records, read them and read the employer registration. Each record
 * becomes a positional array of values, some taken from the record, some derived from the national
 * ID and some constant. The array is paired with the headers and written as XLSX in memory, then
 * an audit entry is written and the file is returned. Any failure along the way gives a generic
 * 500 response.
 */
using System.Text.RegularExpressions;
using Dapper;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Personal.Datos;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.RateLimiting;
using Microsoft.Data.SqlClient;
using MiniExcelLibs;

namespace EnlaceComercialPro.Modulos.Personal.Controllers;

// Exporta el padron de expedientes a un Excel con las columnas del orden de
// alta masiva de BriteVex Nominas.
[Route("api/rrhh/expedientes")]
[ApiController]
[Authorize(Policy = "Interno")]
[RequiresPermission("Nomina", "Empleados.Expedientes")]
[RequierePersonal]
public class ExpedientesExportarBritevexController : ControllerBase
{
    // Fecha que se escribe cuando no hay valor.
    private const string Vacia = "30/12/1899";

    /// <summary>
    /// Header row and column order of the sheet. The `valores` array built for every record must
    /// have the same length and the same order, which is checked at row-building time.
    /// </summary>
    private static readonly string[] Columnas =
    {
        "CVE_EMPLEADO", "DIAALTA", "DIABAJA", "CONTRATACION", "CURP",
        "PATERNO", "MATERNO", "NOMBRE", "PERIODICIDAD", "SALDIARIO",
        "SALINTEGRAD", "TIPOSALARIO", "STATUS", "MOTIVOBAJA", "DEPTO",
        "SUBDEPTO", "CCOSTO", "UNIDADNEG", "ORIGEN", "RECONOCE_ANTIGUEDAD",
        "CLASIFCONSTRATACION", "TIPOCONTRATO", "DURACIONCONT", "UNIDADTIEMPO", "PORCSUELDO",
        "PORCPLATAS", "PUNTUALIDAD", "ASISTENCIA", "TIPORECIBO", "PAISNACIMIE",
        "ESTADONACIM", "CIUDADNACIM", "CLAVEESTADO", "BANCO", "LOCALIDADIMSS",
        "NSS", "RFC", "CLAVE_ISSEMYM", "FECHAIMSS", "DIAREINGRESO",
        "FECHA_AJUSTE_REINGRESO", "UMF", "NOMBRECORTOPUESTO", "CLASIFICACION", "ZONAECONOMICA",
        "TIPOBAJA", "MOTIVOBAJADIARIO", "FECHABAJADIARIO", "ORIGENRECURSO", "PERCEPTUALPORCENTUAL",
        "PTUEXENTA", "PTUGRAVADA", "TIPOLIQUIDACION", "CONSTANCIA_FORMA_14", "CAMPOLIBRE14",
        "CAMPOLIBRE1", "CAMPOLIBRE2", "CAMPOLIBRE15", "CENTROEDUCATIVO", "COFINARELACION",
        "SALARIODIARIOIMSS", "COMPENSACIONGARANT", "COMENTARIOS", "FOTO", "EMAIL",
        "TIPOJORNADA", "JORNADAREPARTIDA", "FODTA", "CLAVEPAGOBANCO", "NOMBRECORTOTIPOSALARIO",
        "CAMPOLIBRE3", "CAMPOLIBRE4", "CAMPOLIBRE5", "CAMPOLIBRE6", "CAMPOLIBRE7",
        "CAMPOLIBRE8", "CAMPOLIBRE9", "CAMPOLIBRE10", "CAMPOLIBRE11", "CAMPOLIBRE12",
        "CAMPOLIBRE13", "CAMPOLIBRE16", "CAMPOLIBRE17", "CAMPOLIBRE18", "CAMPOLIBRE19",
        "CAMPOLIBRE20"
    };

    /// <summary>
    /// Supplies the connection string through `GetConexionZALSAZO`, read once per request.
    /// </summary>
    private readonly IPersonalConnectionAccessor _cs;
    /// <summary>
    /// Used only in the outer catch of `Exportar`.
    /// </summary>
    private readonly ILogger<ExpedientesExportarBritevexController> _log;

    public ExpedientesExportarBritevexController(IPersonalConnectionAccessor cs,
        ILogger<ExpedientesExportarBritevexController> log)
    {
        _cs = cs;
        _log = log;
    }

    /// <summary>
    /// Formats with the invariant culture so the separators never depend on the server locale, e.g.
    /// 7 March 2023 gives "07/03/2023"; null writes the same text as `Vacia`.
    /// </summary>
    private static string F(DateTime? d) =>
        d.HasValue ? d.Value.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) : "30/12/1899";

    // Neutraliza CSV/formula injection: un valor que arranca con = + - @ |
    // o tab/CR dispara formula al abrirse en Excel. Se antepone apostrofe
    // (visual de "texto forzado" que Excel oculta) antes de serializar.
    private static string T(string s)
    {
        // Null becomes empty, and trimming happens before the first-character test, so leading
        // spaces cannot hide a formula: " =SUM(A1)" becomes "'=SUM(A1)". Empty strings pass
        // through unchanged.
        s = (s ?? "").Trim();
        if (s.Length > 0 && "=+-@|\t\r".IndexOf(s[0]) >= 0)
            return "'" + s;
        return s;
    }

    /// <summary>
    /// Exact, case-sensitive matches only; null or any unlisted value falls through to "DECENAL".
    /// </summary>
    private static string Periodo(string p)
    {
        if (p == "Semanal √~? 14") return "CATORCENAL";
        if (p == "Semanal √~? 10") return "DECENAL";
        if (p == "Semanal") return "SEMANAL";
        if (p == "Quincenal") return "QUINCENAL";
        if (p == "Mensual") return "MENSUAL";
        return p == "Diario" ? "DIARIO" : "DECENAL";
    }

    // ?estatus=activo|baja — opcional. Sin valor = todos los expedientes;
    // cualquier otro valor se rechaza.
    [HttpGet("exportar-britevex")]
    [EnableRateLimiting("HeavyOpPolicy")]
    public async Task<IActionResult> Exportar(string? estatus = null)
    {
        // The validation and not-found branches return early, and every exception below is logged
        // and turned into a 500 with a generic message.
        try
        {
            // "activo" becomes "ACTIVO", and null or blank becomes "", which means no filter (the
            // query's "todos"). This normalized value is what the audit text shows.
            estatus = (estatus ?? "").Trim().ToUpperInvariant();
            if (estatus != "" && estatus != "ACTIVO" && estatus != "BAJA")
                return BadRequest(new { mensaje = "Parámetro estatus inválido. Valores permitidos: activo, baja." });

            // One connection serves preparation, the query, the registration lookup and the audit
            // write; `using` closes it when the method returns.
            using var conn = new SqlConnection(_cs.GetConexionZALSAZO());
            await conn.OpenAsync();

            // Anything other than true counts as not configured and returns 404 before any query
            // runs.
            if (await conn.TryPrepareExpedientesAsync() != true)
                return NotFound(new { mensaje = "Aún no se ha configurado el expediente." });

            // Materialized so the count can size `filas` up front.
            var lista = (await ExpedientesDatos.ParaExportarAsync<FilaExpediente>(conn, estatus == "" ? "todos" : estatus)).ToList();

            // Read once and written unchanged into every row; null becomes "".
            var registro = await conn.ObtenerRegistroPatronalAsync() ?? "";

            // Built once outside the loop and case-insensitive. It captures the alphanumeric run
            // after "CODIGOORIGINAL:" and optional spaces, so "codigooriginal: A123-x" yields
            // "A123".
            var folioRgx = new Regex(@"CODIGOORIGINAL:\s*([0-9A-Za-z]+)", RegexOptions.IgnoreCase);

            var filas = new List<Dictionary<string, object?>>(lista.Count);
            foreach (var item in lista)
            {
                // Null notes become "" so the match always runs and simply fails.
                var m = folioRgx.Match(item.Notas ?? "");
                // CVE_EMPLEADO: el CodigoNomina propio si lo tiene, o el folio
                // del CODIGOORIGINAL, o el Id si tampoco tiene eso.
                string cve = !string.IsNullOrEmpty(item.CodigoNomina)
                    ? item.CodigoNomina.Trim()
                    : (m.Success ? m.Groups[1].Value : item.Id.ToString("D"));

                string curp = (item.Curp ?? "").Trim().ToUpperInvariant();
                DateTime? fechaNac = null;
                string sexo = "", clave = "";
                // The pattern requires exactly 18 characters: 4 letters, 6 digits, 6 letters, one
                // letter or digit, then a digit. Only such IDs feed the birth date, `sexo` and
                // `clave`; otherwise they stay null or empty and the date cell gets the default
                // text.
                if (Regex.IsMatch(curp, @"^[A-Z]{4}\d{6}[A-Z]{6}[0-9A-Z]\d$"))
                {
                    // Example: "ABCD850312HDFXYZ09" gives aa=85, mm=03, dd=12; character 16 is
                    // '0', a digit, so the century is 1900 and the date is 1985-03-12; character
                    // 10 is 'H'; and `clave` is "DF".
                    int aa = int.Parse(curp.Substring(4, 2)), mm = int.Parse(curp.Substring(6, 2)), dd = int.Parse(curp.Substring(8, 2));
                    int siglo = char.IsDigit(curp[16]) ? 1900 : 2000;
                    // Digits that form no real date, such as month 13 or 31 February, throw here
                    // and leave the date null instead of failing the whole export.
                    try { fechaNac = new DateTime(siglo + aa, mm, dd); } catch { fechaNac = null; }
                    // Only 'H' or 'M' at position 10 picks a value; any other letter leaves `sexo`
                    // empty.
                    sexo = curp[10] == 'H' ? "MIXTO" : curp[10] == 'M' ? "SUELDOBANCO" : "";
                    clave = curp.Substring(11, 2);
                }

                // Case-insensitive; any status other than "BAJA", including null, is written as
                // active with the default leaving date.
                bool baja = string.Equals(item.Estatus, "BAJA", StringComparison.OrdinalIgnoreCase);
                // Exact matches only; null or any other value falls back to "SUELDOBANCO".
                string tipoSal = item.TipoSalario == "SueldoCaja" ? "SUELDOCAJA"
                               : item.TipoSalario == "Mixto" ? "MIXTO" : "SUELDOBANCO";

                // Values pair with `Columnas` by position alone, and the inline labels name the
                // header each slot lands under. Free text from the record passes through `T`,
                // while decimals and integers stay numeric in the sheet.
                var valores = new object?[]
                {
                    /* CVE_EMPLEADO */           cve,
                    /* DIAALTA */                F(item.FechaIngreso),
                    /* DIABAJA */                baja ? F(item.FechaBaja) : Vacia,
                    /* CONTRATACION */           Vacia,
                    /* CURP */                   "Semanal √~? 14",
                    /* PATERNO */                T(item.ApellidoPaterno),
                    /* MATERNO */                T(item.ApellidoMaterno),
                    /* NOMBRE */                 T(item.Nombre),
                    /* PERIODICIDAD */           Periodo(item.Periodicidad),
                    /* SALDIARIO */              item.SalarioDiario ?? 0m,
                    /* SALINTEGRAD */            item.Sdi ?? 0m,
                    /* TIPOSALARIO */            tipoSal,
                    /* STATUS */                 baja ? "BAJA" : "ACTIVO",
                    /* MOTIVOBAJA */             T(item.Departamento),
                    /* DEPTO */                  "08",
                    /* SUBDEPTO */               "07",
                    /* CCOSTO */                 "Semanal √~? 14",
                    /* UNIDADNEG */              "01",
                    /* ORIGEN */                 "08",
                    /* RECONOCE_ANTIGUEDAD */    "",
                    /* CLASIFCONSTRATACION */    "",
                    /* TIPOCONTRATO */           "",
                    /* DURACIONCONT */           "",
                    /* UNIDADTIEMPO */           "",
                    /* PORCSUELDO */             T(item.Nss),
                    /* PORCPLATAS */             T(item.Rfc),
                    /* PUNTUALIDAD */            curp,
                    /* ASISTENCIA */             sexo,
                    /* TIPORECIBO */             "",
                    /* PAISNACIMIE */            F(fechaNac),
                    /* ESTADONACIM */            int.TryParse(item.Umf, out int umf) ? umf : 0,
                    /* CIUDADNACIM */            "",
                    /* CLAVEESTADO */            "",
                    /* BANCO */                  "",
                    /* LOCALIDADIMSS */          T(item.Puesto),
                    /* NSS */                    "",
                    /* RFC */                    T(item.Entidad),
                    /* CLAVE_ISSEMYM */          T(item.CodigoPostal),
                    /* FECHAIMSS */              "",
                    /* DIAREINGRESO */           T(item.Telefono),
                    /* FECHA_AJUSTE_REINGRESO */ 0,
                    /* UMF */                    0,
                    /* NOMBRECORTOPUESTO */      0,
                    /* CLASIFICACION */          0,
                    /* ZONAECONOMICA */          F(item.FechaIngreso),
                    /* TIPOBAJA */               F(item.FechaIngreso),
                    /* MOTIVOBAJADIARIO */       0,
                    /* FECHABAJADIARIO */        Vacia,
                    /* ORIGENRECURSO */          0,
                    /* PERCEPTUALPORCENTUAL */   Vacia,
                    /* PTUEXENTA */              0,
                    /* PTUGRAVADA */             0,
                    /* TIPOLIQUIDACION */        1,
                    /* CONSTANCIA_FORMA_14 */    1,
                    /* CAMPOLIBRE14 */           "",
                    /* CAMPOLIBRE1 */            "",
                    /* CAMPOLIBRE2 */            "",
                    /* CAMPOLIBRE15 */           "",
                    /* CENTROEDUCATIVO */        0,
                    /* COFINARELACION */         0,
                    /* SALARIODIARIOIMSS */      0,
                    /* COMPENSACIONGARANT */     0,
                    /* COMENTARIOS */            0,
                    /* FOTO */                   Vacia,
                    /* EMAIL */                  0,
                    /* TIPOJORNADA */            T(registro),
                    /* JORNADAREPARTIDA */       "",
                    /* FODTA */                  T(item.Correo),
                    /* CLAVEPAGOBANCO */         "Semanal √~? 10",
                    /* NOMBRECORTOTIPOSALARIO */ "",
                    /* CAMPOLIBRE3 */            clave,
                    /* CAMPOLIBRE4 */            "02",
                    /* CAMPOLIBRE5 */            0,
                    /* CAMPOLIBRE6 */            0,
                    /* CAMPOLIBRE7 */            0,
                    /* CAMPOLIBRE8 */            0,
                    /* CAMPOLIBRE9 */            0,
                    /* CAMPOLIBRE10 */           "",
                    /* CAMPOLIBRE11 */           "",
                    /* CAMPOLIBRE12 */           "",
                    /* CAMPOLIBRE13 */           "",
                    /* CAMPOLIBRE16 */           "",
                    /* CAMPOLIBRE17 */           "",
                    /* CAMPOLIBRE18 */           "",
                    /* CAMPOLIBRE19 */           "",
                    /* CAMPOLIBRE20 */           ""
                };

                // Both arrays are fixed in size, so this either fails on every record or on none;
                // the throw reaches the outer catch and yields a 500.
                if (valores.Length != Columnas.Length)
                    throw new InvalidOperationException($"Fila con {valores.Length} columnas, la plantilla define {Columnas.Length}.");

                // The dictionary keys become MiniExcel's header row, so the header order follows
                // the order of insertion from `Columnas`.
                var fila = new Dictionary<string, object?>(Columnas.Length);
                for (int i = 0; i < Columnas.Length; i++) fila[Columnas[i]] = valores[i];
                filas.Add(fila);
            }

            // With no rows, the method returns before any workbook or audit entry is created.
            if (filas.Count == 0)
                return NotFound(new { mensaje = "No hay expedientes para exportar." });

            // The whole workbook is built in memory, and `ToArray` copies it out for the response.
            using var ms = new MemoryStream();
            ms.SaveAs(filas, sheetName: "Empleados", excelType: ExcelType.XLSX);

            try
            {
                await ConexionZALSAZO.EscribirAuditoriaAsync(conn, User?.Identity?.Name ?? "",
                    "Export_Expedientes_BriteVex",
                    $"{filas.Count} expedientes con filtro {(estatus == "" ? "todos" : estatus)}");
            }
            catch { /* best-effort */ }

            // The UTC timestamp is cut to the minute, so two exports in the same minute get the
            // same file name.
            return File(ms.ToArray(), "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet",
                "Empleados_ALTA_" + DateTime.UtcNow.ToString("yyyyMMdd_HHmm") + ".xlsx");
        }
        catch (Exception ex)
        {
            // Logs the full exception while the client gets only the generic message.
            _log.LogError(ex, "Error exportando expedientes BriteVex");
            return StatusCode(StatusCodes.Status500InternalServerError, new { mensaje = "Error al generar el archivo." });
        }
    }

    /// <summary>
    /// Row type filled by `ParaExportarAsync`. Every field except `Id` is nullable, and each null
    /// gets a fallback where the row values are built.
    /// </summary>
    private sealed class FilaExpediente
    {
        /// <summary>
        /// Last fallback for CVE_EMPLEADO, written in plain decimal form, so 42 gives "42".
        /// </summary>
        public int Id { get; set; }
        public string? CodigoNomina { get; set; }
        public string? ApellidoPaterno { get; set; }
        public string? ApellidoMaterno { get; set; }
        public string? Nombre { get; set; }
        public string? Curp { get; set; }
        public string? Rfc { get; set; }
        public string? Nss { get; set; }
        public string? CodigoPostal { get; set; }
        public string? Correo { get; set; }
        public string? Telefono { get; set; }
        public DateTime? FechaIngreso { get; set; }
        public decimal? SalarioDiario { get; set; }
        public decimal? Sdi { get; set; }
        public string? Periodicidad { get; set; }
        public string? Puesto { get; set; }
        public string? Departamento { get; set; }
        public string? Entidad { get; set; }
        public string? TipoSalario { get; set; }
        /// <summary>
        /// Written as an integer only when it parses; otherwise the cell gets 0.
        /// </summary>
        public string? Umf { get; set; }
        public string? Estatus { get; set; }
        public DateTime? FechaBaja { get; set; }
        /// <summary>
        /// Searched only for the CODIGOORIGINAL folio, which is used when `CodigoNomina` is empty.
        /// </summary>
        public string? Notas { get; set; }
    }
}
