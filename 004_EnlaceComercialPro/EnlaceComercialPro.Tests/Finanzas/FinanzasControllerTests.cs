/*
 * Exercises the root finance controller against a temporary documents folder, plus one check of
 * the running application's authorization setup through PortalHost. xUnit creates one instance per
 * test, so each test gets its own folder, and Dispose deletes it afterwards. Only branches that
 * answer before database access are called, which is why the other dependencies are null.
 */
using System.Security.Claims;
using EnlaceComercialPro.Controllers;
using EnlaceComercialPro.Modulos.Finanzas.Modelos;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Mvc.Controllers;
using Microsoft.AspNetCore.Mvc.Infrastructure;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging.Abstractions;

namespace EnlaceComercialPro.Tests.Finanzas;

/// <summary>The finance API (Controllers/FinanzasController) where it works before the database.</summary>
public class FinanzasControllerTests : IDisposable
{
    /// <summary>
    /// A uniquely named folder per instance, ending in a separator, so parallel tests do not share
    /// files.
    /// </summary>
    private readonly string _docs = Directory.CreateTempSubdirectory("ecp-docs").FullName + Path.DirectorySeparatorChar;

    private FinanzasController Controlador() => new(
        new ConfigurationBuilder().AddInMemoryCollection(new Dictionary<string, string?> { ["Rutas:DocumentosLorlerel"] = _docs }).Build(),
        null!, null!, NullLogger<FinanzasController>.Instance);

    /// <summary>
    /// Recursive delete also removes the files the test wrote.
    /// </summary>
    public void Dispose() => Directory.Delete(_docs, true);

    [Fact]
    public void Ver_archivo_sirve_solo_lo_que_esta_en_la_carpeta_de_documentos()
    {
        var dentro = Path.Combine(_docs, "F-1.pdf");
        File.WriteAllText(dentro, "%PDF-1.4");
        // Created in the parent of the documents folder, so it is a real, readable file just
        // outside the allowed root.
        var fuera = Path.Combine(Path.GetDirectoryName(_docs.TrimEnd(Path.DirectorySeparatorChar))!, "fuera-" + Guid.NewGuid() + ".pdf");
        File.WriteAllText(fuera, "%PDF-1.4");
        try
        {
            var ok = Assert.IsType<FileStreamResult>(Controlador().VerArchivo(dentro));
            // The result holds the file open; disposing it releases the file before the folder is
            // deleted.
            ok.FileStream.Dispose();
            Assert.IsType<NotFoundResult>(Controlador().VerArchivo(fuera));
            // Starts inside the folder but climbs out with "..", resolving to the same outside
            // file, and is refused the same way.
            Assert.IsType<NotFoundResult>(Controlador().VerArchivo(Path.Combine(_docs, "..", Path.GetFileName(fuera))));
        }
        finally { File.Delete(fuera); }
    }

    [Fact]
    public async Task Conciliacion_masiva_sin_registros_se_rechaza()
    {
        // An empty batch is rejected before anything else.
        var r = await Controlador().AplicarConciliacionMasiva(new List<ConciliacionRequest>());

        Assert.IsType<BadRequestObjectResult>(r);
    }

    [Theory]
    [InlineData("Vendedor", false)]
    [InlineData("Finanzas", true)]
    public async Task El_pdf_de_una_factura_solo_lo_bajan_admin_y_finanzas(string rol, bool puede)
    {
        // The shared host's services supply the real policies and role setup, so the attributes on
        // GetFacturaPdf are evaluated as configured.
        var sp = PortalHost.Instancia.Fabrica.Services;
        var accion = sp.GetRequiredService<IActionDescriptorCollectionProvider>().ActionDescriptors.Items
            .OfType<ControllerActionDescriptor>()
            .Single(a => a.ControllerTypeInfo.AsType() == typeof(FinanzasController) && a.MethodInfo.Name == nameof(FinanzasController.GetFacturaPdf));
        // Merges every authorize attribute on the action into one policy, which is then checked
        // for the test user.
        var politica = await AuthorizationPolicy.CombineAsync(
            sp.GetRequiredService<IAuthorizationPolicyProvider>(), accion.EndpointMetadata.OfType<IAuthorizeData>());
        var usuario = new ClaimsPrincipal(new ClaimsIdentity(new[] { new Claim(ClaimTypes.Name, "u1"), new Claim(ClaimTypes.Role, rol) }, "prueba"));

        // An AllowAnonymous marker would let anyone download, so it counts as allowed. Otherwise
        // the combined policy decides for a user with only a name and the given role.
        Assert.Equal(puede, accion.EndpointMetadata.OfType<IAllowAnonymous>().Any()
            || (await sp.GetRequiredService<IAuthorizationService>().AuthorizeAsync(usuario, politica!)).Succeeded);
    }
}
