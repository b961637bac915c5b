/*
 * Builds a customer's tax summary from one record read with its tax fields. Evaluar takes the
 * leading regime code from the free-text regime, picks a regime code and name to display, and
 * gathers notices. Each notice is either a blocking "bloqueo" or a plain "aviso". The summary
 * allows sending only when no notice blocks.
 */
using System.Text.RegularExpressions;

namespace EnlaceComercialPro.Modulos.Ventas.Servicios;

public sealed partial record ClienteFiscalLeido(
    string Nombre,
    string? Rfc,
    string? RegimenReal,
    string? MetodoPago,
    string? FormaPago,
    string? UsoCfdi,
    string? MonedaCodigo,
    string? MonedaNombre,
    long CurrencyId,
    long? SalesRepId,
    int BlackListStatusId,
    bool Eliminado);

public sealed record AvisoFiscal(string Tipo, string Mensaje);

public sealed partial record ResumenFiscalCliente(
    string Regimen,
    string RegimenNombre,
    IReadOnlyList<AvisoFiscal> Avisos)
{
    /// <summary>
    /// Only notices whose Tipo is exactly "bloqueo" count, so a summary with an empty list or only
    /// "aviso" entries can be sent.
    /// </summary>
    public bool PuedeEnviar => !Avisos.Any(a => a.Tipo == "bloqueo");
}

public static class ReglasResumenFiscal
{
    public const long MonedaNacional = 3;

    public static string CodigoRegimen(string? regimenReal)
    {
        // The code is the first three digits after trimming. For example, " 601 General" gives
        // "601", while null, blank or "60 x" give "".
        var m = Regex.Match((regimenReal ?? "").Trim(), @"^(\d{3})");
        return m.Success ? m.Groups[1].Value : "";
    }

    public static (string codigo, string nombre) RegimenParaMostrar(
        string codigo, string? regimenReal, string? rfc)
    {
        // A non-empty code can only come from a non-null regimenReal, which makes the
        // null-forgiving trim hold. The name keeps the whole trimmed text, code included.
        if (!string.IsNullOrEmpty(codigo)) return (codigo, regimenReal!.Trim());
        // These fallbacks run only when no code was parsed, in this order, and compare the RFC
        // exactly as given, without trimming.
        if (rfc?.StartsWith("XAXX", StringComparison.Ordinal) == true
            || rfc?.StartsWith("XEXX", StringComparison.Ordinal) == true) return ("616", "Sin obligaciones fiscales");
        if ((rfc ?? "").Length == 13) return ("605", "Sueldos (persona física)");
        if ((rfc ?? "").Length == 12) return ("601", "General de ley persona moral");
        return ("Sin especificar", "");
    }

    /// <summary>
    /// The checks are independent, and each adds at most one notice in the order written.
    /// codigoRegimen is the parsed code, not the displayed one, so an RFC fallback still leaves the
    /// regime notice blocking.
    /// </summary>
    public static List<AvisoFiscal> Avisos(ClienteFiscalLeido c, string codigoRegimen)
    {
        var avisos = new List<AvisoFiscal>();

        if (c.Eliminado)
            avisos.Add(new AvisoFiscal("bloqueo", "El cliente está eliminado"));

        if (c.BlackListStatusId > 0)
            avisos.Add(new AvisoFiscal("bloqueo",
                $"Lista negra SAT: nivel {c.BlackListStatusId} (A69) — F403"));

        if (string.IsNullOrEmpty(codigoRegimen))
            avisos.Add(new AvisoFiscal("bloqueo",
                "Régimen 616 (sin obligaciones fiscales) — capture el régimen real para facturar"));

        if (string.IsNullOrEmpty(c.UsoCfdi))
            avisos.Add(new AvisoFiscal("aviso",
                "Uso CFDI P01 (por definir) — CFDI 4.0 lo rechaza"));
        else if (codigoRegimen == "626" && !c.UsoCfdi.Equals("G03", StringComparison.OrdinalIgnoreCase))
            avisos.Add(new AvisoFiscal("aviso",
                $"Régimen 626 (RESICO) con uso {c.UsoCfdi} — solo admite G03"));

        if (string.IsNullOrEmpty(c.MetodoPago))
            avisos.Add(new AvisoFiscal("aviso",
                "Método de pago PPD no capturable — F484"));
        if (string.IsNullOrEmpty(c.FormaPago))
            avisos.Add(new AvisoFiscal("aviso",
                "Forma de pago 99 (por definir) — el xlsx no la emite"));

        // A CurrencyId of 0 is skipped. Id 1 blocks, and any other non-national id only warns.
        if (c.CurrencyId != MonedaNacional && c.CurrencyId != 0)
            avisos.Add(new AvisoFiscal(
                c.CurrencyId == 1 ? "bloqueo" : "aviso",
                $"Moneda {c.MonedaCodigo} — el xlsx amarra MXN (resto F438)"));

        if (string.IsNullOrEmpty(c.Rfc) || c.Rfc == "XAXX010101000")
            avisos.Add(new AvisoFiscal("bloqueo",
                "RFC genérico o vacío — el xlsx amarra RFC en lugar de reglas (F234–F238)"));

        // A null, zero or negative SalesRepId all produce the same warning.
        if (c.SalesRepId is null or <= 0)
            avisos.Add(new AvisoFiscal("aviso",
                "Sin vendedor asignado — no se notificará al vendedor en el pedido firmado"));

        return avisos;
    }

    public static ResumenFiscalCliente Evaluar(ClienteFiscalLeido c)
    {
        var codigo = CodigoRegimen(c.RegimenReal);
        var (cod, nombre) = RegimenParaMostrar(codigo, c.RegimenReal, c.Rfc);
        return new ResumenFiscalCliente(cod, nombre, Avisos(c, codigo));
    }
}
