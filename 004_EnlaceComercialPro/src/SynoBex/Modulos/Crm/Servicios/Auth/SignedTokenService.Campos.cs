/*
 * Written from EscritorioRemotoServicio: a field of a token payload ("k=..;sid=..;n=..", the form
 * ReglasEscritorioRemoto.LeerSalaYRol reads) and the cut of a text to the width of its column.
 */
namespace EnlaceComercialPro.Modulos.Crm.Servicios.Auth;

internal partial class SignedTokenService
{
    /// <summary>Value of the field named <paramref name="campo"/>, or null when the payload has none.</summary>
    internal static string? ExtraerCampo(string? payload, string campo)
    {
        foreach (var par in (payload ?? "").Split(';'))
        {
            var i = par.IndexOf('=');
            if (i > 0 && par[..i] == campo) return par[(i + 1)..];
        }
        return null;
    }

    internal static string? Truncar(string? s, int max)
        => EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasEscritorioRemoto.Corta(s, max);
}
