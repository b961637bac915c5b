/*
 * Tests physical inventory counts at two levels. The first two tests call the real
 * InventoryRepository with empty configuration and a company context whose connection strings are
 * empty, so they pass only if input checks reject or return before any database work. The
 * remaining tests drive InventoryService.ToggleInventoryLockAsync and GetTriggerStatusAsync
 * against RepoFalso, which records toggle, start and close calls in order. Those recorded lists
 * pin the order between toggling the trigger and opening or closing a count, and the undo step
 * taken when opening fails.
 */
using EnlaceComercialPro.Modulos.Inventarios.Datos;
using EnlaceComercialPro.Modulos.Inventarios.Modelos;
using EnlaceComercialPro.Modulos.Inventarios.Servicios;
using EnlaceComercialPro.Services;
using Microsoft.Extensions.Configuration;
using SynoBex.Modulos.Inventarios.Datos;

namespace EnlaceComercialPro.Tests.Inventarios;

public class InventarioFisicoTests
{
    /// <summary>
    /// Company context that returns an empty string for every connection string.
    /// </summary>
    private sealed class SinEmpresa : ICompanyContext
    {
        public string ConnectionString => "";
        public string EmpresaActual => "";
        public string GetConnectionStringFor(string empresaId) => "";
    }

    private static IInventoryRepository Repositorio()
        => new InventoryRepository(new ConfigurationBuilder().Build(), new SinEmpresa());

    [Fact]
    public async Task UnConteoSinCodigosValidosNoSeAplicaYConservaElModoPedido()
    {
        // One code is only whitespace and the other entry is null, so nothing valid is left to
        // apply. The mode is given in lowercase.
        var r = await Repositorio().InyectarConteoInventarioAsync(
            10, new List<ConteoItemDto> { new(" ", 3), null! }, "ana", "k-1", "upsert_idempotente");

        Assert.False(r.Success);
        // The result reports the requested mode in uppercase even though nothing was inserted.
        Assert.Equal("UPSERT_IDEMPOTENTE", r.Modo);
        Assert.Equal(0, r.Insertados);
    }

    [Fact]
    public async Task UnaClaveDeIdempotenciaDemasiadoLargaSeRechazaAntesDeTocarLaBase()
    {
        // A 65-character idempotency key throws InventarioNegocioException, and the message states
        // the limit of 64.
        var ex = await Assert.ThrowsAsync<InventarioNegocioException>(() => Repositorio().InyectarConteoInventarioAsync(
            10, new List<ConteoItemDto> { new("A-1", 1) }, "ana", new string('k', 65), "SOLO_APILAR"));
        Assert.Contains("64", ex.Message);
    }

    /// <summary>Repositorio en memoria: anota cada llamada que el servicio hace.</summary>
    private sealed class RepoFalso : IInventoryRepository
    {
        /// <summary>
        /// Conecta and Habilitado feed IsTriggerInstalledAndEnabledAsync, Congelados is what
        /// IsAlmacenCongeladoAsync returns, and a non-null FallaAlIniciar makes the start call
        /// fail.
        /// </summary>
        public bool Conecta = true, Habilitado = true;
        public int Congelados;
        public Exception? FallaAlIniciar;
        /// <summary>
        /// Only toggle, start and close calls are recorded, each with its argument appended.
        /// </summary>
        public readonly List<string> Llamadas = new();

        public Task<(bool Instalado, bool Habilitado)> IsTriggerInstalledAndEnabledAsync() => Task.FromResult((Conecta, Habilitado));
        public Task<int> IsAlmacenCongeladoAsync(int sucursalId) => Task.FromResult(Congelados);
        public Task ToggleTriggerAsync(bool enable) { Llamadas.Add("toggle:" + enable); return Task.CompletedTask; }
        public Task<int> IniciarInventarioFisicoAsync(int sucursalId, string usuario, bool bloqueoEstricto = false)
        {
            Llamadas.Add("iniciar:" + bloqueoEstricto);
            // On success the start returns 77, which the enable test then finds inside the
            // returned status.
            return FallaAlIniciar != null ? Task.FromException<int>(FallaAlIniciar) : Task.FromResult(77);
        }
        public Task<ResultadoCancelarToma> CerrarInventarioFisicoAsync(int sucursalId, string usuario, string motivo)
        {
            Llamadas.Add("cerrar:" + motivo);
            return Task.FromResult(new ResultadoCancelarToma { TomasCanceladas = 1 });
        }
        /// <summary>
        /// The remaining members throw NotSupportedException, so any test whose service path
        /// reaches them fails.
        /// </summary>
        public Task<IEnumerable<InventarioGlobalItem>> GetInventarioGlobalAsync(IReadOnlyCollection<int>? depots = null) => throw new NotSupportedException();
        public Task<(List<InventarioGlobalItem> Items, int Total)> GetInventarioGlobalPaginadoAsync(IReadOnlyCollection<int>? depots, int page, int size, string? search) => throw new NotSupportedException();
        public Task<IEnumerable<MovimientoAlmacenRow>> GetMovimientosAlmacenAsync(IReadOnlyCollection<int>? depots = null) => throw new NotSupportedException();
        public Task<bool> IsTriggerEnabledAsync() => throw new NotSupportedException();
        public Task InstalarTriggersAsync() => throw new NotSupportedException();
        public Task<ResultadoInyeccionConteo> InyectarConteoInventarioAsync(int documentId, List<ConteoItemDto> items, string usuario, string idempotencyKey, string modo) => throw new NotSupportedException();
        public Task<IEnumerable<ConteoActivoRow>> GetInventarioActualAsync(int sucursalId) => throw new NotSupportedException();
        public Task<ResultadoAplicarInventario> AplicarInventarioFisicoAsync(AplicarInventarioParams p, Func<AjusteBridgeRequest, Task<AjusteBridgeResult>> enviarAjuste) => throw new NotSupportedException();
        public Task<PreviewAjusteInventario> PreviewAjusteAsync(int documentId) => throw new NotSupportedException();
        public Task<IEnumerable<HistorialInventarioRow>> GetHistorialInventarioAsync(IReadOnlyCollection<int>? depots = null) => throw new NotSupportedException();
        public Task<IEnumerable<DetalleDocumentoRow>> GetDetalleDocumentoAsync(int documentId) => throw new NotSupportedException();
        public Task<int?> GetDepotDeDocumentoInventarioAsync(string connectionString, int documentId) => throw new NotSupportedException();
    }

    [Fact]
    public async Task ActivarCongelaAntesDeAbrirLaTomaEstricta()
    {
        var repo = new RepoFalso();
        var (estado, cancelacion) = await new InventoryService(repo).ToggleInventoryLockAsync("enable", 3, "ana");

        // The trigger is switched on before the count opens, and the count is opened with the
        // strict lock flag set to true.
        Assert.Equal(new[] { "toggle:True", "iniciar:True" }, repo.Llamadas);
        Assert.Equal(new TriggerStatusResult(true, 77, true, null), estado);
        Assert.Null(cancelacion);
    }

    [Fact]
    public async Task ConLaSucursalYaCongeladaActivarNoAbreOtraToma()
    {
        // IsAlmacenCongeladoAsync returns 2, so enable makes no calls and the status carries that
        // 2.
        var repo = new RepoFalso { Congelados = 2 };
        var (estado, _) = await new InventoryService(repo).ToggleInventoryLockAsync("enable", 3, "ana");

        Assert.Empty(repo.Llamadas);
        Assert.Equal(new TriggerStatusResult(true, 2, true, null), estado);
    }

    [Fact]
    public async Task SiAbrirLaTomaFallaSeDescongelaYSePropagaElError()
    {
        var repo = new RepoFalso { FallaAlIniciar = new InvalidOperationException("x") };
        await Assert.ThrowsAsync<InvalidOperationException>(() => new InventoryService(repo).ToggleInventoryLockAsync("enable", 3, "ana"));
        // After the start fails, a toggle to false undoes the freeze, and then the original
        // exception reaches the caller.
        Assert.Equal(new[] { "toggle:True", "iniciar:True", "toggle:False" }, repo.Llamadas);
    }

    [Fact]
    public async Task DesactivarCierraLaTomaAntesDeDescongelar()
    {
        var repo = new RepoFalso();
        var (estado, cancelacion) = await new InventoryService(repo).ToggleInventoryLockAsync("disable", 3, "ana");

        // The count is closed with an empty reason before the trigger is switched off, and the
        // close result is handed back as the cancellation.
        Assert.Equal(new[] { "cerrar:", "toggle:False" }, repo.Llamadas);
        Assert.False(estado.Enabled);
        Assert.Equal(1, cancelacion!.TomasCanceladas);
    }

    [Fact]
    public async Task UnaAccionDesconocidaSeRechazaSinTocarElRepositorio()
    {
        var repo = new RepoFalso();
        // "Enable" with a capital letter is refused with ArgumentException, so the action is
        // matched case by case, and the repository is never called.
        await Assert.ThrowsAsync<ArgumentException>(() => new InventoryService(repo).ToggleInventoryLockAsync("Enable", 3, "ana"));
        Assert.Empty(repo.Llamadas);
    }

    [Fact]
    public async Task SinConexionElEstadoLoDiceYNoReportaCongelado()
    {
        var estado = await new InventoryService(new RepoFalso { Conecta = false, Congelados = 4 }).GetTriggerStatusAsync(3);
        // When the connection fails, the status reports false, 0 and false with a fixed message,
        // even though Congelados is 4.
        Assert.Equal(new TriggerStatusResult(false, 0, false, "Cannot connect to local database."), estado);
    }
}
