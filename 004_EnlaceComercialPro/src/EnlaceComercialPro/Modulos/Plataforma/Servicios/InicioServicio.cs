/*
 * Reads a user's saved dashboard view and the role's preferred form from the DefaultConnection
 * database, then passes both to TableroServicio.Resolver to build the starting dashboard. Choosing
 * a view saves it first and then resolves again, so the returned dashboard already uses the new
 * choice.
 */
using System.Security.Claims;
using Microsoft.Data.SqlClient;
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Modulos.Plataforma.Datos;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>Cómo arranca la portada: lo que le toca a cada perfil.</summary>
public sealed class InicioServicio
{
    private readonly string _maestra;

    public InicioServicio(Microsoft.Extensions.Configuration.IConfiguration config)
    {
        // A missing connection string becomes an empty string instead of null, and HayMaestra lets
        // callers check for that before querying.
        _maestra = config.GetConnectionString("DefaultConnection") ?? "";
    }

    public bool HayMaestra => !string.IsNullOrWhiteSpace(_maestra);

    /// <summary>Vista que el usuario dejó elegida y la forma preferida.</summary>
    public async Task<(string? Vista, string Forma)> PreferenciasAsync(int? uid, string rol)
    {
        using var cn = new SqlConnection(_maestra);
        // With no user id the saved view is null, and only the role preference is read from the
        // shared connection.
        var vista = uid.HasValue
            ? await InicioDatos.TableroElegidoAsync(cn, uid.Value)
            : null;
        var forma = await InicioDatos.ModuloInicioPerfilAsync(cn, rol);
        return (vista, forma);
    }

    /// <summary>Tablero inicial: la vista por rol menos lo que se haya quitado.</summary>
    public async Task<(bool, Tablero)> ResolverAsync(ClaimsPrincipal u, int uid)
    {
        // Only the first role claim is used, and a user with no role claim is looked up under an
        // empty role.
        var (vista, forma) = await PreferenciasAsync(uid, u.FindFirst(System.Security.Claims.ClaimTypes.Role)?.Value ?? "");
        return ReglasInicio.Resolver(u, vista, forma);
    }

    /// <summary>El usuario elige otra vista; la anterior queda recordada.</summary>
    public async Task<Tablero> ElegirAsync(ClaimsPrincipal u, int uid, string valor)
    {
        using (var cn = new SqlConnection(_maestra))
        {
            await InicioDatos.GuardarTableroAsync(cn, uid, valor);
        }
        return (await ResolverAsync(u, uid)).Item2;
    }
}
