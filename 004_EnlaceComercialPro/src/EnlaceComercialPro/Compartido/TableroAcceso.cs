/*
 * Screen-catalogue access as ReglasInicio calls it, written from its callers over TablerosCatalogo:
 * Tablero.De looks a key up (null for none), PuedeVerTablero is TablerosCatalogo.Puede and
 * TieneTablero is TablerosCatalogo.PuedeSeccion.
 */
using System.Security.Claims;

namespace EnlaceComercialPro.Services;

public static class TableroAcceso
{
    extension(Tablero)
    {
        public static Tablero? De(string? clave) => clave is null ? null : TablerosCatalogo.Buscar(clave);
    }

    public static bool PuedeVerTablero(this ClaimsPrincipal u, Tablero t) => TablerosCatalogo.Puede(u, t);

    public static bool TieneTablero(this ClaimsPrincipal u, string seccion) => TablerosCatalogo.PuedeSeccion(u, seccion);
}
