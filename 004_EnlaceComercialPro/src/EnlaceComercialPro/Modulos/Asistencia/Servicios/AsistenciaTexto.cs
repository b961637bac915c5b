/*
 * Text helpers for attendance: they read a worker's chat reply as an entry or exit mark, reduce
 * phone numbers to a comparable form, greet by first name and measure distance between
 * coordinates.
 */
using System.Globalization;
using System.Text;

namespace EnlaceComercialPro.Modulos.Asistencia.Servicios;

public static class AsistenciaTexto
{
    private static string Norm(string s)
    {
        var b = new StringBuilder();
        // FormD splits accented letters into a base letter plus a non-spacing mark, and the mark
        // is dropped along with punctuation, so "¡Llegué!" becomes "llegue".
        foreach (var c in (s ?? "").Trim().ToLowerInvariant().Normalize(NormalizationForm.FormD))
            if (CharUnicodeInfo.GetUnicodeCategory(c) != UnicodeCategory.NonSpacingMark
                && (char.IsLetterOrDigit(c) || c == ' '))
                b.Append(c);
        // Collapses runs of spaces so "me   voy" matches the "me voy" case.
        return string.Join(' ', b.ToString().Split(' ', StringSplitOptions.RemoveEmptyEntries));
    }

    /// <summary>Interpreta la respuesta del trabajador; null si no la reconoce.</summary>
    public static string? Interpretar(string texto)
    {
        var t = Norm(texto ?? "");
        // Empty replies and replies over 20 characters are not treated as marks.
        if (t.Length == 0 || t.Length > 20) return null;
        return t switch
        {
            "e" or "entrada" or "llegada" or "llegue" or "llegada me" => "E",
            "s" or "salida" or "me voy" or "voy de salida" => "S",
            "si" or "sí" or "ok" or "dale" or "listo" or "marcar" or "marca" => "E",
            _ => null,
        };
    }

    /// <summary>Dígitos del teléfono → solo los últimos 10 (comparación robusta entre formatos).</summary>
    public static string? Diez(string tel)
    {
        var d = new string((tel ?? "").Where(char.IsDigit).ToArray());
        // "+52 1 55 1234 5678" has 13 digits and yields "5512345678"; fewer than 10 digits gives
        // null.
        return d.Length < 10 ? null : d[^10..];
    }

    /// <summary>Dentro de la ventana del recordatorio a partir de la entrada.</summary>
    public static bool TocaRecordatorio(DateTime entrada, DateTime ahora, int minutos)
        => ahora >= entrada.AddMinutes(minutos) && ahora < entrada.AddHours(14);

    public static string PrimerNombre(string nombre)
    {
        var partes = (nombre ?? "").Trim().Split(' ', StringSplitOptions.RemoveEmptyEntries);
        if (partes.Length == 0) return "Hola";
        var p = partes[0].ToLowerInvariant();
        // Lowercases, then capitalizes the first letter, so "MARÍA José" yields "María".
        return char.ToUpper(p[0]) + p[1..];
    }

    /// <summary>Distancia en metros entre dos coordenadas (fórmula de Haversine).</summary>
    public static double Metros(double lat1, double lon1, double lat2, double lon2)
    {
        double Rad(double g) => g * Math.PI / 180.0;
        var dLat = Rad(lat2 - lat1);
        var dLon = Rad(lon2 - lon1);
        var a = Math.Sin(dLat / 2) * Math.Sin(dLat / 2)
                + Math.Cos(Rad(lat1)) * Math.Cos(Rad(lat2)) * Math.Sin(dLon / 2) * Math.Sin(dLon / 2);
        // Min caps the Asin argument at 1 against rounding error; 6371000 is the mean Earth radius
        // in metres.
        return 6371000.0 * 2 * Math.Asin(Math.Min(1.0, Math.Sqrt(a)));
    }
}
