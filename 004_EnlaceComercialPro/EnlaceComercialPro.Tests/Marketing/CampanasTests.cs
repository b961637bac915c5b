/*
 * Tests CampanasService helpers, called by name through Privados.Llamar, and CampanasController's
 * role and input rules against CampanasFalsas. The helpers build SQL WHERE fragments and put their
 * values in Dapper DynamicParameters, store a segment filter as JSON and fill placeholders in an
 * email body. The controller tests use Usuarios.Preparar to give the controller a user with a role
 * from Usuarios.Con and, in one case, a settings dictionary.
 */
using Dapper;
using EnlaceComercialPro.Modulos.Marketing.Controllers;
using EnlaceComercialPro.Modulos.Marketing.Servicios;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Tests.Marketing;

public class CampanasTests
{
    private static readonly Type Svc = typeof(CampanasService);

    [Fact]
    public void Segmento_FiltroDeProspectos_UneCondicionesConParametrosRecortados()
    {
        var p = new DynamicParameters();
        // " web " is trimmed to "web", and the blank Estatus adds neither a condition nor a
        // parameter. ScoreMin 50 becomes Score >= @fScore, and the clause starts with DeBaja = 0.
        var where = Privados.Llamar<string>(Svc, "FiltroWhere",
            new FiltroSegmento { Origen = " web ", Estatus = "  ", ScoreMin = 50 }, p);

        Assert.Equal(" WHERE c.DeBaja = 0 AND c.Origen = @fOrigen AND c.Score >= @fScore", where);
        Assert.Equal("web", p.Get<string>("fOrigen"));
        Assert.Equal(50, p.Get<int>("fScore"));
        Assert.DoesNotContain("fEstatus", p.ParameterNames);
    }

    [Fact]
    public void Segmento_FiltroFiscalSinCache_VaciaElSegmentoEnVezDeAmpliarlo()
    {
        var p = new DynamicParameters();
        // With FacturacionMinima set and the third argument false, the clause gets 1 = 0, which
        // empties the segment instead of dropping the fiscal filter, and no parameter is added.
        var where = Privados.Llamar<string>(Svc, "TenantWhere",
            new FiltroSegmento { FacturacionMinima = 1000m }, p, false, null, false, false, "E1");

        Assert.Contains("1 = 0", where);
        Assert.DoesNotContain("fiscal_revelado_prospect", where);
        Assert.Empty(p.ParameterNames);
    }

    [Fact]
    public void Segmento_LicenciasPorVencer_EmpresasEnUnaListaDelimitada()
    {
        var p = new DynamicParameters();
        // The ids 7 and 12 are stored as ",7,,12,", with each id wrapped in commas. CHARINDEX then
        // looks for ",7," and matches whole ids only, so 17 would not match. The contact must also
        // have an email.
        var where = Privados.Llamar<string>(Svc, "TenantWhere",
            new FiltroSegmento { LicenciaPorVencerDias = 30 }, p, true, new List<int> { 7, 12 }, false, false, "E1");
        Assert.Contains("CHARINDEX(',' + CAST(c.idEmpresa AS VARCHAR(20)) + ',', @LicEmpresas) > 0", where);
        Assert.Contains("ct.email IS NOT NULL", where);
        Assert.Equal(",7,,12,", p.Get<string>("LicEmpresas"));

        // An empty list of companies gives 1 = 0.
        var sinEmpresas = Privados.Llamar<string>(Svc, "TenantWhere",
            new FiltroSegmento { LicenciaPorVencerDias = 30 }, new DynamicParameters(), false, new List<int>(), false, false, "E1");
        Assert.Contains("1 = 0", sinEmpresas);
    }

    [Fact]
    public void Segmento_SeGuardaComoJson_YUnTextoDanadoSeLeeComoFiltroVacio()
    {
        // The filter survives a round trip through JSON.
        var json = Privados.Llamar<string>(Svc, "SerializarFiltro", new FiltroSegmento { Ciudad = "León", ScoreMin = 3 });
        var leido = Privados.Llamar<FiltroSegmento>(Svc, "DeserializarFiltro", json);
        Assert.Equal("León", leido.Ciudad);
        Assert.Equal(3, leido.ScoreMin);

        // Text that is not valid JSON gives an empty filter instead of an exception.
        var danado = Privados.Llamar<FiltroSegmento>(Svc, "DeserializarFiltro", "{no es json");
        Assert.Null(danado.Ciudad);
        Assert.True(Privados.Llamar<bool>(Svc, "TieneFiltroFiscal", new FiltroSegmento { Fuente = "TODOS" }));
    }

    [Fact]
    public void Envio_SustituyeVariablesYElAsuntoQuedaEnUnaLinea()
    {
        var ctx = new Dictionary<string, string?>(StringComparer.OrdinalIgnoreCase)
        {
            ["primernombre"] = Privados.Llamar<string?>(Svc, "PrimerNombre", "  Ana López "),
            ["organizacion"] = "ACME",
        };
        // Placeholders are matched ignoring case and the spaces inside the brackets. A name
        // missing from the context is left as written.
        var cuerpo = Privados.Llamar<string?>(Svc, "SustituirVariables", "Hola <<<primernombre>>> de <<< organizacion >>> <<<otra>>>", ctx);
        Assert.Equal("Hola Ana de ACME <<<otra>>>", cuerpo);

        // Each CR and each LF becomes a space, so the two-character break turns into two spaces
        // and the subject stays on one line.
        var asunto = Privados.Llamar<string?>(Svc, "SanitizeSubject", "Oferta\r\nBcc: x@y.mx");
        Assert.Equal("Oferta  Bcc: x@y.mx", asunto);
    }

    [Fact]
    public async Task Envio_SoloAdministradorYConElEnvioDirectoActivo_QuedaEncolada()
    {
        var svc = new CampanasFalsas();
        var noAdmin = Usuarios.Preparar(new CampanasController(svc), Usuarios.Con("Vendedor"));
        // A user without the Administrador role gets Forbid.
        Assert.IsType<ForbidResult>(await noAdmin.Enviar(5));

        // With this setting false, even an administrator gets 400, and the service is never
        // called.
        var apagado = Usuarios.Preparar(new CampanasController(svc), Usuarios.Con("Administrador"),
            new() { ["Campanas:AutoAprobarDesdeLaUI"] = "false" });
        Assert.IsType<BadRequestObjectResult>(await apagado.Enviar(5));
        Assert.Empty(svc.Enviadas);

        var admin = Usuarios.Preparar(new CampanasController(svc), Usuarios.Con("Administrador"));
        // A queued send answers 202, and the service receives the campaign id and the user name.
        var r = Assert.IsType<ObjectResult>(await admin.Enviar(5));
        Assert.Equal(202, r.StatusCode);
        Assert.Equal(new[] { (5, "ana") }, svc.Enviadas);

        // When the service reports Ok false, the controller answers with a bad request.
        svc.ResultadoEnvio = new EnvioCampanaResult { Ok = false, Error = "Campaña ya en envío" };
        Assert.IsType<BadRequestObjectResult>(await admin.Enviar(5));
    }

    [Fact]
    public async Task Guardar_ExigeNombreYAsunto_YConIdActualizaEnVezDeCrear()
    {
        var svc = new CampanasFalsas();
        var c = Usuarios.Preparar(new CampanasController(svc), Usuarios.Con("Administrador"));

        // An empty name or a blank subject is refused before the service is called.
        Assert.IsType<BadRequestObjectResult>(await c.Guardar(new CampanaDto { Nombre = "", Asunto = "x" }));
        Assert.IsType<BadRequestObjectResult>(await c.Guardar(new CampanaDto { Nombre = "Promo", Asunto = " " }));
        // A campaign with an id goes to ActualizarAsync, and one without an id goes to CrearAsync
        // together with the current user.
        await c.Guardar(new CampanaDto { IdCampana = 9, Nombre = "Promo", Asunto = "Hola" });
        await c.Guardar(new CampanaDto { Nombre = "Nueva", Asunto = "Hola" });

        Assert.Equal(new[] { 9 }, svc.Actualizadas);
        Assert.Equal(new[] { ("Nueva", "ana") }, svc.Creadas);
    }

    [Fact]
    public async Task CacheFiscal_SoloAdministradorLaActualiza()
    {
        var svc = new CampanasFalsas();
        var c = Usuarios.Preparar(new CampanasController(svc), Usuarios.Con("Supervisor"));
        // Supervisor is not enough to refresh the cache, and the counter stays at 0.
        Assert.IsType<ForbidResult>(await c.ActualizarCacheFiscal());
        Assert.Equal(0, svc.CacheActualizada);
    }

    /// <summary>
    /// Fake service that records sends, updates, creations and cache refreshes. ResultadoEnvio
    /// defaults to Ok and Encolada, and a test can replace it to simulate a failed send.
    /// </summary>
    private sealed class CampanasFalsas : ICampanasService
    {
        public List<(int, string)> Enviadas { get; } = new();
        public List<int> Actualizadas { get; } = new();
        public List<(string, string)> Creadas { get; } = new();
        public int CacheActualizada { get; private set; }
        public EnvioCampanaResult ResultadoEnvio { get; set; } = new() { Ok = true, Encolada = true };

        public Task<IReadOnlyList<CampanaListItem>> ListarAsync() => Task.FromResult<IReadOnlyList<CampanaListItem>>(new List<CampanaListItem>());
        public Task<CampanaDto?> GetAsync(int id) => Task.FromResult<CampanaDto?>(null);
        public Task<int> CrearAsync(CampanaDto d, string usuario) { Creadas.Add((d.Nombre, usuario)); return Task.FromResult(1); }
        public Task ActualizarAsync(CampanaDto d) { Actualizadas.Add(d.IdCampana); return Task.CompletedTask; }
        public Task<SegmentoPreview> PrevisualizarAsync(FiltroSegmento f) => Task.FromResult(new SegmentoPreview());
        public Task<EnvioCampanaResult> EnviarAsync(int idCampana, string usuario) { Enviadas.Add((idCampana, usuario)); return Task.FromResult(ResultadoEnvio); }
        public Task<EnvioCampanaResult> ProcesarEncoladaAsync(int idCampana) => Task.FromResult(new EnvioCampanaResult());
        public Task<CampanaReporte> ReporteAsync(int idCampana) => Task.FromResult(new CampanaReporte());
        public Task<CacheFiscalInfo> ActualizarCacheFiscalAsync() { CacheActualizada++; return Task.FromResult(new CacheFiscalInfo()); }
        public Task<CacheFiscalInfo> CacheFiscalInfoAsync() => Task.FromResult(new CacheFiscalInfo());
    }
}
