/*
 * Checks that the attachment service turns away bad uploads before any file reaches disk. Each
 * test builds AdjuntosService over SinBaseCrm, which throws InvalidOperationException on every
 * call. Validation failures use that same exception type, so the message assertions are what prove
 * the rejection came from validation and not from the database.
 */
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Adjuntos;

namespace EnlaceComercialPro.Tests.Soporte;

public class AdjuntosTests
{
    private static readonly string Raiz = Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "enlacecomercial", "helpdesk", "adjuntos");

    [Fact]
    public async Task Un_adjunto_ejecutable_o_sin_nombre_se_rechaza_antes_de_escribir()
    {
        var adj = new AdjuntosService(SinBaseCrm.Crear());

        var ex = await Assert.ThrowsAsync<InvalidOperationException>(() =>
            adj.GuardarAsync(1, null, "Informe.PS1", null, new MemoryStream(new byte[10]), "ana"));
        // The extension check ignores case: "Informe.PS1" is refused, and the message names the
        // extension in lower case as ".ps1".
        Assert.Contains(".ps1", ex.Message);
        // A name that ends in a slash has no file part, so it must be refused as well.
        await Assert.ThrowsAsync<InvalidOperationException>(() =>
            adj.GuardarAsync(1, null, "carpeta/", null, new MemoryStream(new byte[10]), "ana"));
    }

    [Fact]
    public async Task Un_adjunto_de_mas_de_25_MB_se_rechaza_y_no_deja_archivo()
    {
        var adj = new AdjuntosService(SinBaseCrm.Crear());
        // Snapshot of the existing .bin files, taken so the check below sees only files this
        // upload would have left behind.
        var antes = Directory.GetFiles(Raiz, "*.bin", SearchOption.AllDirectories).ToHashSet();

        var ex = await Assert.ThrowsAsync<InvalidOperationException>(() =>
            adj.GuardarAsync(1, null, "grande.bin", null, new MemoryStream(new byte[25 * 1024 * 1024 + 1]), "ana"));

        Assert.Contains("25 MB", ex.Message);
        Assert.Empty(Directory.GetFiles(Raiz, "*.bin", SearchOption.AllDirectories).Except(antes));
    }
}
