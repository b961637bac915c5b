/*
 * Rechecks a cookie-signed-in user on each validation by loading role, permissions, active flag
 * and stamp from EstadoSesionUsuariosCache or, when it returns nothing, from the database, caching
 * what the database gives. The cookie is rejected when the user is missing, inactive, or its
 * Version claim differs from the stored stamp. Otherwise any differing "rol" or "permisos" claims
 * are replaced and the cookie is renewed. Any exception leaves the principal as it was.
 */
using Microsoft.AspNetCore.Authentication.Cookies;
using EnlaceComercialPro.Modulos.Plataforma.Datos;
using Microsoft.Data.SqlClient;
using System.Security.Claims;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public static class RevalidacionSesion
{
    public static async Task ValidarAsync(CookieValidatePrincipalContext ctx)
    {
        try
        {
            // A principal with no IdUsuario claim, or one that is not a positive integer such as
            // "abc" or "0", is neither rejected nor refreshed.
            if (!int.TryParse(ctx.Principal?.FindFirst("IdUsuario")?.Value, out var idUsuario) || idUsuario <= 0) return;
            var conn = ctx.HttpContext.RequestServices.GetService<IConfiguration>()
                        ?.GetConnectionString("EnlaceSuiteDb") ?? "";
            // With no connection string configured, the whole check is skipped and the cookie
            // stays valid.
            if (string.IsNullOrWhiteSpace(conn)) return;

            string? permisos = null, rol = null, stamp = null;
            // activo only matters once encontrado is set. With no cache entry and no database row,
            // encontrado stays false and the cookie is rejected below.
            bool activo = true, encontrado = false;
            var estado = EstadoSesionUsuariosCache.ObtenerSiVigente(idUsuario);
            if (estado is not null)
            {
                encontrado = true;
                permisos = estado.Permisos;
                rol = estado.Rol;
                activo = estado.Activo;
                stamp = estado.Stamp;
            }
            else
            {
                using var cn = new SqlConnection(conn);
                await cn.OpenAsync();
                var u = await AutenticacionDatos.UsuarioSesionAsync(cn, idUsuario);
                if (u is not null)
                {
                    encontrado = true;
                    // Null columns become "" before caching, so a missing value and an empty value
                    // compare the same against the claims.
                    permisos = u.Permisos ?? "";
                    rol = u.Rol ?? "";
                    activo = Convert.ToBoolean(u.Activo);
                    stamp = u.SecurityStamp ?? "";
                    EstadoSesionUsuariosCache.Guardar(idUsuario, permisos, rol, activo, stamp);
                }
            }

            // 1) Invalida en el acto la cookie ligada a un usuario al que ya
            //    no le corresponde hoy: desactivado, sin fila, o con el
            //    SecurityStamp cambiado (cambio de rol/permisos).
            if (!encontrado || !activo
                || (stamp ?? "") != (ctx.Principal?.FindFirst(ClaimTypes.Version)?.Value ?? ""))
            {
                ctx.RejectPrincipal();
                return;
            }

            // Only the first identity is compared and rewritten. Ordinal comparison means a change
            // in letter case alone also triggers renewal.
            var identity = ctx.Principal!.Identities.FirstOrDefault();
            if (identity is null) return;
            var rolActual  = identity.FindFirst("rol")?.Value  ?? "";
            var permActual = identity.FindFirst("permisos")?.Value ?? "";
            if (string.Equals(rolActual, rol ?? "", StringComparison.Ordinal)
                && string.Equals(permActual, permisos ?? "", StringComparison.Ordinal)) return;

            // 2) Sustituye los claims "rol" y "permisos" por los recién
            //    leídos y pide renovar la cookie (ShouldRenew → Set-Cookie
            //    en la siguiente respuesta), de modo que lo que ve el
            //    navegador coincida al instante con lo que dice el servidor.
            foreach (var c in identity.FindAll("permisos").ToList()) identity.RemoveClaim(c);
            identity.AddClaim(new Claim("permisos", permisos ?? ""));
            foreach (var c in identity.FindAll("rol").ToList()) identity.RemoveClaim(c);
            identity.AddClaim(new Claim("rol", rol ?? ""));
            ctx.ShouldRenew = true;
        }
        catch { /* no bloquear el request por un fallo transitorio de lectura */ }
    }
}
