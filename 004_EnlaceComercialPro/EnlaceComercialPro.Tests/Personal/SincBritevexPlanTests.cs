/*
 * Tests the planner that syncs payroll with expedientes as a pure function. Given the last
 * snapshot of payroll employees, the current payroll and the expedientes, it returns actions or a
 * pause message. Planear fixes the clock and passes a default configuration and empty sets for the
 * two set arguments.
 */
using EnlaceComercialPro.Modulos.Personal.Modelos;
using EnlaceComercialPro.Modulos.Personal.Servicios;
using TipoAccionSinc = SynoBex.Modulos.Personal.Modelos.TipoAccionSinc;

namespace EnlaceComercialPro.Tests.Personal;

public class SincBritevexPlanTests
{
    private static readonly DateTime Hoy = new(2026, 3, 10);

    /// <summary>
    /// Every employee shares the same name, alta date and NSS; only the code and the status vary.
    /// </summary>
    private static EmpleadoNominaCpq Emp(string codigo, string estado = "1") => new()
    {
        Codigo = codigo, Nombre = "Juan", Paterno = "Perez", Materno = "Lopez", Estado = estado,
        FechaAlta = new DateTime(2026, 3, 2), Nss = "12345678903",
    };

    private static EnlaceComercialPro.Modulos.Personal.Modelos.PlanSinc Planear(
        IReadOnlyDictionary<string, FotoEmpleadoCpq> foto, IEnumerable<EmpleadoNominaCpq> nomina, IEnumerable<ExpedienteSinc> exps) =>
        SincBritevexPlan.Planear(foto, nomina, exps, new ConfigSincBritevex(), new HashSet<string>(), new HashSet<string>(), Hoy);

    [Fact]
    public void Trabajador_nuevo_y_activo_en_la_nomina_se_crea()
    {
        // With no snapshot and no expediente, an active payroll employee becomes a Crear action
        // whose detail ends with the alta date.
        var plan = Planear(new Dictionary<string, FotoEmpleadoCpq>(), new[] { Emp("00012345") }, Array.Empty<ExpedienteSinc>());

        Assert.Null(plan.Pausar);
        var a = Assert.Single(plan.Acciones);
        Assert.Equal(TipoAccionSinc.Crear, a.Tipo);
        Assert.Equal("00012345", a.Codigo);
        Assert.EndsWith("(2026-03-02).", a.Detalle);
    }

    [Fact]
    public void Sin_codigo_se_liga_por_nss_y_si_muchos_codigos_cambian_de_persona_se_pausa()
    {
        var exp = new ExpedienteSinc { Id = 7, Nss = "12345678903", Nombre = "JUAN PEREZ" };
        // With no snapshot entry, the expediente is found through the shared NSS, and the action
        // links to its id 7.
        var liga = Assert.Single(Planear(new Dictionary<string, FotoEmpleadoCpq>(), new[] { Emp("00012345") }, new[] { exp }).Acciones);
        Assert.Equal((TipoAccionSinc.Ligar, (int?)7), (liga.Tipo, liga.ExpedienteId));

        // Seis códigos de la foto que ahora son otra persona (otro NSS y otro nombre): más del tope de 5.
        var codigos = Enumerable.Range(1, 6).Select(i => $"0000000{i}").ToList();
        var foto = codigos.ToDictionary(c => c, c => new FotoEmpleadoCpq { Codigo = c, Nombre = "OTRO", Nss = "99999999999", Estado = "Activo" });
        // Each snapshot code now maps to a different NSS and name in payroll, so all six count as
        // changed people; the plan pauses and carries no actions.
        var plan = Planear(foto, codigos.Select(c => Emp(c)), Array.Empty<ExpedienteSinc>());
        Assert.StartsWith("El cambio es muy grande (0 ya no están y 6 son otra persona)", plan.Pausar);
        Assert.Empty(plan.Acciones);
    }
}
