namespace EnlaceComercialPro.Modulos.Facturacion.Servicios;

/// <summary>
/// Lectura de los valores guardados de un REP (cadena del timbre, fechas, claves SAT) para RepReconstruccionDatos.
/// </summary>
public static class RepCfdiExtraccion
{
    /// <summary>
    /// De la cadena original del TFD (||1.1|UUID|FechaTimbrado|RfcProvCertif|...||): la fecha en la
    /// posición <paramref name="posFecha"/> del Split('|') y el RfcProvCertif que le sigue. Vacíos si
    /// la cadena no tiene ese formato.
    /// </summary>
    public static (string FechaTimbrado, string RfcProvCertif) DeCfdi(string? cadena, int posFecha)
    {
        var p = (cadena ?? "").Trim().Split('|');
        if (p.Length <= posFecha + 1 || p.Length < 3 || p[2].Trim() != "1.1") return ("", "");
        return (Fecha(p[posFecha]), p[posFecha + 1].Trim());
    }

    public static string Fecha(string? texto) => RepXmlReconstruido.FechaIso(texto ?? "");

    /// <summary>La clave SAT de un texto "601 - General de Ley" o "03 | Transferencia"; sin separador, el texto recortado.</summary>
    public static string Limpiar(string? texto)
    {
        var t = (texto ?? "").Trim();
        foreach (var sep in new[] { " - ", " | " })
        {
            var i = t.IndexOf(sep, StringComparison.Ordinal);
            if (i > 0) return t[..i].Trim();
        }
        return t;
    }
}
