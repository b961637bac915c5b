/*
 * Exercises AccountTotpController's forced TOTP enrolment through the program's real container,
 * with TotpPendiente supplying a pending setup and refusing every confirmation. Controlador seeds
 * TempData with the pre-authentication keys that the sign-in leaves. The enrolment actions
 * therefore see a user who is midway through login and has no session. A second test reads the
 * routed action descriptors to pin which actions carry anonymous-access metadata.
 */
using System.Net;
using System.Security.Claims;
using System.Text.Json;
using EnlaceComercialPro.Controllers.Crm;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Mvc.Controllers;
using Microsoft.AspNetCore.Mvc.Infrastructure;
using Microsoft.AspNetCore.Mvc.ViewFeatures;
using Microsoft.Extensions.DependencyInjection;

namespace EnlaceComercialPro.Tests.Plataforma;

/// <summary>The forced TOTP enrolment the sign-in sends a pre-authenticated user to.</summary>
public class EnrolamientoForzadoTests
{
    /// <summary>
    /// This is the shared host from PortalHost. Tests that need scoped services open their own
    /// scope from it; the theory below reads singleton metadata straight from the root provider.
    /// </summary>
    private static IServiceProvider Programa => PortalHost.Instancia.Fabrica.Services;

    /// <summary>
    /// EstaHabilitadoAsync returns false, meaning 2FA is not on yet, and ObtenerSetupPendienteAsync
    /// returns a fixed secret and otpauth URI. ConfirmarSetupAsync returns false, and the other
    /// members throw NotSupportedException, so any unexpected call fails the test.
    /// </summary>
    private sealed class TotpPendiente : ITotp2FAService
    {
        public Task<bool> EstaHabilitadoAsync(string usuario) => Task.FromResult(false);
        public Task<(string secreto, string otpUri)?> ObtenerSetupPendienteAsync(string usuario, string emisor = "") =>
            Task.FromResult<(string, string)?>(("JBFHX9CSUMMI2IFV", "otpauth://totp/Enlace:ana?secret=JBFHX9CSUMMI2IFV"));
        public Task<bool> ConfirmarSetupAsync(string usuario, string codigo) => Task.FromResult(false);
        public Task<bool> ValidarCodigoAsync(string usuario, string codigo) => throw new NotSupportedException();
        public Task<bool> ValidarBackupAsync(string usuario, string codigoBackup) => throw new NotSupportedException();
        public Task<(string secreto, string otpUri, string[] backupCodes)> IniciarSetupAsync(string usuario, string emisor = "") => throw new NotSupportedException();
        public Task DesactivarAsync(string usuario) => throw new NotSupportedException();
    }

    private static AccountTotpController Controlador(IServiceProvider sp)
    {
        // An identity without an authentication type is unauthenticated, which matches a user who
        // has only passed the password step.
        var http = new DefaultHttpContext { RequestServices = sp, User = new ClaimsPrincipal(new ClaimsIdentity()) };
        http.Connection.RemoteIpAddress = IPAddress.Loopback;
        // ActivatorUtilities uses the given TotpPendiente for the ITotp2FAService parameter and
        // resolves the remaining constructor parameters from the scope.
        var c = ActivatorUtilities.CreateInstance<AccountTotpController>(sp, new TotpPendiente());
        c.ControllerContext = new ControllerContext { HttpContext = http };
        // TempData comes from the container's factory so that it is bound to this HttpContext. The
        // keys are written into it before any action runs.
        c.TempData = sp.GetRequiredService<ITempDataDictionaryFactory>().GetTempData(http);
        // The keys the module sign-in (AccountController.GuardarPreAuth) leaves before the redirect.
        c.TempData["preAuthToken"] = "ana";
        c.TempData["preAuthUserName"] = "ana";
        c.TempData["preAuthClaims"] = JsonSerializer.Serialize(new[] { new[] { "IdEmpresa", "7" } });
        c.TempData["preAuthReturn"] = "/Welcome";
        // The timestamp is written in UTC round-trip text at creation time, so the
        // pre-authentication is current when the action runs.
        c.TempData["preAuthTimestamp"] = DateTime.UtcNow.ToString("O");
        return c;
    }

    [Fact]
    public async Task El_enrolamiento_forzado_muestra_el_alta_pendiente_y_sin_cuenta_legible_vuelve_al_login()
    {
        using var scope = Programa.CreateScope();

        // The view must carry the pending secret returned by ObtenerSetupPendienteAsync and a
        // non-empty Base64 QR image.
        var vista = Assert.IsType<ViewResult>(await Controlador(scope.ServiceProvider).EnrollForzado());
        Assert.Equal("JBFHX9CSUMMI2IFV", vista.ViewData["Secreto"]);
        Assert.False(string.IsNullOrEmpty(vista.ViewData["QRBase64"] as string));

        // Without the users' database the account state reads as inactive, so the code is never checked.
        var confirmar = await Controlador(scope.ServiceProvider).EnrollForzadoConfirm("123456");
        // The redirect is compared as a literal path, so changing the login route means changing
        // this assertion.
        Assert.Equal("/Account/Login", Assert.IsType<RedirectResult>(confirmar).Url);
    }

    [Theory]
    [InlineData(nameof(AccountTotpController.Totp), true)]
    [InlineData(nameof(AccountTotpController.Security), false)]
    [InlineData(nameof(AccountTotpController.SetupGet), false)]
    [InlineData(nameof(AccountTotpController.SetupConfirm), false)]
    [InlineData(nameof(AccountTotpController.Disable), false)]
    public void Solo_el_paso_del_codigo_se_abre_sin_sesion(string metodo, bool sinSesion)
    {
        // Collects every routed action of AccountTotpController with the given method name. A
        // method can yield several descriptors, for example separate GET and POST actions, so all
        // of them are checked.
        var acciones = Programa.GetRequiredService<IActionDescriptorCollectionProvider>().ActionDescriptors.Items
            .OfType<ControllerActionDescriptor>()
            .Where(a => a.ControllerTypeInfo.AsType() == typeof(AccountTotpController) && a.MethodInfo.Name == metodo).ToList();

        Assert.NotEmpty(acciones);
        // IAllowAnonymous in the endpoint metadata is what lets an action run without a signed-in
        // user. Only Totp is expected to have it.
        Assert.All(acciones, a => Assert.Equal(sinSesion, a.EndpointMetadata.OfType<IAllowAnonymous>().Any()));
    }
}
