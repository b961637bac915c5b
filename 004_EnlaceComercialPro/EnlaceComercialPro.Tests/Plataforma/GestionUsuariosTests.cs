/*
 * Checks that GestionUsuariosServicio, resolved from the program's container, rejects a worker
 * account that names no employee before any database call, and asserts the exact message it
 * returns.
 */
using EnlaceComercialPro.Modulos.Plataforma.Modelos;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.Extensions.DependencyInjection;

namespace EnlaceComercialPro.Tests.Plataforma;

/// <summary>User administration (GestionUsuariosServicio, registered from Arranque): its guards run before the database.</summary>
public class GestionUsuariosTests
{
    /// <summary>
    /// Builds the positional request with only the role and the nullable entidad varied. Passing a
    /// null entidad with the worker role is what sets off the guard under test.
    /// </summary>
    private static GuardarUsuarioSolicitud Solicitud(string rol, int? entidad) =>
        new(0, "ana", "", "Ana", rol, "Ventas", entidad, "", "", "", "EMP1", "", null!, "", null!);

    [Fact]
    public async Task Una_cuenta_de_trabajador_sin_empleado_se_rechaza_antes_de_tocar_la_base()
    {
        using var scope = PortalHost.Instancia.Fabrica.Services.CreateScope();
        var svc = scope.ServiceProvider.GetRequiredService<GestionUsuariosServicio>();

        var r = await svc.GuardarAsync(Solicitud(PortalUsuariosRepositorio.RolTrabajador, null), new ActorUsuarios("admin", true, "::1"));

        Assert.False(r.Ok);
        Assert.Equal("Elija el empleado al que pertenece la cuenta.", r.Mensaje);
    }
}
