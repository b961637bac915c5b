/*
 * Tests the REPSE roster check, the SISUB contribution calculation and the CURP rules as plain
 * static calls with in-memory inputs. Persona builds a roster entry active from the start of 2026,
 * and each test chooses its NSS and CURP.
 */
using EnlaceComercialPro.Modulos.Personal.Servicios;
using SynoBex.Modulos.Personal.Servicios;

namespace EnlaceComercialPro.Tests.Personal;

public class PersonalReglasTests
{
    private const string Nss = "12345678903";

    private static RepsePersona Persona(string? nss, string? curp) => new()
    {
        ExpedienteId = 1, Nombre = "JUAN", Nss = nss, Curp = curp, Desde = new DateTime(2026, 1, 1),
    };

    [Fact]
    public void Repse_bloquea_sin_nss_ni_curp_y_sin_emision()
    {
        // Only the first month has an emission table, and it is empty. The person is therefore
        // missing from it, and the second month is reported as having no emission at all.
        var emisiones = new Dictionary<string, Dictionary<string, (double IMSS, double RPuA)>>
        {
            ["2026-01"] = new(),
        };
        var r = RepseValidacion.Evaluar(new[] { Persona(null, null) }, new DateTime(2026, 1, 1), new DateTime(2026, 2, 28),
            new DateTime(2026, 3, 10), null, emisiones, new[] { "2026-01", "2026-02" });

        var f = Assert.Single(r.Filas);
        Assert.Equal("BLOQUEOS", f.Estado);
        // Either wording is accepted, because a missing NSS may be reported as a bad length or as
        // absent from the record.
        Assert.Contains(f.Bloqueos, b => b == "el NSS no tiene 11 dígitos." || b.StartsWith("no está en el expediente"));
        Assert.Contains(f.Bloqueos, b => b.StartsWith("la CURP") || b.StartsWith("no está en el expediente"));
        Assert.Contains(f.Bloqueos, b => b.StartsWith("no aparece en la emisión"));
        // Counts rows that have blocks, not the blocks themselves: one row here, with at least
        // three blocks.
        Assert.Equal(1, r.Bloqueos);
        Assert.Equal(new[] { "2026-02" }, r.MesesSinEmision);
        // No SUA data was passed, so SuaLeido stays false.
        Assert.False(r.SuaLeido);
    }

    [Fact]
    public void Repse_bloquea_si_el_sua_no_trae_al_trabajador()
    {
        // An SUA with no insured people but a modification time: the worker is blocked for being
        // absent from it, and the time comes back formatted as year-month-day.
        var sua = new SuaDatos { ArchivoModificado = new DateTime(2026, 3, 1) };
        var r = RepseValidacion.Evaluar(new[] { Persona(Nss, "PELJ800101HDFRRN09") }, new DateTime(2026, 1, 1),
            new DateTime(2026, 2, 28), new DateTime(2026, 3, 10), sua,
            new Dictionary<string, Dictionary<string, (double IMSS, double RPuA)>>(), new[] { "2026-01" });

        Assert.Contains(Assert.Single(r.Filas).Bloqueos, b => b.StartsWith("no viene en el IMSS-02"));
        Assert.Equal("2026-03-01", r.SuaModificado);
    }

    [Fact]
    public void Sisub_toma_la_eba_del_bimestre_y_avisa_nss_malo()
    {
        var contrato = new SisubCalculo.Contrato
        {
            Id = 1, Numero = "C-1", Inicio = new DateTime(2026, 1, 1),
            Trabajadores = { new SisubCalculo.Trabajador { Nss = Nss, Nombre = "JUAN" }, new SisubCalculo.Trabajador { Nss = "123", Nombre = "MAL" } },
        };
        // Emission data for bimester 1, keyed by the first ten NSS digits.
        var eba = new Dictionary<int, Dictionary<string, TrabajadorEba>>
        {
            [1] = new() { [Nss[..10]] = new TrabajadorEba { Nss = Nss, Dias = 59, Sdi = 400, AportPat = 1180.004, Amortizacion = 0 } },
        };

        var r = SisubCalculo.Calcular(2026, 1, new SisubCalculo.Sujeto(), new List<SisubCalculo.Contrato> { contrato }, null, eba,
            new DateTime(2026, 12, 31));

        Assert.Equal(new[] { 1, 2 }, r.Bimestres);
        Assert.Equal(new[] { "1" }, r.BimestresConEmision);
        var f = r.Filas.Single(x => x.Bimestre == 1);
        Assert.Equal("EBA", f.Fuente);
        Assert.Equal(59, f.Dias);
        // 59 days times an SDI of 400 gives 23600, and the employer contribution of 1180.004 is
        // rounded to 1180.00.
        Assert.Equal(23600m, f.PercepcionesFijas);
        Assert.Equal(1180.00m, f.Aportacion);
        Assert.False(f.ConCredito);
        // The 3-digit NSS doesn't stop the calculation; it becomes a warning that starts with the
        // worker's name.
        Assert.Contains(r.Avisos, a => a.StartsWith("MAL NSS 123"));
    }

    [Fact]
    public void Curp_valida_y_sus_errores()
    {
        var baseCurp = "PELJ800101HDFRRN0";
        // Computes the check digit over the 17-character base with a 0 placeholder in the last
        // place, then builds a valid CURP from that digit.
        var d = CurpReglas.DigitoVerificador(baseCurp + "0");
        var curp = baseCurp + d;
        Assert.Null(CurpReglas.Error(curp, new DateTime(2026, 1, 1)));
        Assert.Equal("La CURP nueva es obligatoria.", CurpReglas.Error(" "));
        Assert.Equal("La CURP no tiene el formato correcto.", CurpReglas.Error("PELJ800101"));
        // (d + 1) % 10 is always a different digit from d, so the check-digit test fails.
        Assert.Equal("El dígito verificador de la CURP no es válido.", CurpReglas.Error(baseCurp + (d + 1) % 10, new DateTime(2026, 1, 1)));
        // The CURP's date part 800101 falls after the reference day passed in, so the birth date
        // is rejected.
        Assert.Equal("La fecha de nacimiento de la CURP no puede ser mayor o igual a hoy.", CurpReglas.Error(curp, new DateTime(1979, 1, 1)));
    }
}
