/*
 * HR notices of the payroll sync, written from SincBritevexService: one in-app notification through
 * INotificacionesService to each HR user of the company. The statement that lists those users is in
 * AvisosRrhhSql, whose text is not in the source, so no notice is sent here (the failure is logged).
 */
using Dapper;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging;
using EnlaceComercialPro.Modulos.Plataforma.Datos;

namespace EnlaceComercialPro.Modulos.Personal.Servicios;

public static class AvisosRrhh
{
    public static async Task CrearAsync(IServiceProvider sp, string empresa, string tipo, string titulo, string mensaje, string url)
    {
        using var scope = sp.CreateScope();
        var notif = scope.ServiceProvider.GetService<INotificacionesService>();
        var maestra = scope.ServiceProvider.GetService<IConexionMaestra>();
        if (notif is null || maestra is null || !maestra.HayConexion) return;
        try
        {
            List<string> usuarios;
            using (var cn = maestra.AbrirMaestra())
            {
                usuarios = (await cn.QueryAsync<string>(AvisosRrhhSql.Destinatarios,
                        new { empresa, roles = new[] { RolesLocales.Admin, RolesLocales.Nomina, RolesLocales.Propietario } }))
                    .Where(u => !string.IsNullOrWhiteSpace(u))
                    .Distinct(StringComparer.OrdinalIgnoreCase)
                    .ToList();
            }
            if (usuarios.Count > 0)
                await notif.EnviarAVariosAsync(usuarios, tipo, titulo, mensaje, url);
        }
        catch (Exception ex)
        {
            scope.ServiceProvider.GetService<ILoggerFactory>()?.CreateLogger(typeof(AvisosRrhh))
                .LogWarning(ex, "Aviso de RRHH {Tipo} para {Empresa} no enviado", tipo, empresa);
        }
    }
}
