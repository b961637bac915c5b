using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Services.Seguridad;
using Microsoft.Extensions.DependencyInjection;

namespace EnlaceComercialPro.Tests.Plataforma;

/// <summary>SessionKillService (registered from Arranque): the uid's cached session state goes even when its name can't be read.</summary>
public class SessionKillTests
{
    [Fact]
    public async Task Matar_la_sesion_de_un_uid_descarta_su_estado_en_cache()
    {
        EstadoSesionUsuariosCache.Guardar(424242, "Ventas", "Cliente", true, "s1");
        var svc = PortalHost.Instancia.Fabrica.Services.GetRequiredService<ISessionKillService>();

        await svc.MatarSesionAsync(424242, "prueba");

        Assert.Null(EstadoSesionUsuariosCache.ObtenerSiVigente(424242));
    }
}
