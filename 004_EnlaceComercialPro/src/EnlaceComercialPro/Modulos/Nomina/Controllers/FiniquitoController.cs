/*
 * Serves HTTP endpoints that compute a departure settlement for one employee of the currently
 * selected payroll company, list employees, and save, list and delete past results in
 * dbo.NomFiniquito. Calcular and Guardar both run ComputeAsync. It reads the employee record, tax
 * tables, minimum wages, pay receipts, vacation, loan and exemption history from the tenant
 * database, fills in every input the user left empty, and passes the result to
 * FiniquitoCalculator. Guardar stores the totals from that same server-side run rather than values
 * sent by the client. Every endpoint first checks that the tenant is resolved and opens its own
 * connection from Cpq, and every call that touches the history table runs EnsureTableAsync first.
 */
using System.Data.Common;
using System.Text.Json;
using Dapper;
using EnlaceComercialPro.Filters;
using QuareNo.Motor.Datos;
using QuareNo.Motor.Fiscal;
using EnlaceSuite.Shared;
using EnlaceComercialPro.Modulos.Plataforma.Datos;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Nomina.Controllers;

/// <summary>Cálculo y registro del finiquito / liquidación por baja. El cálculo lo hace el MOTOR.</summary>
[Authorize(Policy = "Interno")]
[Route("nomina/finiquito")]
[RequiresModule("MOD_NOMINA", new[] { "MOD_FACTURAS_SDK", "MOD_COMERCIAL", "MOD_PEDIDOS" })]
[RequiresPermission("Nomina.Finiquito")]
public class FiniquitoController : Controller
{
    // Error text returned as a 400 by every endpoint when _tenant.Resolved is false.
    private const string ERR_NO_SELECCION = "no hay empresa de nómina seleccionada";
    // Supplies the connection string of the selected company; it is read per request, so each call
    // works against whichever company is resolved at that moment.
    private readonly INominaCompanyContext _tenant;
    // Used in ComputeAsync to make sure the employee schema exists before the employee table is
    // queried.
    private readonly NominaSchemaProvisioner _prov;
    public FiniquitoController(INominaCompanyContext tenant, NominaSchemaProvisioner prov) { _tenant = tenant; _prov = prov; }
    // Builds a new, unopened connection on every call; callers open it and dispose it with a using
    // declaration.
    private SqlConnection Cpq() => new(_tenant.ConnectionString);

    /// <summary>UI del cálculo de finiquito.</summary>
    [HttpGet("")]
    public IActionResult Index()
    {
        // The view is given by full path, so it does not depend on the default controller-name
        // view lookup.
        ViewData["Title"] = "Finiquito / Liquidación";
        return View("~/Modulos/Nomina/Views/Finiquito/Index.cshtml");
    }

    /// <summary>Empleados que pueden dar de baja (con opción de incluir los ya dados de baja).</summary>
    [HttpGet("empleados")]
    public async Task<IActionResult> Empleados(bool bajas = false)
    {
        // Checked before any connection is built, because Cpq would have no connection string to
        // use otherwise.
        if (!_tenant.Resolved) return BadRequest(new { error = ERR_NO_SELECCION });
        using var db = Cpq(); await db.OpenAsync();
        // With bajas true the filter becomes 1=1 and returns every employee; otherwise rows whose
        // Activo is null count as active. Salario is renamed to Sueldo for the client.
        return Json(await db.QueryAsync($"SELECT Codigo, Nombre, Paterno, RFC, NSS, Salario AS Sueldo FROM {NominaSchemaProvisioner.Emp} WHERE {(bajas ? "1=1" : "ISNULL(Activo,1)=1")} ORDER BY Paterno, Nombre", new { }, commandTimeout: 30));
    }

    /// <summary>Calcula el finiquito (sin guardar): percepciones, deducciones, ISR y neto.</summary>
    [HttpGet("calcular")]
    public async Task<IActionResult> Calcular(string cod, string fecha, string tipo, decimal? diasAguinaldo = null, decimal? diasVacaciones = null, decimal? diasSalario = null, string? baseIndem = null, decimal? diasAguiPagados = null,
        decimal? infonavit = null, decimal? fonacot = null, decimal? pension = null, decimal? otros = null, decimal? diasSeptimo = null, decimal? diasVacReportadas = null,
        decimal? despensa = null, decimal? otrasPercep = null, decimal? diasCotizadosImss = null, bool? primaLegal = null, decimal? separacionUnica = null,
        string? zona = null)
    {
        if (!_tenant.Resolved) return BadRequest(new { error = ERR_NO_SELECCION });
        // ComputeAsync returns either an error text or a result object, never both, so a single
        // null check picks the response.
        var (err, datos) = await ComputeAsync(cod, fecha, tipo, diasAguinaldo, diasVacaciones, diasSalario, baseIndem, diasAguiPagados, infonavit, fonacot, pension, otros, diasSeptimo, diasVacReportadas, despensa, otrasPercep, diasCotizadosImss, primaLegal, separacionUnica, zona);
        return err != null ? BadRequest(new { error = err }) : Json(datos);
    }

    /// <summary>Guarda el finiquito calculado en el historial (tabla NomFiniquito, DDL on-demand).</summary>
    [HttpPost("guardar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> Guardar([FromBody] SimRequest req)
    {
        if (!_tenant.Resolved) return BadRequest(new { error = ERR_NO_SELECCION });
        // A missing or unparsable JSON body binds req as null.
        if (req is null) return BadRequest(new { error = "datos requeridos" });
        // The settlement is computed again from the request fields, so the stored totals always
        // match what ComputeAsync produces from current database data.
        var (err, datos) = await ComputeAsync(req.cod, req.fecha, req.tipo, req.diasAguinaldo, req.diasVacaciones, req.diasSalario, req.baseIndem, req.diasAguiPagados, req.infonavit, req.fonacot, req.pension, req.otros, req.diasSeptimo, req.diasVacReportadas, req.despensa, req.otrasPercep, req.diasCotizadosImss, req.primaLegal, req.separacionUnica, req.zona);
        if (err != null) return BadRequest(new { error = err });

        // EnsureTableAsync runs before the INSERT so the first save on a new company database
        // creates the table.
        using var db = Cpq(); await db.OpenAsync(); await EnsureTableAsync(db);
        // The result is an anonymous object, so it is read through dynamic. The property names
        // used here must match those built at the end of ComputeAsync, or this fails at run time
        // rather than at build time.
        dynamic d = datos!;
        // Only the concept and deduction lists go into Detalle as JSON; the totals go into their
        // own columns.
        string det = JsonSerializer.Serialize(new { conceptos = (object)d.conceptos, deducciones = (object)d.deducciones });
        // OUTPUT INSERTED.Id returns the new identity value in the same statement, so
        // ExecuteScalar gives the new row's Id.
        int id = await db.ExecuteScalarAsync<int>(@"INSERT INTO dbo.NomFiniquito (EmpleadoCodigo,EmpleadoNombre,Departamento,Puesto,FechaIngreso,FechaFiniquito,TipoBaja,Antiguedad,SueldoDiario,TotalPercepciones,TotalExento,TotalGravable,Isr,TotalDeducciones,Neto,Detalle,Notas,CreadoPor)
OUTPUT INSERTED.Id VALUES(@cod,@nom,@dep,@pue,@ing,@fin,@tipo,@ant,@sd,@tp,@tex,@tgr,@isr,@td,@neto,@det,@notas,@by)", new {
            cod = (object)d.codigo, nom = (object)d.nombre, dep = (object)d.departamento, pue = (object)d.puesto, ing = (object)d.fechaIngreso, fin = (object)d.fechaFiniquito, tipo = (object)d.tipo,
            ant = (object)d.antiguedadAnios, sd = (object)d.sueldoDiario,
            tp = (object)d.totalPercepciones, tex = (object)d.totalExento, tgr = (object)d.totalGravable, isr = (object)d.isr, td = (object)d.totalDeducciones, neto = (object)d.neto,
            det,
            notas = req.notas != null && req.notas.Length > 1000 ? req.notas.Substring(0, 1000) : req.notas,
            by = User?.Identity?.Name ?? ""
        });
        // The new Id is returned so the client can refer to the saved row.
        return Json(new { ok = true, id });
    }

    /// <summary>Historial de finiquitos calculados (las 50 más recientes).</summary>
    [HttpGet("historial")]
    public async Task<IActionResult> Historial()
    {
        // The same tenant guard as the other endpoints.
        if (!_tenant.Resolved) return BadRequest(new { error = ERR_NO_SELECCION });
        using var db = Cpq(); await db.OpenAsync(); await EnsureTableAsync(db);
        // Only the 50 newest rows by Creado are returned. Style 23 renders the date as yyyy-mm-dd
        // and style 120 renders the timestamp as yyyy-mm-dd hh:mi:ss, so the client receives plain
        // strings.
        return Json(await db.QueryAsync(@"SELECT TOP 50 Id, EmpleadoCodigo AS Cod, EmpleadoNombre AS Nombre, CONVERT(varchar(10), FechaFiniquito,23) AS FechaFiniquito, TipoBaja, Antiguedad, SueldoDiario,
        TotalPercepciones AS Percepciones, TotalDeducciones AS Deducciones, Neto, CreadoPor, CONVERT(varchar(19), Creado,120) AS Creado
FROM dbo.NomFiniquito ORDER BY Creado DESC"));
    }

    /// <summary>Elimina un finiquito de la lista de historial.</summary>
    [HttpPost("eliminar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> Eliminar(int id)
    {
        if (!_tenant.Resolved) return BadRequest(new { error = ERR_NO_SELECCION });
        // The table is ensured first so a DELETE on a company that never saved a settlement does
        // not fail.
        using var db = Cpq(); await db.OpenAsync(); await EnsureTableAsync(db);
        // An unknown id deletes nothing and still answers ok, with eliminados set to 0.
        int r = await db.ExecuteAsync("DELETE FROM dbo.NomFiniquito WHERE Id=@id", new { id }, commandTimeout: 30);
        return Json(new { ok = true, eliminados = r });
    }

    // Runs the whole settlement for one employee: it checks the inputs, loads data, uses each
    // caller value that was given and derives each one that was not, then calls the calculator. It
    // returns (error, null) on bad input or (null, result) on success.
    private async Task<(string? err, object? data)> ComputeAsync(string cod, string fecha, string tipo, decimal? diasAguinaldo, decimal? diasVacaciones, decimal? diasSalario, string? baseIndem, decimal? diasAguiPagados = null,
        decimal? infonavit = null, decimal? fonacot = null, decimal? pension = null, decimal? otros = null, decimal? diasSeptimo = null, decimal? diasVacReportadas = null,
        decimal? despensa = null, decimal? otrasPercep = null, decimal? diasCotizadosImss = null, bool? primaLegal = null, decimal? separacionUnica = null,
        string? zona = null)
    {
        // Checked before any database work.
        if (string.IsNullOrWhiteSpace(cod)) return ("el expediente del trabajador es requerido", null);
        // The date is parsed with the current culture's rules. Any time part it carries stays in
        // fechaFin.
        if (!DateTime.TryParse(fecha, out var fechaFin)) return ("la fecha de cálculo no es válida", null);
        // The schema is ensured before the SELECT so the employee table exists.
        using var db = Cpq(); await db.OpenAsync(); await _prov.EnsureAsync(db);
        var emp = await db.QuerySingleOrDefaultAsync($"SELECT * FROM {NominaSchemaProvisioner.Emp} WHERE Codigo=@cod", new { cod });
        // An unknown code ends the calculation with an error instead of an exception.
        if (emp == null) return ("el trabajador no existe", null);

        // Antigüedad: si hubo reingreso posterior al alta original, cuenta desde el reingreso.
        DateTime? fechaAltaOriginal = emp.FechaAlta == null ? null : (DateTime)emp.FechaAlta;
        // Null database values become null here. A cast on a null dynamic value would throw.
        DateTime? fechaReingreso = emp.FechaReingreso == null ? null : (DateTime)emp.FechaReingreso;
        // A re-entry date counts only if it is after 1900 and later than the original hire date,
        // or if there is no hire date at all. Dates in 1900 or earlier are treated as absent.
        bool huboReingreso = fechaReingreso.HasValue && fechaReingreso.Value.Year > 1900
            && (!fechaAltaOriginal.HasValue || fechaReingreso.Value.Date > fechaAltaOriginal.Value.Date);
        // With neither date present, fechaIngreso falls back to fechaFin, which the next check
        // then rejects.
        DateTime fechaIngreso = huboReingreso ? fechaReingreso!.Value : fechaAltaOriginal.GetValueOrDefault(fechaFin);
        // A departure on or before the hire date is rejected. This also keeps the year and day
        // counts used later from being zero-length or negative.
        if (fechaFin <= fechaIngreso) return ("la fecha de baja debe ser posterior a la fecha de ingreso", null);

        // The loader gets the same connection string as Cpq. Its tables and parameters are looked
        // up as of the departure date.
        var loader = new EcpFiscalLoader(_tenant.ConnectionString);
        TablaIsr tablaIsr = loader.CargarIsrMensual(fechaFin);
        decimal uma = loader.CargarParametro("UMA", fechaFin, "GENERAL");
        decimal smGeneral = loader.CargarParametro("SALARIO_MINIMO", fechaFin, "GENERAL");
        decimal smFrontera = 0m;
        // If the frontier minimum wage cannot be loaded, smFrontera stays 0, which forces the
        // GENERAL zone below.
        try { smFrontera = loader.CargarParametro("SALARIO_MINIMO", fechaFin, "FRONTERA"); } catch { }

        // Zona del salario mínimo: la indicada por el usuario o, si no, la que sugiere la plantilla activa.
        string zonaSm;
        // "norte" chooses the frontier zone only when a frontier wage was loaded. An explicit
        // "general", or a missing frontier wage, chooses the general zone.
        if (string.Equals(zona, "norte", StringComparison.OrdinalIgnoreCase) && smFrontera > 0) zonaSm = "FRONTERA";
        else if (string.Equals(zona, "general", StringComparison.OrdinalIgnoreCase) || smFrontera <= 0) zonaSm = "GENERAL";
        else
        {
            // Counts active employees and how many of them earn at least the frontier minimum. The
            // two columns map in order onto the tuple.
            var (total, frontera) = await db.QuerySingleAsync<(int, int)>($"SELECT COUNT(*), ISNULL(SUM(CASE WHEN SueldoDiario >= @sm THEN 1 ELSE 0 END),0) FROM {NominaSchemaProvisioner.Emp} WHERE ISNULL(Activo,1)=1", new { sm = smFrontera });
            // The frontier zone wins when at least half of the active staff earn the frontier
            // minimum. Example: 5 of 10 gives 5*2>=10, so FRONTERA; 4 of 10 gives GENERAL.
            zonaSm = frontera > 0 && frontera * 2 >= total ? "FRONTERA" : "GENERAL";
        }
        decimal salarioMinimo = zonaSm == "FRONTERA" ? smFrontera : smGeneral;
        // The calculator is built from the ISR table, the UMA and the minimum wage of the chosen
        // zone.
        var motor = new FiniquitoCalculator(tablaIsr, uma, salarioMinimo);

        // A null cause becomes an empty string, which CausaEsDespido treats as not a dismissal.
        string causaBaja = (string)(emp.CausaBaja ?? "");
        bool causaEsDespido = CausaEsDespido(causaBaja);
        string tipoSugerido = causaEsDespido ? "despido" : "renuncia";
        // An empty tipo or "auto" follows the recorded cause. Any other value counts as a
        // dismissal only if it equals "despido"; everything else is treated as a resignation.
        bool esDespido = string.IsNullOrWhiteSpace(tipo) || string.Equals(tipo, "auto", StringComparison.OrdinalIgnoreCase)
            ? causaEsDespido
            : string.Equals(tipo, "despido", StringComparison.OrdinalIgnoreCase);

        decimal agDias = diasAguinaldo ?? 15m;   // Art. 87: 15 días salvo pacto mayor; el usuario puede ajustar
        // A null period length becomes 0, which later falls back to defaults in DiasUltimoPeriodo
        // and diasPeriodoIsr.
        int diasPeriodo = (int)(emp.DiasPeriodo ?? 0);

        // Sueldo y séptimo pendientes: desde el último periodo pagado o, sin nóminas, el último periodo completo.
        var (diasSueldo, diasSeptimoCalc) = DiasUltimoPeriodo(fechaFin, diasPeriodo);
        string? notaSueldo = null;
        DateTime? ultimoPagado = null;
        try
        {
            // Takes the latest pay-period end on or before the departure date. Receipts for later
            // periods are ignored.
            ultimoPagado = await db.ExecuteScalarAsync<DateTime?>("SELECT MAX(FechaFinPeriodo) FROM dbo.NomRecibo WHERE EmpleadoId=@id AND FechaFinPeriodo <= @fecha", new { id = (int)emp.Id, fecha = fechaFin.Date });
        }
        catch { }
        // Dates in 1900 or earlier count as no payroll. When a date is valid, pending days are
        // recounted from the day after it, replacing the last-period estimate.
        if (ultimoPagado.HasValue && ultimoPagado.Value.Year > 1900)
        {
            (diasSueldo, diasSeptimoCalc) = DiasPendientesDesde(ultimoPagado.Value, fechaFin);
            // Notes are produced only when the user supplied neither the wage days nor the rest
            // days, because they describe the auto-filled values.
            if (!diasSalario.HasValue && !diasSeptimo.HasValue)
                notaSueldo = diasSueldo + diasSeptimoCalc > 0
                    ? $"Sueldo pendiente del {ultimoPagado.Value.AddDays(1):dd/MM/yyyy} al {fechaFin:dd/MM/yyyy} (último periodo pagado hasta el {ultimoPagado.Value:dd/MM/yyyy})."
                    : $"Sin sueldo pendiente: el último periodo pagado llega al {ultimoPagado.Value:dd/MM/yyyy}.";
        }
        else if (!diasSalario.HasValue && !diasSeptimo.HasValue)
        {
            // No receipt was found, so the values from DiasUltimoPeriodo are kept.
            notaSueldo = "No hay nóminas registradas: sueldo y séptimo se estiman con el último periodo.";
        }

        // Vacaciones: devengadas (año anterior + proporcional del actual) menos las gozadas registradas.
        int aniosCompletos = AniosCompletos(fechaIngreso, fechaFin);
        // Covers the last completed service year plus the share of the current one; see
        // VacacionesDevengadas.
        decimal vacDevengado = VacacionesDevengadas(fechaIngreso, fechaFin);
        // Taken days are counted from the anniversary that starts the last completed year, which
        // is the same span as the earned days. With 0 or 1 completed years this is the hire date.
        DateTime desdeVac = fechaIngreso.AddYears(Math.Max(0, aniosCompletos - 1));
        var vacRow = await db.QueryFirstOrDefaultAsync("SELECT ISNULL(SUM(Dias),0) AS Dias, COUNT(*) AS Registros FROM dbo.NomVacacion WHERE EmpleadoId=@id AND FechaInicio >= @desde", new { id = (int)emp.Id, desde = desdeVac });
        // The SUM never returns NULL because of ISNULL, so the cast to decimal holds when a row is
        // returned.
        decimal vacGozado = vacRow == null ? 0m : Math.Round((decimal)vacRow.Dias, 2, MidpointRounding.AwayFromZero);
        // Tells "no taken days on record" apart from "records that add up to zero", so the note
        // can say which case applies.
        bool vacGozadoLeido = vacRow != null && (int)vacRow.Registros > 0;
        // Taken days beyond earned days are floored at 0, never negative.
        decimal vacPendientes = Math.Max(0m, Math.Round(vacDevengado - vacGozado, 2, MidpointRounding.AwayFromZero));
        decimal vacDias = diasVacaciones ?? vacPendientes;
        decimal diasSal = diasSalario ?? diasSueldo;
        // A negative count of bonus days already paid is treated as 0.
        decimal aguiPagados = Math.Max(0m, diasAguiPagados ?? 0m);

        // Aguinaldo proporcional del año en curso (desde el 1 de enero o desde el ingreso).
        var inicioAnio = new DateTime(fechaFin.Year, 1, 1);
        // The year-end bonus accrues from January 1, or from the hire date if the employee joined
        // during the current year.
        var desdeAgui = fechaIngreso > inicioAnio ? fechaIngreso : inicioAnio;
        // Both ends count. Example: January 1 to June 30 in a non-leap year gives 180 + 1 = 181
        // days, and 15 * 181 / 365 = 7.44 bonus days. The value is clamped to 0 through 365.
        decimal diasAnio = Math.Clamp((decimal)(fechaFin - desdeAgui).TotalDays + 1m, 0m, 365m);
        decimal aguiProporcional = Math.Round(agDias * diasAnio / 365m, 2, MidpointRounding.AwayFromZero);
        // This is only a warning; the calculation still goes ahead with the days already paid.
        string? avisoAguinaldo = aguiPagados > aguiProporcional
            ? $"Los días de aguinaldo ya pagados ({aguiPagados:0.##}) superan el proporcional del año ({aguiProporcional:0.##} días)."
            : null;
        // No note is made when the user gave the vacation days, since nothing was derived.
        string? notaVacaciones = diasVacaciones.HasValue ? null
            : !vacGozadoLeido
                ? $"Vacaciones devengadas: {vacDevengado:0.##} días (no hay registro de días gozados)."
                : $"Vacaciones devengadas: {vacDevengado:0.##} días, gozadas {vacGozado:0.##}, pendientes {vacPendientes:0.##}.";

        // SDI: el capturado en la ficha o, si no hay, el sueldo diario por el factor de integración.
        decimal sdi = (decimal)emp.Sdi;
        // When SDI is 0 or less, daily wage times (1 + (bonus days + a quarter of the current service
        // year's vacation entitlement) / 365). Example: 300 with 15 and 12 days gives 300 * (1 + 18/365) = 314.79.
        if (sdi <= 0) sdi = (decimal)emp.SueldoDiario * (1m + (agDias + DiasVacacionesLft(aniosCompletos + 1) * 0.25m) / 365m);
        bool baseSdi = string.Equals(baseIndem, "sdi", StringComparison.OrdinalIgnoreCase);
        // Severance is based on SDI only when baseIndem is "sdi", case ignored; any other value
        // uses the daily wage.
        decimal baseIndemMonto = baseSdi ? sdi : (decimal)emp.SueldoDiario;
        int empId = (int)emp.Id;

        decimal fonacotDescuento = 0m, infonavitDescuento = 0m;
        bool tieneFonacot = false, tieneInfonavit = false;
        // If the query fails, the FONACOT discount stays 0 and no credit is reported.
        try
        {
            // Sums the per-period discount of all active FONACOT credits of the employee.
            fonacotDescuento = await db.ExecuteScalarAsync<decimal>("SELECT ISNULL(SUM(DescuentoPeriodo),0) FROM dbo.NomFonacot WHERE EmpleadoId=@id AND ISNULL(Activo,1)=1", new { id = empId });
            tieneFonacot = fonacotDescuento > 0;
        }
        catch { }
        try
        {
            // Takes one active INFONAVIT row. Here it is used only to flag the credit and show a
            // hint amount.
            var inf = await db.QueryFirstOrDefaultAsync("SELECT TOP 1 DescuentoPeriodo FROM dbo.NomInfonavit WHERE EmpleadoId=@id AND ISNULL(Activo,1)=1", new { id = empId });
            if (inf != null)
            {
                tieneInfonavit = true;
                infonavitDescuento = (decimal)inf.DescuentoPeriodo;
            }
        }
        catch { }
        // A FONACOT amount given by the user takes priority; otherwise the detected sum is used,
        // rounded to cents.
        decimal fonacotMonto = fonacot ?? (tieneFonacot ? Math.Round(fonacotDescuento, 2, MidpointRounding.AwayFromZero) : 0m);
        // INFONAVIT, pension and other deductions come only from the caller and default to 0. The
        // detected INFONAVIT discount is never deducted on its own.
        decimal infonavitMonto = infonavit.GetValueOrDefault();
        decimal pensionMonto = pension.GetValueOrDefault();
        decimal otrosMonto = otros.GetValueOrDefault();
        // The note appears only when a credit exists and the user did not enter an INFONAVIT
        // amount.
        string? notaDeducciones = tieneInfonavit && !infonavit.HasValue
            ? $"El trabajador tiene crédito INFONAVIT activo (descuento por periodo: {infonavitDescuento:0.##})."
            : null;

        // Example: an SDI of 4000 with a UMA of 100 is capped at 2500.
        decimal sbcImss = Math.Min(sdi, 25m * uma);   // tope del SBC: 25 UMA
        // Negative inputs for these amounts are clamped to 0 before they reach the calculator.
        decimal sepDias = Math.Max(0m, diasSeptimo ?? diasSeptimoCalc);
        decimal vacReportadas = Math.Max(0m, diasVacReportadas ?? 0m);
        decimal despensaMonto = Math.Max(0m, despensa ?? 0m);
        decimal otrasPercepMonto = Math.Max(0m, otrasPercep ?? 0m);
        decimal separacionMonto = Math.Max(0m, separacionUnica ?? 0m);
        // Unless given, IMSS contribution days are the wage days plus the rest days.
        decimal diasImss = Math.Max(0m, diasCotizadosImss ?? (diasSal + Math.Max(0m, diasSeptimo ?? diasSeptimoCalc)));

        // Sueldo en el mínimo: la cuota obrera del IMSS la cubre el patrón.
        bool salarioMinimoEmp = (decimal)emp.SueldoDiario <= salarioMinimo + 0.005m;
        string? notaImss = null;
        // The zeroing applies only when the user did not set the IMSS days.
        if (salarioMinimoEmp && !diasCotizadosImss.HasValue && diasImss > 0)
        {
            notaImss = $"Sueldo en el salario mínimo ({(zonaSm == "FRONTERA" ? "zona frontera norte" : "zona general")}, ${salarioMinimo:0.##}): la cuota obrera del IMSS la cubre el patrón.";
            // With 0 contribution days the employee share sent to the calculator is nothing.
            diasImss = 0m;
        }

        bool primaSoloLegal = primaLegal.GetValueOrDefault();
        decimal primaVacExentaYa = 0m, aguinaldoExentoYa = 0m;
        // If this query fails, both exempt amounts already used stay 0.
        try
        {
            // Adds up the exempt vacation premium and exempt bonus already paid on this year's
            // receipts, by the calendar year of the departure.
            var acum = await db.QueryFirstOrDefaultAsync("SELECT ISNULL(SUM(PrimaVacExenta),0) AS PrimaVacExenta, ISNULL(SUM(AguinaldoExento),0) AS AguinaldoExento FROM dbo.NomRecibo WHERE EmpleadoId=@id AND YEAR(FechaFinPeriodo)=@anio", new { id = empId, anio = fechaFin.Year });
            if (acum != null)
            {
                primaVacExentaYa = (decimal)acum.PrimaVacExenta;
                aguinaldoExentoYa = (decimal)acum.AguinaldoExento;
            }
        }
        catch { }

        // When the employee has no period length, 30.4 days is used as the ISR period.
        decimal diasPeriodoIsr = diasPeriodo > 0 ? diasPeriodo : 30.4m;
        // The arguments are positional and must keep the calculator's parameter order. Several of
        // them are decimals, so a swap would still compile.
        var fin = motor.Calcular((decimal)emp.SueldoDiario, baseIndemMonto, fechaIngreso, fechaFin, esDespido, agDias, vacDias, diasSal, aguiPagados,
            infonavitMonto, fonacotMonto, pensionMonto, otrosMonto, sepDias, vacReportadas, despensaMonto, otrasPercepMonto, sbcImss, diasImss,
            primaSoloLegal, primaVacExentaYa, aguinaldoExentoYa, separacionMonto, null, diasPeriodoIsr);

        // The calculator decides whether the statutory seniority premium applies. The controller
        // only turns that flag into a note.
        string? notaPrimaAntiguedad = fin.PrimaAntiguedadLegalNoAplica ? "La prima de antigüedad legal no aplica en este tipo de baja." : null;
        string? notaReingreso = huboReingreso
            ? $"Antigüedad contada desde el reingreso del {fechaReingreso!.Value:yyyy-MM-dd} (alta original: {fechaAltaOriginal:yyyy-MM-dd}); {AniosCompletos(fechaIngreso, fechaFin)} años completos."
            : null;

        // The property names here are the JSON contract for the client, and Guardar reads several
        // of them through dynamic. Renaming any of them breaks saving at run time.
        return (null, new
        {
            codigo = (string)emp.Codigo,
            nombre = (string)emp.Nombre,
            departamento = (string)emp.Departamento,
            puesto = (string)emp.Puesto,
            fechaIngreso = fechaIngreso.ToString("yyyy-MM-dd"),
            fechaFiniquito = fechaFin.ToString("yyyy-MM-dd"),
            huboReingreso,
            fechaReingreso = fechaReingreso?.ToString("yyyy-MM-dd"),
            fechaAltaOriginal = fechaAltaOriginal?.ToString("yyyy-MM-dd"),
            notaReingreso,
            tipo = esDespido ? "Despido (liquidación)" : "Renuncia (finiquito)",
            causaBaja,
            causaEsDespido,
            tipoSugerido,
            sueldoAutollenado = !diasSalario.HasValue,
            septimoAutollenado = !diasSeptimo.HasValue,
            sueldoDiario = (decimal)emp.SueldoDiario,
            sdi,
            baseIndem = baseSdi ? "SDI" : "Sueldo diario",
            antiguedadAnios = fin.AntiguedadAnios,
            antiguedadDias = fin.AntiguedadDias,
            aniosCompletos = fin.AniosCompletos,
            diasAguinaldo = agDias,
            diasVacaciones = vacDias,
            diasSalario = diasSal,
            diasAguiPagados = aguiPagados,
            avisoAguinaldo,
            notaVacaciones,
            notaDeducciones,
            notaPrimaAntiguedad,
            notaSueldo,
            notaImss,
            zona = zonaSm,
            salarioMinimoZona = salarioMinimo,
            salarioMinimo = salarioMinimoEmp,
            vacDevengado,
            vacGozado,
            vacGozadoLeido,
            tieneInfonavit,
            tieneFonacot,
            infonavitHint = infonavitDescuento,
            infonavit = infonavitMonto,
            fonacot = fonacotMonto,
            pension = pensionMonto,
            otros = otrosMonto,
            diasSeptimo = sepDias,
            diasVacReportadas = vacReportadas,
            despensa = despensaMonto,
            otrasPercep = otrasPercepMonto,
            diasCotizadosImss = diasImss,
            sbcImss,
            separacionUnica = separacionMonto,
            primaVacExentaYa,
            aguinaldoExentoYa,
            primaAntiguedadPagada = fin.PrimaAntiguedadPagada,
            primaLegalNoAplica = fin.PrimaAntiguedadLegalNoAplica,
            primaSoloLegal,
            conceptos = fin.Conceptos.Select(c => new { c.Clave, c.Nombre, tipo = c.Tipo.ToString(), c.Total, c.Exento, c.Gravable }),
            deducciones = fin.Deducciones.Select(c => new { c.Clave, c.Nombre, tipo = c.Tipo.ToString(), c.Total }),
            totalPercepciones = fin.TotalPercepciones,
            totalExento = fin.TotalExento,
            totalGravable = fin.TotalGravable,
            isr = fin.Isr,
            imss = fin.Imss,
            totalDeducciones = fin.TotalDeducciones,
            neto = fin.Neto,
            tasaEfectivaIsr = fin.TasaEfectivaIsr,
            isrOrdinario = fin.IsrOrdinario,
            isrSeparacion = fin.IsrSeparacion,
            gravableSeparacion = fin.GravableSeparacion,
            gravableOrdinario = fin.GravableOrdinario
        });
    }

    // Decides a dismissal from the free-text cause. It lowercases the text and looks for any of
    // four substrings, so "Rescisión" matches through "rescis". An empty or blank cause returns
    // false.
    private static bool CausaEsDespido(string causa)
    {
        if (string.IsNullOrWhiteSpace(causa)) return false;
        var c = causa.ToLowerInvariant();
        return c.Contains("despido") || c.Contains("rescis") || c.Contains("injustificad") || c.Contains("liquidac");
    }

    /// <summary>Días hábiles (lunes a viernes) del último periodo y su séptimo proporcional.</summary>
    private static (decimal dias, decimal septimo) DiasUltimoPeriodo(DateTime fechaFin, int diasPeriodo)
    {
        // The window is at least 7 days. Example: 14 days covers two weeks, which gives 10
        // weekdays and 2*10/5 = 4 rest days. 0 gives 5 weekdays and 2 rest days.
        int n = diasPeriodo >= 7 ? diasPeriodo : 7;
        decimal dias = 0m;
        for (var d = fechaFin.Date.AddDays(-(n - 1)); d <= fechaFin.Date; d = d.AddDays(1))
        {
            if (d.DayOfWeek != DayOfWeek.Saturday && d.DayOfWeek != DayOfWeek.Sunday) dias++;
        }
        // Two rest days are credited for every five weekdays, rounded to cents.
        return (dias, Math.Round(2m * dias / 5m, 2, MidpointRounding.AwayFromZero));
    }

    /// <summary>Días hábiles desde el día siguiente al último pagado hasta la baja, y su séptimo proporcional.</summary>
    private static (decimal dias, decimal septimo) DiasPendientesDesde(DateTime ultimoPagado, DateTime fechaFin)
    {
        decimal dias = 0m;
        // Starts the day after the last paid day. If fechaFin is not later, the loop does not run
        // and both results are 0. Example: paid through a Friday and leaving the next Wednesday
        // gives 3 days and 1.2 rest days.
        for (var d = ultimoPagado.Date.AddDays(1); d <= fechaFin.Date; d = d.AddDays(1))
        {
            if (d.DayOfWeek != DayOfWeek.Saturday && d.DayOfWeek != DayOfWeek.Sunday) dias++;
        }
        return (dias, Math.Round(2m * dias / 5m, 2, MidpointRounding.AwayFromZero));
    }

    // Counts whole anniversaries reached. Example: hired on 2020-03-15 and leaving on 2023-03-14
    // gives 3 - 1 = 2, because the third anniversary falls a day later.
    private static int AniosCompletos(DateTime ingreso, DateTime fin)
    {
        int anios = fin.Year - ingreso.Year;
        // Compares dates only, so time parts do not move the anniversary.
        if (ingreso.Date.AddYears(anios) > fin.Date) anios--;
        return Math.Max(0, anios);
    }

    /// <summary>Días de vacaciones por año de servicio (Art. 76 LFT).</summary>
    private static decimal DiasVacacionesLft(int anioServicio)
    {
        // Years 1 to 5 give 12, 14, 16, 18, 20 days.
        if (anioServicio <= 0) return 0m;
        if (anioServicio <= 5) return 10m + 2m * anioServicio;
        // From year 6 on, days rise by 2 for every five-year block. Integer division gives year 6
        // to 10 → 22 and year 11 → 24.
        return 20m + 2m * ((anioServicio - 1) / 5);
    }

    /// <summary>Vacaciones del último año cumplido más las proporcionales del año en curso.</summary>
    private static decimal VacacionesDevengadas(DateTime ingreso, DateTime fin)
    {
        // Example: hired on 2020-03-01 and leaving on 2023-09-01 gives 3 years, so 16 earned days.
        int anios = AniosCompletos(ingreso, fin);
        decimal anterior = anios >= 1 ? DiasVacacionesLft(anios) : 0m;
        var aniversario = ingreso.Date.AddYears(anios);
        // Share of the current service year, 184/365 in the example, clamped to 0 through 1.
        decimal fraccion = Math.Clamp((decimal)(fin.Date - aniversario).TotalDays / 365m, 0m, 1m);
        // The current year uses the next service year's entitlement: 16 + 18 * 0.5041 = 25.07
        // days.
        return Math.Round(anterior + DiasVacacionesLft(anios + 1) * fraccion, 2, MidpointRounding.AwayFromZero);
    }

    // Creates the history table only if it does not exist, so it can run before every read and
    // write without error.
    private static async Task EnsureTableAsync(SqlConnection db)
    {
        // Notas holds 1000 characters, matching the truncation in Guardar. Creado is filled by the
        // server, which sets the history order.
        await db.ExecuteAsync(@"IF OBJECT_ID('dbo.NomFiniquito','U') IS NULL
CREATE TABLE dbo.NomFiniquito (
    Id INT IDENTITY(1,1) PRIMARY KEY,
    EmpleadoCodigo NVARCHAR(30) NULL,
    EmpleadoNombre NVARCHAR(200) NULL,
    Departamento NVARCHAR(120) NULL,
    Puesto NVARCHAR(120) NULL,
    FechaIngreso DATE NULL,
    FechaFiniquito DATE NULL,
    TipoBaja NVARCHAR(60) NULL,
    Antiguedad DECIMAL(9,4) NULL,
    SueldoDiario DECIMAL(18,2) NULL,
    TotalPercepciones DECIMAL(18,2) NULL,
    TotalExento DECIMAL(18,2) NULL,
    TotalGravable DECIMAL(18,2) NULL,
    Isr DECIMAL(18,2) NULL,
    TotalDeducciones DECIMAL(18,2) NULL,
    Neto DECIMAL(18,2) NULL,
    Detalle NVARCHAR(MAX) NULL,
    Notas NVARCHAR(1000) NULL,
    CreadoPor NVARCHAR(120) NULL,
    Creado DATETIME2 NOT NULL DEFAULT SYSDATETIME()
)");
    }

    // Body of the save request. Its fields mirror Calcular's query parameters so both run the same
    // ComputeAsync call, plus notas for the stored row.
    public record SimRequest(string cod, string fecha, string tipo, decimal? diasAguinaldo, decimal? diasVacaciones, decimal? diasSalario, string? baseIndem, decimal? diasAguiPagados,
        decimal? infonavit, decimal? fonacot, decimal? pension, decimal? otros, decimal? diasSeptimo, decimal? diasVacReportadas,
        decimal? despensa, decimal? otrasPercep, decimal? diasCotizadosImss, bool? primaLegal, decimal? separacionUnica, string? notas, string? zona = null);
}
