/*
 * Derives the statement's date window, its credit days and the client the current user may see,
 * without any database access. The service calls DiasCredito and Periodo for each statement.
 * ClienteDeLaSesion takes the client only from the user's claims.
 */
using System.Globalization;
using System.Security.Claims;
using EnlaceComercialPro.Modulos.Finanzas.Modelos;

namespace EnlaceComercialPro.Modulos.Finanzas.Servicios;

/// <summary>
/// Reglas del estado de cuenta, estáticas para poder probarlas sin una base de datos.
/// </summary>
public static class EstadoCuentaReglas
{
    /// <summary>
    /// Plazo de crédito cuando el cliente no tiene condición de pago.
    /// </summary>
    public const int DiasCreditoSinCondicion = 30;

    public static EstadoCuentaPeriodo Periodo(string? inicio, string? fin, DateTime hoy)
    {
        // A missing or unparsable start falls back to 1 January 1900, which covers all history. A
        // missing or unparsable end becomes today.
        var ini = DateTime.TryParse(inicio, CultureInfo.InvariantCulture, DateTimeStyles.None, out var i)
            ? i.Date : new DateTime(1900, 1, 1);
        var fn = DateTime.TryParse(fin, CultureInfo.InvariantCulture, DateTimeStyles.None, out var f)
            ? f.Date : hoy.Date;
        // Reversed dates are swapped: start 10 May and end 2 May give 2 May to 10 May, with the
        // exclusive end 11 May. The flag is true whenever start text was given, even if it failed
        // to parse.
        if (fn < ini) (ini, fn) = (fn, ini);
        return new EstadoCuentaPeriodo(ini, fn, fn.AddDays(1), !string.IsNullOrWhiteSpace(inicio));
    }

    /// <summary>El manual gana si está entre 0 y 365; si no, el plazo de las condiciones de
    /// pago del cliente, o 30 días si no lo hay.</summary>
    public static int DiasCredito(int? diasManual, object? diasCondicionPago)
    {
        if (diasManual.HasValue)
        {
            var d = diasManual.Value;
            // An out-of-range manual value such as 400 or -1 is ignored, not clamped.
            if (d >= 0 && d <= 365) return diasManual.Value;
        }
        return diasCondicionPago == null || diasCondicionPago is DBNull
            ? DiasCreditoSinCondicion : Convert.ToInt32(diasCondicionPago);
    }

    /// <summary>
    /// El cliente de la sesión actual, o NULL si no se puede autorizar ninguno. Se lee de la
    /// sesión y nunca de un parámetro de la liga.
    /// </summary>
    public static int? ClienteDeLaSesion(ClaimsPrincipal? usuario)
    {
        if (usuario?.Identity?.IsAuthenticated != true) return null;

        if (usuario.IsInRole(dc.Roles.Owner) ||
            usuario.Claims.Any(c => c.Type.EqualsIgnoreCase("scope") &&
                !string.IsNullOrWhiteSpace(c.Value)))
            return null;
        // NumberStyles.None accepts digits only, so a sign or spaces fail the parse, and zero is
        // rejected too.
        if (int.TryParse(usuario.FindFirst(dc.Auth.ClaimSociedad)?.Value, NumberStyles.None,
                CultureInfo.InvariantCulture, out var empId) && empId > 0)
            return empId;
        return null;
    }
}
