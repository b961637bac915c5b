/*
 * Tests payroll pre-calculation and the import and listing controllers around it. It covers
 * receipt amounts and ISR from MotorPrenomina, fixed-width parsing of imported movement and
 * incidence lines, and the import actions' guards that answer before any database work. It also
 * checks role configuration messages and the SQL connection the listing builds. The test classes
 * are independent: receipt tests share one ISR calculator and reference date, and controller tests
 * use fakes instead of live services.
 */
using EnlaceComercialPro.Modulos.Nomina.Controllers;
using EnlaceComercialPro.Modulos.Nomina.Servicios;
using QuareNo.Motor.Fiscal;

namespace EnlaceComercialPro.Tests.Nomina;

public class MotorPrenominaTests
{
    /// <summary>
    /// Both the receipt builder and the expected-ISR assertions use this calculator, so both sides
    /// work from the same monthly table.
    /// </summary>
    private static readonly IsrCalculator Isr = new(TablaIsr.Mensual2026());
    private static readonly DateTime Domingo = new(2026, 3, 8);

    /// <summary>
    /// Only absences, taxable overtime and the fixed INFONAVIT quota vary between tests. With 400
    /// per day and 5 − faltas days, the tests expect 2000 for perception 1 with no absences and
    /// 1600 with one; the 800 of perception 3 equals 2 × 400.
    /// </summary>
    private static QuareNo.Motor.Modelo.Recibo Semana(decimal faltas, decimal gravadoExtra, decimal cuotaInfonavit = 0m) =>
        MotorPrenomina.CalcularRecibo(Isr, TasasImss.LssReforma(DateOnly.FromDateTime(Domingo)), Domingo, 117.31m, 0.005m,
            400m, 418.63m, 5m - faltas, 2, 7m, faltas, 0m, gravadoExtra, cuotaInfonavit);

    [Fact]
    public void UnaSemana_PagaSueldoYSeptimosYRetieneElIsrDeSuBase()
    {
        var r = Semana(0m, 0m);
        Assert.Equal(2000m, r.Conceptos.Single(c => c.Tipo == "P" && c.Numero == 1).Importe);
        Assert.Equal(800m, r.Conceptos.Single(c => c.Tipo == "P" && c.Numero == 3).Importe);
        // The withheld ISR must equal a direct calculation on 2800 (sueldo 2000 plus séptimos 800)
        // over 7 days.
        Assert.Equal(Isr.CalcularPeriodo(2800m, 7m, false).Isr, r.Conceptos.Single(c => c.Tipo == "D" && c.Numero == (int)QuareNo.Motor.Modelo.ConceptoCfdi.ISR).Importe);
        // Net must equal all perceptions minus only the deductions flagged AfectaNeto.
        Assert.Equal(r.Conceptos.Where(c => c.Tipo == "P").Sum(c => c.Importe) - r.Conceptos.Where(c => c.Tipo == "D" && c.AfectaNeto).Sum(c => c.Importe), r.Neto);
    }

    [Fact]
    public void LasFaltasQuitanSueldoYLaParteGravadaDeLasHorasExtraSubeElIsr()
    {
        Assert.Equal(1600m, Semana(1m, 0m).Conceptos.Single(c => c.Tipo == "P" && c.Numero == 1).Importe);
        decimal IsrDe(QuareNo.Motor.Modelo.Recibo r) => r.Conceptos.Single(c => c.Tipo == "D" && c.Numero == (int)QuareNo.Motor.Modelo.ConceptoCfdi.ISR).Importe;
        // The test only compares: 500 of taxable overtime must raise the ISR, without fixing by
        // how much.
        Assert.True(IsrDe(Semana(0m, 500m)) > IsrDe(Semana(0m, 0m)));
    }

    [Fact]
    public void LaCuotaFijaInfonavitDelEmpleadoSeDescuentaPorLosDiasCotizados()
    {
        // Cuota 1200: 1200 × 2 / 60 × 7 días = 280, que baja el neto en lo mismo.
        var r = Semana(0m, 0m, 1200m);
        Assert.Equal(280m, r.Conceptos.Single(c => c.Tipo == "D" && c.Numero == (int)QuareNo.Motor.Modelo.ConceptoCfdi.InfonavitCuotaFija).Importe);
        // Comparing against the receipt without the quota checks that nothing else in the net
        // changes.
        Assert.Equal(Semana(0m, 0m).Neto - 280m, r.Neto);
    }
}

public class ImportFitParseoTests
{
    [Fact]
    public void ParsePD_LeeCodigoTipoNumeroEImporte_YDescartaTiposAjenos()
    {
        // Code padded to 15, one type char, a three-digit number, two spaces, the amount
        // right-aligned in 15 with a comma decimal, then two spaces; "012" must parse as 12 and
        // "1234,50" as 1234.50.
        string Linea(char tipo) => "E0001".PadRight(15) + tipo + "012" + "  " + "1234,50".PadLeft(15) + "  ";
        // The input mixes CRLF and LF and ends with a short line; only the 'A' line survives, and
        // both the 'X' type and the short text are dropped.
        var movs = ImportFitController.ParsePD(Linea('A') + "\r\n" + Linea('X') + "\ncorta");
        var m = Assert.Single(movs);
        Assert.Equal(new ImportFitController.MovFit("E0001", 12, 'A', 1234.50m), m);
    }

    [Fact]
    public void ParseDH_LeeLaFechaYYMMDD_YDescartaLaLineaConFechaInvalida()
    {
        // Code padded to 9, concept padded to 32, a YYMMDD date, then a quantity digit that must
        // parse as 1.
        string Linea(string fecha) => "E0001".PadRight(9) + "FALTA".PadRight(32) + fecha + "1";
        // The second line differs only in its date, so its absence shows that a bad date drops the
        // line instead of failing the whole parse.
        var inc = Assert.Single(ImportFitController.ParseDH(Linea("260302") + "\n" + Linea("26xx02")));
        Assert.Equal(new ImportFitController.IncFit("E0001", "FALTA", 1m, new DateTime(2026, 3, 2)), inc);
    }
}

public class ImportFitAccionesTests
{
    /// <summary>
    /// The two constructor flags drive the checks under test; the connection string targets a local
    /// port 1 with a one-second timeout, so any stray database attempt fails fast.
    /// </summary>
    private sealed class Empresa(bool resuelta, bool? corresponde) : EnlaceComercialPro.Modulos.Plataforma.Servicios.INominaCompanyContext
    {
        public bool Resolved => resuelta;
        public string Db => "NOM_PRUEBA";
        public string ConnectionString => "Server=127.0.0.1,1;Database=NOM_PRUEBA;Connect Timeout=1";
        public string RfcEmpresa => "";
        public string RfcNomina => "";
        public bool? CorrespondeAEmpresa => corresponde;
        public string? DbDeLaEmpresa => null;
    }

    /// <summary>
    /// Returns null for anything that isn't an ObjectResult, so a wrong result type fails the
    /// equality instead of throwing.
    /// </summary>
    private static int? Estado(Microsoft.AspNetCore.Mvc.IActionResult r) => (r as Microsoft.AspNetCore.Mvc.ObjectResult)?.StatusCode;

    [Fact]
    public async Task Afectar_NoSeIntentaSiLaNominaNoEsDeLaEmpresaSeleccionada()
        => Assert.Equal(400, Estado(await ImportFitPrueba.Crear(new Empresa(true, false)).Afectar(7)));

    [Fact]
    public async Task AfectarYProcesar_RechazanUnPeriodoSinIdAntesDeAbrirLaBase()
    {
        var c = ImportFitPrueba.Crear(new Empresa(true, true));
        Assert.Equal(400, Estado(await c.Afectar(0)));
        Assert.Equal(400, Estado(await c.ProcesarAsync(0)));
    }

    [Fact]
    public void RolNoEditable_NoSeConfigura()
    {
        // Validar must refuse whichever role is not editable, with a message naming it.
        var rol = NominaRolesConcepto.Roles.First(r => !r.Editable);
        Assert.Equal($"{rol.Nombre} no se configura: el XML no usa ese concepto.", NominaRolesConcepto.Validar(rol, 5, new()));
    }
}

public class ListaRayaTests
{
    [Fact]
    public void LaConexionConservaElCertificadoQueDiceLaCadenaDeLaEmpresa()
    {
        var empresa = new EnlaceComercialPro.Modulos.Plataforma.Servicios.NominaFija("NOM_PRUEBA",
            "Server=127.0.0.1,1;Database=NOM_PRUEBA;User Id=u;Password=p;TrustServerCertificate=False");
        // Cpq is private, so the test reaches it by reflection; renaming it breaks this lookup at
        // run time, not at compile time.
        var cpq = typeof(ListaRayaController).GetMethod("Cpq", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic)!;

        using var cn = (Microsoft.Data.SqlClient.SqlConnection)cpq.Invoke(new ListaRayaController(empresa), null)!;

        // TrustServerCertificate=False in the company string must survive into the connection Cpq
        // builds; the test only constructs the connection and never opens it.
        Assert.False(new Microsoft.Data.SqlClient.SqlConnectionStringBuilder(cn.ConnectionString).TrustServerCertificate);
    }
}
